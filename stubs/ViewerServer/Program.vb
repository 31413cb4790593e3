' Console start of the stand-in for the solviTra document server: registers a PDF (the sample one
' if none is given), writes a ticket for it and serves the viewer on 127.0.0.1 until stopped.
'   ViewerServer.exe [--port N] [--pdf FILE] [--title TEXT] [--ticket FILE.envt] [--user-id N]
'                    [--user NAME] [--privileges MASK] [--search TEXT]
' A line "ticket FILE.envt" on the standard input writes one more ticket (one is used per viewer run).
Imports System.Configuration
Imports System.Threading

Public Module Program

    ' the sample document's markup, in the XML the viewer reads (positions in percent of the page)
    Public Const SAMPLE_ANNOTATIONS As String =
        "<annotations>" &
        "<annotation id="""" type=""highlight"" created_by_id=""7"" created_by_username=""Server"" pagenumber=""0"" isredaction=""False"">" &
        "<position rel_pos_x=""10"" rel_pos_y=""12"" rel_width=""60"" rel_height=""5""/>" &
        "<visuality color=""#e4ff00"" border_color=""#333333"" text_color="""" transparency_percent=""50""/></annotation>" &
        "<annotation id="""" type=""marker"" created_by_id=""7"" created_by_username=""Server"" pagenumber=""1"" isredaction=""False"">" &
        "<position rel_pos_x=""8"" rel_pos_y=""24"" rel_width=""70"" rel_height=""8""/>" &
        "<visuality color=""#FFFFFF"" border_color=""#FF0000"" text_color="""" transparency_percent=""50""/></annotation>" &
        "<annotation id="""" type=""note"" created_by_id=""7"" created_by_username=""Server"" pagenumber=""1"" isredaction=""False"">" &
        "<position rel_pos_x=""80"" rel_pos_y=""10"" rel_width=""6"" rel_height=""8""/>" &
        "<visuality color=""#FFFFFF"" border_color=""#FF0000"" text_color="""" transparency_percent=""50""/>" &
        "<content><![CDATA[A note from the server]]></content></annotation>" &
        "<annotation id="""" type=""redaction"" created_by_id=""7"" created_by_username=""Server"" pagenumber=""2"" isredaction=""True"">" &
        "<position rel_pos_x=""10"" rel_pos_y=""18"" rel_width=""50"" rel_height=""4""/>" &
        "<visuality color=""#404040"" border_color=""#404040"" text_color="""" transparency_percent=""100""/></annotation>" &
        "</annotations>"

    Sub Main(pArgs As String())
        Dim lOptions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To pArgs.Length - 2 Step 2
            lOptions(pArgs(i).TrimStart("-"c)) = pArgs(i + 1)
        Next
        Dim lPort As Integer = CInt(Option_Or(lOptions, "port", ConfigurationManager.AppSettings("Port")))
        Dim lUserId As Integer = CInt(Option_Or(lOptions, "user-id", "42"))
        Dim lUserName As String = Option_Or(lOptions, "user", "Demo User")
        Dim lPrivileges As Integer = CInt(Option_Or(lOptions, "privileges", "31400"))
        Dim lTicket As String = Path.GetFullPath(Option_Or(lOptions, "ticket", "sample.envt"))
        Dim lSearch As String = Option_Or(lOptions, "search", "")

        ' a relative log file lies beside the program
        Dim lLogFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("LogFile"))
        Dim lServer As New DocumentServer(lPort) With {.Verbose = True, .LogFile = lLogFile}
        Dim lDocumentId As Integer
        If lOptions.ContainsKey("pdf") Then
            lDocumentId = lServer.RegisterDocument(File.ReadAllBytes(lOptions("pdf")),
                                                   Option_Or(lOptions, "title", Path.GetFileNameWithoutExtension(lOptions("pdf"))))
        Else
            lDocumentId = lServer.RegisterDocument(SamplePdf.Create(3), Option_Or(lOptions, "title", "Sample document"))
            lServer.AddAnnotations(lDocumentId, SAMPLE_ANNOTATIONS)
        End If
        lServer.Start()
        Console.WriteLine("solviTra document server stand-in on " & lServer.BaseUrl)
        lServer.WriteTicket(lTicket, lDocumentId, lUserId, lUserName, lPrivileges, lSearch)
        Console.WriteLine("ticket written: " & lTicket)

        Dim lStop As New ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(s, e)
                                               e.Cancel = True
                                               lStop.Set()
                                           End Sub
        Do
            Dim lLine As String = Console.In.ReadLine()
            If lLine Is Nothing Then Exit Do
            If lLine.StartsWith("ticket ") Then
                lTicket = Path.GetFullPath(lLine.Substring(7).Trim)
                lServer.WriteTicket(lTicket, lDocumentId, lUserId, lUserName, lPrivileges, lSearch)
                Console.WriteLine("ticket written: " & lTicket)
            End If
        Loop
        lStop.WaitOne()
        lServer.Stop()
    End Sub

    Private Function Option_Or(pOptions As Dictionary(Of String, String), pName As String, pDefault As String) As String
        Dim lValue As String = Nothing
        Return If(pOptions.TryGetValue(pName, lValue), lValue, pDefault)
    End Function

End Module
