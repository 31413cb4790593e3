' Adds three more main-window jobs to ViewerJobsTests, using its server, harness field and its
' Open, Click, Mouse and At helpers. They check that the language screen preselects the saved
' culture, that a page emptied before a failed post is posted by the next one, and that a delete
' in the two-page layout reaches the page beside the current one.
Imports System.Drawing
Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports O2S.Components.PDFView4NET
Imports O2S.Components.PDFView4NET.Annotations

Partial Public Class ViewerJobsTests

    <Fact>
    Public Sub LanguageScreenSelectsTheSavedRegionOfItsLanguage()
        Dim lSettings As Type = Viewer_Type("solviTra.Viewer.mSettings")
        Dim lCultures As FieldInfo = lSettings.GetField("SupportedCultures")
        Dim lSupported As Object = lCultures.GetValue(Nothing)
        Dim lUICulture As CultureInfo = Thread.CurrentThread.CurrentUICulture
        ' Both culture fields are shared fields of the settings module; the supported list is put
        ' back in Finally along with the thread's UI culture.
        lCultures.SetValue(Nothing, New String() {"en-US", "en-GB"})
        lSettings.GetField("SelectedCulture").SetValue(Nothing, New CultureInfo("en-GB"))
        Try
            Using lScreen As New SelectLanguage
                lScreen.Show()
                ' lstCultures is a non-public instance property of the screen, so it is read by
                ' reflection.
                Dim lList As Telerik.WinControls.UI.RadListControl = GetType(SelectLanguage).GetProperty("lstCultures", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(lScreen)
                Assert.Equal("en-GB", CType(lList.SelectedValue, CultureInfo).Name)
            End Using
        Finally
            lCultures.SetValue(Nothing, lSupported)
            Thread.CurrentThread.CurrentUICulture = lUICulture
        End Try
    End Sub

    <Fact>
    Public Sub PageEmptiedBeforeAFailedPostIsPostedByTheNextOne()
        Open()
        v.Answer = DialogResult.Yes
        ' the highlight is the only markup of the first page
        Mouse("OnMouseUp", MouseButtons.Right, At(0, 0.3, 0.14))
        Click("itemDelete")
        Assert.Empty(Annotations(0))
        ' a post without a session: the server replies "Session not found"
        Dim lUrl As String = v.Get("gAnnotationChangePostingURL")
        v.Set("gAnnotationChangePostingURL", mServer.BaseUrl & "annotations")
        Click("itemPostChanges")
        Assert.Contains("Session not found", v.Messages.Last)
        v.Set("gAnnotationChangePostingURL", lUrl)
        Click("itemPostChanges")
        ' The page emptied before the failed post still goes in the later post.
        Assert.Contains(0, mServer.Posts.Select(Function(p) p.PageNumber))
    End Sub

    <Fact>
    Public Sub DeleteInTheTwoPageLayoutTakesTheNoteOffThePageBeside()
        Open()
        For i As Integer = 1 To 3
            Click("btnZoomOut")
        Next
        ' Three zoom-outs from the opening zoom switch the view to the two-page layout.
        Assert.Equal(PDFPageDisplayLayout.TwoPageLeft, View.PageDisplayLayout)
        ' the second page's note while the first page is the current one
        Dim lNote As Point = At(1, 0.83, 0.14)
        ' At made page 1 current to measure it, so page 0 is made current again before the click.
        View.PageNumber = 0
        v.Answer = DialogResult.Yes
        Mouse("OnMouseUp", MouseButtons.Right, lNote)
        Click("itemDelete")
        Assert.Empty(Annotations(1).OfType(Of PDFStampAnnotation))
        Assert.Contains(1, CType(v.Get("gAnnotations_InThisSession_Deleted"), List(Of Integer)))
    End Sub

End Class
