#Region "Enumerations"

''' <summary>
''' The font properties that can be applied to text.
''' </summary>
Public Enum FontProperties
	Bold = 0
	Bold_Italic = 1
	Italic = 2
	Normal = 3
End Enum

Public Enum DataType
	''' <summary>
	''' Brackets are required because STRING, DATE, DOUBLE and INTEGER are Visual Basic
	''' keywords.
	''' </summary>
	[STRING] = 0
	[DATE] = 1
	[DATETIME] = 2
	[DOUBLE] = 3
	[INTEGER] = 4
	[CURRENCY] = 5
End Enum

Public Enum RSSVersion
	''' <summary>
	''' Zero is the default for an unassigned RSSVersion, so an unset version reads as
	''' version_Unknown.
	''' </summary>
	version_Unknown = 0
	version_0_91 = 1
	version_0_92 = 2
	version_2_00 = 3
End Enum

#End Region

#Region "Structures"

''' <summary>
''' This is a value type, so copies are independent. When unset, Link is Nothing and
''' LastBuildDate is Date.MinValue.
''' </summary>
Public Structure RSSHeader
	Dim Title As String
	Dim Link As Uri
	Dim Description As String
	Dim Language As String
	Dim Copyright As String
	Dim ManagingEditor As String
	Dim WebMaster As String
	Dim LastBuildDate As Date
End Structure

#End Region

#Region "Licensing"
''' <summary>
''' Licensing state and information for a single database
''' </summary>
<Serializable()> Public Class clsLicenseInfo

	''' <summary>
	''' True if the license manager dongle was detected
	''' </summary>
	Public DongleFound As Boolean = False

	''' <summary>
	''' True if the client information was retrieved from the dongle.  
	''' Does not guarantee the license is valid, only that it has been retrieved.
	''' </summary>
	Public ValuesReady As Boolean = False

	''' <summary>
	''' True if an exception occured getting the client information
	''' </summary>
	Public ExceptionOccured As Boolean = False

	''' <summary>
	''' Contains the exception information
	''' </summary>
	Public ExceptionMessage As String = ""

	''' <summary>
	''' Unique client identifier
	''' </summary>
	Public ClientID As String = ""

	''' <summary>
	''' The license-holder's name
	''' </summary>
	Public ClientName As String = ""

	''' <summary>
	''' Contains the license key
	''' </summary>
	Public KeyValue As String = ""

	''' <summary>
	''' Specifies the maximum number of active connections to the database
	''' </summary>
	Public InstanceLimit As Integer = 1

	''' <summary>
	''' If True, enforcement of license restrictions is not guaranteed.  This is only valid
	''' in application development, not client deployments
	''' </summary>
	Public IsSoftLock As Boolean = False

	''' <summary>
	''' Field initializers run before this body, so these assignments only repeat the defaults.
	''' Fields not listed keep their initializer values, e.g. InstanceLimit stays 1.
	''' </summary>
	Public Sub New()
		'Clear all values
		Me.DongleFound = False
		Me.ValuesReady = False
		Me.IsSoftLock = False
		Me.ExceptionMessage = String.Empty
	End Sub

End Class
#End Region
