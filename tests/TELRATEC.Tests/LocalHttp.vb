' Reserves a free loopback port by briefly binding a TcpListener to port 0, then registers that
' address as the HttpListener prefix. A background thread answers every request with the same
' content type and body. Dispose closes the listener, which makes the blocked GetContext throw;
' the empty Catch then ends the loop and the thread.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>Test helper: serves one body over HTTP on 127.0.0.1 (free port) for the URL loaders.</summary>
Public Class LocalHttp
    Implements IDisposable

    Private ReadOnly mListener As New HttpListener()
    Public ReadOnly Url As String

    Public Sub New(ByVal pContentType As String, ByVal pBody As Byte())
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Url = "http://127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port & "/"
        l.Stop()
        mListener.Prefixes.Add(Url)
        mListener.Start()
        Dim t As New Thread(Sub()
                                Try
                                    Do
                                        Dim c As HttpListenerContext = mListener.GetContext()
                                        c.Response.ContentType = pContentType
                                        c.Response.OutputStream.Write(pBody, 0, pBody.Length)
                                        c.Response.Close()
                                    Loop
                                Catch ex As Exception
                                End Try
                            End Sub)
        ' A background thread does not keep the test process alive if Dispose is never reached.
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mListener.Close()
    End Sub

End Class
