Imports solviTra.MessageBox
Imports TELRATEC.Utilities

Partial Public Class frmSafeVision2
    Inherits Telerik.WinControls.UI.RadRibbonForm

    ''' <summary>
    ''' Rotates only the current page, stepping 0→270→180→90→0. Because of ElseIf only the first
    ''' matching branch runs, so a page at 90 becomes 0 and is not then caught by the Rotate0 branch
    ''' and sent to 270.
    ''' </summary>
    Private Sub btnRotateLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRotateLeft.Click

        If pdfDocument.Pages(readerPage.PageNumber).Rotation = O2S.Components.PDFView4NET.PDFPageRotation.Rotate270 Then
            pdfDocument.Pages(readerPage.PageNumber).Rotation = O2S.Components.PDFView4NET.PDFPageRotation.Rotate180
        ElseIf pdfDocument.Pages(readerPage.PageNumber).Rotation = O2S.Components.PDFView4NET.PDFPageRotation.Rotate180 Then
            pdfDocument.Pages(readerPage.PageNumber).Rotation = O2S.Components.PDFView4NET.PDFPageRotation.Rotate90
        ElseIf pdfDocument.Pages(readerPage.PageNumber).Rotation = O2S.Components.PDFView4NET.PDFPageRotation.Rotate90 Then
            pdfDocument.Pages(readerPage.PageNumber).Rotation = O2S.Components.PDFView4NET.PDFPageRotation.Rotate0
        ElseIf pdfDocument.Pages(readerPage.PageNumber).Rotation = O2S.Components.PDFView4NET.PDFPageRotation.Rotate0 Then
            pdfDocument.Pages(readerPage.PageNumber).Rotation = O2S.Components.PDFView4NET.PDFPageRotation.Rotate270
        End If

    End Sub
    ''' <summary>
    ''' The opposite cycle, 0→90→180→270→0, again on the current page only and with one step per
    ''' click.
    ''' </summary>
    Private Sub btnRotateRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRotateRight.Click

        If pdfDocument.Pages(readerPage.PageNumber).Rotation = O2S.Components.PDFView4NET.PDFPageRotation.Rotate180 Then
            pdfDocument.Pages(readerPage.PageNumber).Rotation = O2S.Components.PDFView4NET.PDFPageRotation.Rotate270
        ElseIf pdfDocument.Pages(readerPage.PageNumber).Rotation = O2S.Components.PDFView4NET.PDFPageRotation.Rotate90 Then
            pdfDocument.Pages(readerPage.PageNumber).Rotation = O2S.Components.PDFView4NET.PDFPageRotation.Rotate180
        ElseIf pdfDocument.Pages(readerPage.PageNumber).Rotation = O2S.Components.PDFView4NET.PDFPageRotation.Rotate0 Then
            pdfDocument.Pages(readerPage.PageNumber).Rotation = O2S.Components.PDFView4NET.PDFPageRotation.Rotate90
        ElseIf pdfDocument.Pages(readerPage.PageNumber).Rotation = O2S.Components.PDFView4NET.PDFPageRotation.Rotate270 Then
            pdfDocument.Pages(readerPage.PageNumber).Rotation = O2S.Components.PDFView4NET.PDFPageRotation.Rotate0
        End If

    End Sub
    ''' <summary>
    ''' Each fit button sets ZoomMode first, so Handle_Multiple_Page_Showing reads the zoom that the
    ''' fit produced.
    ''' </summary>
    Private Sub btnFitAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFitAll.Click

        readerPage.ZoomMode = O2S.Components.PDFView4NET.PDFZoomMode.FitVisible
        view_mode = enViewModes.FIT_ALL
        Call Handle_Multiple_Page_Showing()

    End Sub
    Private Sub btnFitWidth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFitWidth.Click

        readerPage.ZoomMode = O2S.Components.PDFView4NET.PDFZoomMode.FitWidth
        view_mode = enViewModes.FIT_WIDTH
        Call Handle_Multiple_Page_Showing()

    End Sub
    Private Sub btnFitHeight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFitHeight.Click

        readerPage.ZoomMode = O2S.Components.PDFView4NET.PDFZoomMode.FitHeight
        view_mode = enViewModes.FIT_HEIGHT
        Call Handle_Multiple_Page_Showing()

    End Sub

    ''' <summary>
    ''' Picks the layout from the current zoom. At 50 or below two pages are shown side by side with
    ''' TwoPageLeft; above 50 a single column is shown. For example, zoom 50 gives two pages and
    ''' zoom 75 gives one.
    ''' </summary>
    Private Sub Handle_Multiple_Page_Showing()

        If readerPage.Zoom <= 50 Then
            readerPage.PageDisplayLayout = O2S.Components.PDFView4NET.PDFPageDisplayLayout.TwoPageLeft
        Else
            readerPage.PageDisplayLayout = O2S.Components.PDFView4NET.PDFPageDisplayLayout.OneColumn
        End If

    End Sub
    ''' <summary>
    ''' Steps by 25 only while the zoom is below 300, so a zoom of 290 still steps once, to 315. The
    ''' layout is then re-chosen for the new zoom.
    ''' </summary>
    Private Sub btnZoomIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomIn.Click
        If readerPage.Zoom < 300 Then
            readerPage.Zoom += 25
            view_mode = enViewModes.NONE

            Call Handle_Multiple_Page_Showing()

        End If
    End Sub
    ''' <summary>
    ''' Steps down by 25 only while the zoom is above 10, and never below 10; for example 35 and 20
    ''' both become 10, and the next click does nothing.
    ''' </summary>
    Private Sub btnZoomOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomOut.Click
        If readerPage.Zoom > 10 Then
            readerPage.Zoom = Math.Max(readerPage.Zoom - 25, 10)
            view_mode = enViewModes.NONE

            Call Handle_Multiple_Page_Showing()

        End If
    End Sub

    ''' <summary>
    ''' The navigation buttons only move the view; the PageNumberChanged handler keeps the page box
    ''' in step.
    ''' </summary>
    Private Sub btnFirst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFirst.Click
        readerPage.GoToFirstPage()
    End Sub
    Private Sub btnLast_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLast.Click
        readerPage.GoToLastPage()
    End Sub
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
        readerPage.GoToNextPage()
    End Sub
    Private Sub btnPrevious_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrevious.Click
        readerPage.GoToPrevPage()
    End Sub

    ''' <summary>
    ''' Escape empties the box. Enter clicks the search button, so pressing Enter again with the
    ''' same text moves on to the next match.
    ''' </summary>
    Private Sub txtSearch_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtSearch.KeyPress
        Select Case Asc(e.KeyChar)
            Case 27 ' ESCAPE
                txtSearch.Text = String.Empty
            Case 13 ' ENTER
                btnSearch.PerformClick()

        End Select
    End Sub
    Private Sub txtSearch_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtSearch.KeyDown

    End Sub

    ''' <summary>
    ''' Digits (48 to 57) and Backspace pass through. Any other character except Enter is discarded
    ''' by setting Handled; Enter calls the KeyDown handler directly, as an Enter key.
    ''' </summary>
    Private Sub txtPageNo_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtPageNo.KeyPress
        Select Case Asc(e.KeyChar)
            Case Is < 48, Is > 57
                If Asc(e.KeyChar) = 13 Then
                    txtPageNo_KeyDown(Me, New System.Windows.Forms.KeyEventArgs(Keys.Enter))
                ElseIf Asc(e.KeyChar) <> 8 Then ' BACKSPACE
                    e.Handled = True
                End If
        End Select
    End Sub
    ''' <summary>
    ''' The box holds a one-based page number, while readerPage.PageNumber is zero-based. Text that
    ''' won't parse becomes 1, and the value is clamped to 1..PageCount. For example, in a 10-page
    ''' file typing 25 shows 10 and sets PageNumber to 9. The outer Try swallows any exception.
    ''' </summary>
    Private Sub txtPageNo_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtPageNo.KeyDown

        Try
            If e.KeyCode <> Keys.Enter Then Exit Sub

            ' Nothing happens if the request is for the page already shown.
            Dim request As Integer = -1
            Try
                request = Convert.ToInt32(txtPageNo.Text)
            Catch ex As Exception
                request = 1
            End Try

            If request > pdfDocument.PageCount Then request = pdfDocument.PageCount
            If request < 1 Then request = 1

            txtPageNo.Text = request.ToString()

            'Eğer aynı sayfaya git komutu verildiyse, bir şey yapma
            If request - 1 = readerPage.PageNumber Then Exit Sub

            readerPage.PageNumber = request - 1

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' A blank or whitespace-only term stops here with no search. Otherwise the "not found" message
    ''' is built from two resource strings around the trimmed term.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click

        If txtSearch.Text.Trim() = "" Then
            last_search_value = ""
            Exit Sub
        End If

        Dim is_search_result_found As Boolean = Find_Text(txtSearch.Text)

        If is_search_result_found = False Then
            Call Show_Message(My.Resources.Doküman_içerisinde & txtSearch.Text.Trim() & My.Resources._bulunamadı)
        End If

    End Sub
    ''' <summary>
    ''' Creates the list on first use. Returns True only when the key is new; it returns False when
    ''' the result was already visited.
    ''' </summary>
    Private Function Add_to_Visited_Results(pVal As String) As Boolean

        If IsNothing(gVisitedResults) Then
            gVisitedResults = New List(Of String)
        End If

        If Not gVisitedResults.Contains(pVal) Then
            gVisitedResults.Add(pVal)
            Return True
        End If

        Return False

    End Function
    ''' <summary>
    ''' Two phases share gIncrementalSearchStarted. The first finds the first page holding the term
    ''' and highlights it; later calls step through that page's highlights and then move to another
    ''' page. A new term (compared lowercased) clears the visited keys, the phase flag and the
    ''' view's highlights. The term itself is passed on as typed.
    ''' </summary>
    Private Function Find_Text(ByVal pSearchBy As String) As Boolean

        If pSearchBy.ToLower() <> gLastSearchValue Then
            gVisitedResults = Nothing
            gIncrementalSearchStarted = False
            readerPage.ClearSearch()
        End If

        gLastSearchValue = pSearchBy.ToLower()

        ' The first phase scans from the current page to the last page, then wraps from page 0 up
        ' to the page before the current one. The first page with a hit becomes current, its
        ' results are highlighted and the first result is scrolled into view.
        If gIncrementalSearchStarted = False Then

            Dim searchTextResults As O2S.Components.PDFView4NET.Text.PDFSearchTextResultCollection = Nothing

            Dim searchResultsFound As Boolean = False
            gVisitedResults = Nothing

            'Aktif sayfa dahil sonraki sayfalarda ara
            For i = readerPage.PageNumber To pdfDocument.PageCount - 1

                ' Each page is searched through the document, not the view, so pages can be tested
                ' without showing them.
                searchTextResults = pdfDocument.Pages(i).SearchText(pSearchBy)

                If Not IsNothing(searchTextResults) AndAlso searchTextResults.Count > 0 Then

                    searchResultsFound = True

                    readerPage.PageNumber = i
                    readerPage.SearchText(pSearchBy, O2S.Components.PDFView4NET.Text.PDFHighlightSearchResultsMode.HighlightCurrentPage)
                    readerPage.EnsureSearchResultVisible(searchTextResults(0))
                    Exit For

                End If

            Next

            'Önceki sayfalarda ara
            If searchResultsFound = False Then
                ' This wrap-around range relies on PageNumber being unchanged, since the forward
                ' loop found nothing.
                For i = 0 To readerPage.PageNumber - 1

                    searchTextResults = pdfDocument.Pages(i).SearchText(pSearchBy)

                    If Not IsNothing(searchTextResults) AndAlso searchTextResults.Count > 0 Then

                        searchResultsFound = True

                        readerPage.PageNumber = i
                        readerPage.SearchText(pSearchBy, O2S.Components.PDFView4NET.Text.PDFHighlightSearchResultsMode.HighlightCurrentPage)
                        readerPage.EnsureSearchResultVisible(searchTextResults(0))
                        Exit For

                    End If

                Next
            End If

            'Aradıklarımız bulunma durumunda değerleri sakla
            If searchResultsFound AndAlso Not IsNothing(searchTextResults) AndAlso searchTextResults.Count > 0 Then
                ' The first result is keyed by the offsets of its first text run (for example
                ' "72,700") and marked visited, so stepping will not count it as new.
                Dim temp_key As String = searchTextResults(0).TextRuns(0).TextMatrix.OffsetX.ToString() + "," + searchTextResults(0).TextRuns(0).TextMatrix.OffsetY.ToString()
                Call Add_to_Visited_Results(temp_key)
            End If

            ' Set even when no page matched, so the next call with the same term goes to the
            ' stepping phase.
            gIncrementalSearchStarted = True
            If searchResultsFound = False Then Return False
        Else

            ' In the stepping phase, searchResultsFound True means "this page is used up, move
            ' on". A new key sets it False and exits, leaving that result shown. A key already
            ' seen leaves it True, and Continue Do reaches the Until test, which ends the loop. No
            ' further highlight also sets it True.
            Dim highlightedTextResult As O2S.Components.PDFView4NET.Text.PDFSearchTextResult = Nothing
            Dim searchResultsFound As Boolean = False
            Dim temp_key As String

            Do
                highlightedTextResult = readerPage.HighlightNextSearchResult()

                If Not IsNothing(highlightedTextResult) Then
                    readerPage.EnsureSearchResultVisible(highlightedTextResult)
                    temp_key = highlightedTextResult.TextRuns(0).TextMatrix.OffsetX.ToString() + "," + highlightedTextResult.TextRuns(0).TextMatrix.OffsetY.ToString()

                    searchResultsFound = Not Add_to_Visited_Results(temp_key)

                    If searchResultsFound Then Continue Do ' Add_to_Visited_Results(temp_key) <> True den başka page bulunamamış olabilir. Tekrar dene ! Başka bir page de olabilir.
                    Exit Do
                End If

                'Aktif sayfamızı geçtiysek çık !
                searchResultsFound = True
                Exit Do
            Loop Until searchResultsFound

            'Şu an elimizde ki (page deki) aramalar bitmiş, devam etmesi gerekiyor.. sonraki sayfaya geç..
            If searchResultsFound Then

                ' Looks for the next page after the current one holding the term, wrapping from
                ' page 0 if needed. On a hit it makes that page current, resets the phase flag and
                ' calls itself, so the first phase highlights the first result there and starts a
                ' fresh visited list. For example, with 5 pages, current page 3 and hits on 1 and
                ' 3 only, page 4 fails and the wrap finds page 1.
                Dim searchTextResults As O2S.Components.PDFView4NET.Text.PDFSearchTextResultCollection = Nothing
                Dim is_search_result_found As Boolean = False

                'Sonraki sayfalarda ara
                For i As Integer = readerPage.PageNumber + 1 To pdfDocument.PageCount - 1

                    searchTextResults = pdfDocument.Pages(i).SearchText(pSearchBy)

                    If Not IsNothing(searchTextResults) AndAlso searchTextResults.Count > 0 Then

                        is_search_result_found = True

                        readerPage.PageNumber = i
                        gIncrementalSearchStarted = False
                        Call Find_Text(pSearchBy)
                        Exit For

                    End If

                Next

                'Önceki sayfalarda ara
                If is_search_result_found = False Then
                    For i As Integer = 0 To readerPage.PageNumber - 1

                        searchTextResults = pdfDocument.Pages(i).SearchText(pSearchBy)

                        If Not IsNothing(searchTextResults) AndAlso searchTextResults.Count > 0 Then

                            is_search_result_found = True

                            readerPage.PageNumber = i
                            gIncrementalSearchStarted = False
                            Call Find_Text(pSearchBy)
                            Exit For

                        End If

                    Next
                End If

                ' Returns False only when no other page holds the term.
                If is_search_result_found = False Then Return False

            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' registeredSuccess is fixed at True here, so the first resource message is the one always
    ''' shown.
    ''' </summary>
    Private Sub itemRegisterExtension_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim registeredSuccess As Boolean = True

        If registeredSuccess Then
            Call Show_Message(My.Resources.solviTra_uzantısı_uygulama_ile0)
        Else
            Call Show_Message(My.Resources.solviTra_uzantısı_uygulama_ile)
        End If

    End Sub

    ''' <summary>
    ''' Each tick calls Handle_Privileges(True) again, so privilege changes take effect while the
    ''' form is open.
    ''' </summary>
    Private Sub tmrSecurity_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrSecurity.Tick

        Call Handle_Privileges(True)

    End Sub

    ''' <summary>
    ''' The dialog offers page ranges and the current page but not a selection. The log text is the
    ''' printer name, a range part and the copy count. For example, printer P1 with pages 2 to 5 and
    ''' 3 copies gives "P1 (2-5) 3" followed by the _Kopya resource. The current page is logged
    ''' one-based.
    ''' </summary>
    Private Sub btnPrint_Click(sender As System.Object, e As System.EventArgs) Handles btnPrint.Click
        PrintDialog1.AllowSomePages = True
        PrintDialog1.AllowCurrentPage = True
        PrintDialog1.AllowSelection = False

        If PrintDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim result_message As String

            Dim log_str As String = ""

            log_str &= PrintDialog1.PrinterSettings.PrinterName
            If PrintDialog1.PrinterSettings.PrintRange = Printing.PrintRange.AllPages Then
                log_str &= My.Resources._Tüm_Sayfalar
            ElseIf PrintDialog1.PrinterSettings.PrintRange = Printing.PrintRange.CurrentPage Then
                log_str &= " (" & (readerPage.PageNumber + 1).ToString() & My.Resources._Sayfa
            ElseIf PrintDialog1.PrinterSettings.PrintRange = Printing.PrintRange.SomePages Then
                log_str &= " (" & PrintDialog1.PrinterSettings.FromPage.ToString() & "-" & PrintDialog1.PrinterSettings.ToPage.ToString() & ")"
            End If
            log_str &= " " & PrintDialog1.PrinterSettings.Copies.ToString() & My.Resources._Kopya

            ' Passed through Encrypt_Global_Key and EncodeQueryString, then sent as the LOGDATA
            ' field.
            log_str = "LOGDATA=" & EncodeQueryString(Encrypt_Global_Key(log_str), False, False)

            result_message = ""
            ' Printing goes ahead only if Post_Log_Data returns True; on failure result_message is
            ' shown and nothing is printed. The second argument is True here and False on save.
            If Not Post_Log_Data(log_str, True, result_message) Then
                MessageBox.Show(result_message, My.Resources.Hata, Telerik.WinControls.RadMessageIcon.[Error])
                Exit Sub
            End If

            ' Printing.
            Dim printSettings As New O2S.Components.PDFView4NET.Printing.PDFPrintSettings(PrintDialog1.PrinterSettings)
            ' Each page is scaled to the printable area, and gTitle names the spooled job.
            printSettings.PageScaling = O2S.Components.PDFView4NET.Printing.PageScaling.FitToPrintableArea ' fit document to paper
            printSettings.DocumentName = gTitle
            'next line sends document into print
            pdfDocument.Print(printSettings)
        End If
    End Sub

    ''' <summary>
    ''' The menu items click the buttons, so they follow the same logging path as the buttons.
    ''' </summary>
    Private Sub itemSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles itemSave.Click
        btnSave.PerformClick()
    End Sub
    Private Sub itemPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles itemPrint.Click
        btnPrint.PerformClick()
    End Sub

    ''' <summary>
    ''' Save also logs before writing. The logged text is only the chosen path, which is stored in
    ''' savePath.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click

        Dim sfd As New SaveFileDialog
        Dim log_str As String

        sfd.Filter = "PDF Dosyası (*.pdf)|"
        sfd.FilterIndex = 0
        sfd.RestoreDirectory = True

        If sfd.ShowDialog() = DialogResult.OK Then

            Dim savePath As String = sfd.FileName
            ' The check trims and lowercases the name, so "C:\out" becomes "C:\out.pdf" and
            ' "a.PDF" is kept as it is.
            If Not savePath.ToLower().Trim().EndsWith(".pdf") Then
                savePath &= ".pdf"
            End If

            log_str = "LOGDATA=" & EncodeQueryString(Encrypt_Global_Key(savePath), False, False)

            Dim result_message As String = ""

            If Not Post_Log_Data(log_str, False, result_message) Then

                MessageBox.Show(result_message, My.Resources.Hata, Telerik.WinControls.RadMessageIcon.[Error])
                Exit Sub

            End If

            ' The file is written only after the log post succeeded.
            pdfDocument.Save(savePath)

        End If

    End Sub

    ''' <summary>
    ''' Only annotations that pass Is_SafeVision_Markup and are not redactions are touched;
    ''' redactions keep their flags. Hiding replaces Flags with Hidden alone, and showing sets
    ''' gDefaultAnnotationsFlags on every one, so each annotation's own earlier flags are not kept.
    ''' </summary>
    Private Sub Toggle_All_Annotations(ByVal is_visible As Boolean)

        For Each objPage As O2S.Components.PDFView4NET.PDFPage In pdfDocument.Pages
            For Each objAnnotation As O2S.Components.PDFView4NET.Annotations.PDFAnnotation In objPage.Annotations
                If Is_SafeVision_Markup(objAnnotation) Then
                    If Not Is_Redaction_Type(objAnnotation) Then
                        If Not is_visible Then
                            objAnnotation.Flags = O2S.Components.PDFView4NET.Annotations.PDFAnnotationFlags.Hidden
                        Else
                            objAnnotation.Flags = gDefaultAnnotationsFlags
                        End If
                    End If
                End If
            Next
        Next

        readerPage.Refresh()

        ' When hiding, the draw tab's enabled state is saved in its Tag before the tab is
        ' disabled. When showing, a missing or empty Tag counts as True, and the stamp tab takes
        ' the draw tab's result; the stamp tab is changed only on show.
        If Not is_visible Then
            ribTabDraw.Tag = ribTabDraw.Enabled
            ribTabDraw.Enabled = False
        Else

            If IsNothing(ribTabDraw.Tag) OrElse ribTabDraw.Tag.ToString() = "" Then
                ribTabDraw.Tag = True
            End If

            ribTabDraw.Enabled = Convert.ToBoolean(ribTabDraw.Tag) AndAlso gAddAnnotationButtonEnabled
            ribTabStamp.Enabled = ribTabDraw.Enabled

        End If

        ' The status note is refreshed after every toggle.
        Call Set_Status_Note()

    End Sub
    ''' <summary>
    ''' Removes markup that is not a redaction from every page and records each affected page index
    ''' once. Redactions are never removed here and gRedactions_Modified is left alone.
    ''' </summary>
    Private Sub Remove_All_Annotations()

        For i As Integer = 0 To pdfDocument.Pages.Count - 1

            Dim objPage As O2S.Components.PDFView4NET.PDFPage = pdfDocument.Pages(i)

            ' Runs backwards so RemoveAt(j) only shifts items already visited. For example, with
            ' three matches, removing index 2 and then 1 leaves index 0 still valid.
            For j As Integer = objPage.Annotations.Count - 1 To 0 Step -1
                If Is_SafeVision_Markup(objPage.Annotations(j)) Then
                    If Not Is_Redaction_Type(objPage.Annotations(j)) Then
                        objPage.Annotations.RemoveAt(j)
                        gAnnotations_Modified = True
                        If Not gAnnotations_InThisSession_Deleted.Contains(i) Then gAnnotations_InThisSession_Deleted.Add(i)
                    End If
                End If
            Next

        Next

        readerPage.Refresh()

    End Sub

    ''' <summary>
    ''' Clears the arrow and stamp choice so the next click does not add another annotation. Stamps
    ''' are resized to NOTE_SIZE square. The new annotation is recorded and marks either redactions
    ''' or annotations as modified, depending on Is_Redaction_Type.
    ''' </summary>
    Private Sub readerPage_AfterAnnotationAdd(sender As System.Object, e As O2S.Components.PDFView4NET.AfterAnnotationAddEventArgs) Handles readerPage.AfterAnnotationAdd
        gArrowSelected = False
        gSelectedStamp = enumStamps.NONE

        If e.Annotation.Type = O2S.Components.PDFView4NET.Annotations.PDFAnnotationType.Stamp Then
            Dim stampAnnot As O2S.Components.PDFView4NET.Annotations.PDFStampAnnotation
            stampAnnot = CType(e.Annotation, O2S.Components.PDFView4NET.Annotations.PDFStampAnnotation)

            stampAnnot.PDFRectangle.Width = NOTE_SIZE
            stampAnnot.PDFRectangle.Height = NOTE_SIZE
        End If

        gAnnotations_InThisSession_Created.Add(e.Annotation)
        If Is_Redaction_Type(e.Annotation) Then
            gRedactions_Modified = True
        Else
            gAnnotations_Modified = True
        End If
    End Sub
    Private Sub reader_OnPageChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles readerPage.PageNumberChanged

        ' PageNumber is zero-based, so the box shows it plus 1.
        txtPageNo.Text = (readerPage.PageNumber + 1).ToString()
        ' Set to -1 so the first button click after a page change works out the annotations on the
        ' new page.
        gMostRecentlyFoundAnnotationPageNo = -1 ' Page değiştikten sonra ilk buton click da aktif sayfadaki annotation lar hesaplansın..
        gMostRecentlyFoundRedactionPageNo = -1

    End Sub
    ''' <summary>
    ''' Maps a stamp type to the image held by the matching picture box; NONE or any unlisted value
    ''' returns Nothing.
    ''' </summary>
    Private Function Get_Stamp_Image(ByVal stamp_type As enumStamps) As Image
        If stamp_type = enumStamps.APPROVED Then
            Return imgApproved.Image
        ElseIf stamp_type = enumStamps.ATTENTION Then
            Return imgAttention.Image
        ElseIf stamp_type = enumStamps.DRAFT Then
            Return imgDraft.Image
        ElseIf stamp_type = enumStamps.FINAL Then
            Return imgFinal.Image
        ElseIf stamp_type = enumStamps.PRIVATE Then
            Return imgPrivate.Image
        ElseIf stamp_type = enumStamps.REJECTED Then
            Return imgRejected.Image
        ElseIf stamp_type = enumStamps.SECRET Then
            Return imgSecret.Image
        ElseIf stamp_type = enumStamps.CONTROLLED_COPY Then
            Return imgControlledCopy.Image
        ElseIf stamp_type = enumStamps.FYI Then
            Return imgFYI.Image
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Only stamp annotations whose IconName is "note" react to a double-click; the text and
    ''' free-text branches do nothing. The note's contents and author are loaded into
    ''' frmTextAnnotationDetails.
    ''' </summary>
    Private Sub readerPage_AnnotationDoubleClick(ByVal sender As Object, ByVal e As O2S.Components.PDFView4NET.AnnotationClickEventArgs) Handles readerPage.AnnotationDoubleClick

        If TypeOf e.Annotation Is O2S.Components.PDFView4NET.Annotations.PDFTextAnnotation Then

        ElseIf TypeOf e.Annotation Is O2S.Components.PDFView4NET.Annotations.PDFFreeTextAnnotation Then

        ElseIf TypeOf e.Annotation Is O2S.Components.PDFView4NET.Annotations.PDFStampAnnotation Then


            ' NOT
            Dim note As O2S.Components.PDFView4NET.Annotations.PDFStampAnnotation
            note = CType(e.Annotation, O2S.Components.PDFView4NET.Annotations.PDFStampAnnotation)

            If note.IconName = "note" Then

                Dim frmTextAnnotationDetailsInstance As New frmTextAnnotationDetails

                With note
                    With frmTextAnnotationDetailsInstance
                        .txtContents.Text = note.Contents
                        .lblUserName.Text = note.Author

                        ' gReadonly is cleared only when bit 512 of gPrivileges is set; otherwise
                        ' the form keeps its own setting.
                        If (gPrivileges And enumPrivilege.privAnnotate) > 0 Then
                            .gReadonly = False
                        End If

                        ' Closing without OK leaves the note unchanged.
                        If .ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then
                            Exit Sub
                        End If

                        ' Only a change reported by CompareTo writes the text back and marks
                        ' annotations as modified.
                        If .txtContents.Text.CompareTo(note.Contents) <> 0 Then
                            gAnnotations_Modified = True
                            note.Contents = .txtContents.Text
                        End If
                    End With
                End With

            End If

            Exit Sub

        End If

    End Sub

End Class
