Imports O2S.Components.PDFView4NET
Imports System.Drawing.Imaging
Imports System.IO
Imports O2S.Components.PDFView4NET.Configuration
Imports O2S.Components.PDFView4NET.Annotations
Imports O2S.Components.PDFView4NET.Graphics
Imports System.Windows.Forms
Imports Telerik.WinControls
Imports System.Xml

Partial Public Class frmSafeVision2
    Inherits Telerik.WinControls.UI.RadRibbonForm

    ''' <summary>
    ''' Marker stored in Contents of every redaction rectangle drawn by DrawRedactions; rectangles
    ''' that DrawAnnotations draws for the redaction type never get it, so the two kinds can be told
    ''' apart on the page.
    ''' </summary>
    Private Const REDACTION_CONTENT As String = "__redaction__"

    ''' <summary>
    ''' Downloads the annotation XML in one synchronous request, shows progress on lblStatus, parses
    ''' it, then hands each annotation element first to DrawRedactions and, with the 128 privilege
    ''' bit, to DrawAnnotations. Any exception in download, parse or drawing lands in the single
    ''' Catch, which shows one error box and stops drawing any elements not yet handled.
    ''' </summary>
    Private Sub Get_Annotations_From_Server_Flash(pIsAnnotations As Boolean)
        Dim read As Integer
        Dim response As System.Net.HttpWebResponse = Nothing
        Try
            If pIsAnnotations = True AndAlso gGetAnnotationDataURL = "" Then Return
            lblStatus.Text = My.Resources.Doküman_dipnot_bilgileri_sunuc 'Doküman dipnot bilgileri sunucudan alınıyor
            ' The request blocks the UI thread, so DoEvents is called after each label change to
            ' let the label repaint.
            Application.DoEvents()
            Dim request As System.Net.HttpWebRequest = Nothing
            request = System.Net.WebRequest.Create(gGetAnnotationDataURL)
            response = request.GetResponse
            Dim stream As IO.Stream = response.GetResponseStream
            Application.DoEvents()
            Const bufferSize = 1024 * 16
            Dim memStream As IO.MemoryStream = Nothing
            Dim buffer(bufferSize) As Byte
            ' A first read of exactly four bytes is taken to mean there are no annotations;
            ' nothing is parsed and the status says so.
            read = stream.Read(buffer, 0, bufferSize)
            If read = 4 Then
                response.Close()
                lblStatus.Text = My.Resources.Dökümanda_dipnot_yok
                Application.DoEvents()
                Return
            End If
            memStream = New IO.MemoryStream
            Dim startTicks As Long = Now.Ticks
            Dim counter As Integer = 0
            Dim speed As Decimal
            Dim receivedLength As Decimal
            Dim receivedSize As String = ""
            ' Copies the response into memory 16 KB at a time until Read returns 0; the bytes of
            ' the first read are written on the first pass.
            Do While read > 0
                memStream.Write(buffer, 0, read)
                read = stream.Read(buffer, 0, bufferSize)
                counter += 1
                ' The label is refreshed only after 51 reads, about 816 KB, so the repaint does
                ' not slow the copy.
                If counter > 50 Then
                    ' Ticks are 100-nanosecond units, so dividing by 10,000,000 gives seconds;
                    ' e.g. 20 MB after 40,000,000 ticks is 4 s, giving a speed of 5.00 MB per
                    ' second.
                    Dim time As Decimal = Convert.ToDecimal((Now.Ticks - startTicks)) / 10000000
                    If time > 0 Then
                        speed = Math.Round((((Convert.ToDecimal((memStream.Length)) / 1024) / 1024) / time), 2)
                    End If
                    receivedLength = Convert.ToDecimal((memStream.Length)) / 1024
                    ' Sizes above 10,240 KB switch to MB; e.g. 15,360 KB is shown as 15.00 MB,
                    ' while 9,000 KB stays 9,000 KB.
                    If (receivedLength > (1024 * 10)) Then
                        receivedLength = receivedLength / 1024
                        receivedSize = receivedLength.ToString("#,###.00") & " MB"
                    Else
                        receivedSize = receivedLength.ToString("#,###") & " KB"
                    End If
                    lblStatus.Text = My.Resources.Dipnot_bilgileri_sunucudan_alı1 & _
                        receivedSize & My.Resources.res0 & speed.ToString & My.Resources.MB_saniye
                    Application.DoEvents()
                    counter = 0
                End If
            Loop
            ' Rewound because the copy left the position at the end, and Load reads from the
            ' current position.
            memStream.Position = 0
            stream.Close()
            stream.Dispose()
            response.Close()
            stream = Nothing
            response = Nothing
            lblStatus.Text = My.Resources.Dipnotlar_gösterime_hazırlanıy
            Application.DoEvents()
            Dim xmlDoc As New XmlDocument
            ' With no resolver, Load does not fetch external DTDs or entities named in the
            ' downloaded XML.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(memStream)
            memStream.Close()
            memStream.Dispose()
            memStream = Nothing
            If IsNothing(xmlDoc) = False Then
                Dim annotations As XmlNodeList = xmlDoc.GetElementsByTagName("annotation")
                ' Every element named annotation is visited, wherever it sits in the tree; each
                ' one is parsed twice when both draw methods run.
                For Each node As XmlElement In annotations
                    'redactions
                    DrawRedactions(node)
                    'annotations
                    If (gPrivileges And 128) > 0 Then DrawAnnotations(node)
                Next
            End If
            lblStatus.Text = My.Resources.Hazır
            Application.DoEvents()
        Catch ex As Exception
            MessageBox.Show(My.Resources.Dipnot_bilgileri_sunucudan_alı, My.Resources.Hata, RadMessageIcon.Error)
        Finally
            If response IsNot Nothing Then response.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Draws a server redaction as a dark grey rectangle, filled with the same grey, and tags it
    ''' with REDACTION_CONTENT. Nodes not flagged isredaction, or flagged but of another type, are
    ''' left to DrawAnnotations or ignored.
    ''' </summary>
    Private Sub DrawRedactions(node As XmlElement)
        Dim annotation As AnnotationModel = AnnotationParamaters(node)
        If annotation.isRedaction = True And annotation.typeEnum = AnnotationModel.enumType.redaction Then
            Dim rectangleAnnotation As New PDFRectangleAnnotation()
            rectangleAnnotation.PDFRectangle = CalculateRectangleDimensions(annotation, New PDFRectangle())
            rectangleAnnotation.Contents = REDACTION_CONTENT
            rectangleAnnotation.Author = annotation.usernamesurname
            ' The server id is kept in Subject, which is how a drawn annotation stays tied to its
            ' server record.
            rectangleAnnotation.Subject = annotation.id
            rectangleAnnotation.Color = New PDFRgbColor(64, 64, 64)
            rectangleAnnotation.InteriorColor = rectangleAnnotation.Color
            ' Read as the position values are, whatever the current culture's separators.
            rectangleAnnotation.Opacity = Single.Parse(annotation.visuality.transparency_percent.Replace(",", "."), _gCulture_English)
            rectangleAnnotation.Flags = gDefaultRedactionFlags
            ' Pages are indexed by the pagenumber attribute as given, so that value must be a
            ' valid page index.
            pdfDocument.Pages.Item(annotation.pagenumber).Annotations.Add(rectangleAnnotation)
        End If
    End Sub

    ''' <summary>
    ''' Builds a PDFView4NET annotation for each non-redaction record by its type: highlight and
    ''' marker use the XML colours, redaction-typed records get border and fill colours, and notes
    ''' become a 48 point stamp with the note image. Circle and none draw nothing, and stamp returns
    ''' at once.
    ''' </summary>
    Private Sub DrawAnnotations(node As XmlElement)
        Dim annotation As AnnotationModel = AnnotationParamaters(node)
        If annotation.isRedaction = True Then Return
        Select Case annotation.typeEnum
            Case AnnotationModel.enumType.circle

            Case AnnotationModel.enumType.highlight
                Dim h As New PDFHighlightAnnotation()
                h.PDFRectangle = CalculateRectangleDimensions(annotation, New PDFRectangle())
                h.Author = annotation.usernamesurname
                h.Subject = annotation.id
                h.Color = ConvertHexDecimaltoRGBColor(annotation.visuality.color)
                h.Flags = gDefaultAnnotationsFlags
                pdfDocument.Pages.Item(annotation.pagenumber).Annotations.Add(h)

            Case AnnotationModel.enumType.marker
                Dim rectangleAnnotation As New PDFRectangleAnnotation()
                rectangleAnnotation.PDFRectangle = CalculateRectangleDimensions(annotation, New PDFRectangle())
                rectangleAnnotation.Author = annotation.usernamesurname
                rectangleAnnotation.Subject = annotation.id
                rectangleAnnotation.Color = ConvertHexDecimaltoRGBColor(annotation.visuality.border_color)
                rectangleAnnotation.Flags = gDefaultAnnotationsFlags
                pdfDocument.Pages.Item(annotation.pagenumber).Annotations.Add(rectangleAnnotation)

            Case AnnotationModel.enumType.redaction
                Dim r As New PDFRectangleAnnotation()
                r.PDFRectangle = CalculateRectangleDimensions(annotation, New PDFRectangle())
                r.Author = annotation.usernamesurname
                r.Subject = annotation.id
                r.Color = ConvertHexDecimaltoRGBColor(annotation.visuality.border_color)
                r.InteriorColor = ConvertHexDecimaltoRGBColor(annotation.visuality.color)
                r.Flags = gDefaultAnnotationsFlags
                pdfDocument.Pages.Item(annotation.pagenumber).Annotations.Add(r)

            Case AnnotationModel.enumType.note
                Dim stampAnnotation As New PDFStampAnnotation()
                stampAnnotation.PDFRectangle = CalculateRectangleDimensions(annotation, New PDFRectangle())
                ' Only the size is forced to 48 points; the lower-left corner still comes from the
                ' percentage position, and the resize handler keeps the size fixed later.
                stampAnnotation.PDFRectangle.Width = NOTE_SIZE
                stampAnnotation.PDFRectangle.Height = NOTE_SIZE
                stampAnnotation.Appearance = New PDFImageAppearance(My.Resources.note_128)
                stampAnnotation.Author = annotation.usernamesurname
                stampAnnotation.Subject = annotation.id
                stampAnnotation.Contents = annotation.content
                stampAnnotation.Icon = PDFStampAnnotationIcon.Note
                stampAnnotation.IconName = "note"
                stampAnnotation.Flags = gDefaultAnnotationsFlags
                pdfDocument.Pages.Item(annotation.pagenumber).Annotations.Add(stampAnnotation)

            Case AnnotationModel.enumType.stamp
                Return

            Case AnnotationModel.enumType.none

        End Select
    End Sub

    ''' <summary>
    ''' Accepts HTML colour text such as #FF0000 or a named colour; text ColorTranslator cannot read
    ''' throws, and that exception reaches the Catch of the caller.
    ''' </summary>
    Private Function ConvertHexDecimaltoRGBColor(color As String) As PDFRgbColor
        Dim drawingColor As System.Drawing.Color = System.Drawing.ColorTranslator.FromHtml(color)
        Return New PDFRgbColor(drawingColor)
    End Function

    ''' <summary>
    ''' Converts percentages of the page into PDF points. The server's y is the top edge measured
    ''' from the top, while LLY is the bottom edge measured from the bottom. E.g. a 600 by 800 page
    ''' with x 10, y 20, w 50, h 5 gives LLX 60, LLY 800-(160+40)=600, Width 300 and Height 40.
    ''' </summary>
    Private Function CalculateRectangleDimensions(annotation As AnnotationModel, rectangle As PDFRectangle) As O2S.Components.PDFView4NET.Graphics.PDFRectangle
        rectangle.LLX = annotation.position.x / 100.0 * pdfDocument.Pages.Item(annotation.pagenumber).Width
        rectangle.LLY = pdfDocument.Pages(annotation.pagenumber).Height - ((annotation.position.y / 100.0 * pdfDocument.Pages(annotation.pagenumber).Height) + (annotation.position.h / 100.0 * pdfDocument.Pages(annotation.pagenumber).Height))
        rectangle.Width = annotation.position.w / 100.0 * pdfDocument.Pages.Item(annotation.pagenumber).Width
        rectangle.Height = annotation.position.h / 100.0 * pdfDocument.Pages.Item(annotation.pagenumber).Height
        Return rectangle
    End Function

    ''' <summary>
    ''' Inverse of CalculateRectangleDimensions: h must be computed before y, because y is derived
    ''' from it. With the same 600 by 800 page, LLX 60, LLY 600, Width 300 and Height 40 give back x
    ''' 10, w 50, h 5 and y (800-600-40)*100/800 = 20.
    ''' </summary>
    Private Function CalculateRectangleDimensions_Reverse_For_Flash(annotation As AnnotationModel, rectangle As PDFRectangle, pagenumber As Integer) As AnnotationModel
        annotation.position.x = (rectangle.LLX * 100) / pdfDocument.Pages.Item(pagenumber).Width
        annotation.position.w = (rectangle.Width * 100) / pdfDocument.Pages.Item(pagenumber).Width
        annotation.position.h = (rectangle.Height * 100) / pdfDocument.Pages.Item(pagenumber).Height
        annotation.position.y = (pdfDocument.Pages(pagenumber).Height - rectangle.LLY - ((annotation.position.h / 100.0) * pdfDocument.Pages(pagenumber).Height)) * 100 / pdfDocument.Pages(pagenumber).Height
        Return annotation
    End Function

    ''' <summary>
    ''' Divides by the constant and scales by 100; e.g. 0.5 gives about 300 and 1 gives about 600.
    ''' </summary>
    Private Function ConvertCharacterX2Point(x As Double) As Double
        Dim width_karakter As Double = 0.1666666667
        Dim width_point100percent As Double = x / width_karakter * 100
        Return width_point100percent
    End Function

    ''' <summary>
    ''' Reads one annotation element into an AnnotationModel. The first child must carry the four
    ''' position attributes and the second the colour attributes. A missing required attribute, or
    ''' an unknown type name for Enum.Parse, shows the error box, but the partly filled model is
    ''' still returned and used by the caller.
    ''' </summary>
    Private Shared Function AnnotationParamaters(node As XmlElement) As AnnotationModel
        Dim annotation As New AnnotationModel
        Try
            annotation.id = node.Attributes("id").Value
            annotation.typeString = node.Attributes("type").Value
            annotation.typeEnum = [Enum].Parse(GetType(AnnotationModel.enumType), node.Attributes("type").Value)
            annotation.userid = node.Attributes("created_by_id").Value

            'Inconsistent decimal operator by cultures 
            'DİKKAT : Decimal symbols may be different by cultures so may cause an application crash kind of error
            annotation.position.x = Double.Parse(node.ChildNodes(0).Attributes("rel_pos_x").Value.Replace(",", "."), _gCulture_English)
            annotation.position.y = Double.Parse(node.ChildNodes(0).Attributes("rel_pos_y").Value.Replace(",", "."), _gCulture_English)
            annotation.position.w = Double.Parse(node.ChildNodes(0).Attributes("rel_width").Value.Replace(",", "."), _gCulture_English)
            annotation.position.h = Double.Parse(node.ChildNodes(0).Attributes("rel_height").Value.Replace(",", "."), _gCulture_English)

            annotation.visuality.color = node.ChildNodes(1).Attributes("color").Value
            annotation.visuality.border_color = node.ChildNodes(1).Attributes("border_color").Value
            annotation.visuality.text_color = node.ChildNodes(1).Attributes("text_color").Value
            annotation.visuality.transparency_percent = node.ChildNodes(1).Attributes("transparency_percent").Value
            ' Optional fields: a missing username becomes empty, a missing or non-numeric page
            ' number becomes -1, and a missing or unreadable isredaction becomes False.
            Try
                annotation.usernamesurname = node.Attributes("created_by_username").Value
            Catch ex As Exception
                annotation.usernamesurname = String.Empty
            End Try
            Try
                annotation.pagenumber = Convert.ToInt32(node.Attributes("pagenumber").Value)
            Catch ex As Exception
                annotation.pagenumber = -1
            End Try
            Try
                annotation.isRedaction = CBool(node.Attributes("isredaction").Value)
            Catch ex As Exception
                annotation.isRedaction = False
            End Try
            If Not node.Item("content") Is Nothing Then
                If Not String.IsNullOrEmpty(node.Item("content").InnerXml) Then
                    ' Only the first child of the content element is read, so its text must come
                    ' as a single text or CDATA node.
                    annotation.content = node.Item("content").ChildNodes(0).Value
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(My.Resources.Dipnot_bilgileri_sunucudan_alı, My.Resources.Hata, RadMessageIcon.Error)
        End Try
        Return annotation
    End Function

    ''' <summary>
    ''' Refuses to post when Can_Post_Changes says no or nothing is marked modified. After a post
    ''' attempt, whatever its result, the toggles are reset with Nothing and the view goes back to
    ''' selection mode before any result message.
    ''' </summary>
    Private Sub itemPostChanges_Click(sender As Object, e As EventArgs) Handles itemPostChanges.Click
        If Not Can_Post_Changes() Then
            MessageBox.Show(My.Resources.Bu_dokümandaki_dipnotlarda_değ, My.Resources.Uyarı, RadMessageIcon.Exclamation)
            Exit Sub
        End If
        If (gAnnotations_Modified OrElse gRedactions_Modified) = False Then
            MessageBox.Show(My.Resources.Kaydedilecek_herhangi_bir_dipn, My.Resources.Uyarı, RadMessageIcon.Exclamation)
            Exit Sub
        End If
        Dim msg As String = String.Empty
        Dim Success As Boolean = Post_Changes_to_Server_Flash(msg)
        ToggleOffOtherButton(Nothing)
        readerPage.WorkMode = UserInteractiveWorkMode.Selection
        If Success = False Then
            MessageBox.Show(msg, My.Resources.Hata, RadMessageIcon.Error)
            ' The failure path exits before gDoNotShowMsgAfterSave is reset, so a pending
            ' suppression stays for the next successful post.
            Exit Sub
        Else
            If gDoNotShowMsgAfterSave = False Then
                MessageBox.Show(My.Resources.Değişiklikler_sunucuya_gönderi, My.Resources.Bilgi, RadMessageIcon.Info)
            End If
        End If
        gDoNotShowMsgAfterSave = False
    End Sub

    ''' <summary>
    ''' Moving only sets a modified flag; which flag depends on whether Is_Redaction_Type recognises
    ''' the annotation.
    ''' </summary>
    Private Sub readerPage_AfterAnnotationMove(sender As System.Object, e As O2S.Components.PDFView4NET.AfterAnnotationMoveEventArgs) Handles readerPage.AfterAnnotationMove
        If Is_Redaction_Type(e.Annotation) Then
            gRedactions_Modified = True
        Else
            gAnnotations_Modified = True
        End If
    End Sub

    Private Sub readerPage_AfterAnnotationResize(sender As System.Object, e As O2S.Components.PDFView4NET.AfterAnnotationResizeEventArgs) Handles readerPage.AfterAnnotationResize
        If Is_Redaction_Type(e.Annotation) Then
            gRedactions_Modified = True
        Else
            ' Note stamps are snapped back to 48 by 48 after any resize, matching DrawAnnotations,
            ' and the view is refreshed to show the restored size.
            If e.Annotation.Type = PDFAnnotationType.Stamp Then
                Dim sa As PDFStampAnnotation = e.Annotation
                If sa.IconName = "note" Then
                    e.Annotation.PDFRectangle.Width = NOTE_SIZE
                    e.Annotation.PDFRectangle.Height = NOTE_SIZE
                    readerPage.Refresh()
                End If
            End If
            gAnnotations_Modified = True
        End If
    End Sub

    Private Sub itemExit_Click(sender As Object, e As EventArgs) Handles itemExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Looks for a page holding a markup that passes Is_SafeVision_Markup and is not a redaction.
    ''' The search runs from the current page to the last, then wraps from page 0 to the page before
    ''' the current one, and stops at the first page that differs from
    ''' gMostRecentlyFoundAnnotationPageNo.
    ''' </summary>
    Private Sub btnNextAnnotation_Click(sender As Object, e As EventArgs) Handles btnNextAnnotation.Click
        Go_To_Next_Markup_Page(False, gMostRecentlyFoundAnnotationPageNo)
    End Sub

    ''' <summary>
    ''' Goes to the next page holding a markup (pRedaction False) or a redaction (True), other than
    ''' the page found last time, from the current page to the end, then from the first page.
    ''' </summary>
    Private Sub Go_To_Next_Markup_Page(ByVal pRedaction As Boolean, ByRef pMostRecentlyFoundPageNo As Integer)
        Dim curPageNo As Integer = readerPage.PageNumber
        'şu anki sayfadan başla sayfa sonuna kadar bak
        For i As Integer = curPageNo To pdfDocument.Pages.Count - 1
            For Each ann As PDFAnnotation In pdfDocument.Pages(i).Annotations
                If (pMostRecentlyFoundPageNo <> i _
                    AndAlso Is_SafeVision_Markup(ann) _
                    AndAlso Is_Redaction_Type(ann) = pRedaction) Then
                    readerPage.PageNumber = i
                    readerPage.Refresh()
                    pMostRecentlyFoundPageNo = i
                    Exit Sub
                End If
            Next
        Next
        'sayfa başından başla şu anki sayfaya kadar bak
        For i As Integer = 0 To readerPage.PageNumber - 1
            For Each ann As PDFAnnotation In pdfDocument.Pages(i).Annotations
                If (pMostRecentlyFoundPageNo <> i _
                    AndAlso Is_SafeVision_Markup(ann) _
                    AndAlso Is_Redaction_Type(ann) = pRedaction) Then
                    readerPage.PageNumber = i
                    readerPage.Refresh()
                    pMostRecentlyFoundPageNo = i
                    Exit Sub
                End If
            Next
        Next
    End Sub

    'language
    Public Sub itemEnglish_Click(sender As Object, e As EventArgs) Handles itemEnglish.Click
        ' The same handler shape is used for each language; only the culture name passed with the
        ' form differs.
        clsMultiLanguage.ChangeLanguage("en", Me)
    End Sub

    Public Sub itemTurkish_Click(sender As Object, e As EventArgs) Handles itemTurkish.Click
        clsMultiLanguage.ChangeLanguage("tr", Me)
    End Sub

    Public Sub itemArabic_Click(sender As Object, e As EventArgs) Handles itemArabic.Click
        clsMultiLanguage.ChangeLanguage("ar", Me)
    End Sub

    'theme
    Private Sub cmbThemes_SelectedIndexChanged(sender As Object, e As Telerik.WinControls.UI.Data.PositionChangedEventArgs) Handles cmbThemes.SelectedIndexChanged
        ' The theme is applied and saved only when the chosen text is not blank and differs from
        ' the last applied theme, so selecting the current theme again costs nothing.
        Dim selectedTheme As String = DirectCast(sender, Telerik.WinControls.UI.RadDropDownListElement).SelectedItem.Text
        If Not String.IsNullOrWhiteSpace(selectedTheme) AndAlso gSelectedTheme <> selectedTheme Then
            ChangeApplicationTheme(selectedTheme)
            gSelectedTheme = selectedTheme
            mSettings.SelectedTheme = selectedTheme
            ' Saving goes through the button's click handler, so both paths persist the theme with
            ' the same code.
            btnSaveTheme.PerformClick()
        End If
    End Sub

    ''' <summary>
    ''' Reads the theme back from cmbThemes rather than using gSelectedTheme, then writes the
    ''' settings to storage.
    ''' </summary>
    Private Sub btnSaveTheme_Click(sender As Object, e As EventArgs) Handles btnSaveTheme.Click
        If cmbThemes.SelectedItem Is Nothing Then
            Exit Sub
        End If
        mSettings.SelectedTheme = cmbThemes.SelectedItem.Text
        mSettings.SaveSettings()
    End Sub

    Private Sub txtSearch_MouseDown(sender As Object, e As MouseEventArgs) Handles txtSearch.MouseDown
        ' Cleared on every mouse press, including presses made to place the caret inside existing
        ' text.
        txtSearch.Text = String.Empty
    End Sub

    Private Sub btnAddNote_ToggleStateChanged(sender As Object, args As Telerik.WinControls.UI.StateChangedEventArgs) Handles btnAddNote.ToggleStateChanged
        Dim toggleButton As Telerik.WinControls.UI.RadToggleButtonElement = DirectCast(sender, Telerik.WinControls.UI.RadToggleButtonElement)
        ' Only the On state is handled: the work mode is set and the pressed button is handed to
        ' ToggleOffOtherButton in a one-item list; switching it off leaves the work mode
        ' unchanged.
        If args.ToggleState = Telerik.WinControls.Enumerations.ToggleState.On Then
            readerPage.WorkMode = UserInteractiveWorkMode.AnnotationCreation
            ToggleOffOtherButton(New List(Of Telerik.WinControls.UI.RadToggleButtonElement)() From {toggleButton})
        End If
    End Sub

    Private Sub btnAddRectangle_ToggleStateChanged(sender As Object, args As Telerik.WinControls.UI.StateChangedEventArgs) Handles btnAddRectangle.ToggleStateChanged
        Dim toggleButton As Telerik.WinControls.UI.RadToggleButtonElement = DirectCast(sender, Telerik.WinControls.UI.RadToggleButtonElement)
        If args.ToggleState = Telerik.WinControls.Enumerations.ToggleState.On Then
            ' Uses the same creation mode as adding a redaction; gRedactionMode is not set here,
            ' which is what separates a plain rectangle from a redaction.
            readerPage.WorkMode = UserInteractiveWorkMode.AnnotationRectangleCreation
            ToggleOffOtherButton(New List(Of  Telerik.WinControls.UI.RadToggleButtonElement)() From {toggleButton})
        End If
    End Sub

    Private Sub btnAddHighlight_ToggleStateChanged(sender As Object, args As Telerik.WinControls.UI.StateChangedEventArgs) Handles btnAddHighlight.ToggleStateChanged
        Dim toggleButton As Telerik.WinControls.UI.RadToggleButtonElement = DirectCast(sender, Telerik.WinControls.UI.RadToggleButtonElement)
        If args.ToggleState = Telerik.WinControls.Enumerations.ToggleState.On Then
            ' Text markup creation is the mode used for highlights.
            readerPage.WorkMode = UserInteractiveWorkMode.TextMarkupAnnotationCreation
            ToggleOffOtherButton(New List(Of  Telerik.WinControls.UI.RadToggleButtonElement)() From {toggleButton})
        End If
    End Sub

    Private Sub btnAddRedaction_ToggleStateChanged(sender As Object, args As Telerik.WinControls.UI.StateChangedEventArgs) Handles btnAddRedaction.ToggleStateChanged
        Dim toggleButton As Telerik.WinControls.UI.RadToggleButtonElement = DirectCast(sender, Telerik.WinControls.UI.RadToggleButtonElement)
        If args.ToggleState = Telerik.WinControls.Enumerations.ToggleState.On Then
            ' The rectangle creation mode plus gRedactionMode = True marks new rectangles as
            ' redactions; switching off clears the flag and returns to selection.
            readerPage.WorkMode = UserInteractiveWorkMode.AnnotationRectangleCreation
            gRedactionMode = True
            ToggleOffOtherButton(New List(Of  Telerik.WinControls.UI.RadToggleButtonElement)() From {toggleButton})
        Else
            gRedactionMode = False
            readerPage.WorkMode = UserInteractiveWorkMode.Selection
        End If
    End Sub

    Private Sub btnEditRedaction_ToggleStateChanged(sender As Object, args As Telerik.WinControls.UI.StateChangedEventArgs) Handles btnEditRedaction.ToggleStateChanged
        Dim toggleButton As Telerik.WinControls.UI.RadToggleButtonElement = DirectCast(sender, Telerik.WinControls.UI.RadToggleButtonElement)
        ' Unlike adding, switching on does not change the work mode; only the redaction flag is
        ' set, and switching off resets the flag and the mode.
        If args.ToggleState = Telerik.WinControls.Enumerations.ToggleState.On Then
            gRedactionMode = True
            ToggleOffOtherButton(New List(Of  Telerik.WinControls.UI.RadToggleButtonElement)() From {toggleButton})
        Else
            gRedactionMode = False
            readerPage.WorkMode = UserInteractiveWorkMode.Selection
        End If
    End Sub

    Private Sub Toggle_All_Redactions(ByVal is_visible As Boolean)
        Dim lPage As PDFPage
        Dim lAnnot As PDFAnnotation
        For Each lPage In pdfDocument.Pages
            For Each lAnnot In lPage.Annotations
                If Is_SafeVision_Markup(lAnnot) = True AndAlso Is_Redaction_Type(lAnnot) = True Then
                    If is_visible = False Then
                        lAnnot.Flags = Annotations.PDFAnnotationFlags.Hidden
                    Else
                        lAnnot.Flags = gDefaultRedactionFlags
                    End If

                End If
            Next
        Next

        readerPage.Refresh()
        If is_visible = False Then
            btnAddRedaction.Tag = btnAddRedaction.Enabled
            btnEditRedaction.Tag = btnEditRedaction.Enabled
            btnAddRedaction.Enabled = False
            btnEditRedaction.Enabled = False
        Else
            If IsNothing(btnAddRedaction.Tag) OrElse btnAddRedaction.Tag.ToString() = "" Then
                btnAddRedaction.Tag = True
            End If
            If IsNothing(btnEditRedaction.Tag) OrElse btnEditRedaction.Tag.ToString() = "" Then
                btnEditRedaction.Tag = True
            End If
            btnAddRedaction.Enabled = Convert.ToBoolean(btnAddRedaction.Tag) AndAlso gAddRedactionButtonEnabled
            btnEditRedaction.Enabled = Convert.ToBoolean(btnEditRedaction.Tag) AndAlso gEditRedactionButtonEnabled

        End If
        Set_Status_Note()

    End Sub

    ''' <summary>
    ''' Leaves the given tool toggles On and turns every other drawing, stamp and redaction tool
    ''' Off; Nothing turns them all Off. The Off branches of the turned-off tools reset the work
    ''' mode, so the mode the pressed tool set is kept (edit redaction sets none).
    ''' </summary>
    Private Sub ToggleOffOtherButton(pButtons As List(Of Telerik.WinControls.UI.RadToggleButtonElement))
        Dim workMode As UserInteractiveWorkMode = readerPage.WorkMode
        For Each btn As Telerik.WinControls.UI.RadToggleButtonElement In New Telerik.WinControls.UI.RadToggleButtonElement() {
                btnAddNote, btnAddText, btnAddRectangle, btnAddEllipse, btnAddLine, btnAddArrow, btnAddDraw, btnAddHighlight,
                btnAddS_Approved, btnAddS_Rejected, btnAddS_Private, btnAddS_Secret, btnAddS_Draft, btnAddS_Final,
                btnAddS_Attention, btnAddS_ControlledCopy, btnAddS_FYI, btnAddRedaction, btnEditRedaction}
            Dim state As Enumerations.ToggleState = Enumerations.ToggleState.Off
            If pButtons IsNot Nothing AndAlso pButtons.Contains(btn) Then state = Enumerations.ToggleState.On
            If btn.ToggleState <> state Then btn.ToggleState = state
        Next
        If pButtons IsNot Nothing Then
            gRedactionMode = btnAddRedaction.ToggleState = Enumerations.ToggleState.On OrElse btnEditRedaction.ToggleState = Enumerations.ToggleState.On
            If Not pButtons.Contains(btnEditRedaction) Then readerPage.WorkMode = workMode
        End If
    End Sub

    ''' <summary>
    ''' On means the annotations are hidden, as Set_Status_Note reads it.
    ''' </summary>
    Private Sub btnToggleAnnotations_ToggleStateChanged(sender As Object, args As Telerik.WinControls.UI.StateChangedEventArgs) Handles btnToggleAnnotations.ToggleStateChanged
        If args.ToggleState = Enumerations.ToggleState.On Then
            Toggle_All_Annotations(False)
            btnToggleAnnotations.Image = imgAnnotationsOff.Image
        Else
            Toggle_All_Annotations(True)
            btnToggleAnnotations.Image = imgAnnotationsOn.Image
        End If
    End Sub

    ''' <summary>
    ''' On means the redactions are hidden, as Set_Status_Note reads it.
    ''' </summary>
    Private Sub btnToggleRedactions_ToggleStateChanged(sender As Object, args As Telerik.WinControls.UI.StateChangedEventArgs) Handles btnToggleRedactions.ToggleStateChanged
        If args.ToggleState = Enumerations.ToggleState.On Then
            Toggle_All_Redactions(False)
            btnToggleRedactions.Image = imgRedactionsOff.Image
        Else
            Toggle_All_Redactions(True)
            btnToggleRedactions.Image = imgRedactionsOn.Image
        End If
    End Sub

    Private Sub btnNextRedaction_Click(sender As Object, e As EventArgs) Handles btnNextRedaction.Click
        Go_To_Next_Markup_Page(True, gMostRecentlyFoundRedactionPageNo)
    End Sub

    ''' <summary>
    ''' Loads the document and its markup from the server again; changes not posted are dropped.
    ''' </summary>
    Private Sub btnReload_Click(sender As Object, e As EventArgs) Handles btnReload.Click
        If String.IsNullOrEmpty(gDocumentURL) Then Return
        gAnnotations_Modified = False
        gRedactions_Modified = False
        gAnnotations_InThisSession_Created.Clear()
        gAnnotations_InThisSession_Deleted.Clear()
        Get_File(gDocumentURL)
    End Sub

    ''' <summary>
    ''' Keys for what the ribbon offers; each goes through its button, so the same privilege
    ''' checks apply.
    ''' </summary>
    Private Sub frmSafeVision2_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Dim button As Telerik.WinControls.UI.RadButtonElement = Nothing
        Select Case e.KeyData
            Case Keys.PageDown : button = btnNext
            Case Keys.PageUp : button = btnPrevious
            Case Keys.Control Or Keys.Home : button = btnFirst
            Case Keys.Control Or Keys.End : button = btnLast
            Case Keys.Control Or Keys.Add, Keys.Control Or Keys.Oemplus : button = btnZoomIn
            Case Keys.Control Or Keys.Subtract, Keys.Control Or Keys.OemMinus : button = btnZoomOut
            Case Keys.F3 : button = btnSearch
            Case Keys.Control Or Keys.P : button = btnPrint
            Case Keys.Control Or Keys.S : button = btnSave
        End Select
        If button IsNot Nothing AndAlso button.Enabled Then
            e.Handled = True
            button.PerformClick()
        End If
    End Sub

End Class
