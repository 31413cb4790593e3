' Runs the main form much as the program starts it: a ticket on the command line, the harness's
' Load call, then Show, with Pump waiting for the document and the security timer. Tests then
' press buttons and toggles, send protected mouse and key events to the page view or form, and
' check the page view, the PDF document, the form's fields and what the server received. Each test
' gets a new class instance with its own server, temp folder and annotated three-page document.
' The harness field v is filled by Open or by the test, and Dispose releases it and clears the
' command line.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports O2S.Components.PDFView4NET
Imports O2S.Components.PDFView4NET.Annotations
Imports Telerik.WinControls.Enumerations
Imports Telerik.WinControls.UI

''' <summary>
''' The main window's jobs as a user does them: the program's own form opened on a ticket of the
''' document server stand-in (command line, Load, Shown), then its buttons clicked, its toggles
''' pressed and the mouse used on the page view.
''' </summary>
Public Class ViewerJobsTests
    Implements IDisposable

    ''' <summary>
    ''' Sum of the bits checked one by one in PrivilegesEnableTheirTools (8 + 32 + 128 + 512 + 2048
    ''' + 4096 + 8192 + 16384).
    ''' </summary>
    Private Const ALL_RIGHTS As Integer = 31400

    Private ReadOnly mServer As New ViewerServer.DocumentServer(0)
    Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "viewer-jobs-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly mDocumentId As Integer
    ''' <summary>
    ''' Created per test by Open or directly; Dispose releases it only if a test made one.
    ''' </summary>
    Private v As ViewerHarness

    Public Sub New()
        Directory.CreateDirectory(mFolder)
        mDocumentId = mServer.RegisterDocument(ViewerServer.SamplePdf.Create(3), "Jobs", "document-key-0123456789")
        ' The sample markup is on the server before any ticket is read, so every Open loads it.
        mServer.AddAnnotations(mDocumentId, ViewerServer.Program.SAMPLE_ANNOTATIONS)
        mServer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If v IsNot Nothing Then v.Dispose()
        ' With no arguments the command line is reset to Nothing, so no ticket or REGISTER flag
        ' outlives the test.
        Set_Command_Line()
        mServer.Stop()
        Directory.Delete(mFolder, True)
    End Sub

    ''' <summary>Starts the form as MyApplication does, with a fresh ticket on its command line.</summary>
    Private Sub Open(Optional pPrivileges As Integer = ALL_RIGHTS, Optional pDocumentId As Integer = 0)
        Dim lTicket As String = Path.Combine(mFolder, Guid.NewGuid.ToString("N") & ".envt")
        ' A document id of 0 selects the document registered in the constructor.
        mServer.WriteTicket(lTicket, If(pDocumentId = 0, mDocumentId, pDocumentId), 42, "Ali Veli", pPrivileges)
        Set_Command_Line(lTicket, "Lang=tr")
        v = New ViewerHarness
        v.Form.Show()
        ' Waits for all three pages and the running security timer, the sign that Shown finished;
        ' Pump itself never fails, so the next assertion catches a timeout.
        Pump(Function() Document.PageCount = 3 AndAlso CBool(v.Get("tmrSecurity").Enabled))
        Assert.Equal(3, Document.PageCount)
    End Sub

    Private Shared Sub Set_Command_Line(ParamArray pArgs As String())
        Dim lMyProject As Type = GetType(frmSafeVision2).Assembly.GetType("solviTra.Viewer.My.MyProject")
        Dim lApplication As Object = lMyProject.GetProperty("Application", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        ' Writes the framework's non-public command-line property of the My application object,
        ' which the form reads as its arguments.
        GetType(ApplicationServices.ConsoleApplicationBase).GetProperty("InternalCommandLine", BindingFlags.Instance Or BindingFlags.NonPublic).
            SetValue(lApplication, If(pArgs.Length = 0, Nothing, New ReadOnlyCollection(Of String)(pArgs)))
    End Sub

    Private Shared Sub Pump(pDone As Func(Of Boolean))
        Dim lEnd As Date = Now.AddSeconds(20)
        ' Pumps window messages every 10 ms until the condition holds or 20 seconds pass.
        Do Until pDone() OrElse Now > lEnd
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Private ReadOnly Property Document As PDFDocument
        Get
            Return v.Get("pdfDocument")
        End Get
    End Property

    Private ReadOnly Property View As PDFPageView
        Get
            Return v.Get("readerPage")
        End Get
    End Property

    Private Function Annotations(pPage As Integer) As List(Of PDFAnnotation)
        Return Document.Pages(pPage).Annotations.Cast(Of PDFAnnotation).ToList
    End Function

    Private Sub Click(pName As String)
        ' Late-bound PerformClick runs the button's handler; DoEvents then lets queued work such
        ' as repaints finish.
        v.Get(pName).PerformClick()
        Application.DoEvents()
    End Sub

    Private Sub Press(pName As String)
        ' Sets the state directly; the form's toggle handlers still react, as the drawing test
        ' shows when one tool turns another off.
        CType(v.Get(pName), RadToggleButtonElement).ToggleState = ToggleState.On
    End Sub

    ''' <summary>Where a point given in fractions of a page lies in the page view.</summary>
    Private Function At(pPage As Integer, pX As Double, pY As Double) As Point
        View.PageNumber = pPage
        Application.DoEvents()
        ' For a page 600 pixels wide at X = 20, pX = 0.5 gives 20 + 300, then the scroll position
        ' (negative once scrolled) and the view's center offset are added; only X gets the center
        ' offset.
        Dim lPage As Rectangle = CType(GetType(PDFPageView).GetField("_pageRects", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(View), List(Of Rectangle))(pPage)
        Dim lCenter As Integer = GetType(PDFPageView).GetProperty("CenterOffset", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(View)
        Return New Point(lPage.X + CInt(lPage.Width * pX) + View.AutoScrollPosition.X + lCenter, lPage.Y + CInt(lPage.Height * pY) + View.AutoScrollPosition.Y)
    End Function

    Private Sub Mouse(pEvent As String, pButton As MouseButtons, pAt As Point, Optional pClicks As Integer = 1)
        ' Calls the protected handler on the view itself with a zero wheel delta, bypassing real
        ' input.
        GetType(Control).GetMethod(pEvent, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(View, {New MouseEventArgs(pButton, pClicks, pAt.X, pAt.Y, 0)})
        Application.DoEvents()
    End Sub

    Private Sub Drag(pFrom As Point, pTo As Point)
        ' One move straight to the end point, with the left button held.
        Mouse("OnMouseDown", MouseButtons.Left, pFrom)
        Mouse("OnMouseMove", MouseButtons.Left, pTo)
        Mouse("OnMouseUp", MouseButtons.Left, pTo)
    End Sub

    Private Sub Key(pKeys As Keys)
        ' Raised on the form, not the view, so the form's own key handling decides what the key
        ' does.
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(v.Form, {New KeyEventArgs(pKeys)})
    End Sub

    <Fact>
    Public Sub TicketOpensTheDocumentWithTheServersMarkup()
        Open()
        Assert.Empty(v.Messages)
        Assert.Contains("Jobs", v.Form.Text)
        Assert.Equal("A note from the server", Annotations(1).OfType(Of PDFStampAnnotation).Single.Contents)
        Assert.Equal("__redaction__", Annotations(2).Single.Contents)
        ' PageNumber is zero-based while the page box shows one-based numbers.
        Assert.Equal("1", CType(v.Get("txtPageNo"), RadTextBoxElement).Text)
        ' a ticket serves one run
        Assert.Empty(Directory.GetFiles(mFolder))
    End Sub

    <Fact>
    Public Sub RegisterStartClosesInLoadWithoutAWord()
        Set_Command_Line("REGISTER")
        v = New ViewerHarness
        ' The harness constructor already ran Load, which closed and disposed the form because of
        ' REGISTER.
        Assert.True(v.Form.IsDisposed)
        ' Mono still raises Shown after that close
        v.Call("frmSafeVision2_Shown", v.Form, EventArgs.Empty)
        Assert.Empty(v.Messages)
    End Sub

    <Fact>
    Public Sub PageButtonsPageBoxAndKeysMoveThroughThePages()
        Open()
        Click("btnNext")
        Assert.Equal(1, View.PageNumber)
        Assert.Equal("2", CType(v.Get("txtPageNo"), RadTextBoxElement).Text)
        Click("btnLast")
        Assert.Equal(2, View.PageNumber)
        Click("btnPrevious")
        Assert.Equal(1, View.PageNumber)
        Click("btnFirst")
        Assert.Equal(0, View.PageNumber)
        ' the page box clamps to the last page on Enter
        CType(v.Get("txtPageNo"), RadTextBoxElement).Text = "9"
        v.Call("txtPageNo_KeyDown", v.Get("txtPageNo"), New KeyEventArgs(Keys.Enter))
        Assert.Equal(2, View.PageNumber)
        Assert.Equal("3", CType(v.Get("txtPageNo"), RadTextBoxElement).Text)
    End Sub

    <Fact>
    Public Sub ZoomFitAndRotateChangeTheView()
        Open()
        Click("btnZoomIn")
        Assert.Equal(125, View.Zoom)
        Click("btnZoomOut")
        Assert.Equal(100, View.Zoom)
        For i As Integer = 1 To 3
            Click("btnZoomOut")
        Next
        ' Three zoom-outs from 100 reach 25 and switch to the two-page layout; fit width goes back
        ' to one column.
        Assert.Equal(25, View.Zoom)
        Assert.Equal(PDFPageDisplayLayout.TwoPageLeft, View.PageDisplayLayout)
        Click("btnFitWidth")
        Assert.Equal(PDFZoomMode.FitWidth, View.ZoomMode)
        Assert.Equal(PDFPageDisplayLayout.OneColumn, View.PageDisplayLayout)
        Click("btnRotateRight")
        Assert.Equal(PDFPageRotation.Rotate90, Document.Pages(0).Rotation)
        Click("btnRotateLeft")
        Click("btnRotateLeft")
        ' One turn right then two left is 90 − 180 = −90, which wraps to 270.
        Assert.Equal(PDFPageRotation.Rotate270, Document.Pages(0).Rotation)
    End Sub

    <Fact>
    Public Sub SearchGoesFromPageToPageAndWrapsToTheFirst()
        Open()
        Dim lSearch As RadTextBoxElement = v.Get("txtSearch")
        lSearch.Text = "Page"
        Dim lPages As New List(Of Integer)
        For i As Integer = 1 To 4
            ' Character 13 (Enter) finds the next page with the term; after page 3 the search
            ' wraps to page 1 (index 0).
            v.Call("txtSearch_KeyPress", lSearch, New KeyPressEventArgs(ChrW(13)))
            lPages.Add(View.PageNumber)
        Next
        Assert.Equal({0, 1, 2, 0}, lPages)
        ' Character 27 (Escape) clears the box.
        v.Call("txtSearch_KeyPress", lSearch, New KeyPressEventArgs(ChrW(27)))
        Assert.Equal("", lSearch.Text)
        ' a term found nowhere says so
        lSearch.Text = "nowhere-to-be-found"
        Click("btnSearch")
        Assert.Contains("nowhere-to-be-found", v.Messages.Single)
    End Sub

    <Fact>
    Public Sub NoteTakesItsTextFromTheDialogAndCancelDropsIt()
        Open()
        Press("btnAddNote")
        Assert.Equal(UserInteractiveWorkMode.AnnotationCreation, View.WorkMode)
        v.Answer = DialogResult.Cancel
        Mouse("OnMouseDown", MouseButtons.Left, At(0, 0.3, 0.3))
        Mouse("OnMouseUp", MouseButtons.Left, At(0, 0.3, 0.3))
        ' Cancel adds nothing, so the server's highlight is still the only markup on the page.
        Assert.Single(Annotations(0))
        v.Answer = DialogResult.OK
        Mouse("OnMouseDown", MouseButtons.Left, At(0, 0.3, 0.3))
        Mouse("OnMouseUp", MouseButtons.Left, At(0, 0.3, 0.3))
        Dim lNote As PDFStampAnnotation = Annotations(0).OfType(Of PDFStampAnnotation).Single
        Assert.Equal("note", lNote.IconName)
        Assert.Equal("Ali Veli", lNote.Author)
        Assert.True(v.Get("gAnnotations_Modified"))
    End Sub

    <Fact>
    Public Sub RectangleHighlightAndRedactionAreDrawnWithTheirTools()
        Open()
        Press("btnAddRectangle")
        Drag(At(0, 0.1, 0.2), At(0, 0.4, 0.25))
        Press("btnAddHighlight")
        Assert.Equal(ToggleState.Off, CType(v.Get("btnAddRectangle"), RadToggleButtonElement).ToggleState)
        Drag(At(0, 0.1, 0.3), At(0, 0.4, 0.35))
        Press("btnAddRedaction")
        Drag(At(0, 0.1, 0.5), At(0, 0.4, 0.6))
        Dim lPage As List(Of PDFAnnotation) = Annotations(0)
        ' In collection order: the server's highlight, then the rectangle, highlight and redaction
        ' drawn here; the rectangle has no contents, and the redaction is marked only by its
        ' contents.
        Assert.Equal({"Highlight", "Square", "Highlight", "Square"}, lPage.Select(Function(a) a.Type.ToString))
        Assert.Null(lPage(1).Contents)
        Assert.Equal("__redaction__", lPage(3).Contents)
        Assert.True(v.Get("gRedactions_Modified"))
    End Sub

    <Fact>
    Public Sub StampIsPlacedAtTheNoteSize()
        Open()
        Click("btnAddS_Approved")
        Mouse("OnMouseDown", MouseButtons.Left, At(0, 0.5, 0.5))
        Mouse("OnMouseUp", MouseButtons.Left, At(0, 0.5, 0.5))
        Dim lStamp As PDFAnnotation = Annotations(0).Last
        Assert.Equal(PDFAnnotationType.Stamp, lStamp.Type)
        ' A placed stamp gets the same 48-point width as a note.
        Assert.Equal(48, lStamp.PDFRectangle.Width, 1)
        Assert.Equal(0, CInt(v.Get("gSelectedStamp")))
    End Sub

    <Fact>
    Public Sub MarkupIsSelectedMovedAndEditedByDoubleClick()
        Open()
        Dim lNote As PDFStampAnnotation = Annotations(1).OfType(Of PDFStampAnnotation).Single
        Dim lLeft As Double = lNote.PDFRectangle.LLX
        ' On the 842 by 595 page the note spans 0.8 to about 0.857 across and about 0.10 to 0.18
        ' down (595 − 535.9 = 59.1 and 595 − 487.9 = 107.1 points from the top), so this point is
        ' on it.
        Dim lOn As Point = At(1, 0.83, 0.14)
        Mouse("OnMouseDown", MouseButtons.Left, lOn)
        Mouse("OnMouseUp", MouseButtons.Left, lOn)
        Assert.Equal(UserInteractiveWorkMode.EditAnnotation, View.WorkMode)
        ' Dragging 40 pixels left lowers the note's left edge but keeps its 48-point size.
        Drag(lOn, New Point(lOn.X - 40, lOn.Y))
        Assert.True(lNote.PDFRectangle.LLX < lLeft)
        Assert.Equal(48, lNote.PDFRectangle.Width, 1)
        Assert.True(v.Get("gAnnotations_Modified"))
        Mouse("OnMouseDoubleClick", MouseButtons.Left, New Point(lOn.X - 40, lOn.Y), 2)
        Assert.Contains("A note from the server", v.Messages.Single)
    End Sub

    <Fact>
    Public Sub ContextMenuDeletesOneAndRemoveAllLeavesRedactions()
        Open()
        v.Answer = DialogResult.Yes
        ' A right button-up on the note selects it before the menu's Delete acts on it; the Yes
        ' answer confirms the delete.
        Mouse("OnMouseUp", MouseButtons.Right, At(1, 0.83, 0.14))
        Assert.NotNull(v.Get("gSelectedAnnotation"))
        Click("itemDelete")
        Assert.Empty(Annotations(1).OfType(Of PDFStampAnnotation))
        ' The deleted page's index is recorded for this session.
        Assert.Contains(1, CType(v.Get("gAnnotations_InThisSession_Deleted"), List(Of Integer)))
        Press("btnAddRectangle")
        Drag(At(1, 0.1, 0.1), At(1, 0.4, 0.2))
        ' Clears the rectangle just drawn and the remaining markup on page 2, but leaves the page
        ' 3 redaction.
        Click("btnRemoveAllAnnotations")
        Assert.Empty(Annotations(1))
        Assert.Single(Annotations(2))
        ' a redaction goes by the same menu in redaction edit mode
        Press("btnEditRedaction")
        ' On page 3 the redaction spans 0.1 to 0.6 across and about 0.18 to 0.22 down, so 0.3, 0.2
        ' hits it.
        Mouse("OnMouseUp", MouseButtons.Right, At(2, 0.3, 0.2))
        Click("itemDelete")
        Assert.Empty(Annotations(2))
        Assert.True(v.Get("gRedactions_Modified"))
    End Sub

    <Fact>
    Public Sub NextAnnotationAndNextRedactionGoToTheirPages()
        Open()
        Click("btnLast")
        Click("btnNextAnnotation")
        ' From the last page the next annotation is found by wrapping to the first page.
        Assert.Equal(0, View.PageNumber)
        Click("btnNextRedaction")
        Assert.Equal(2, View.PageNumber)
        Click("btnNextRedaction")
        ' The only redaction is on page 3, so asking again stays there.
        Assert.Equal(2, View.PageNumber)
    End Sub

    <Fact>
    Public Sub RedactionsAreHiddenAndShownByTheirToggle()
        Open()
        Dim lRedaction As PDFAnnotation = Annotations(2).Single
        Dim lToggle As RadToggleButtonElement = v.Get("btnToggleRedactions")
        lToggle.ToggleState = ToggleState.On
        Assert.Equal(PDFAnnotationFlags.Hidden, lRedaction.Flags)
        Assert.False(CType(v.Get("btnAddRedaction"), RadToggleButtonElement).Enabled)
        Assert.Contains(ViewerHarness.Resource("Gizlemeler_kapalı"), CType(v.Get("lblNotes"), RadLabelElement).Text)
        lToggle.ToggleState = ToggleState.Off
        Assert.NotEqual(PDFAnnotationFlags.Hidden, lRedaction.Flags)
        Assert.True(CType(v.Get("btnAddRedaction"), RadToggleButtonElement).Enabled)
        ' the annotations' toggle hides the other markup the same way
        CType(v.Get("btnToggleAnnotations"), RadToggleButtonElement).ToggleState = ToggleState.On
        Assert.Equal(PDFAnnotationFlags.Hidden, Annotations(0).Single.Flags)
        ' The annotations' toggle leaves the redaction's flags alone.
        Assert.NotEqual(PDFAnnotationFlags.Hidden, lRedaction.Flags)
    End Sub

    <Theory>
    <InlineData(0)>
    <InlineData(128 Or 2048)>
    <InlineData(ALL_RIGHTS)>
    Public Sub PrivilegesEnableTheirTools(pPrivileges As Integer)
        Open(pPrivileges)
        ' True if any of the given bits is set, so 28672 (4096 + 8192 + 16384) tests for any
        ' redaction right and 14848 (512 + 2048 + 4096 + 8192) for any right that posts changes.
        Dim lHas = Function(pBit As Integer) (pPrivileges And pBit) > 0
        Assert.Equal(lHas(8), CType(v.Get("btnSave"), RadButtonElement).Enabled)
        Assert.Equal(lHas(32), CType(v.Get("btnPrint"), RadButtonElement).Enabled)
        Assert.Equal(lHas(128), CType(v.Get("ribTabDraw"), RibbonTab).Enabled)
        Assert.Equal(lHas(2048), CType(v.Get("btnAddNote"), RadToggleButtonElement).Enabled)
        Assert.Equal(lHas(512), CType(v.Get("btnRemoveAllAnnotations"), RadButtonElement).Enabled)
        Assert.Equal(lHas(4096), CType(v.Get("btnAddRedaction"), RadToggleButtonElement).Enabled)
        Assert.Equal(lHas(8192), CType(v.Get("btnEditRedaction"), RadToggleButtonElement).Enabled)
        Assert.Equal(lHas(16384), CType(v.Get("btnToggleRedactions"), RadToggleButtonElement).Enabled)
        Assert.Equal(lHas(28672), CType(v.Get("ribGroupRedaction"), RadRibbonBarGroup).Visibility = Telerik.WinControls.ElementVisibility.Visible)
        Assert.Equal(lHas(14848), CType(v.Get("itemPostChanges"), RadMenuItem).Enabled)
        ' without the annotation right the server's highlight is not drawn; the redaction always is
        Assert.Equal(lHas(128), Annotations(0).Any)
        Assert.Single(Annotations(2))
        ' the security timer puts the privileges back on the buttons
        CType(v.Get("btnSave"), RadButtonElement).Enabled = Not lHas(8)
        ' OnTick is called directly instead of waiting for the timer interval; it restores the
        ' Enabled state that was flipped just before.
        GetType(Timer).GetMethod("OnTick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(v.Get("tmrSecurity"), {EventArgs.Empty})
        Assert.Equal(lHas(8), CType(v.Get("btnSave"), RadButtonElement).Enabled)
    End Sub

    <Fact>
    Public Sub KeysPressOnlyEnabledButtons()
        ' Bit 128 alone gives the draw tab but not the save right, bit 8.
        Open(128)
        Key(Keys.PageDown)
        Assert.Equal(1, View.PageNumber)
        ' without the save right its key opens no dialog
        Key(Keys.Control Or Keys.S)
        Assert.Empty(v.Messages)
    End Sub

    <Fact>
    Public Sub SaveCopyAfterReloadsIsLoggedBeforeItIsWritten()
        ' a document without markup: each load gets NONE from the server
        Open(128 Or 8, mServer.RegisterDocument(ViewerServer.SamplePdf.Create(3), "Plain"))
        Click("btnReload")
        Click("btnReload")
        Dim lCopy As String = Path.Combine(mFolder, "copy")
        Dim lDialog As New Timer With {.Interval = 20}
        AddHandler lDialog.Tick, Sub()
                                     Dim lBox As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal)
                                     If lBox Is Nothing Then Return
                                     lDialog.Stop()
                                     ' Answers the save dialog: fills every editable combo box
                                     ' with the target path, then presses the dialog's accept
                                     ' button.
                                     For Each lName As ComboBox In All_Controls(lBox).OfType(Of ComboBox).Where(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                                         lName.Text = lCopy
                                     Next
                                     lBox.AcceptButton.PerformClick()
                                 End Sub
        ' the file dialog is answered here, not by the harness
        Dim lHarnessTimer As Timer = GetType(ViewerHarness).GetField("mTimer", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(v)
        ' Stopped so the harness does not answer and record the file dialog first; restarted once
        ' the save returns.
        lHarnessTimer.Stop()
        lDialog.Start()
        Click("btnSave")
        lDialog.Dispose()
        lHarnessTimer.Start()
        ' Exactly one server log, "EX" with the saved path plus .pdf, so the two reloads before
        ' the save produced no log entry.
        Assert.Equal({"EX " & lCopy & ".pdf"}, mServer.Logs.Select(Function(l) l.LogType & " " & l.Message))
        Assert.True(File.Exists(lCopy & ".pdf"))
    End Sub

    Private Shared Function All_Controls(pControl As Control) As IEnumerable(Of Control)
        ' Depth-first, each control before its children.
        Return pControl.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(All_Controls(c)))
    End Function

    <Fact>
    Public Sub PrintIsLoggedThenPrinted()
        Open(128 Or 32)
        Click("btnPrint")
        Dim lLog As ViewerServer.DocumentServer.ReceivedLog = mServer.Logs.Single
        Assert.Equal("PR", lLog.LogType)
        ' The print log ends with the all-pages text, the copy count 1 and the copies text, all
        ' taken from the viewer's resources.
        Assert.EndsWith(ViewerHarness.Resource("_Tüm_Sayfalar") & " 1" & ViewerHarness.Resource("_Kopya"), lLog.Message)
        Assert.Empty(v.Messages.Where(Function(m) m.Contains(ViewerHarness.Resource("Hata"))))
    End Sub

    <Theory>
    <InlineData(DialogResult.Yes, 1, False)>
    <InlineData(DialogResult.No, 0, False)>
    <InlineData(DialogResult.Cancel, 0, True)>
    Public Sub ClosePromptPostsKeepsOpenOrDrops(pAnswer As DialogResult, pPosts As Integer, pStaysOpen As Boolean)
        Open()
        Press("btnAddRectangle")
        Drag(At(1, 0.1, 0.1), At(1, 0.4, 0.2))
        v.Answer = pAnswer
        v.Form.Close()
        Pump(Function() v.Messages.Count > 0)
        ' Closing with unsent markup first asks whether to post it.
        Assert.Contains(ViewerHarness.Resource("Çıkmadan_önce_yapılan_dipnot_d"), v.Messages(0))
        Assert.Equal(pPosts, mServer.Posts.Where(Function(p) p.PageNumber = 1).Count)
        Assert.Equal(pStaysOpen, v.Form.Visible)
        ' Only Yes posts page 2 and clears the modified flag; Cancel also keeps the form visible.
        Assert.Equal(pAnswer <> DialogResult.Yes, CBool(v.Get("gAnnotations_Modified")))
    End Sub

    Private Shared Function Viewer_Type(pName As String) As Type
        Return GetType(frmSafeVision2).Assembly.GetType(pName)
    End Function

    <Fact>
    Public Sub ThemeIsSavedAndReloaded()
        Open()
        Dim lThemes As RadDropDownListElement = v.Get("cmbThemes")
        lThemes.SelectedIndex = lThemes.FindString("Aqua")
        Assert.Equal("Aqua", Telerik.WinControls.ThemeResolutionService.ApplicationThemeName)
        Dim lSettings As Type = Viewer_Type("solviTra.Viewer.mSettings")
        ' Clearing the field and calling LoadSettings shows that the saved choice is read back.
        lSettings.GetField("SelectedTheme").SetValue(Nothing, Nothing)
        lSettings.GetMethod("LoadSettings").Invoke(Nothing, Nothing)
        Assert.Equal("Aqua", lSettings.GetField("SelectedTheme").GetValue(Nothing))
        ' The theme applies to the whole application, so the default is selected again.
        lThemes.SelectedIndex = lThemes.FindString("Default")
    End Sub

    <Fact>
    Public Sub LanguageMenuReappliesTheFormsResourcesAndLogPanelShowsTheLog()
        Dim lSettings As System.Configuration.SettingsBase = Viewer_Type("solviTra.Viewer.My.MySettings").GetProperty("Default").GetValue(Nothing)
        lSettings("VISIBLE_LOGPANEL") = True
        Try
            Open()
        Finally
            ' Reset in Finally because the setting is shared by later tests; the panel is already
            ' set up by then.
            lSettings("VISIBLE_LOGPANEL") = False
        End Try
        Assert.True(CType(v.Get("pnlLog"), Control).Visible)
        Assert.Contains("Ticket File: ", CType(v.Get("txtLog"), Control).Text)
        Click("itemArabic")
        ' Arabic lays the ribbon out right to left, and Turkish switches it back.
        Assert.Equal(RightToLeft.Yes, CType(v.Get("ribSafeVision"), Control).RightToLeft)
        Click("itemTurkish")
        Assert.Equal(RightToLeft.No, CType(v.Get("ribSafeVision"), Control).RightToLeft)
    End Sub

    <Theory>
    <InlineData("|||^|||", DialogResult.OK, True, 0)>
    <InlineData("2.0|||", DialogResult.OK, False, 0)>
    <InlineData("999.0.0|999.0.0|2012.11.15|setup^|||", DialogResult.No, True, 1)>
    <InlineData("999.0.0|999.0.0|2012.11.15|setup^|||", DialogResult.Yes, False, 1)>
    <InlineData("0.0.1|0.0.1|2012.11.15|setup^999.0.0||2012.11.15|", DialogResult.OK, False, 1)>
    Public Sub VersionCheckAsksOrStops(pInfo As String, pAnswer As DialogResult, pValid As Boolean, pMessages As Integer)
        v = New ViewerHarness With {.Answer = pAnswer}
        Dim lArgs As Object() = {pInfo, False}
        ' The rows cover an empty info string (valid, no message), "2.0" (invalid, no message), a
        ' newer version refused with No (valid) or taken with Yes (invalid), and 999.0.0 after the
        ' caret (invalid even with OK).
        Assert.Equal(pValid, v.Call("Validate_Version", lArgs))
        Assert.Equal(pMessages, v.Messages.Count)
        ' Slot 1 comes back set only when a message was shown and the result is invalid.
        Assert.Equal(pMessages = 1 AndAlso Not pValid, CBool(lArgs(1)))
        ' this very version passes without a word
        lArgs = {v.Call("ExcludeBuildNumber", Application.ProductVersion) & "|||^|||", False}
        Assert.True(v.Call("Validate_Version", lArgs))
        Assert.Equal(pMessages, v.Messages.Count)
    End Sub

End Class
