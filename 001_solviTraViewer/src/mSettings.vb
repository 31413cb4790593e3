Imports System.IO.IsolatedStorage
Imports System
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Reflection
Imports System.Globalization
Imports System.Resources
Imports System.Threading

''' <summary>
''' Holds the settings as module-level fields that LoadSettings fills from the XML file and
''' SaveSettings writes back. LoadSettings should run first, because SaveSettings reads
''' SelectedCulture.Name and fails if SelectedCulture is still Nothing.
''' </summary>
Module mSettings

    ''' <summary>
    ''' Stored in the XML as the enum's integer value, so the numbers 0, 1 and 2 must not
    ''' change.
    ''' </summary>
    Public StartupMode As enumStartupMode
    Public Enum enumStartupMode
        UseDefaultCulture = 0
        UseSavedCulture = 1
        ShowDialog = 2
    End Enum
    ' Change this array to contain the cultures that you want
    ' to support in your application.
    Public SupportedCultures As String() = _
    {"tr", "en", "ar"}

    ''' <summary>
    ''' Set only when the file has a Theme element; otherwise it keeps its earlier value, which
    ''' starts as Nothing.
    ''' </summary>
    Public SelectedTheme As String
    Public SelectedCulture As CultureInfo
    'Culture Match Types: for program use
    Public Enum enumCultureMatch
        None
        Language
        Neutral
        Region
    End Enum

    Public Sub LoadSettings()

        Try
            'Set the default settings
            StartupMode = enumStartupMode.ShowDialog
            ' Defaults are set before the file is read, so any element missing from the file
            ' leaves these values in place.
            SelectedCulture = Thread.CurrentThread.CurrentUICulture

            'Open the IsolatedStorage
            Using ISF As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForDomain

                ' An empty result means nothing has been saved yet, and the defaults stand.
                If ISF.GetFileNames("CultureSettings.xml").Length > 0 Then
                    'The file has been found, so load it
                    Using FS As New IsolatedStorageFileStream( _
                       "CultureSettings.xml", FileMode.Open, ISF)
                        Dim SR As New StreamReader(FS)
                        Dim XTR As New XmlTextReader(SR)

                        While (XTR.Read)
                            ' Matching is on the element name alone, and ReadString takes
                            ' that element's text. Int32.Parse throws on non-numeric text,
                            ' while an unknown number is still cast into the enum.
                            Select Case XTR.Name
                                Case "StartupMode"
                                    StartupMode = CType(Int32.Parse(XTR.ReadString), enumStartupMode)

                                Case "Culture"
                                    Dim strCulture As String = XTR.ReadString
                                    ' An unrecognised culture name throws here; values already
                                    ' read stay set, the file is closed, and the catch below
                                    ' reports the error.
                                    Dim MyCultureInfo As New CultureInfo(strCulture)
                                    SelectedCulture = MyCultureInfo

                                Case "Theme"
                                    SelectedTheme = XTR.ReadString

                            End Select
                        End While

                        XTR.Close()
                        SR.Close()
                    End Using

                End If

                ISF.Close()
            End Using

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' FileMode.Create replaces any earlier file. There is no Try here, so storage errors reach
    ''' the caller.
    ''' </summary>
    Public Sub SaveSettings()
        ' Save the settings to the Isolated Storage.
        Dim ISF As IsolatedStorageFile = _
           IsolatedStorageFile.GetUserStoreForDomain
        Dim FS As New IsolatedStorageFileStream( _
           "CultureSettings.xml", FileMode.Create, ISF)
        Dim XTW As New XmlTextWriter(FS, System.Text.Encoding.UTF8)

        XTW.Formatting = Formatting.Indented
        XTW.WriteStartDocument()
        XTW.WriteStartElement("CultureSettings")
        XTW.WriteComment( _
           "0=UseDefaultCulture 1=UseSavedCulture 2=ShowDialog")
        XTW.WriteStartElement("StartupMode")
        ' For example, ShowDialog is written as "2", which LoadSettings reads back with
        ' Int32.Parse.
        XTW.WriteString(CInt(StartupMode).ToString)
        XTW.WriteEndElement()
        XTW.WriteStartElement("Culture")
        ' The culture name, such as "tr", round-trips through the CultureInfo constructor in
        ' LoadSettings.
        XTW.WriteString(SelectedCulture.Name)
        XTW.WriteEndElement()
        XTW.WriteStartElement("Theme")
        XTW.WriteString(SelectedTheme)
        XTW.WriteEndElement()
        XTW.WriteEndElement()
        XTW.Flush()

        XTW.Close()
        FS.Close()
        ISF.Close()
    End Sub

End Module
