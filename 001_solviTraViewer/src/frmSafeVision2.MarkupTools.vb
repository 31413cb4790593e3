Imports O2S.Components.PDFView4NET
Imports O2S.Components.PDFView4NET.Annotations
Imports O2S.Components.PDFView4NET.Graphics
Imports Telerik.WinControls
Imports Telerik.WinControls.UI
Imports System.Net
Imports System.Collections.Specialized
Imports System.Text
Imports System.Drawing
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Web
Imports TELRATEC.Utilities

Partial Public Class frmSafeVision2
    Inherits RadRibbonForm

#Region "ToolBar Events"

    ''' <summary>
    ''' Runs before the viewer commits a new annotation. It stamps the creation time, and sets the
    ''' author on markup types. It then styles the annotation according to the active tool.
    ''' </summary>
    Private Sub pageView_BeforeAnnotationAdd(ByVal sender As Object, ByVal e As BeforeAnnotationAddEventArgs) Handles readerPage.BeforeAnnotationAdd

        e.Annotation.CreationDate = Now

        If TypeOf e.Annotation Is PDFMarkupAnnotation Then
            CType(e.Annotation, PDFMarkupAnnotation).Author = gAuthor
        End If

        Select Case e.Annotation.Type
            ' Notes get a fixed image appearance and take their text from a modal dialog. Any
            ' result other than OK sets e.Cancel, so the viewer drops the note.
            Case PDFAnnotationType.Text
                Dim noteDialog As frmTextAnnotationDetails
                Dim note As PDFStampAnnotation = CType(e.Annotation, PDFStampAnnotation)
                note.Appearance = New PDFImageAppearance(My.Resources.note_128)
                note.Icon = PDFStampAnnotationIcon.Key
                note.IconName = "note"

                noteDialog = New frmTextAnnotationDetails
                noteDialog.lblUserName.Text = gAuthor
                noteDialog.gReadonly = False
                Dim userInput As DialogResult
                userInput = noteDialog.ShowDialog(Me)

                If userInput <> Windows.Forms.DialogResult.OK Then
                    e.Cancel = True
                End If
                note.Contents = noteDialog.txtContents.Text

            Case PDFAnnotationType.Square
                ' Redaction rectangles are filled solid with the same dark grey used for the
                ' border. That is RGB 64,64,64, which ReplaceParametersXML posts as 0x404040. The
                ' marker content is what later identifies them as redactions.
                If gRedactionMode Then
                    Dim rect As PDFRectangleAnnotation = CType(e.Annotation, PDFRectangleAnnotation)
                    rect.Color = New PDFRgbColor(64, 64, 64)
                    rect.InteriorColor = rect.Color
                    rect.Contents = REDACTION_CONTENT
                    rect.Flags = PDFAnnotationFlags.Print Or PDFAnnotationFlags.NeedsAppearances
                End If
            Case PDFAnnotationType.Line
                ' The arrow button uses the line tool. This handler turns that line into an arrow
                ' by giving it an open arrow head at its end point.
                If gArrowSelected Then
                    Dim line As PDFLineAnnotation = CType(e.Annotation, PDFLineAnnotation)
                    line.EndLineStyle = PDFLineEndingStyle.OpenArrow
                End If
        End Select

    End Sub

    Private Sub readerPage_AnnotationClick(ByVal sender As Object, ByVal e As AnnotationClickEventArgs) Handles readerPage.AnnotationClick
        ' Resets to text selection first, so edit mode is entered only in the cases below.
        ' Redaction squares become editable only in redaction mode. All other markup becomes
        ' editable only outside it.
        readerPage.WorkMode = UserInteractiveWorkMode.SelectText
        If Is_SafeVision_Markup(e.Annotation) Then

            If e.Annotation.Type = PDFAnnotationType.Square AndAlso e.Annotation.Contents() = REDACTION_CONTENT Then
                If gRedactionMode Then
                    ToggleOffOtherButton(New List(Of RadToggleButtonElement) From {btnEditRedaction})
                    readerPage.WorkMode = UserInteractiveWorkMode.EditAnnotation
                End If

            ElseIf Not gRedactionMode Then
                If e.Annotation.Type = PDFAnnotationType.Text Then
                    Dim note As PDFStampAnnotation = CType(e.Annotation, PDFStampAnnotation)
                    readerPage.WorkMode = UserInteractiveWorkMode.EditAnnotation

                Else
                    readerPage.WorkMode = UserInteractiveWorkMode.EditAnnotation
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the status note from scratch so that repeated calls do not pile up text. The
    ''' redaction part is written only when the redaction group is visible. The annotation part is
    ''' appended only when the draw tab is visible. When both are hidden the label stays empty.
    ''' </summary>
    Private Sub Set_Status_Note()
        lblNotes.Text = ""
        If ribGroupRedaction.Visibility = ElementVisibility.Visible Then
            If btnToggleRedactions.ToggleState = Enumerations.ToggleState.On Then
                lblNotes.Text = My.Resources.Gizlemeler_kapalı
            Else
                lblNotes.Text = My.Resources.Gizlemeler_açık
            End If
        End If
        If ribTabDraw.Visibility = ElementVisibility.Visible Then
            If btnToggleAnnotations.ToggleState = Enumerations.ToggleState.On Then
                lblNotes.Text &= My.Resources._Dipnotlar_kapalı
            Else
                lblNotes.Text &= My.Resources._Dipnotlar_açık
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each stamp button records which stamp to place in gSelectedStamp, then puts the page view
    ''' into stamp-placing mode.
    ''' </summary>
    Private Sub btnAddStamp_Approved_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddS_Approved.Click
        gSelectedStamp = enumStamps.APPROVED
        readerPage.WorkMode = UserInteractiveWorkMode.AddStamp
    End Sub

    Private Sub btnAddStamp_Attention_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddS_Attention.Click
        gSelectedStamp = enumStamps.ATTENTION
        readerPage.WorkMode = UserInteractiveWorkMode.AddStamp
    End Sub

    Private Sub btnAddStamp_Draft_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddS_Draft.Click
        gSelectedStamp = enumStamps.DRAFT
        readerPage.WorkMode = UserInteractiveWorkMode.AddStamp
    End Sub

    Private Sub btnAddStamp_Final_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddS_Final.Click
        gSelectedStamp = enumStamps.FINAL
        readerPage.WorkMode = UserInteractiveWorkMode.AddStamp
    End Sub

    Private Sub btnAddStamp_Private_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddS_Private.Click
        gSelectedStamp = enumStamps.PRIVATE
        readerPage.WorkMode = UserInteractiveWorkMode.AddStamp
    End Sub

    Private Sub btnAddStamp_Rejected_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddS_Rejected.Click
        gSelectedStamp = enumStamps.REJECTED
        readerPage.WorkMode = UserInteractiveWorkMode.AddStamp
    End Sub

    Private Sub btnAddStamp_Secret_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddS_Secret.Click
        gSelectedStamp = enumStamps.SECRET
        readerPage.WorkMode = UserInteractiveWorkMode.AddStamp
    End Sub

    Private Sub btnAddStamp_ControlledCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddS_ControlledCopy.Click
        gSelectedStamp = enumStamps.CONTROLLED_COPY
        readerPage.WorkMode = UserInteractiveWorkMode.AddStamp
    End Sub

    Private Sub btnAddStamp_FYI_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddS_FYI.Click
        gSelectedStamp = enumStamps.FYI
        readerPage.WorkMode = UserInteractiveWorkMode.AddStamp
    End Sub


    ''' <summary>
    ''' Removal happens only after an explicit Yes in the confirmation box.
    ''' </summary>
    Private Sub btnRemoveAllAnnotations_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRemoveAllAnnotations.Click
        Dim msgRemoveAll As DialogResult
        msgRemoveAll = MessageBox.Show(My.Resources.Tüm_dipnotları_silmek_istediği, My.Resources.Onay, RadMessageIcon.Exclamation, False)
        If msgRemoveAll = Windows.Forms.DialogResult.Yes Then
            Remove_All_Annotations()
        End If
    End Sub

    Private Sub btnAddArrow_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddArrow.Click
        ' Uses the line tool and sets gArrowSelected, so that pageView_BeforeAnnotationAdd adds
        ' the arrow head.
        readerPage.WorkMode = UserInteractiveWorkMode.AddLine
        gArrowSelected = True
    End Sub

    Private Sub btnAddDraw_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddDraw.Click
        readerPage.WorkMode = UserInteractiveWorkMode.FreeForm
    End Sub

    Private Sub btnAddEllipse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddEllipse.Click
        readerPage.WorkMode = UserInteractiveWorkMode.AddEllipse
    End Sub

    Private Sub btnAddLine_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddLine.Click
        readerPage.WorkMode = UserInteractiveWorkMode.AddLine
    End Sub

    Private Sub btnAddText_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddText.Click
        readerPage.WorkMode = UserInteractiveWorkMode.AddNote
    End Sub

#End Region


#Region "Menu Events"

    ''' <summary>
    ''' Chooses whether the annotation menu may open. Without privManageRedactions (for redactions)
    ''' or privAnnotate (for other annotations), only annotations created in this session qualify.
    ''' For a refused annotation, gSelectedAnnotation is cleared so that Delete does nothing.
    ''' Redactions also need the redaction edit toggle to be on.
    ''' </summary>
    Private Sub readerPage_AnnotationContextMenu(ByVal sender As Object, ByVal e As O2S.Components.PDFView4NET.AnnotationContextMenuEventArgs) Handles readerPage.AnnotationContextMenu
        gSelectedAnnotation = e.Annotation
        If IsNothing(gSelectedAnnotation) Then Return
        If Is_Redaction_Type(gSelectedAnnotation) Then
            If (gPrivileges And enumPrivilege.privManageRedactions) = 0 Then
                If Not gAnnotations_InThisSession_Created.Contains(gSelectedAnnotation) Then
                    gSelectedAnnotation = Nothing
                    Exit Sub
                End If
            End If
            If btnEditRedaction.ToggleState = Enumerations.ToggleState.Off Then
                MessageBox.Show(My.Resources.Lütfen_Maskeleme_Edit_e_tıklay, My.Resources.Uyarı, RadMessageIcon.Exclamation)
                Exit Sub
            End If
        Else
            If (gPrivileges And enumPrivilege.privAnnotate) = 0 Then
                If Not gAnnotations_InThisSession_Created.Contains(gSelectedAnnotation) Then
                    gSelectedAnnotation = Nothing
                    Exit Sub
                End If
            End If
        End If
        ' The menu is shown at the click position, relative to the page view.
        Me.menuAnnotation.Show(Me.readerPage, e.MousePosition.X, e.MousePosition.Y)
    End Sub

    ''' <summary>
    ''' Repeats the permission rule from the context-menu handler before deleting. The same
    ''' no-right/session-only limit therefore holds here too.
    ''' </summary>
    Private Sub itemDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles itemDelete.Click
        If IsNothing(gSelectedAnnotation) Then Return

        If Is_Redaction_Type(gSelectedAnnotation) Then
            If (gPrivileges And enumPrivilege.privManageRedactions) = 0 Then
                If Not gAnnotations_InThisSession_Created.Contains(gSelectedAnnotation) Then
                    Exit Sub
                End If
            End If
        Else
            If (gPrivileges And enumPrivilege.privAnnotate) = 0 Then
                If Not gAnnotations_InThisSession_Created.Contains(gSelectedAnnotation) Then
                    Exit Sub
                End If
            End If
        End If

        ' Picks the noun for the confirmation text, so the prompt names either an annotation or a
        ' redaction object.
        Dim strObjectName As String
        strObjectName = My.Resources.dipnotu
        If Is_Redaction_Type(gSelectedAnnotation) Then strObjectName = My.Resources.gizleme_objesini

        Dim msgDelete As DialogResult
        msgDelete = MessageBox.Show(My.Resources.Seçilen & strObjectName & Environment.NewLine & My.Resources._silmek_istediğinizden_emin_mi, My.Resources.Onay, RadMessageIcon.Exclamation, False)
        If msgDelete = Windows.Forms.DialogResult.Yes Then
            ' The annotation's own page: in the two-page layout it may be the one beside the
            ' current page.
            Dim vPage As Integer = readerPage.PageNumber
            For j As Integer = 0 To pdfDocument.Pages.Count - 1
                If pdfDocument.Pages(j).Annotations.Contains(gSelectedAnnotation) Then vPage = j
            Next
            pdfDocument.Pages(vPage).Annotations.Remove(gSelectedAnnotation)
            ' Records the page so the next upload can report it even if no markup is left on it.
            ' The Contains check keeps each page in the list once.
            If Is_SafeVision_Markup(gSelectedAnnotation) AndAlso Not gAnnotations_InThisSession_Deleted.Contains(vPage) Then
                gAnnotations_InThisSession_Deleted.Add(vPage)
            End If
            ' Drops the annotation from the session list, so it no longer counts toward the
            ' created-this-session rule.
            If gAnnotations_InThisSession_Created.Contains(gSelectedAnnotation) Then
                gAnnotations_InThisSession_Created.Remove(gSelectedAnnotation)
            End If
            ' The annotation has already been removed from the page, but the object still reads as
            ' a redaction here. Its type decides which modified flag enables the next upload.
            If Is_Redaction_Type(gSelectedAnnotation) Then
                gRedactions_Modified = True
            Else
                gAnnotations_Modified = True
            End If
            gSelectedAnnotation = Nothing
        End If
    End Sub

#End Region

#Region "Markup Checks and Posting"

    ''' <summary>
    ''' True only for a Square whose Contents equals the redaction marker. The annotation must not
    ''' be Nothing, and callers check this first.
    ''' </summary>
    Private Function Is_Redaction_Type(pAnnot As PDFAnnotation) As Boolean
        Dim vResult As Boolean = False
        If pAnnot.Type = PDFAnnotationType.Square AndAlso pAnnot.Contents = REDACTION_CONTENT Then vResult = True
        Return vResult
    End Function
    ''' <summary>
    ''' The annotation types this viewer treats as its own markup. Only these are serialized, locked
    ''' on upload and made editable on click. All other annotation types are left untouched.
    ''' </summary>
    Private Function Is_SafeVision_Markup(pAnnot As PDFAnnotation) As Boolean
        Dim vResult As Boolean = False
        If pAnnot.Type = PDFAnnotationType.Square OrElse
                pAnnot.Type = PDFAnnotationType.Circle OrElse
                pAnnot.Type = PDFAnnotationType.Text OrElse
                pAnnot.Type = PDFAnnotationType.Highlight OrElse
                pAnnot.Type = PDFAnnotationType.StrikeOut OrElse
                pAnnot.Type = PDFAnnotationType.Line OrElse
                pAnnot.Type = PDFAnnotationType.Stamp OrElse
                pAnnot.Type = PDFAnnotationType.Ink Then
            vResult = True
        End If
        Return vResult
    End Function

    ''' <summary>
    ''' True when gPrivileges shares at least one set bit with the fixed mask. Because the mask is
    ''' positive, the AND result is never negative.
    ''' </summary>
    Private Function Can_Post_Changes() As Boolean
        Return (gPrivileges And 14848) > 0
    End Function

    ''' <summary>
    ''' Uploads the document's markup page by page. Each page goes in its own POST as an
    ''' AnnotationXML form field, wrapped in an annotations element. It returns False with prefError
    ''' set when the right is missing, or on the first reply that is not exactly "OK". Later pages
    ''' are then not sent and the modified flags stay set. Pages with nothing to report are skipped.
    ''' </summary>
    Private Function Post_Changes_to_Server_Flash(ByRef prefError As String) As Boolean
        Me.Cursor = Cursors.WaitCursor

        prefError = ""
        If Not Can_Post_Changes() Then
            prefError = My.Resources.Değişiklikleri_kaydetme_hakkın
            Me.Cursor = Cursors.Default
            Return False
        End If
        lblStatus.Text = My.Resources.Doküman_dipnot_bilgileri_gönde
        ' Lets the form repaint the status text before the upload blocks the UI thread.
        Application.DoEvents()

        Dim vRecievedResult As String = String.Empty
        Dim vStringData, vPageXML As String
        If gAnnotations_Modified Or gRedactions_Modified Then
            lblStatus.Text = My.Resources.Doküman_dipnot_bilgileri_sunuc0
            For j As Integer = 0 To pdfDocument.Pages.Count - 1
                vPageXML = "<annotations>"
                vStringData = String.Empty

                For Each annot As PDFAnnotation In pdfDocument.Pages(j).Annotations()
                    If Is_SafeVision_Markup(annot) Then
                        ' Every posted markup annotation is flagged read-only and locked in the
                        ' open document, so it cannot be moved or edited after upload.
                        annot.Flags = PDFAnnotationFlags.NeedsAppearances Or PDFAnnotationFlags.ReadOnly Or PDFAnnotationFlags.Locked Or PDFAnnotationFlags.Print
                        ' vStringData is reset for each page and holds the latest annotation's
                        ' XML. If it is empty after the loop, the page had no markup.
                        If Is_Redaction_Type(annot) Then vStringData = ReplaceParametersXML(annot, j, True) Else vStringData = ReplaceParametersXML(annot, j, False)
                        vPageXML &= vStringData
                    End If
                Next
                ' A page that lost its last markup in this session is posted as one bare
                ' annotation element with only its page number. For example, for page index 2 the
                ' body is <annotations><annotation pagenumber="2"/></annotations>. The index is
                ' removed once the server has taken the page, so that it is sent only once.
                If String.IsNullOrEmpty(vStringData) And gAnnotations_InThisSession_Deleted.Contains(j) Then
                    vStringData = "<annotation pagenumber=" & """" & (j).ToString & """/>"
                    vPageXML &= vStringData
                End If

                vPageXML &= "</annotations>"

                If Not String.IsNullOrEmpty(vStringData) Then
                    Dim wc As New WebClient()
                    wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                    Dim reqparm As New NameValueCollection()
                    reqparm.Add("AnnotationXML", vPageXML)
                    ' The server reply is decoded with the system default code page. It must equal
                    ' "OK" exactly, or the rest of the upload stops.
                    Dim resbytes As Byte() = wc.UploadValues(gAnnotationChangePostingURL, "POST", reqparm)
                    vRecievedResult = System.Text.Encoding.Default.GetString(resbytes)
                    If vRecievedResult <> "OK" Then
                        prefError = My.Resources.Değişiklikler_kaydedilemedi_Ha & vRecievedResult & My.Resources.res
                        Me.Cursor = Cursors.Default
                        Return False
                    End If
                    gAnnotations_InThisSession_Deleted.Remove(j)
                End If
            Next
        End If

        lblStatus.Text = My.Resources.Hazır
        Application.DoEvents()

        ' Reached only when every page posted without error, so a failed upload leaves the flags
        ' set and the next call retries all pages.
        gRedactions_Modified = False
        gAnnotations_Modified = False

        Me.Cursor = Cursors.Default
        Return True
    End Function

    ''' <summary>
    ''' Fills a fixed XML template for one annotation by replacing the [@...] placeholders. The id
    ''' comes from the annotation's Subject. The user id comes from Get_Parameters. The position is
    ''' taken from the model filled by CalculateRectangleDimensions_Reverse_For_Flash. Notes, plain
    ''' rectangles, redactions and highlights each get fixed colour and transparency strings.
    ''' </summary>
    Private Function ReplaceParametersXML(ByVal annotation As PDFAnnotation, ByVal pagenumber As Integer, ByVal isRedaction As Boolean) As String
        Dim vResult As String = "<annotation id=" & """" & "[@ANNOTID]" & """" & " type=" & """" & "[@TYPE]" & """" & " created_by_id=" & """" & "[@USERDID]" & """" & " pagenumber=" & """" & "[@PN]" & """" & " isredaction=" & """" & "[@IR]" & """" & ">" &
                        "<position rel_pos_x=" & """" & "[@X]" & """" & " rel_pos_y=" & """" & "[@Y]" & """" & " rel_width=" & """" & "[@W]" & """" & " rel_height=" & """" & "[@H]" & """" & "/>" &
                        "<visuality color=" & """" & "[@VC]" & """" & " border_color=" & """" & "[@BC]" & """" & " text_color=" & """" & "[@TC]" & """" & " transparency_percent=" & """" & "[@TP]" & """" & "/>"
        Dim vAnnotationID As String = String.Empty

        Dim vAnnotationModelTarget As AnnotationModel
        Dim vViewerParams As clsAnnotationViewerParams

        Dim vColorRepresentation As String
        Dim vBorderColorRepresentation As String
        Dim vTextColorRepresentation As String
        Dim vTransparencyPercentRepresentation As String
        Dim vAnnotationType As String = String.Empty
        vColorRepresentation = String.Empty
        vBorderColorRepresentation = String.Empty
        vTextColorRepresentation = String.Empty
        vTransparencyPercentRepresentation = String.Empty
        If annotation.Type = PDFAnnotationType.Text OrElse (annotation.Type = PDFAnnotationType.Stamp AndAlso CType(annotation, PDFStampAnnotation).IconName = "note") Then
            Dim stampAnnot As PDFStampAnnotation = CType(annotation, PDFStampAnnotation)
            vAnnotationType = "note"
            vAnnotationID = stampAnnot.Subject
            vColorRepresentation = "0xFFFFFF"
            vBorderColorRepresentation = "0xFF0000"
            vTextColorRepresentation = ""
            vTransparencyPercentRepresentation = "50"
        ElseIf annotation.Type = PDFAnnotationType.Square And isRedaction = False Then
            Dim rectAnnot As PDFRectangleAnnotation = CType(annotation, PDFRectangleAnnotation)
            vAnnotationType = "marker"
            vAnnotationID = rectAnnot.Subject
            vColorRepresentation = "0xFFFFFF"
            vBorderColorRepresentation = "0xFF0000"
            vTextColorRepresentation = ""
            vTransparencyPercentRepresentation = "50"
        ElseIf annotation.Type = PDFAnnotationType.Square And isRedaction = True Then
            Dim rectAnnot As PDFRectangleAnnotation = CType(annotation, PDFRectangleAnnotation)
            vAnnotationType = "redaction"
            vAnnotationID = rectAnnot.Subject
            ' Redactions are re-marked and re-coloured on the live annotation as a side effect of
            ' building the XML. The document therefore keeps the redaction look after posting.
            rectAnnot.Contents = REDACTION_CONTENT 'Use this special content to differentiate between Redaction and other squares/rect annotations

            rectAnnot.Color = New PDFRgbColor(64, 64, 64)
            rectAnnot.InteriorColor = rectAnnot.Color
            vColorRepresentation = "0x404040"
            vBorderColorRepresentation = "0x404040"
            vTextColorRepresentation = ""
            vTransparencyPercentRepresentation = "100"
        ElseIf annotation.Type = PDFAnnotationType.Highlight Then
            Dim rectAnnot As PDFHighlightAnnotation = CType(annotation, PDFHighlightAnnotation)
            vAnnotationType = "highlight"
            vAnnotationID = rectAnnot.Subject
            vColorRepresentation = "0xe4ff00"
            vBorderColorRepresentation = "0x333333"
            vTextColorRepresentation = ""
            vTransparencyPercentRepresentation = "50"
        End If

        vAnnotationModelTarget = New AnnotationModel

        CalculateRectangleDimensions_Reverse_For_Flash(vAnnotationModelTarget, annotation.PDFRectangle, pagenumber)
        vViewerParams = Get_Parameters()

        If String.IsNullOrEmpty(vAnnotationID) Then
            vResult = vResult.Replace("[@ANNOTID]", "[@ANNOTID]")
        Else
            vResult = vResult.Replace("[@ANNOTID]", vAnnotationID)
        End If

        vResult = vResult.Replace("[@TYPE]", vAnnotationType)
        ' Commas are turned into dots so that numbers formatted under a comma-decimal culture
        ' still post with a dot. For example, 0,25 becomes 0.25.
        vResult = vResult.Replace("[@USERDID]", vViewerParams.UserID.ToString.Replace(",", "."))
        vResult = vResult.Replace("[@X]", vAnnotationModelTarget.position.x.ToString.Replace(",", "."))
        vResult = vResult.Replace("[@Y]", vAnnotationModelTarget.position.y.ToString.Replace(",", "."))
        vResult = vResult.Replace("[@W]", vAnnotationModelTarget.position.w.ToString.Replace(",", "."))
        vResult = vResult.Replace("[@H]", vAnnotationModelTarget.position.h.ToString.Replace(",", "."))
        vResult = vResult.Replace("[@VC]", vColorRepresentation)
        vResult = vResult.Replace("[@BC]", vBorderColorRepresentation)
        vResult = vResult.Replace("[@TC]", vTextColorRepresentation)
        vResult = vResult.Replace("[@TP]", vTransparencyPercentRepresentation)
        ' pagenumber is the zero-based loop index from the caller. isredaction is
        ' Boolean.ToString, so it posts as "True" or "False".
        vResult = vResult.Replace("[@PN]", pagenumber.ToString)
        vResult = vResult.Replace("[@IR]", isRedaction.ToString)
        ' User text is wrapped in CDATA so that markup characters in a note survive. A redaction
        ' rectangle's marker content is left out.
        If Not String.IsNullOrEmpty(annotation.Contents) AndAlso Not (annotation.Contents.CompareTo(REDACTION_CONTENT) = 0) Then
            vResult &= "<content>"
            vResult &= "<![CDATA[" & annotation.Contents & "]]>"
            vResult &= "</content>"
        End If
        vResult &= "</annotation>"
        Return vResult
    End Function

    ''' <summary>
    ''' Reads the session, user, document, DocTrID and page values from the "value" query parameter
    ''' of the posting URL, after TELRATEC.Utilities decoding. Each field is read as a plain query-string
    ''' value first. If that throws, it is read through DecodeQueryString and Decrypt_Global_Key. If
    ''' both attempts throw, the field keeps its default of an empty string or -1.
    ''' </summary>
    Private Function Get_Parameters() As clsAnnotationViewerParams

        Dim vQuery As String = (New Uri(gAnnotationChangePostingURL).Query)
        Dim val As String = HttpUtility.ParseQueryString(vQuery).Get("value")

        TELRATEC.Utilities.Set_Encoding_Params(-1, -1)

        Dim pDecodedVal As String = TELRATEC.Utilities.Decode(val, False)

        Dim vSessionID As String = String.Empty
        Try
            vSessionID = HttpUtility.ParseQueryString(pDecodedVal).Get("SessionID")
        Catch ex As Exception
            'Try Again
            Try
                vSessionID = TELRATEC.Utilities.Decrypt_Global_Key(TELRATEC.Utilities.DecodeQueryString(pDecodedVal, "SessionID", False))
            Catch ex2 As Exception
            End Try
        End Try
        Dim vUserID As Integer = -1
        Try
            ' Convert.ToInt32 of a missing key (Nothing) returns 0 without throwing. The fallback
            ' runs only on a parse error, such as a non-numeric value.
            vUserID = Convert.ToInt32(HttpUtility.ParseQueryString(pDecodedVal).Get("UserID"))
        Catch ex As Exception
            'Try Again
            Try
                vUserID = Convert.ToInt32(TELRATEC.Utilities.Decrypt_Global_Key(TELRATEC.Utilities.DecodeQueryString(pDecodedVal, "UserID", False)))
            Catch ex2 As Exception
            End Try
        End Try

        Dim vDocID As Integer = -1
        Try
            vDocID = Convert.ToInt32(HttpUtility.ParseQueryString(pDecodedVal).Get("DocID"))
        Catch ex As Exception
            'Try Again
            Try
                vDocID = Convert.ToInt32(TELRATEC.Utilities.Decrypt_Global_Key(TELRATEC.Utilities.DecodeQueryString(pDecodedVal, "DocID", False)))
            Catch ex2 As Exception
            End Try
        End Try

        Dim vDocTrID As Integer = -1
        Try
            vDocTrID = Convert.ToInt32(HttpUtility.ParseQueryString(pDecodedVal).Get("DocTrID"))
        Catch ex As Exception
            'Try Again
            Try
                vDocTrID = Convert.ToInt32(TELRATEC.Utilities.Decrypt_Global_Key(TELRATEC.Utilities.DecodeQueryString(pDecodedVal, "DocTrID", False)))
            Catch ex2 As Exception
            End Try
        End Try

        ' PN has no decrypt fallback, so it stays -1 when the value is not a plain number.
        Dim vPN As Integer = -1
        Try
            vPN = Convert.ToInt32(HttpUtility.ParseQueryString(pDecodedVal).Get("PN"))
        Catch ex As Exception

        End Try

        Return New clsAnnotationViewerParams(vSessionID, vUserID, vDocID, vDocTrID, vPN)
    End Function

    ''' <summary>
    ''' Checks the print or export right before anything is sent. It then POSTs pData as the raw
    ''' request body to the log URL. Returns False with prefError set if the right is missing or the
    ''' reply is not exactly "OK".
    ''' </summary>
    Private Function Post_Log_Data(ByVal pData As String, ByVal pIsPrinting As Boolean, ByRef prefError As String) As Boolean
        prefError = ""
        If pIsPrinting Then
            If (gPrivileges And enumPrivilege.privPrintDocument) = 0 Then
                prefError = My.Resources.Bu_dokümanı_yazdırma_hakkınız_
                Return False
            End If
        Else
            If (gPrivileges And enumPrivilege.privExportAsImage) = 0 Then
                prefError = My.Resources.Bu_dokümanı_bilgisayarınıza_ka
                Return False
            End If
        End If
        If pIsPrinting Then
            lblStatus.Text = My.Resources.Yazdırma_bilgileri_sunucuya_gö0
        Else
            lblStatus.Text = My.Resources.Kaydetme_bilgileri_sunucuya_gö0
        End If
        Application.DoEvents()
        Dim wc As New WebClient()
        wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
        Dim vLogType = ""
        ' The log type is appended with "&", so gLogDataPostingURL must already carry a query
        ' string. PR marks a print and EX marks an export.
        If pIsPrinting Then
            vLogType = "&LT=PR"
        Else
            vLogType = "&LT=EX"
        End If
        Dim vPostResult = wc.UploadString(gLogDataPostingURL & vLogType, "POST", pData)

        ' The status is reset to ready before the reply is checked, so it also clears when the
        ' post fails.
        lblStatus.Text = My.Resources.Hazır
        Application.DoEvents()
        If vPostResult <> "OK" Then
            If pIsPrinting Then
                prefError = My.Resources.Yazdırma_bilgileri_sunucuya_gö & vPostResult & My.Resources.res
            Else
                prefError = My.Resources.Kaydetme_bilgileri_sunucuya_gö & vPostResult & My.Resources.res
            End If
            Return False
        End If
        Return True
    End Function

#End Region

End Class
