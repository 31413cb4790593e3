' Runs the licence client against a local dongle server that refuses every request and checks the
' numbered error prefixes the client reports. xUnit builds a new instance for each test, so each
' test starts the server on a fresh port and writes the server ini pointing at it. Dispose then
' stops the server and deletes the whole folder, including any bridge ini a test added.
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The licence check against the always-refusing dongle server stand-in, which the client finds through
''' TELRATECSoft\TELRATECDongleServer.ini (under Mono the TELRATECSoft folder lies in the current directory).
''' </summary>
<Collection("Log")>
Public Class LicenceTests
    Implements IDisposable

    Private ReadOnly mFolder As String = Path.GetFullPath("TELRATECSoft")
    ''' <summary>
    ''' Port 0 lets the server take any free port, which is read back through mServer.Port.
    ''' </summary>
    Private ReadOnly mServer As New DongleServer.DongleServer(0)

    Public Sub New()
        Directory.CreateDirectory(mFolder)
        mServer.Start()
        PointClientAt("127.0.0.1:" & mServer.Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mServer.Stop()
        Directory.Delete(mFolder, True)
    End Sub

    Private Sub PointClientAt(ByVal pSetting As String)
        File.WriteAllText(Path.Combine(mFolder, "TELRATECDongleServer.ini"), pSetting)
    End Sub

    ''' <summary>
    ''' Binds to port 0 to learn a free port and then releases it, so nothing listens there and a
    ''' connection to it is refused.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    <Fact>
    Public Sub RefusedLicenceIsInvalidWithErrorCodeAndMessage()
        Dim lLicence As clsLicenseInfo = Utilities.Get_Licence_Info()
        Assert.False(lLicence.ValuesReady)
        Assert.StartsWith("904 - ", lLicence.ExceptionMessage)
        Assert.Equal("", lLicence.ClientID)
        Assert.Equal("", lLicence.KeyValue)

        Dim lErr As String = Nothing
        ' When the client is called directly, the error text comes back both through the ByRef
        ' argument and as ExceptionMessage.
        Dim lDirect = New TELRATECDongleClient().Get_License_From_Server(
            Utilities.Get_Active_DB_Identifier(), Utilities.Encrypt_Global_Key(Utilities.CreateGUID()), lErr)
        Assert.False(lDirect.ValuesReady)
        Assert.Equal(lErr, lDirect.ExceptionMessage)
        Assert.StartsWith("904 - ", lErr)

        ' in bridge mode the server may not be this machine
        File.WriteAllText(Path.Combine(mFolder, "TELRATECDongleBridge.ini"), "")
        Assert.StartsWith("906 - ", New TELRATECDongleClient().Get_License_From_Server("i", "k", lErr).ExceptionMessage)
    End Sub

    <Fact>
    Public Sub ClientRefusesWithoutServerOrValues()
        Dim lErr As String = Nothing
        Dim lClient As New TELRATECDongleClient()
        ' An empty identifier gives 101 and a Nothing key gives 102, so the arguments are checked
        ' first.
        Assert.StartsWith("101 - ", lClient.Get_License_From_Server("", "k", lErr).ExceptionMessage)
        Assert.StartsWith("102 - ", lClient.Get_License_From_Server("i", Nothing, lErr).ExceptionMessage)

        ' a request the server cannot read is answered with nothing
        Assert.StartsWith("103 - ", lClient.Get_License_From_Server("i", "k", lErr).ExceptionMessage)

        ' Overwrites the ini with an address where nothing listens, so the client cannot connect
        ' and reports 901.
        PointClientAt("127.0.0.1:" & FreePort())
        Dim lLicence As clsLicenseInfo = Utilities.Get_Licence_Info()
        Assert.False(lLicence.ValuesReady)
        Assert.StartsWith("901 - ", lLicence.ExceptionMessage)
    End Sub

End Class
