' Stand-in for the TELRATEC dongle licence server (the service TELRATECDongleClient connects to).
' It speaks the client's protocol but ALWAYS refuses: no dongle is attached here and it hands out no licence.
' Request: one write of Utilities.Encrypt_Global_Key(ASCII bytes of "instanceID~key").
' Refusal: the text "REFUSED - <reason>", encrypted with the global key and then with the per-call key,
' which is no licence object, so the client returns an invalid licence (904); a request that is
' not of that form is closed without a reply (the client reports 103).
Public Class DongleServer

    Public Const REFUSAL As String = "REFUSED - No licence dongle attached"

    Private mListener As TcpListener
    Private mThread As Thread

    Public Sub New(ByVal pPort As Integer)
        mListener = New TcpListener(IPAddress.Loopback, pPort)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(mListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        mListener.Start()
        mThread = New Thread(AddressOf Serve)
        mThread.IsBackground = True
        mThread.Start()
    End Sub

    Public Sub [Stop]()
        mListener.Stop()
    End Sub

    Private Sub Serve()
        Do
            Dim lClient As TcpClient
            Try
                lClient = mListener.AcceptTcpClient()
            Catch ex As Exception
                Exit Sub
            End Try
            Try
                Answer(lClient)
            Catch ex As Exception
                Console.WriteLine("DongleServer: " & ex.Message)
            Finally
                lClient.Close()
            End Try
        Loop
    End Sub

    Private Sub Answer(ByVal pClient As TcpClient)
        Dim ns As NetworkStream = pClient.GetStream()
        ns.ReadTimeout = 2000
        Dim lBuffer(16384) As Byte
        Dim n As Integer = 0
        Do
            n += ns.Read(lBuffer, n, lBuffer.Length - n)
        Loop While ns.DataAvailable AndAlso n < lBuffer.Length
        Dim lPlain As Byte() = TELRATEC.Utilities.Decrypt_Global_Key(lBuffer, n)
        If lPlain Is Nothing Then Exit Sub
        Dim lParts As String() = Encoding.Default.GetString(lPlain).Split("~"c)
        If lParts.Length <> 2 OrElse TELRATEC.Utilities.Decrypt_Global_Key(lParts(1)) = "" Then Exit Sub
        Console.WriteLine("DongleServer: refusing instance " & TELRATEC.Utilities.Decrypt_Global_Key(lParts(0)))
        Dim lText As Byte() = Encoding.UTF8.GetBytes(REFUSAL)
        Dim lGlobal As Byte() = TELRATEC.Utilities.Encrypt_Global_Key(lText, lText.Length)
        Dim lReply As Byte() = TELRATEC.Utilities.Encrypt(lGlobal, lGlobal.Length, lParts(1))
        ns.Write(lReply, 0, lReply.Length)
        ns.Flush()
    End Sub

End Class

Module Program

    ' Usage: DongleServer.exe [port]   (listens on 127.0.0.1; the port defaults to 19810)
    Sub Main(ByVal args As String())
        Dim lPort As Integer = 19810
        If args.Length > 0 Then lPort = CInt(args(0))
        Dim lServer As New DongleServer(lPort)
        lServer.Start()
        Console.WriteLine("DongleServer (always refuses) listening on 127.0.0.1:" & lServer.Port & "; Enter stops it.")
        If Console.ReadLine() Is Nothing Then Thread.Sleep(Timeout.Infinite) ' no console input: run until killed
        lServer.Stop()
    End Sub

End Module
