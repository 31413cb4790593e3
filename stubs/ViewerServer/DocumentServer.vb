' Stands in for the solviTra document server that the viewer (001) opens its tickets against.
' It listens on 127.0.0.1 only, serves each registered PDF encrypted with TELRATEC's own functions,
' serves and stores the annotation XML page by page, takes the log posts, and writes the tickets
' (.envt) that the viewer reads.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Web
Imports System.Xml
Imports TELRATEC

Public Class DocumentServer
    Implements IDisposable

    ''' <summary>One AnnotationXML post as it came in, with the page it replaced.</summary>
    Public Class ReceivedPost
        Public DocumentId As Integer
        Public UserId As Integer
        Public PageNumber As Integer
        Public Xml As String
    End Class

    ''' <summary>One log post, decoded: LogType is PR for a print, EX for a saved copy.</summary>
    Public Class ReceivedLog
        Public DocumentId As Integer
        Public UserId As Integer
        Public LogType As String
        Public Message As String
    End Class

    Private Class Document
        Public Title As String
        Public Key As String
        Public Encrypted As Byte()
        ' page number → the annotation elements of that page, as XML text
        Public Pages As New SortedDictionary(Of Integer, List(Of String))
    End Class

    Private Class Session
        Public DocumentId As Integer
        Public UserId As Integer
    End Class

    ' the viewer's ticket delimiter length (VIEWER_DELIMITER_LENGTH) and the fields it reads
    Private Const PREFIX_LENGTH As Integer = 30
    Public Const TICKET_FIELD_COUNT As Integer = 13
    ' version info that Validate_Version accepts for any viewer version: no newer version named
    Private Const VERSION_INFO As String = "|||^|||"

    Private ReadOnly mLock As New Object
    Private ReadOnly mDocuments As New Dictionary(Of Integer, Document)
    Private ReadOnly mSessions As New Dictionary(Of String, Session)
    Private ReadOnly mUserNames As New Dictionary(Of Integer, String)
    Private ReadOnly mPosts As New List(Of ReceivedPost)
    Private ReadOnly mLogs As New List(Of ReceivedLog)
    Private ReadOnly mRandom As New Random
    Private mNextDocumentId As Integer = 1
    Private mNextTicketId As Integer = 1
    Private mNextAnnotationId As Integer = 1
    Private mListener As HttpListener
    Private mThread As Thread

    ''' <summary>Port on 127.0.0.1; 0 takes a free one.</summary>
    Public ReadOnly Property Port As Integer
    ''' <summary>File the log posts are appended to; Nothing keeps them in memory only.</summary>
    Public Property LogFile As String
    ''' <summary>Prints each request and each log post on the console.</summary>
    Public Property Verbose As Boolean

    Public Sub New(pPort As Integer)
        If pPort = 0 Then
            Dim lProbe As New TcpListener(IPAddress.Loopback, 0)
            lProbe.Start()
            pPort = CType(lProbe.LocalEndpoint, IPEndPoint).Port
            lProbe.Stop()
        End If
        Port = pPort
    End Sub

    Public ReadOnly Property BaseUrl As String
        Get
            Return "http://127.0.0.1:" & Port & "/"
        End Get
    End Property

    Public Sub Start()
        mListener = New HttpListener
        mListener.Prefixes.Add(BaseUrl)
        mListener.Start()
        mThread = New Thread(AddressOf Listen) With {.IsBackground = True, .Name = "ViewerServer"}
        mThread.Start()
    End Sub

    Public Sub [Stop]()
        If mListener Is Nothing Then Return
        mListener.Close()
        mListener = Nothing
        mThread.Join(2000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

#Region "Documents, tickets, sessions"

    ''' <summary>
    ''' Keeps the PDF encrypted under its document key, as DecryptFile_InMemory reads it with the
    ''' ticket's key. Without a key a random one is made (24 characters: the key length used).
    ''' </summary>
    Public Function RegisterDocument(pPdf As Byte(), pTitle As String, Optional pKey As String = Nothing) As Integer
        If String.IsNullOrEmpty(pKey) Then pKey = Random_Text(24)
        Dim lDoc As New Document With {.Title = pTitle, .Key = pKey,
            .Encrypted = Utilities.Encrypt(pPdf, pPdf.Length, Utilities.Encrypt_Global_Key(pKey))}
        SyncLock mLock
            Dim lId As Integer = mNextDocumentId
            mNextDocumentId += 1
            mDocuments(lId) = lDoc
            Return lId
        End SyncLock
    End Function

    ''' <summary>
    ''' Opens a session for the user on the document and returns the thirteen ticket fields, plain
    ''' (field 0 without the prefix that WriteTicketFile puts before it).
    ''' </summary>
    Public Function TicketFields(pDocumentId As Integer, pUserId As Integer, pUserName As String, pPrivileges As Integer,
                                 Optional pSearchText As String = "") As String()
        Dim lDoc As Document
        Dim lSessionId As String = Guid.NewGuid().ToString("N")
        Dim lTicketId As Integer
        SyncLock mLock
            lDoc = mDocuments(pDocumentId)
            lTicketId = mNextTicketId
            mNextTicketId += 1
            mSessions(lSessionId) = New Session With {.DocumentId = pDocumentId, .UserId = pUserId}
            mUserNames(pUserId) = pUserName
        End SyncLock

        ' The viewer reads the user from the "value" query parameter (Get_Parameters): a query
        ' string in TELRATEC's Base64 encoding, scrambled as it reads it after Set_Encoding_Params.
        Dim lQuery As String = "SessionID=" & lSessionId & "&UserID=" & pUserId & "&DocID=" & pDocumentId &
            "&DocTrID=" & lTicketId & "&PN=0"
        Utilities.Set_Encoding_Params(1, 1)
        Dim lValue As String = "?value=" & Uri.EscapeDataString(Utilities.EncodeQueryString(lQuery, False))
        Dim lAnnotationsUrl As String = BaseUrl & "annotations" & lValue

        Dim lFields(TICKET_FIELD_COUNT - 1) As String
        lFields(0) = lTicketId.ToString
        lFields(1) = Utilities.Encrypt_Global_Key(pPrivileges & "#" & BaseUrl & "document" & lValue)
        lFields(2) = Utilities.Encrypt_Global_Key(lDoc.Key)
        lFields(3) = Utilities.Encrypt_Global_Key(lDoc.Title)
        lFields(4) = Utilities.Encrypt_Global_Key(pUserName)
        lFields(5) = lAnnotationsUrl
        lFields(6) = lAnnotationsUrl
        ' redactions travel in the annotation XML on this server
        lFields(7) = lAnnotationsUrl
        lFields(8) = lAnnotationsUrl
        lFields(9) = Utilities.Encrypt_Global_Key(pSearchText)
        lFields(10) = BaseUrl & "log" & lValue
        lFields(11) = Utilities.Encrypt_Global_Key(VERSION_INFO)
        lFields(12) = lTicketId.ToString
        Return lFields
    End Function

    ''' <summary>
    ''' Writes a ticket for the user on the document (see TicketFields) and returns the session id.
    ''' </summary>
    Public Function WriteTicket(pPath As String, pDocumentId As Integer, pUserId As Integer, pUserName As String,
                                pPrivileges As Integer, Optional pSearchText As String = "") As String
        Dim lFields As String() = TicketFields(pDocumentId, pUserId, pUserName, pPrivileges, pSearchText)
        WriteTicketFile(pPath, lFields)
        Return Session_Of(lFields(5))
    End Function

    ''' <summary>
    ''' Writes the fields as the viewer's Get_URL_to_Download_File reads them: a 30-character prefix,
    ''' the fields joined by the prefix encrypted with the global key, and every "=" written as the
    ''' reversed prefix.
    ''' </summary>
    Public Shared Sub WriteTicketFile(pPath As String, pFields As String())
        Dim lRandom As New Random
        Do
            Dim lPrefix As String = Random_Text(PREFIX_LENGTH, lRandom)
            Dim lDelimiter As String = Utilities.Encrypt_Global_Key(lPrefix)
            Dim lContent As String = lPrefix & String.Join(lDelimiter, pFields)
            Dim lText As String = lContent.Replace("=", StrReverse(lPrefix))
            ' a prefix whose reverse could be read elsewhere in the text is drawn again
            If lText.Replace(StrReverse(lPrefix), "=") = lContent AndAlso
                Split(lContent, lDelimiter).Length = pFields.Length Then
                File.WriteAllText(pPath, lText, Encoding.ASCII)
                Return
            End If
        Loop
    End Sub

    ''' <summary>Ends a session: its ticket's URLs are answered no more.</summary>
    Public Sub EndSession(pSessionId As String)
        SyncLock mLock
            mSessions.Remove(pSessionId)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Adds annotation elements (the XML the viewer reads) to the document's pages, giving ids to
    ''' those without one.
    ''' </summary>
    Public Sub AddAnnotations(pDocumentId As Integer, pXml As String)
        SyncLock mLock
            Dim lDoc As Document = mDocuments(pDocumentId)
            For Each lElement As XmlElement In Parse_Annotations(pXml)
                Dim lPage As Integer = CInt(lElement.GetAttribute("pagenumber"))
                If Not lDoc.Pages.ContainsKey(lPage) Then lDoc.Pages(lPage) = New List(Of String)
                lDoc.Pages(lPage).Add(Complete_Annotation(lElement))
            Next
        End SyncLock
    End Sub

    ''' <summary>The AnnotationXML posts received so far, oldest first.</summary>
    Public Function Posts() As ReceivedPost()
        SyncLock mLock
            Return mPosts.ToArray
        End SyncLock
    End Function

    ''' <summary>The log posts received so far, oldest first.</summary>
    Public Function Logs() As ReceivedLog()
        SyncLock mLock
            Return mLogs.ToArray
        End SyncLock
    End Function

#End Region

#Region "HTTP"

    Private Sub Listen()
        Dim lListener As HttpListener = mListener
        Do
            Dim lContext As HttpListenerContext
            Try
                lContext = lListener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Try
                Handle_Request(lContext)
            Catch ex As Exception
                Say("error: " & ex.Message)
                Try
                    Reply(lContext, 500, ex.Message)
                Catch
                End Try
            End Try
        Loop
    End Sub

    Private Sub Handle_Request(pContext As HttpListenerContext)
        Dim lRequest As HttpListenerRequest = pContext.Request
        Dim lPath As String = lRequest.Url.AbsolutePath.Trim("/"c).ToLowerInvariant
        Dim lPost As Boolean = lRequest.HttpMethod = "POST"
        Dim lBody As String = ""
        If lPost Then
            Using lReader As New StreamReader(lRequest.InputStream, Encoding.UTF8)
                lBody = lReader.ReadToEnd
            End Using
        End If
        Say(lRequest.HttpMethod & " " & lRequest.Url.AbsolutePath & If(lPost, " (" & lBody.Length & " characters)", ""))

        Dim lSession As Session = Nothing
        Dim lDoc As Document = Nothing
        SyncLock mLock
            mSessions.TryGetValue(Session_Of(lRequest.Url.AbsoluteUri), lSession)
            If lSession IsNot Nothing Then mDocuments.TryGetValue(lSession.DocumentId, lDoc)
        End SyncLock
        If lDoc Is Nothing Then
            ' the viewer shows a post's reply to the user; a GET it cannot use gets no body
            If lPost Then Reply(pContext, 200, "Session not found") Else Reply(pContext, 404, "")
            Return
        End If

        Select Case lPath & If(lPost, ":POST", ":GET")
            Case "document:GET"
                Reply(pContext, 200, lDoc.Encrypted)
            Case "annotations:GET"
                Reply(pContext, 200, Annotations_Xml(lDoc))
            Case "annotations:POST"
                Reply(pContext, 200, Replace_Page(lDoc, lSession, HttpUtility.ParseQueryString(lBody).Get("AnnotationXML")))
            Case "log:POST"
                Reply(pContext, 200, Take_Log(lSession, lRequest.QueryString.Get("LT"), lBody))
            Case Else
                Reply(pContext, 404, "")
        End Select
    End Sub

    Private Shared Sub Reply(pContext As HttpListenerContext, pStatus As Integer, pText As String)
        Reply(pContext, pStatus, Encoding.UTF8.GetBytes(pText))
    End Sub

    Private Shared Sub Reply(pContext As HttpListenerContext, pStatus As Integer, pBytes As Byte())
        pContext.Response.StatusCode = pStatus
        pContext.Response.ContentLength64 = pBytes.Length
        pContext.Response.OutputStream.Write(pBytes, 0, pBytes.Length)
        pContext.Response.Close()
    End Sub

    ''' <summary>The session id inside a ticket URL's "value" query parameter ("" if none).</summary>
    Private Shared Function Session_Of(pUrl As String) As String
        Dim lValue As String = HttpUtility.ParseQueryString(New Uri(pUrl).Query).Get("value")
        If String.IsNullOrEmpty(lValue) Then Return ""
        Utilities.Set_Encoding_Params(1, 1)
        Return If(HttpUtility.ParseQueryString(Utilities.Decode(lValue)).Get("SessionID"), "")
    End Function

#End Region

#Region "Annotations and logs"

    ''' <summary>All pages' elements in one annotations element, or NONE when there are none.</summary>
    Private Function Annotations_Xml(pDoc As Document) As String
        SyncLock mLock
            If pDoc.Pages.Count = 0 Then Return "NONE"
            Return "<annotations>" & String.Concat(pDoc.Pages.Values.SelectMany(Function(p) p)) & "</annotations>"
        End SyncLock
    End Function

    ''' <summary>
    ''' One post holds one page's markup and replaces what that page had; a lone element with only
    ''' the page number empties the page.
    ''' </summary>
    Private Function Replace_Page(pDoc As Document, pSession As Session, pXml As String) As String
        Dim lElements As List(Of XmlElement)
        Try
            lElements = Parse_Annotations(pXml)
        Catch ex As Exception
            Return "Unreadable annotation data: " & ex.Message
        End Try
        If lElements.Count = 0 Then Return "No annotation in the post"
        Dim lPage As Integer
        If Not Integer.TryParse(lElements(0).GetAttribute("pagenumber"), lPage) Then Return "No page number"
        SyncLock mLock
            Dim lMarkup As New List(Of String)
            For Each lElement As XmlElement In lElements
                If lElement.GetAttribute("pagenumber") <> lPage.ToString Then Return "Annotations of more than one page in one post"
                If lElement.HasChildNodes Then lMarkup.Add(Complete_Annotation(lElement))
            Next
            If lMarkup.Count = 0 Then pDoc.Pages.Remove(lPage) Else pDoc.Pages(lPage) = lMarkup
            mPosts.Add(New ReceivedPost With {.DocumentId = pSession.DocumentId, .UserId = pSession.UserId,
                                              .PageNumber = lPage, .Xml = pXml})
        End SyncLock
        Say("page " & lPage & " of document " & pSession.DocumentId & " now holds " &
            If(pDoc.Pages.ContainsKey(lPage), pDoc.Pages(lPage).Count, 0) & " annotation(s): " & pXml)
        Return "OK"
    End Function

    Private Shared Function Parse_Annotations(pXml As String) As List(Of XmlElement)
        Dim lXml As New XmlDocument With {.XmlResolver = Nothing}
        lXml.LoadXml(pXml)
        Return lXml.GetElementsByTagName("annotation").Cast(Of XmlElement).ToList
    End Function

    ''' <summary>Gives a new element its id and names its author, as the viewer reads them back.</summary>
    Private Function Complete_Annotation(pElement As XmlElement) As String
        Dim lId As String = pElement.GetAttribute("id")
        If lId = "" OrElse lId = "[@ANNOTID]" Then
            pElement.SetAttribute("id", "S" & mNextAnnotationId)
            mNextAnnotationId += 1
        End If
        Dim lUserId As Integer
        Dim lName As String = Nothing
        If Integer.TryParse(pElement.GetAttribute("created_by_id"), lUserId) AndAlso mUserNames.TryGetValue(lUserId, lName) Then
            pElement.SetAttribute("created_by_username", lName)
        End If
        Return pElement.OuterXml
    End Function

    ''' <summary>
    ''' The body is LOGDATA= and the message encrypted with the global key, in TELRATEC's Base64
    ''' encoding; it is printed, saved and kept.
    ''' </summary>
    Private Function Take_Log(pSession As Session, pLogType As String, pBody As String) As String
        Dim lPayload As String = pBody
        If lPayload.StartsWith("LOGDATA=") Then lPayload = lPayload.Substring("LOGDATA=".Length)
        Utilities.Set_Encoding_Params(1, 1)
        Dim lMessage As String = Utilities.Decrypt_Global_Key(Utilities.Decode(lPayload))
        If lMessage = "" Then Return "Unreadable log data"
        Dim lLog As New ReceivedLog With {.DocumentId = pSession.DocumentId, .UserId = pSession.UserId,
                                          .LogType = pLogType, .Message = lMessage}
        Dim lLine As String = DateTime.Now.ToString("s") & vbTab & "document " & lLog.DocumentId & vbTab & "user " &
            lLog.UserId & vbTab & lLog.LogType & vbTab & lLog.Message
        SyncLock mLock
            mLogs.Add(lLog)
            If Not String.IsNullOrEmpty(LogFile) Then File.AppendAllText(LogFile, lLine & Environment.NewLine, Encoding.UTF8)
        End SyncLock
        Console.WriteLine("LOG " & lLine)
        Return "OK"
    End Function

#End Region

    Private Sub Say(pText As String)
        If Verbose Then Console.WriteLine(pText)
    End Sub

    Private Function Random_Text(pLength As Integer) As String
        SyncLock mLock
            Return Random_Text(pLength, mRandom)
        End SyncLock
    End Function

    Private Shared Function Random_Text(pLength As Integer, pRandom As Random) As String
        Const CHARS As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
        Dim lText As New StringBuilder
        For i As Integer = 1 To pLength
            lText.Append(CHARS(pRandom.Next(CHARS.Length)))
        Next
        Return lText.ToString
    End Function

End Class
