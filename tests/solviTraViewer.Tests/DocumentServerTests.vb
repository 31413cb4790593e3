' Drives the main form by reflection against a locally started document server. Each test writes a
' ticket file naming a registered document and resolves it to a download URL. The form then loads
' the decrypted PDF, and the test checks the markup on its pages or what the server received.
' xUnit builds one class instance per test, so each test gets its own server, temp folder and
' three-page document, and Dispose removes them. Draw_Marker calls the form's before-add and
' after-add handlers around the add, so the form treats the marker as the user's change.
Imports O2S.Components.PDFView4NET
Imports O2S.Components.PDFView4NET.Annotations
Imports O2S.Components.PDFView4NET.Graphics
Imports TELRATEC

''' <summary>
''' Opening a document from a ticket of the document server (its stand-in), drawing the server's
''' markup and posting changes back, through the main form's own methods in the order Shown runs them.
''' </summary>
Public Class DocumentServerTests
    Implements IDisposable

    ''' <summary>
    ''' The same user id, name and rights go into every ticket; the post test relies on the name
    ''' coming back as the author of the drawn marker.
    ''' </summary>
    Private Const USER_ID As Integer = 42
    Private Const USER_NAME As String = "Ali Veli"
    ''' <summary>
    ''' 31400 is the sum of bits 8, 32, 128, 512, 2048, 4096, 8192 and 16384, the bits
    ''' PrivilegesEnableTheirTools ties to tools, so these tickets enable all of them.
    ''' </summary>
    Private Const ALL_RIGHTS As Integer = 31400
    Private Const TITLE As String = "Quarterly report"

    Private ReadOnly mServer As New ViewerServer.DocumentServer(0)
    ''' <summary>
    ''' A new folder per test instance, so ticket files never collide between tests; Dispose deletes
    ''' it recursively.
    ''' </summary>
    Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "viewer-tests-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly mDocumentId As Integer

    Public Sub New()
        Directory.CreateDirectory(mFolder)
        ' The key given here must match the one the ticket carries; the wrong-key test replaces
        ' ticket field 2 to break that match.
        mDocumentId = mServer.RegisterDocument(ViewerServer.SamplePdf.Create(3), TITLE, "document-key-0123456789")
        mServer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mServer.Stop()
        Directory.Delete(mFolder, True)
    End Sub

    Private Function Write_Ticket(pFields As String()) As String
        Dim lPath As String = Path.Combine(mFolder, Guid.NewGuid.ToString("N") & ".envt")
        ViewerServer.DocumentServer.WriteTicketFile(lPath, pFields)
        Return lPath
    End Function

    ''' <summary>What Shown does with a ticket: read it, then download, decrypt and load the document.</summary>
    Private Shared Function Open(v As ViewerHarness, pTicket As String) As Boolean
        ' ViewerHarness.Call invokes with this very array, so ByRef results land back in it; the
        ' theory below reads slot 1 as the version-error flag.
        Dim lArgs As Object() = {pTicket, False, False, True}
        Dim lUrl As String = v.Call("Get_URL_to_Download_File", lArgs)
        ' An empty URL means the ticket was rejected, so failing here separates ticket errors from
        ' download or decryption errors reported by Get_File.
        Assert.NotEqual("", lUrl)
        Return v.Form.Get_File(lUrl)
    End Function

    Private Shared Function Annotations(v As ViewerHarness, pPage As Integer) As List(Of PDFAnnotation)
        Return CType(v.Get("pdfDocument"), PDFDocument).Pages(pPage).Annotations.Cast(Of PDFAnnotation).ToList
    End Function

    Private Shared Sub Assert_Rectangle(pExpected As Double(), pActual As PDFRectangle)
        ' xUnit's precision argument rounds both values to one decimal place before comparing.
        Assert.Equal(pExpected(0), pActual.LLX, 1)
        Assert.Equal(pExpected(1), pActual.LLY, 1)
        Assert.Equal(pExpected(2), pActual.Width, 1)
        Assert.Equal(pExpected(3), pActual.Height, 1)
    End Sub

    ''' <summary>Adds a marker as the page view does when the user draws one.</summary>
    Private Shared Sub Draw_Marker(v As ViewerHarness, pPage As Integer, pRectangle As PDFRectangle)
        Dim lMarker As New PDFRectangleAnnotation With {.PDFRectangle = pRectangle}
        Dim lView As Object = v.Get("readerPage")
        ' Same order as the page view: before-add handler, add to the page's collection, then the
        ' after-add handler that marks the change.
        v.Call("pageView_BeforeAnnotationAdd", lView, Event_Args(GetType(BeforeAnnotationAddEventArgs), lMarker))
        CType(v.Get("pdfDocument"), PDFDocument).Pages(pPage).Annotations.Add(lMarker)
        v.Call("readerPage_AfterAnnotationAdd", lView, Event_Args(GetType(AfterAnnotationAddEventArgs), lMarker))
    End Sub

    ' the page view makes its event arguments itself
    Private Shared Function Event_Args(pType As Type, pAnnotation As PDFAnnotation) As Object
        ' Instance, public and non-public flags let Activator reach a non-public constructor, with
        ' the annotation as its single argument.
        Return Activator.CreateInstance(pType, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic,
                                        Nothing, {pAnnotation}, Nothing)
    End Function

    ' page 1 and 3 are 595 x 842 points, page 2 is 842 x 595
    <Fact>
    Public Sub ServerMarkupIsDrawnOnItsPagesAtItsPlaces()
        mServer.AddAnnotations(mDocumentId, ViewerServer.Program.SAMPLE_ANNOTATIONS)
        Using v As New ViewerHarness
            Assert.True(Open(v, Write_Ticket(mServer.TicketFields(mDocumentId, USER_ID, USER_NAME, ALL_RIGHTS))))
            Assert.Empty(v.Messages)

            Dim lHighlight As PDFHighlightAnnotation = Annotations(v, 0).Single
            Assert.Equal("S1", lHighlight.Subject)
            ' Page 1 is 595 by 842, so 59.5 = 0.1 × 595, 357 = 0.6 × 595, 42.1 = 0.05 × 842 and
            ' 698.86 = 0.83 × 842; the other expectations are fractions of their page size in the
            ' same way.
            Assert_Rectangle({59.5, 698.86, 357, 42.1}, lHighlight.PDFRectangle)

            Dim lPage2 As List(Of PDFAnnotation) = Annotations(v, 1)
            Assert.Equal(2, lPage2.Count)
            Dim lMarker As PDFRectangleAnnotation = lPage2.OfType(Of PDFRectangleAnnotation).Single
            Assert.Equal("S2", lMarker.Subject)
            Assert_Rectangle({67.36, 404.6, 589.4, 47.6}, lMarker.PDFRectangle)
            Dim lNote As PDFStampAnnotation = lPage2.OfType(Of PDFStampAnnotation).Single
            Assert.Equal("note", lNote.IconName)
            Assert.Equal("A note from the server", lNote.Contents)
            ' The note has a 48 by 48 size; its corner lies at 673.6 = 0.8 × 842 across and 487.9
            ' = 0.82 × 595 up on the landscape page.
            Assert_Rectangle({673.6, 487.9, 48, 48}, lNote.PDFRectangle)

            Dim lRedaction As PDFRectangleAnnotation = Annotations(v, 2).Single
            ' A redaction is a rectangle annotation told apart by its __redaction__ contents, not
            ' by its type.
            Assert.Equal("__redaction__", lRedaction.Contents)
            Assert_Rectangle({59.5, 656.76, 297.5, 33.68}, lRedaction.PDFRectangle)
        End Using
    End Sub

    <Fact>
    Public Sub PostedChangesComeBackOnTheNextLoad()
        mServer.AddAnnotations(mDocumentId, ViewerServer.Program.SAMPLE_ANNOTATIONS)
        Using v As New ViewerHarness
            Assert.True(Open(v, Write_Ticket(mServer.TicketFields(mDocumentId, USER_ID, USER_NAME, ALL_RIGHTS))))
            Draw_Marker(v, 1, New PDFRectangle(100, 200, 300, 50))
            ' Slot 0 receives the ByRef message; an empty string with a True result means the post
            ' went through silently.
            Dim lArgs As Object() = {Nothing}
            Assert.True(v.Call("Post_Changes_to_Server_Flash", lArgs))
            Assert.Equal("", lArgs(0))
            ' every page holding markup goes in its own post
            Assert.Equal({0, 1, 2}, mServer.Posts.Select(Function(p) p.PageNumber))
        End Using

        ' A second harness opens a new ticket, so what it shows came back from the server, not
        ' from the first form.
        Using v As New ViewerHarness
            Assert.True(Open(v, Write_Ticket(mServer.TicketFields(mDocumentId, USER_ID, USER_NAME, ALL_RIGHTS))))
            Assert.Empty(v.Messages)
            Dim lPage2 As List(Of PDFAnnotation) = Annotations(v, 1)
            Assert.Equal("A note from the server", lPage2.OfType(Of PDFStampAnnotation).Single.Contents)
            Dim lMarkers As List(Of PDFRectangleAnnotation) = lPage2.OfType(Of PDFRectangleAnnotation).ToList
            Assert.Equal(2, lMarkers.Count)
            Dim lNew As PDFRectangleAnnotation = lMarkers.Single(Function(m) m.Subject <> "S2")
            Assert.StartsWith("S", lNew.Subject)
            Assert.Equal(USER_NAME, lNew.Author)
            Assert_Rectangle({100, 200, 300, 50}, lNew.PDFRectangle)
            Assert.Equal("S4", CType(Annotations(v, 2).Single, PDFRectangleAnnotation).Subject)
        End Using
    End Sub

    <Fact>
    Public Sub WrongDocumentKeyEndsInTheDecryptionMessage()
        Dim lFields As String() = mServer.TicketFields(mDocumentId, USER_ID, USER_NAME, ALL_RIGHTS)
        ' Only the key field changes, encrypted as the ticket expects, so the download succeeds
        ' but decryption fails.
        lFields(2) = Utilities.Encrypt_Global_Key("another-key-0123456789")
        Using v As New ViewerHarness
            Assert.False(Open(v, Write_Ticket(lFields)))
            Assert.Equal(0, CType(v.Get("pdfDocument"), PDFDocument).PageCount)
            ' EndsWith, because the harness records the caption and a line break before the text.
            Assert.EndsWith(ViewerHarness.Resource("Doküman_şifresi_çözülemedi"), v.Messages.Single)
        End Using
    End Sub

    <Theory>
    <InlineData(1, False)>
    <InlineData(2, False)>
    <InlineData(11, True)>
    <InlineData(12, False)>
    Public Sub TicketWithoutARequiredFieldGivesNoDocument(pField As Integer, pVersionError As Boolean)
        Dim lFields As String() = mServer.TicketFields(mDocumentId, USER_ID, USER_NAME, ALL_RIGHTS)
        ' Only a blank field 11 raises the version-error flag in slot 1; blank fields 1, 2 and 12
        ' just give no URL.
        lFields(pField) = ""
        Dim lTicket As String = Write_Ticket(lFields)
        Using v As New ViewerHarness
            Dim lArgs As Object() = {lTicket, False, False, True}
            Assert.Equal("", v.Call("Get_URL_to_Download_File", lArgs))
            Assert.Equal(pVersionError, CBool(lArgs(1)))
            Assert.True(File.Exists(lTicket))
        End Using
    End Sub

    <Fact>
    Public Sub ServerReplyOtherThanOkIsShownAndChangesStayUnsent()
        Dim lTicket As String = Path.Combine(mFolder, "t.envt")
        ' WriteTicket returns the session id so the test can end the session between drawing and
        ' posting.
        Dim lSession As String = mServer.WriteTicket(lTicket, mDocumentId, USER_ID, USER_NAME, ALL_RIGHTS)
        Using v As New ViewerHarness
            Assert.True(Open(v, lTicket))
            Draw_Marker(v, 0, New PDFRectangle(100, 200, 300, 50))
            mServer.EndSession(lSession)
            v.Call("itemPostChanges_Click", Nothing, EventArgs.Empty)
            Assert.Contains("Session not found", v.Messages.Single)
            ' The modified flag stays set so the change can be posted later, and the server
            ' recorded no post.
            Assert.True(v.Get("gAnnotations_Modified"))
            Assert.Empty(mServer.Posts)
        End Using
    End Sub

End Class
