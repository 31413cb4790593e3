' Starts a Python aiosmtpd server on a free loopback port, with its Mailbox handler writing a
' maildir. Sends one HTML message with an attachment to two recipients and a copy address, then
' reads the stored message back. Failing calls follow, and the single stored file shows that none
' of them sent anything. The Finally kills the server and removes the maildir.
Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets

Public Class MailTests

    ''' <summary>SendMail delivers to a real SMTP server (Debian's aiosmtpd, writing a maildir) on 127.0.0.1.</summary>
    <Fact>
    Public Sub SendMailDeliversMessageToSmtpServer()
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim lPort As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim lDir As String = Path.Combine(Path.GetTempPath(), "telratec-mail-" & Guid.NewGuid().ToString("N"))
        Dim lSmtp As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3",
            "-m aiosmtpd -n -l 127.0.0.1:" & lPort & " -c aiosmtpd.handlers.Mailbox " & lDir) With {.UseShellExecute = False})
        Try
            Dim lReady As Boolean = False
            ' Polls up to 300 times at 100 ms, about 30 seconds, until a TCP connection succeeds,
            ' because the process needs time before it listens.
            For i As Integer = 1 To 300
                Try
                    Using c As New TcpClient("127.0.0.1", lPort)
                    End Using
                    lReady = True
                    Exit For
                Catch ex As SocketException
                    Threading.Thread.Sleep(100)
                End Try
            Next
            Assert.True(lReady, "SMTP server did not start")

            Dim lErr As String = Nothing
            Dim lAttachment As String = Path.GetTempFileName()
            File.WriteAllText(lAttachment, "ek dosya")
            Assert.True(Utilities.SendMail("sender@example.com", "a@example.com;b@example.com", "c@example.com", "Belge hazır",
                "<p>Merhaba</p>", "127.0.0.1", lPort, "", "", "0", False, pAttachment_Path:=lAttachment, prefErrorMessage:=lErr), lErr)
            ' Only the attachment's file name is checked in the message, so the file can be
            ' deleted once SendMail has returned.
            File.Delete(lAttachment)

            ' Single holds because both To addresses and the copy address went out in one message,
            ' which the maildir stores as one file under new.
            Dim lMessage As String = File.ReadAllText(Directory.GetFiles(Path.Combine(lDir, "new")).Single())
            Assert.Contains("b@example.com", lMessage)
            Assert.Contains("c@example.com", lMessage)
            Assert.Contains("text/html", lMessage)
            Assert.Contains(Path.GetFileName(lAttachment), lMessage)

            ' no recipient or no sender: nothing is sent; a bad address reports its error
            Assert.False(Utilities.SendMail("sender@example.com", "", "", "s", "b", "127.0.0.1", lPort, "", "", "0", False))
            Assert.False(Utilities.SendMail("", "a@example.com", "", "s", "b", "127.0.0.1", lPort, "", "", "0", False))
            Assert.False(Utilities.SendMail("sender@example.com", "not an address", "", "s", "b", "127.0.0.1", lPort, "", "", "0", False, prefErrorMessage:=lErr))
            Assert.NotEqual("", lErr)
            Assert.Single(Directory.GetFiles(Path.Combine(lDir, "new")))
        Finally
            lSmtp.Kill()
            lSmtp.WaitForExit()
            If Directory.Exists(lDir) Then Directory.Delete(lDir, True)
        End Try
    End Sub

End Class
