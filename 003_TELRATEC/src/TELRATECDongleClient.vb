Imports System.Net.Sockets
Imports System.Net

Public Class TELRATECDongleClient

    Private Const DEFAULT_DONGLE_HOST As String = "127.0.0.1"
    ''' <summary>
    ''' Port used when the settings file is missing or unreadable, and when a bridged caller is sent
    ''' to the local service.
    ''' </summary>
    Private Const DEFAULT_DONGLE_HOST_PORT As Integer = 19810
    ''' <summary>
    ''' Joins instance ID and key in the plain request text, so ID "A" and key "K" become "A~K"
    ''' before encryption.
    ''' </summary>
    Private Const DATA_SEPERATOR As String = "~"
    ''' <summary>
    ''' Connect timeout in seconds; it is tripled to 6 for bridge receivers and converted to
    ''' milliseconds before use.
    ''' </summary>
    Private Const CONNECTION_TIMEOUT_SECS As Integer = 2

    ''' <summary>
    ''' Overload for callers that are not bridge receivers; it forwards with pBridgeReceiver set to
    ''' False.
    ''' </summary>
    Public Function Get_License_From_Server(ByVal pInstanceID As String, ByVal pKey As String, ByRef prefErrorMessage As String) As clsLicenseInfo

        Get_License_From_Server = Get_License_From_Server(pInstanceID, pKey, False, prefErrorMessage)

    End Function

    ''' <summary>
    ''' Reports failures as a returned object rather than an exception: it has ValuesReady False and
    ''' the numbered message, which is also written to prefErrorMessage. pBridgeReceiver changes
    ''' both the settings lookup and the connect timeout.
    ''' </summary>
    Public Function Get_License_From_Server(ByVal pInstanceID As String, ByVal pKey As String, ByVal pBridgeReceiver As Boolean, ByRef prefErrorMessage As String) As clsLicenseInfo

        ' Cleared first so that a successful call leaves an empty message.
        prefErrorMessage = ""

        Try

            ' An empty ID or key is rejected before any settings file or socket is touched.
            If pInstanceID = Nothing OrElse pInstanceID = "" Then

                Return Create_Invalid_License_Object("101 - No instance ID passed", prefErrorMessage)

            ElseIf pKey = Nothing OrElse pKey = "" Then

                Return Create_Invalid_License_Object("102 - No key passed", prefErrorMessage)

            Else

                Dim iReadCount As Integer
                Dim arrData() As Byte
                Dim ns As NetworkStream
                Dim arrToSend() As Byte
                Dim bBuffer(1024) As Byte
                Dim decryptedResponse() As Byte
                Dim licenseObject As clsLicenseInfo
                Dim decryptedGlobal As Byte()
                Dim encryptedGlobal As Byte()
                Dim host As String = ""
                Dim port As Integer = -1

                ' Fills host and port from the settings file. It throws only the bridge-mode
                ' loopback error, which the outer catch turns into a 906 result.
                Call Get_Dongle_Service_Settings(host, port, pBridgeReceiver)

                ' Receive buffer of 16385 bytes; iReadCount counts how much of it has been filled.
                arrData = New Byte(16384) {}
                iReadCount = 0

                'If we are running in softlock mode, ignore key altogether
                If host = "SOFTLOCK" Then

                    'arrData may sometimes be Nothing or empty array,
                    'in this case, decrypt won't work
                    If arrData Is Nothing OrElse arrData.Length = 0 Then
                        Return Create_Invalid_License_Object("916 - Cannot decrypt data with global key", prefErrorMessage)
                    End If

                    iReadCount = arrData.Length

                    'Decrypt with the key provided
                    decryptedResponse = Utilities.Decrypt(arrData, iReadCount, pKey)

                    If IsNothing(decryptedResponse) OrElse decryptedResponse.Length = 0 Then
                        Return Create_Invalid_License_Object("912 - Cannot decrypt data with the key provided", prefErrorMessage)
                    End If

                    ' The softlock data is unwrapped in the same two layers as the network reply:
                    ' the caller's key first, then the global key.
                    decryptedGlobal = Utilities.Decrypt_Global_Key(decryptedResponse, decryptedResponse.Length)

                    If IsNothing(decryptedGlobal) OrElse decryptedGlobal.Length = 0 Then
                        Return Create_Invalid_License_Object("913 - Cannot decrypt data with global key", prefErrorMessage)
                    End If

                    licenseObject = Nothing

                    Try
                        licenseObject = CType(Utilities.DeserializeBinary(decryptedGlobal), clsLicenseInfo)
                    Catch ex As Exception
                        Return Create_Invalid_License_Object("911 - " & ex.Message, prefErrorMessage)
                    End Try

                    If Not licenseObject.IsSoftLock Then
                        'DLL must invalidate license if it is expected from softlock but invalid data is returned
                        Return Create_Invalid_License_Object("914 - Invalid softlock data provided.", prefErrorMessage)
                    End If

                    Return licenseObject

                Else

                    'Create socket connection and send request
                    arrToSend = System.Text.ASCIIEncoding.Default.GetBytes(pInstanceID & DATA_SEPERATOR & pKey)

                    ' ASCIIEncoding.Default resolves to Encoding.Default, the system code page,
                    ' not strict ASCII. The request is encrypted with the global key only, and the
                    ' caller's key is used only to decrypt the reply.
                    encryptedGlobal = Utilities.Encrypt_Global_Key(arrToSend, arrToSend.Length)

                    Dim client As TcpClient
                    client = New TcpClient()

                    Dim sipEndpoint As IPEndPoint
                    ' IPAddress.Parse accepts only a literal address, so a host name in the
                    ' settings file throws here and is reported through the outer 906 catch.
                    sipEndpoint = New IPEndPoint(System.Net.IPAddress.Parse(host), port)

                    Try
                        Dim timeout As Integer

                        timeout = CONNECTION_TIMEOUT_SECS

                        If pBridgeReceiver Then
                            timeout = timeout * 3
                        End If

                        ' Waits at most 2000 ms, or 6000 ms for a bridge receiver. Any connect
                        ' failure, including the helper's TimeoutException, becomes error 901.
                        client = Socket_Timeout_Enabled.Connect(sipEndpoint, timeout * 1000)
                    Catch ex As Exception
                        Return Create_Invalid_License_Object("901 - " & ex.Message, prefErrorMessage)
                    End Try

                    ns = client.GetStream()
                    Try
                        ns.Write(encryptedGlobal, 0, encryptedGlobal.Length)
                        ns.Flush()
                    Catch ex As Exception
                        Return Create_Invalid_License_Object("902 - " & ex.Message, prefErrorMessage)
                    End Try

                    Try
                        ' Each Read blocks for at most one second. The loop stops as soon as no
                        ' more bytes are already buffered, so the reply is whatever has arrived by
                        ' then.
                        ns.ReadTimeout = 1000

                        Try
                            Do
                                iReadCount = iReadCount + ns.Read(arrData, iReadCount, bBuffer.Length)
                            Loop While ns.DataAvailable
                        Catch ex As Exception
                            Return Create_Invalid_License_Object("903 - " & ex.Message, prefErrorMessage)
                        End Try

                        ' Zero bytes means nothing was received, so 103 is reported before any
                        ' decryption is tried.
                        If iReadCount = 0 Then
                            Return Create_Invalid_License_Object("103 - No data received", prefErrorMessage)
                        End If

                        ' Only the first iReadCount bytes of the buffer are decrypted, not the
                        ' unused remainder.
                        decryptedResponse = Utilities.Decrypt(arrData, iReadCount, pKey)

                        If IsNothing(decryptedResponse) OrElse decryptedResponse.Length = 0 Then
                            Return Create_Invalid_License_Object("104 - Cannot decrypt data with the key provided", prefErrorMessage)
                        End If

                        decryptedGlobal = Utilities.Decrypt_Global_Key(decryptedResponse, decryptedResponse.Length)

                        If IsNothing(decryptedGlobal) OrElse decryptedGlobal.Length = 0 Then
                            Return Create_Invalid_License_Object("105 - Cannot decrypt data with global key", prefErrorMessage)
                        End If

                        licenseObject = Nothing

                        Try
                            licenseObject = CType(Utilities.DeserializeBinary(decryptedGlobal), clsLicenseInfo)
                        Catch ex As Exception
                            Return Create_Invalid_License_Object("904 - " & ex.Message, prefErrorMessage)
                        End Try

                        If licenseObject.IsSoftLock Then
                            'DLL must invalidate license if it is expected from hardlock but invalid data is returned
                            Return Create_Invalid_License_Object("915 - Invalid hardlock data provided.", prefErrorMessage)
                        End If

                        Return licenseObject

                    Catch ex As Exception
                        Return Create_Invalid_License_Object("905 - " & ex.Message, prefErrorMessage)
                    Finally
                        ' The stream and client are closed on every exit from this block,
                        ' including the early returns. Close errors are swallowed so they cannot
                        ' replace the result already chosen.
                        If Not IsNothing(ns) Then
                            Try
                                ns.Close()
                            Catch ex As Exception
                                'pass
                            End Try
                        End If
                        If Not IsNothing(client) Then
                            Try
                                client.Close()
                            Catch ex As Exception
                                'pass
                            End Try
                        End If
                        sipEndpoint = Nothing
                    End Try

                End If

            End If

        Catch ex As Exception
            ' Catches anything not handled above, such as the bridge-mode settings error or an
            ' address parse failure, and reports it as error 906.
            Return Create_Invalid_License_Object("906 - " & ex.Message, prefErrorMessage)
        End Try

    End Function

    ''' <summary>
    ''' Builds the failure result with empty client fields, ValuesReady False and the message in
    ''' ExceptionMessage. It then logs the message and mirrors it into the caller's by-reference
    ''' string.
    ''' </summary>
    Private Function Create_Invalid_License_Object(ByVal pError As String, ByRef prefErrorMessage As String) As clsLicenseInfo

        Dim licenseObject As clsLicenseInfo

        licenseObject = New clsLicenseInfo()

        licenseObject.ClientID = ""
        licenseObject.ClientName = ""
        licenseObject.KeyValue = ""
        licenseObject.ValuesReady = False

        'This is an invalid license object, put in customer friendly message
        licenseObject.ExceptionMessage = pError

        Call TELRATEC.Utilities.Log("TELRATEC.Utilities 2005", pError, Nothing)

        prefErrorMessage = pError

        Create_Invalid_License_Object = licenseObject

    End Function

    ''' <summary>
    ''' Strips " (x86)" from the combined path so that a 32-bit process, whose ProgramFiles folder
    ''' is the x86 one, looks in the same TELRATECSoft folder as a 64-bit process. For example,
    ''' C:\Program Files (x86)\TELRATECSoft becomes C:\Program Files\TELRATECSoft.
    ''' </summary>
    Private Shared Function Get_TELRATECSoft_Folder() As String

        Dim sTELRATECSoftDir As String
        Dim program_files_folder As String

        program_files_folder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles)

        sTELRATECSoftDir = System.IO.Path.Combine(program_files_folder, "TELRATECSoft").Replace(" (x86)", "")

        Get_TELRATECSoft_Folder = sTELRATECSoftDir

    End Function

    ''' <summary>
    ''' Counts the machine as bridged only when both the server and the bridge ini files exist in
    ''' that folder. Any file-system error is logged and read as not bridged.
    ''' </summary>
    Public Shared Function Is_Bridged() As Boolean
        Try

            Dim sDongleService_Settings_FilePath As String
            Dim sDongleBridge_Settings_FilePath As String
            Dim sTELRATECSoftRoot As String

            sTELRATECSoftRoot = Get_TELRATECSoft_Folder()

            sDongleService_Settings_FilePath = System.IO.Path.Combine(sTELRATECSoftRoot, "TELRATECDongleServer.ini")

            sDongleBridge_Settings_FilePath = System.IO.Path.Combine(sTELRATECSoftRoot, "TELRATECDongleBridge.ini")

            Return (System.IO.File.Exists(sDongleService_Settings_FilePath) AndAlso System.IO.File.Exists(sDongleBridge_Settings_FilePath))

        Catch ex As Exception

            Utilities.Log("TELRATECDongleClient", "Exception in Is_Bridged : " & ex.Message, Nothing)

            Return False

        End Try
    End Function

    ''' <summary>
    ''' Resolution order: with no server ini the default loopback endpoint is used. A file whose
    ''' trimmed text is SOFTLOCK gives host SOFTLOCK and port -1. Otherwise the text is read as
    ''' host:port.
    ''' </summary>
    Private Sub Get_Dongle_Service_Settings(ByRef pRemoteHost As String, ByRef pRemotePort As Integer, ByVal pBridgeReceiver As Boolean)

        Dim fileContentArray() As String
        Dim fileContent As String
        Dim sHost As String
        Dim iPort As Integer
        Dim sTELRATECSoftRoot As String
        Dim sDongleService_Settings_FilePath As String

        pRemoteHost = ""
        pRemotePort = -1

        sTELRATECSoftRoot = Get_TELRATECSoft_Folder()

        sDongleService_Settings_FilePath = System.IO.Path.Combine(sTELRATECSoftRoot, "TELRATECDongleServer.ini")

        If Not System.IO.File.Exists(sDongleService_Settings_FilePath) Then
            pRemoteHost = DEFAULT_DONGLE_HOST
            pRemotePort = DEFAULT_DONGLE_HOST_PORT
            Exit Sub
        End If

        Try

            fileContent = System.IO.File.ReadAllText(sDongleService_Settings_FilePath)
            If fileContent.Trim = "SOFTLOCK" Then
                pRemoteHost = "SOFTLOCK"
                pRemotePort = -1
                Exit Sub
            End If

            fileContentArray = fileContent.Split(":"c)

            sHost = fileContentArray(0)
            iPort = Convert.ToInt32(fileContentArray(1))

            ' A caller that is not a bridge receiver on a bridged machine is sent to the local
            ' service instead of the host in the file. A file naming the loopback address is
            ' rejected in that case.
            If (Not pBridgeReceiver AndAlso Is_Bridged()) Then
                'We are neither a Bridge Receiver nor Service, and we are bridged
                If sHost = DEFAULT_DONGLE_HOST Then
                    'We need the real server that connected to USB dongles
                    Throw New Exception("TELRATEC : Dongle Service Host cannot be 127.0.0.1 when running in bridge mode.")
                Else
                    'We are running on the USB dongles connected server and that settings file is copied to us
                    pRemoteHost = DEFAULT_DONGLE_HOST
                    pRemotePort = DEFAULT_DONGLE_HOST_PORT
                End If
            Else
                'Use the settings from the file.
                'Either we are someone else and we are not bridged - standard operation mode
                'Or we are not a Bridge Receiver but we are bridged - we received connection from bridge sender
                'Or we are Bridge Sender and we have already checked the host is a valid value
                pRemoteHost = sHost
                pRemotePort = iPort
            End If

        Catch ex As Exception
            ' Only the bridge-mode error is rethrown, matched by its exact message text. Any other
            ' read or parse failure yields the default endpoint.
            If ex.Message = "TELRATEC : Dongle Service Host cannot be 127.0.0.1 when running in bridge mode." Then
                Throw ex
            End If

            pRemoteHost = DEFAULT_DONGLE_HOST
            pRemotePort = DEFAULT_DONGLE_HOST_PORT
        End Try

    End Sub

    ''' <summary>
    ''' Starts an asynchronous connect and waits on its handle for up to timeoutMSec, returning the
    ''' connected client.
    ''' </summary>
    Private Class Socket_Timeout_Enabled
        ' Facilitates Connect with timeout

        Public Shared Function Connect _
            (ByVal remoteEndPoint As System.Net.IPEndPoint, _
             ByVal timeoutMSec As Integer) _
            As TcpClient

            Dim socket As New TcpClient
            Dim result As IAsyncResult = socket.BeginConnect _
                (remoteEndPoint.Address, remoteEndPoint.Port, Nothing, Nothing)
            ' WaitOne returning False means the wait expired. In that case, and when EndConnect
            ' fails, the socket is closed and a TimeoutException is thrown, so a refused
            ' connection is also reported as a timeout.
            If result.AsyncWaitHandle.WaitOne(timeoutMSec, False) Then
                Try
                    socket.EndConnect(result)
                    Return socket
                Catch t As Exception
                    socket.Close()
                    Throw (New TimeoutException("TELRATEC: 01.Connection timed out, probably unreachable or bad IP provided"))
                End Try
            Else
                socket.Close()
                Throw (New TimeoutException("TELRATEC: 02.Connection timed out, probably unreachable or bad IP provided"))
            End If
        End Function

    End Class

End Class
