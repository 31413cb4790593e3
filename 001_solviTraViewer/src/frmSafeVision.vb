' Runs a protected document viewer form. On start it reads a ticket file named by the first
' command-line argument and splits it into a privilege bitmask, server URLs, a decryption key and
' a download location. It then downloads the encrypted PDF, decrypts it in memory and shows it.
' Annotations and redactions are fetched from their own server URLs, tracked as dirty through
' gAnnotations_Modified and gRedactions_Modified, and posted back serialised with their page
' indexes. The gPrivileges bitmask, set only by Get_URL_to_Download_File, gates the toolbar
' through Handle_Privileges, and a three-second timer reapplies it; printing and saving first post
' a log entry and stop unless the server answers OK.
Imports O2S.Components
Imports O2S.Components.PDFView4NET
Imports O2S.Components.PDFView4NET.Annotations
Imports O2S.Components.PDFView4NET.Text
Imports O2S.Components.PDFView4NET.Printing
Imports System.IO


Public Class frmSafeVision
    Inherits Telerik.WinControls.UI.RadRibbonForm

    Public Declare Sub SHChangeNotify Lib "shell32.dll" (ByVal wEventId As Integer, ByVal uFlags As Integer, ByVal dwItem1 As Integer, ByVal dwItem2 As Integer)
    Const SOLVITRA_FLAG As Integer = 2048
    ''' <summary>
    ''' Marker kept in a square annotation's Contents. Is_Redaction_Type and
    ''' readerPage_AnnotationClick treat a square whose text is exactly this as a redaction, and
    ''' pageView_BeforeAnnotationAdd writes it while gRedactionMode is set.
    ''' </summary>
    Const REDACTION_CONTENT As String = "__redaction__"
    Const VIEWER_TICKET_EXTENSION As String = ".envt"
    Const VIEWER_DOCUMENT_EXTENSION As String = ".envd"
    ''' <summary>
    ''' Number of leading ticket characters that form the delimiter line in
    ''' Get_URL_to_Download_File. A shorter ticket makes Substring throw, and that function's Catch
    ''' turns the exception into an empty result.
    ''' </summary>
    Const VIEWER_DELIMITER_LENGTH As Integer = 30

    Dim lastX As Integer = -1
    Dim lastY As Integer = -1
    Dim is_vertical_scrolling As Boolean = False
    Dim is_horizontal_scrolling As Boolean = False

    Private Enum enViewModes
        FIT_WIDTH = 1
        FIT_HEIGHT = 2
        FIT_ALL = 3
        NONE = 4
    End Enum

    ''' <summary>
    ''' Remembered fit mode. The Resize handler re-clicks the matching fit button so the fit is
    ''' recomputed for the new size, and any manual zoom sets this back to NONE.
    ''' </summary>
    Dim view_mode As enViewModes = enViewModes.NONE
    Dim last_search_value As String = ""

    ''' <summary>
    ''' Designer position of pnlToolbar, captured in Load. Resize offsets from this fixed value when
    ''' maximised, so the offset never accumulates.
    ''' </summary>
    Dim gOriginalToolbarTop As Integer = 55

    ''' <summary>
    ''' Privilege bitmask from the ticket, tested bit by bit against enumViewerPrivileges. Zero is
    ''' also the value when parsing fails, and it leaves every privilege-gated control off.
    ''' </summary>
    Dim gPrivileges As Integer = 0
    ''' <summary>
    ''' Decryption key exactly as it appears in the ticket. Get_File decrypts it only at the moment
    ''' it decrypts the downloaded document.
    ''' </summary>
    Dim gKey As String = ""
    Dim gTitle As String = ""

    Dim gAnnotationChangePostingURL As String = ""
    Dim gRedactionChangePostingURL As String = ""

    ''' <summary>
    ''' Taken from the ticket without decryption, unlike the posting URLs. An empty value makes
    ''' Get_Markup_Data skip that fetch.
    ''' </summary>
    Dim gGetAnnotationDataURL As String = ""
    Dim gGetRedactionDataURL As String = ""

    ''' <summary>
    ''' Decrypted URL that Post_Log_Data posts print and save records to, with an LT query parameter
    ''' appended.
    ''' </summary>
    Dim gLogDataPostingURL As String = ""
    ''' <summary>
    ''' Decrypted version descriptor in the form Validate_Version parses: two parts separated by
    ''' '^', each split on '|'.
    ''' </summary>
    Dim gVersionInfo As String = ""
    Dim gAuthor As String = ""

    ''' <summary>
    ''' True while the next square drawn is to become a redaction. btnAddRedaction and
    ''' btnEditRedaction set it, and adding any annotation clears it.
    ''' </summary>
    Dim gRedactionMode As Boolean = False
    ''' <summary>
    ''' Stamp chosen by the stamp buttons. pageView_BeforeAnnotationAdd builds the stamp picture
    ''' from this value, so it is set before stamp mode is entered.
    ''' </summary>
    Dim gSelectedStamp As enumStamps = enumStamps.NONE

    Dim gColAnnotations As List(Of PDFAnnotation)
    Dim gArrowSelected As Boolean = False
    ''' <summary>
    ''' Flags given to redactions when they are shown. Set_Reader_Properties widens them to
    ''' read-only and locked when PRIV_REMOVE_REDACTIONS is missing, and Toggle_All_Redactions
    ''' restores whatever is stored here.
    ''' </summary>
    Dim gDefaultRedactionFlags As Annotations.PDFAnnotationFlags = Annotations.PDFAnnotationFlags.Print
    ''' <summary>
    ''' Same as the redaction defaults, but for non-redaction markup; Set_Reader_Properties widens
    ''' them when PRIV_EDIT_ANN is missing.
    ''' </summary>
    Dim gDefaultAnnotationsFlags As Annotations.PDFAnnotationFlags = Annotations.PDFAnnotationFlags.Print

    ''' <summary>
    ''' Annotation under the last context menu. itemDelete_Click acts on it and clears it
    ''' afterwards.
    ''' </summary>
    Dim gSelectedAnnotation As PDFAnnotation = Nothing
    ''' <summary>
    ''' Page index that btnNextAnnotation_Click reached last, so the next click moves past that
    ''' page. Any page change resets it to -1.
    ''' </summary>
    Dim gMostRecentlyFoundAnnotationPageNo As Integer = -1

    ''' <summary>
    ''' Annotations added since the document opened. The context-menu and delete checks let a user
    ''' remove these even without the edit or remove privilege.
    ''' </summary>
    Dim gAnnotationsCreatedInThisSession As New List(Of PDFAnnotation)
    ''' <summary>
    ''' Dirty flags set by the add, move, resize and delete handlers. Post_Changes_to_Server posts
    ''' only the sets whose flag is on and clears both flags only after a successful post.
    ''' </summary>
    Dim gAnnotations_Modified As Boolean = False
    Dim gRedactions_Modified As Boolean = False

    ''' <summary>
    ''' Set when the close prompt asks to save, so no success message appears during closing.
    ''' itemPostChanges_Click resets it after a successful post.
    ''' </summary>
    Dim gDoNotShowMsgAfterSave As Boolean = False
    ''' <summary>
    ''' Decrypted search text from the ticket. When it is not empty, the Shown handler runs it as a
    ''' search right after loading.
    ''' </summary>
    Dim gSearchBy As String = ""


    ''' <summary>
    ''' Bit values combined in gPrivileges. For example, a mask of 40 (8 Or 32) enables saving and
    ''' printing and nothing else.
    ''' </summary>
    Private Enum enumViewerPrivileges
        PRIV_SAVE = 8
        PRIV_PRINT = 32
        PRIV_VIEW_ANN = 128
        PRIV_EDIT_ANN = 512
        PRIV_CREATE_ANN = 2048
        PRIV_CREATE_REDACTIONS = 4096
        PRIV_REMOVE_REDACTIONS = 8192
        PRIV_VIEW_WITHOUT_REDACTIONS = 16384
    End Enum

    ''' <summary>
    ''' Stamp choices. Get_Stamp_Image maps each value except NONE to a picture box image.
    ''' </summary>
    Private Enum enumStamps
        NONE = 0
        APPROVED = 1
        REJECTED = 2
        [PRIVATE] = 3
        SECRET = 4
        DRAFT = 5
        FINAL = 6
        ATTENTION = 7
        CONTROLLED_COPY = 8
        FYI = 9
    End Enum
    ''' <summary>
    ''' Sets the Telerik theme through ThemeResolutionService, which applies it to the whole
    ''' application, not only this form.
    ''' </summary>
    Private Sub ChangeApplicationTheme(ByVal themeName As String)
        Telerik.WinControls.ThemeResolutionService.ApplicationThemeName = themeName
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ChangeApplicationTheme("Windows7")
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Fills the theme submenu with one item per theme. Each name serves as both the caption and
    ''' the Tag that themeMenuItem_Click applies.
    ''' </summary>
    Private Sub PopulateTelerikThemes()
        CreateThemeMenuItem(itemChangeTheme, "Default", "Default")
        CreateThemeMenuItem(itemChangeTheme, "Aqua", "Aqua")
        CreateThemeMenuItem(itemChangeTheme, "Office2013Dark", "Office2013Dark")
        CreateThemeMenuItem(itemChangeTheme, "Office2013Light", "Office2013Light")
        CreateThemeMenuItem(itemChangeTheme, "TelerikMetro", "TelerikMetro")
        CreateThemeMenuItem(itemChangeTheme, "VisualStudio2012Dark", "VisualStudio2012Dark")
        CreateThemeMenuItem(itemChangeTheme, "VisualStudio2012Light", "VisualStudio2012Light")
        CreateThemeMenuItem(itemChangeTheme, "Windows7", "Windows7")
        CreateThemeMenuItem(itemChangeTheme, "Windows8", "Windows8")

    End Sub

    Private Sub CreateThemeMenuItem(ByVal parentMenu As Telerik.WinControls.UI.RadMenuItem, ByVal menuName As String, themeName As String)
        Dim item As New Telerik.WinControls.UI.RadMenuItem(menuName, themeName)
        AddHandler item.Click, New EventHandler(AddressOf themeMenuItem_Click)
        parentMenu.Items.Add(item)
    End Sub

    ''' <summary>
    ''' The item's Tag holds the theme name passed as the second constructor argument in
    ''' CreateThemeMenuItem.
    ''' </summary>
    Private Sub themeMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim currentItem As Telerik.WinControls.UI.RadMenuItem = DirectCast(sender, Telerik.WinControls.UI.RadMenuItem)
        Telerik.WinControls.ThemeResolutionService.ApplicationThemeName = currentItem.Tag
    End Sub


    ''' <summary>
    ''' Prompts only when unsaved markup exists. Yes posts through itemPostChanges with the success
    ''' message suppressed and then lets the form close; Cancel keeps the form open; No closes it
    ''' and discards the changes.
    ''' </summary>
    Private Sub frmSafeVision_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If gAnnotations_Modified = True OrElse gRedactions_Modified = True Then
            Dim lResult As MsgBoxResult = MsgBox(My.Resources.Çıkmadan_önce_yapılan_dipnot_d, MsgBoxStyle.YesNoCancel, My.Resources.SafeVision)
            If lResult = MsgBoxResult.Yes Then
                gDoNotShowMsgAfterSave = True
                ' PerformClick runs the post handler before this handler returns, and the form
                ' then closes whatever the outcome of the post.
                itemPostChanges.PerformClick()
            ElseIf lResult = MsgBoxResult.Cancel Then
                e.Cancel = True
            End If
        End If
    End Sub


    ''' <summary>
    ''' Prepares the ribbon and tooltips. A first argument of REGISTER closes the form at once, and
    ''' with no arguments Item(0) throws, which also closes the form.
    ''' </summary>
    Private Sub frmSafeVision_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ribSafeVision.OptionsButton.Visibility = Telerik.WinControls.ElementVisibility.Collapsed
        ribSafeVision.ExitButton.Visibility = Telerik.WinControls.ElementVisibility.Collapsed
        ribSafeVision.RibbonBarElement.ApplicationMenuRightColumnWidth = 0


        pdfDocument.SerialNumber = "PDFVIEW4NET-SERIAL-NUMBER"

        ' The REGISTER check after this block runs whatever this setting says; the setting only
        ' decides whether the check also runs here first.
        If My.Settings.REGISTER_FROM_SETTINGS = True Then

        Else
            Try
                If My.Application.CommandLineArgs.Item(0) = "REGISTER" Then
                    Me.Close()
                    Exit Sub
                End If
            Catch ex As Exception
                Me.Close()
            End Try
        End If

        Try
            If My.Application.CommandLineArgs.Item(0) = "REGISTER" Then
                Me.Close()
                Exit Sub
            End If
        Catch ex As Exception
            Me.Close()
        End Try

        gOriginalToolbarTop = pnlToolbar.Top

        ' Runs before the ticket is read, while gPrivileges is still zero, so every gated control
        ' starts disabled until Get_URL_to_Download_File calls this again.
        Handle_Privileges(False)
        txtPageNo.Text = "1"
        lblStatus.Text = My.Resources.Hazır
        Me.Text = My.Resources.solviTra_Title0
        btnSave.ButtonElement.ToolTipText = My.Resources.PDF_Olarak_Kaydet
        btnPrint.ButtonElement.ToolTipText = My.Resources.Yazdır
        btnRotateLeft.ButtonElement.ToolTipText = My.Resources.Sola_90_Derece_Çevir
        btnRotateRight.ButtonElement.ToolTipText = My.Resources.Sağa_90_Derece_Çevir
        btnFitWidth.ButtonElement.ToolTipText = My.Resources.Sayfa_Genişliğinde_Göster
        btnFitHeight.ButtonElement.ToolTipText = My.Resources.Sayfa_Yüksekliğinde_Göster
        btnFitAll.ButtonElement.ToolTipText = My.Resources.Sayfanın_Tamamını_Göster
        btnZoomIn.ButtonElement.ToolTipText = My.Resources.Yaklaştır
        btnZoomOut.ButtonElement.ToolTipText = My.Resources.Uzaklaştır
        btnFirst.ButtonElement.ToolTipText = My.Resources.İlk_Sayfaya_Git
        btnPrevious.ButtonElement.ToolTipText = My.Resources.Önceki_Sayfaya_Git
        btnNext.ButtonElement.ToolTipText = My.Resources.Sonraki_Sayfaya_Git
        btnLast.ButtonElement.ToolTipText = My.Resources.Son_Sayfaya_Git
        btnSearch.ButtonElement.ToolTipText = My.Resources.Ara
        btnToggleAnnotations.ButtonElement.ToolTipText = My.Resources.Dipnotları_Göster_Sakla
        btnRemoveAllAnnotations.ButtonElement.ToolTipText = My.Resources.Tüm_Dipnotları_Sil
        btnNextAnnotation.ButtonElement.ToolTipText = My.Resources.Dipnot_İçeren_Sonraki_Sayfaya_
        btnAddRedaction.ButtonElement.ToolTipText = My.Resources.Gizleme_Ekle
        btnEditRedaction.ButtonElement.ToolTipText = My.Resources.Gizlemeyi_Değiştir
        btnToggleRedactions.ButtonElement.ToolTipText = My.Resources.Gizlemeleri_Göster_Sakla


    End Sub
    ''' <summary>
    ''' When set, Show_Splash_Screen does nothing.
    ''' </summary>
    Friend Shared gRegisterOnly As Boolean = False
    Shared gSplash As frmSplashScreen = Nothing
    ''' <summary>
    ''' Shared, so it can be called without a form instance. DoEvents lets the splash paint before
    ''' the loading work blocks the UI thread.
    ''' </summary>
    Friend Shared Sub Show_Splash_Screen()
        If gRegisterOnly = True Then
            Exit Sub
        End If

        gSplash = New frmSplashScreen()
        gSplash.TopMost = False
        gSplash.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Closes the splash, if one is open, before the message box appears, so the box is not shown
    ''' alongside it.
    ''' </summary>
    Private Sub Show_Message(ByVal pMessage As String)
        If Not IsNothing(gSplash) Then
            gSplash.Close()
        End If
        MsgBox(pMessage)
    End Sub
    ''' <summary>
    ''' Drives startup. The first argument is the ticket path; Get_URL_to_Download_File parses it
    ''' and fills the globals, Get_File downloads and displays the document, and the ticket's
    ''' optional search runs last. Each failure closes the form, and the Finally closes the splash
    ''' on every path.
    ''' </summary>
    Private Sub frmSafeVision_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Try
            Dim lCommandLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
            Dim lTicketPath As String = String.Empty
            If (lCommandLineArgs.Count < 1) Then
                Show_Message(My.Resources.solviTra_SafeVision_için_gerek)
                Me.Close()
                Return
            End If

            lTicketPath = lCommandLineArgs.Item(0)
            Application.DoEvents()

            Application.DoEvents()
            Dim lURLtoPDF As String = ""
            ' lVersionError separates a version rejection from a bad ticket, and
            ' lrefVersionErrorDisplayed stops a second message when Validate_Version has already
            ' shown one.
            Dim lVersionError As Boolean = False
            Dim lrefVersionErrorDisplayed As Boolean = False
            lVersionError = False
            lrefVersionErrorDisplayed = False
            lURLtoPDF = Get_URL_to_Download_File(lTicketPath, lVersionError, lrefVersionErrorDisplayed)

            If lVersionError = True Then
                If lrefVersionErrorDisplayed = False Then
                    Show_Message(My.Resources.solviTra_SafeVision_versiyon_b)
                End If
                Me.Close()
                Return
            End If

            ' An empty result covers every other parse failure, including a ticket file that could
            ' not be read.
            If (lURLtoPDF = "") Then
                Show_Message(My.Resources.solviTra_SafeVision_Ticket_dos)
                Me.Close()
                Return
            End If

            ' Get_File shows its own messages, so only the splash is closed here.
            If Get_File(lURLtoPDF) = False Then
                If Not IsNothing(gSplash) Then
                    gSplash.Close()
                End If
                Me.Close()
                Return
            End If

            ' Fills the search box and runs the ticket's search, so the viewer opens on the first
            ' match.
            If gSearchBy <> "" Then
                txtSearch.Text = gSearchBy
                Find_Text(gSearchBy)
            End If

            If Not IsNothing(gSplash) Then
                gSplash.Close()
            End If
            ribSafeVision.Text = My.Resources.solviTra_SafeVision + gTitle
        Catch ex As Exception
            Show_Message(ex.Message)
        Finally
            If Not IsNothing(gSplash) Then
                gSplash.Close()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Maps each privilege bit onto controls. For example, PRIV_VIEW_ANN (128) only shows the
    ''' annotation panel, while PRIV_CREATE_ANN (2048) enables adding. The timer calls this with
    ''' True every three seconds, which reapplies the enabled states but leaves the saved
    ''' g...ButtonEnabled snapshot alone.
    ''' </summary>
    Private Sub Handle_Privileges(ByVal pCalledFromTimer As Boolean)
        pnlDisabled.Enabled = True

        btnPrint.Enabled = (gPrivileges And enumViewerPrivileges.PRIV_PRINT) > 0
        itemPrint.Enabled = btnPrint.Enabled

        btnSave.Enabled = (gPrivileges And enumViewerPrivileges.PRIV_SAVE) > 0
        itemSave.Enabled = btnSave.Enabled

        pnlAnnotations.Visible = (gPrivileges And enumViewerPrivileges.PRIV_VIEW_ANN) > 0
        btnAnnotations.Enabled = (gPrivileges And enumViewerPrivileges.PRIV_CREATE_ANN) > 0

        btnRemoveAllAnnotations.Enabled = (gPrivileges And enumViewerPrivileges.PRIV_EDIT_ANN) > 0
        btnToggleAnnotations.Enabled = (gPrivileges And enumViewerPrivileges.PRIV_EDIT_ANN) > 0


        ' The redaction panel shows if any of the three redaction bits is set. 4096 Or 8192 Or
        ' 16384 is 28672, so a mask of 16384 alone shows the panel with only the toggle button
        ' enabled.
        pnlRedaction.Visible = ((gPrivileges And (enumViewerPrivileges.PRIV_CREATE_REDACTIONS Or enumViewerPrivileges.PRIV_REMOVE_REDACTIONS _
            Or enumViewerPrivileges.PRIV_VIEW_WITHOUT_REDACTIONS)) > 0)
        btnAddRedaction.Enabled = (gPrivileges And enumViewerPrivileges.PRIV_CREATE_REDACTIONS) > 0
        btnEditRedaction.Enabled = (gPrivileges And enumViewerPrivileges.PRIV_REMOVE_REDACTIONS) > 0
        btnToggleRedactions.Enabled = (gPrivileges And enumViewerPrivileges.PRIV_VIEW_WITHOUT_REDACTIONS) > 0

        ' Enabled when any of the edit, create-annotation, create-redaction or remove-redaction
        ' bits is set.
        itemPostChanges.Enabled = Can_Post_Changes()

        ' Snapshot taken only on non-timer calls. Toggle_All_Annotations and Toggle_All_Redactions
        ' combine it with each button's Tag when they turn markup back on.
        If pCalledFromTimer = False Then
            gAddAnnotationButtonEnabled = btnAnnotations.Enabled
            gRemoveAllAnnotationsButtonEnabled = btnRemoveAllAnnotations.Enabled
            gToggleAnnotationsButtonEnabled = btnToggleAnnotations.Enabled

            gAddRedactionButtonEnabled = btnAddRedaction.Enabled
            gEditRedactionButtonEnabled = btnEditRedaction.Enabled
            gToggleRedactionsButtonEnabled = btnToggleRedactions.Enabled
        End If
    End Sub

    ''' <summary>
    ''' Parses the ticket file and returns the document's download location, or an empty string on
    ''' any failure. Along the way it fills the globals, including gPrivileges, and deletes the
    ''' ticket once parsing succeeds. pVersionError is set only when Validate_Version refuses to
    ''' run.
    ''' </summary>
    Private Function Get_URL_to_Download_File(ByVal pTicketPath As String, _
                                              ByRef pVersionError As Boolean, _
                                              ByRef prefVersionErrorDisplayed As Boolean) As String
        Try
            prefVersionErrorDisplayed = False
            pVersionError = False

            Dim lLine As String
            Dim lKey As String
            Dim lPrivData As String
            Dim lSolvitra As String
            Dim lCheck As String
            Dim lEncryptedKey As String = ""

            ' ReadAllText throws for a missing file, and the outer Catch turns that into an empty
            ' result.
            Dim lContent As String = My.Computer.FileSystem.ReadAllText(pTicketPath)

            If (IsNothing(lContent) OrElse lContent.Length = 0) Then
                Return ""
            End If

            ' The first VIEWER_DELIMITER_LENGTH characters act as a delimiter line. Each reversed
            ' copy of it inside the content is replaced with '=', and the line passed through
            ' Encrypt_Global_Key becomes the separator the remaining fields are split on.
            lLine = lContent.Substring(0, VIEWER_DELIMITER_LENGTH)
            lContent = lContent.Replace(StrReverse(lLine), "=")

            lKey = TELRATEC.Utilities.Encrypt_Global_Key(lLine)

            Dim lKonum As String
            Dim arr As String()
            arr = Split(lContent, lKey)

            ' Fields by index: 0 is the check value, 1 the encrypted 'privileges#location', 2 the
            ' document key, 3 the title, 4 the author, 5 and 6 the annotation post and get URLs, 7
            ' and 8 the redaction post and get URLs, 9 the search text, 10 the log URL, 11 the
            ' version info, and 12 a value that must not be blank. Reading an index the array
            ' lacks throws, and the Catch turns that into an empty result.
            If arr.Length < 11 Then
                Return ""
            End If


            ' Kept encrypted here; Get_File decrypts it when it decrypts the document.
            gKey = arr(2)
            lCheck = arr(0)
            lSolvitra = arr(12)

            gTitle = TELRATEC.Utilities.Decrypt_Global_Key(arr(3))

            gAuthor = TELRATEC.Utilities.Decrypt_Global_Key(arr(4))
            gAnnotationChangePostingURL = arr(5)
            gGetAnnotationDataURL = arr(6)
            ' Empty fields stay as they are instead of being passed to Decrypt_Global_Key.
            If (gAnnotationChangePostingURL <> "") Then
                gAnnotationChangePostingURL = TELRATEC.Utilities.Decrypt_Global_Key(gAnnotationChangePostingURL)
            End If


            gRedactionChangePostingURL = arr(7)
            gGetRedactionDataURL = arr(8)
            If gRedactionChangePostingURL <> "" Then
                gRedactionChangePostingURL = TELRATEC.Utilities.Decrypt_Global_Key(gRedactionChangePostingURL)
            End If

            gSearchBy = arr(9)
            If gSearchBy <> "" Then
                gSearchBy = TELRATEC.Utilities.Decrypt_Global_Key(arr(9))
            End If

            gLogDataPostingURL = arr(10)
            If (gLogDataPostingURL <> "") Then
                gLogDataPostingURL = TELRATEC.Utilities.Decrypt_Global_Key(gLogDataPostingURL)
            End If
            gVersionInfo = arr(11)
            If gVersionInfo <> "" Then
                gVersionInfo = TELRATEC.Utilities.Decrypt_Global_Key(gVersionInfo)
            End If


            ' The key, the check value and the final field must all be non-blank before the
            ' version is checked.
            If IsNothing(gKey) OrElse gKey.Trim() = "" Then
                Return ""
            End If


            If IsNothing(lCheck) OrElse lCheck.Trim() = "" Then
                Return ""
            End If
            If IsNothing(lSolvitra) OrElse lSolvitra.Trim() = "" Then
                Return ""
            End If

            ' Checked before the privileges are read, so a rejected version leaves gPrivileges
            ' unchanged.
            If Validate_Version(gVersionInfo, prefVersionErrorDisplayed) = False Then
                pVersionError = True
                Return ""
            End If


            ' Field 1 decrypts to the privilege number, a '#', and then the location. For example,
            ' a value starting '40#' gives gPrivileges 40, and the part after the '#' is returned.
            lEncryptedKey = arr(1)

            lLine = TELRATEC.Utilities.Decrypt_Global_Key(lEncryptedKey)

            arr = Split(lLine, "#")

            Try
                ' A non-numeric value leaves gPrivileges at 0, so the document still opens but
                ' with every gated feature disabled.
                gPrivileges = Convert.ToInt32(arr(0))
            Catch ex As Exception
                gPrivileges = 0
            End Try

            ' If the decrypted value has no '#', reading arr(1) throws, and the outer Catch turns
            ' that into an empty result.
            lKonum = arr(1)

            If IsNothing(lKonum) OrElse lKonum.Length = 0 Then
                Return ""
            End If
            ' Once parsed, the ticket is deleted, so a second start with the same path finds no
            ' file. A failure to delete is ignored.
            Try
                File.Delete(pTicketPath)
            Catch ex As Exception

            End Try

            ' Reapplied now that gPrivileges holds the ticket's value; this also refreshes the
            ' button snapshot.
            Handle_Privileges(False)
            Return lKonum
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the running build may proceed. pVersionInfo has two parts separated by
    ''' '^', each split on '|': field 0 is a version number, field 2 is shown in the message, and
    ''' field 3 is the URL opened for download. The running build is compared with the first part,
    ''' and the second part's version forces an update.
    ''' </summary>
    Private Function Validate_Version(ByVal pVersionInfo As String, ByRef prefVersionErrorDisplayed As Boolean) As Boolean
        prefVersionErrorDisplayed = False
        Dim arr0 As String() = pVersionInfo.Split("^".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        If arr0.Length <> 2 Then
            Return False
        End If

        Dim arrCurrent As String() = arr0(0).Split("|".ToCharArray())
        Dim arrNew As String() = arr0(1).Split("|".ToCharArray())
        Dim lNewVersionNumber As Integer = Get_Numeric_Version_Info(arrCurrent(0))
        Dim lCurrentVersionNumber As Integer = Get_Numeric_Version_Info(ExcludeBuildNumber(Application.ProductVersion))


        If lCurrentVersionNumber = lNewVersionNumber Then
            Return True
        End If

        ' An empty version in the second part leaves this at -1, so the mandatory-update branch
        ' cannot trigger.
        Dim lNewerVersionNumber As Integer = -1
        If arrNew(0) <> "" Then
            lNewerVersionNumber = Get_Numeric_Version_Info(arrNew(0))
        End If
        ' The second part's version is above the running one, so the update is mandatory: the
        ' download URL opens and the caller learns a message was already shown. Example: a second
        ' part of 2.3.0 (2003000) against a running 2.1.5 (2001005) blocks the start.
        If lNewerVersionNumber > lCurrentVersionNumber Then
            MsgBox(My.Resources.solviTra_SafeVision_ın + arrCurrent(0) + _
                My.Resources._numaralı_yeni_versiyonu + arrCurrent(2) + My.Resources._tarihinde_yayınlanmıştır _
                + vbCrLf + vbCrLf + My.Resources.solviTra_SafeVision_ın_çalışma + vbCrLf + vbCrLf _
                + My.Resources.Bu_sayfanın_açılmaması_ya_da_g, MsgBoxStyle.Critical, My.Resources.solviTra_SafeVision_Yeni_Versi)
            prefVersionErrorDisplayed = True
            OpenURL(arrCurrent(3))
            Return False
        ElseIf lCurrentVersionNumber < lNewVersionNumber Then
            Dim lResult As MsgBoxResult = MsgBox(My.Resources.solviTra_SafeVision_ın + arrCurrent(0) + _
                My.Resources._numaralı_yeni_versiyonu + arrCurrent(2) + My.Resources._tarihinde_yayınlanmıştır _
                + vbCrLf + vbCrLf + My.Resources.Yeni_sürümü_kurmak_için_kullan, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, My.Resources.solviTra_SafeVision_Yeni_Versi)
            If lResult = MsgBoxResult.Yes Then
                prefVersionErrorDisplayed = True
                OpenURL(arrCurrent(3))
                Return False
            Else

                Return True
            End If
        Else

            Return True
        End If

    End Function

    ''' <summary>
    ''' Only absolute http or https URLs are passed to Process.Start; a file path or any other
    ''' scheme from the ticket is not launched.
    ''' </summary>
    Private Sub OpenURL(ByVal url As String)
        Dim lTarget As Uri = Nothing
        If Uri.TryCreate(url, UriKind.Absolute, lTarget) AndAlso
            (lTarget.Scheme = Uri.UriSchemeHttp OrElse lTarget.Scheme = Uri.UriSchemeHttps) Then
            System.Diagnostics.Process.Start(url)
        End If
    End Sub

    ''' <summary>
    ''' Turns 'a.b.c' into one integer by padding each of the first three segments to three digits
    ''' and joining them: '2.10.5' gives '002010005', which is 2010005. Empty input gives 0. A
    ''' non-numeric segment, or a result above Int32.MaxValue such as '3000.0.0', throws and also
    ''' gives 0.
    ''' </summary>
    Private Function Get_Numeric_Version_Info(ByVal pVersion As String) As Integer
        Try
            If pVersion = "" Then
                Return 0
            End If
            Dim arr As String() = pVersion.Split(".".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            Dim lStr As String = ""
            Dim lAtom As String
            Dim lString As String
            ' The build number, a fourth segment, is left out, as ExcludeBuildNumber leaves it out of the program's own version
            For Each lAtom In arr.Take(3)
                lString = lAtom
                If lString.Length = 1 Then
                    lString = "00" + lString
                ElseIf lString.Length = 2 Then
                    lString = "0" + lString
                ElseIf lString.Length = 0 Then
                    lString = "000"
                End If
                lStr += lString
            Next
            Return Convert.ToInt32(lStr)

        Catch ex As Exception
            Return 0
        End Try

    End Function

    Private Function ExcludeBuildNumber(ByVal version As String) As String
        Dim index As Integer = version.LastIndexOf(".")
        Return version.Substring(0, index)
    End Function

    ''' <summary>
    ''' Keeps the toolbar 8 pixels lower when maximised and right-aligns the notes label 30 pixels
    ''' from the edge. It then re-applies the remembered fit mode by clicking its button, since a
    ''' fitted zoom depends on the window size.
    ''' </summary>
    Private Sub RadRibbonForm1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If Me.WindowState = FormWindowState.Maximized Then
            pnlToolbar.Top = gOriginalToolbarTop + 8
        Else
            pnlToolbar.Top = gOriginalToolbarTop
        End If

        lblNotes.Left = Me.Width - lblNotes.Width - 30
        pnlToolbar.Width = Me.Width

        Application.DoEvents()
        If view_mode = enViewModes.FIT_ALL Then
            btnFitAll.PerformClick()
        ElseIf view_mode = enViewModes.FIT_HEIGHT Then
            btnFitHeight.PerformClick()
        ElseIf view_mode = enViewModes.FIT_WIDTH Then
            btnFitWidth.PerformClick()
        End If

    End Sub

    ''' <summary>
    ''' Sets fixed view options, then tightens markup flags when privileges are missing. Get_File
    ''' calls this after Get_Markup_Data, so the loops below also cover markup fetched from the
    ''' server.
    ''' </summary>
    Private Sub Set_Reader_Properties()
        readerPage.MouseWheelScrollDelta = 100

        readerPage.VerticalPageSpacing = 30
        readerPage.HorizontalPageSpacing = 30

        readerPage.SearchResultHighlightColor = System.Drawing.Color.FromArgb(128, 0, 255, 246)

        readerPage.Zoom = 100
        readerPage.PageDisplayLayout = PDFPageDisplayLayout.TwoColumnLeft

        ' The loaded PDF may carry no viewer preferences, so one is created before its flags are
        ' set.
        If IsNothing(pdfDocument.ViewerPreferences) Then
            pdfDocument.ViewerPreferences = New PDFViewerPreferences
        End If
        pdfDocument.ViewerPreferences.HideMenubar = True
        pdfDocument.ViewerPreferences.HideToolbar = True
        pdfDocument.ViewerPreferences.HideWindowUI = True

        pdfDocument.ViewerPreferences.DisplayDocTitle = False

        Dim lPage As PDFPage
        Dim lAnnot As PDFAnnotation

        ' 8192 is PRIV_REMOVE_REDACTIONS. Without it, redactions become read-only and locked, and
        ' the new flags also become the default that Toggle_All_Redactions restores.
        If (gPrivileges And 8192) = 0 Then
            gDefaultRedactionFlags = Annotations.PDFAnnotationFlags.Print Or Annotations.PDFAnnotationFlags.ReadOnly Or Annotations.PDFAnnotationFlags.Locked Or Annotations.PDFAnnotationFlags.LockedContents

            For Each lPage In pdfDocument.Pages
                For Each lAnnot In lPage.Annotations
                    If Is_SafeVision_Markup(lAnnot) = True AndAlso Is_Redaction_Type(lAnnot) = True Then
                        lAnnot.Flags = gDefaultRedactionFlags
                    End If
                Next
            Next
        End If
        ' 512 is PRIV_EDIT_ANN; without it, the same locking applies to non-redaction markup.
        If (gPrivileges And 512) = 0 Then
            gDefaultAnnotationsFlags = Annotations.PDFAnnotationFlags.Print Or Annotations.PDFAnnotationFlags.ReadOnly Or Annotations.PDFAnnotationFlags.Locked Or Annotations.PDFAnnotationFlags.LockedContents
            For Each lPage In pdfDocument.Pages
                For Each lAnnot In lPage.Annotations
                    If Is_SafeVision_Markup(lAnnot) = True AndAlso Is_Redaction_Type(lAnnot) = False Then
                        lAnnot.Flags = gDefaultAnnotationsFlags
                    End If
                Next
            Next
        End If


    End Sub

    ''' <summary>
    ''' Ctrl plus the wheel zooms in steps of 10 between 10 and 300 percent, with the last step
    ''' clamped: 295 goes to 300 and 15 goes to 10. Any zoom drops the remembered fit mode, so
    ''' resizing no longer re-fits.
    ''' </summary>
    Private Sub pnlHolder_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseWheel
        Dim ctrlPressed As Boolean = False
        If ((Control.ModifierKeys And Keys.Control) = Keys.Control) Then
            ctrlPressed = True
        End If
        If ctrlPressed = False Then
            Exit Sub
        End If
        If e.Delta > 0 Then
            If readerPage.Zoom < 300 Then
                If readerPage.Zoom <= 290 Then
                    readerPage.Zoom = readerPage.Zoom + 10
                Else
                    readerPage.Zoom = 300
                End If
                view_mode = enViewModes.NONE
                Handle_Multiple_Page_Showing()
            End If
        Else
            If readerPage.Zoom > 10 Then
                If readerPage.Zoom >= 20 Then
                    readerPage.Zoom = readerPage.Zoom - 10
                Else
                    readerPage.Zoom = 10
                End If
                view_mode = enViewModes.NONE
                Handle_Multiple_Page_Showing()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Certificate callback that Get_File installs on ServicePointManager, which applies to the
    ''' whole process. A server certificate is accepted only when there are no policy errors.
    ''' </summary>
    Public Shared Function SSLResult(ByVal sender As Object, ByVal c As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Downloads the encrypted document from pURL into memory and decrypts it with the ticket key.
    ''' It then loads the PDF, fetches markup, applies privilege flags and starts the privilege
    ''' timer. It shows a message and returns False when the download is too short, decryption fails
    ''' or the PDF will not load. A network exception is not caught here and reaches the Shown
    ''' handler's Catch.
    ''' </summary>
    Public Function Get_File(ByVal pURL As String) As Boolean
        lblStatus.Text = My.Resources.Doküman_sunucuda_gösterim_için
        Application.DoEvents()

        Dim lRequest As System.Net.HttpWebRequest = DirectCast(Net.HttpWebRequest.Create(pURL), Net.HttpWebRequest)
        Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf SSLResult)

        Dim lResponse As System.Net.HttpWebResponse = DirectCast(lRequest.GetResponse(), Net.HttpWebResponse)
        Dim lStream As Stream = lResponse.GetResponseStream()

        Application.DoEvents()

        Dim lReadBytes As Integer = 0
        Const PACKET_SIZE As Integer = 16384

        Dim lStrm As System.IO.MemoryStream = Nothing
        Try
            ' VB takes the bound as the upper index, so the array has PACKET_SIZE + 1 elements,
            ' but each Read asks for at most PACKET_SIZE bytes.
            Dim lbyBuffer() As Byte = New Byte(PACKET_SIZE) {}


            lReadBytes = lStream.Read(lbyBuffer, 0, PACKET_SIZE)

            lStrm = New System.IO.MemoryStream

            Dim lStart As Decimal = Now.Ticks
            Dim lAvg As Decimal

            Dim lKBytesRead As Decimal
            Dim iSpinner As Integer = 0
            Dim lLabel As String
            Dim lTotal As Decimal

            ' Copies until Read returns 0. On every 51st read the status bar shows the size so far
            ' and an average rate in MB per second.
            While lReadBytes > 0

                lStrm.Write(lbyBuffer, 0, lReadBytes)

                lReadBytes = lStream.Read(lbyBuffer, 0, PACKET_SIZE)
                iSpinner = iSpinner + 1
                If iSpinner > 50 Then
                    ' Ticks are 100 ns each, so dividing by 10,000,000 gives elapsed seconds; the
                    ' rate is skipped while that is still zero.
                    lAvg = (Now.Ticks - lStart) / 10000000
                    If lAvg > 0 Then
                        lKBytesRead = CDec(CDec(CDec(CDec(lStrm.Length) / 1024) / 1024) / CDec(lAvg))
                        lKBytesRead = Math.Round(lKBytesRead, 2)
                    End If
                    lTotal = CDec(CDec(lStrm.Length) / 1024)

                    ' Above 10 MB (10,240 KB) the size is shown in MB: 15,728,640 bytes is 15,360
                    ' KB and displays as 15.00 MB.
                    If lTotal > 10 * 1024 Then
                        lTotal = CDec(CDec(lTotal) / 1024)
                        lLabel = lTotal.ToString("#,###.00") + " MB"
                    Else
                        lLabel = lTotal.ToString("#,###") + " KB"
                    End If

                    lblStatus.Text = My.Resources.Doküman_sunucudan_alınıyor + lLabel + ") - " + lKBytesRead.ToString + " " + My.Resources.MB_saniye
                    Application.DoEvents()
                    iSpinner = 0
                End If

            End While

            lStrm.Position = 0
            lStream.Close()
            lStream.Dispose()
            lResponse.Close()
            lStream = Nothing
            lResponse = Nothing
        Finally
            ' A failed read leaves the response open; closing it closes its stream too
            If lResponse IsNot Nothing Then lResponse.Close()
        End Try

        lblStatus.Text = My.Resources.Doküman_şifresi_çözülüyor
        Application.DoEvents()
        ' Anything under 20 bytes is treated as a failed download instead of being passed to
        ' decryption.
        If lStrm.Length < 20 Then
            Show_Message(My.Resources.Doküman_sunucudan_alınamadı_Do)
            Return False
        End If
        Dim lBytes As Byte() = Nothing
        ' Decrypts the whole memory stream into lBytes with the key kept encrypted in the ticket.
        Dim lRetVal As Boolean = New TELRATEC.TELRATECEncryption().DecryptFile_InMemory(lStrm, lBytes, TELRATEC.Utilities.Decrypt_Global_Key(gKey))
        If lRetVal = False Then
            Show_Message(My.Resources.Doküman_şifresi_çözülemedi)
            Return False
        End If

        lblStatus.Text = My.Resources.Doküman_gösterime_hazırlanıyor
        Application.DoEvents()

        lStrm.Close()
        lStrm.Dispose()
        lStrm = Nothing


        ' The decrypted PDF is loaded from memory; this method writes nothing to disk.
        Dim lShareStream As New System.IO.MemoryStream(lBytes)

        Try
            pdfDocument.Load(lShareStream)
        Catch ex As Exception
            If Me.IsDisposed = False Then
                Show_Message(ex.Message)
                lblStatus.Text = ex.Message
                Return False
            End If
        End Try

        ' The viewer stays hidden while markup is added and flags are rewritten, and is shown once
        ' all of it is applied. Redactions are fetched before annotations.
        readerPage.Hide()

        Get_Markup_Data(False)
        Get_Markup_Data(True)

        Set_Reader_Properties()
        ' Applies gDefaultRedactionFlags to every redaction, so the document always opens with
        ' redactions showing.
        Toggle_All_Redactions(True)
        readerPage.Show()

        lblStatus.Text = My.Resources.Hazır
        Application.DoEvents()

        ' From now on tmrSecurity_Tick reapplies Handle_Privileges every three seconds.
        tmrSecurity.Interval = 3000
        tmrSecurity.Enabled = True
        tmrSecurity.Start()

        Return True

    End Function

    ''' <summary>
    ''' Steps the current page's rotation down by 90 degrees, wrapping from 0 to 270.
    ''' </summary>
    Private Sub btnRotateLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRotateLeft.Click
        If pdfDocument.Pages(readerPage.PageNumber).Rotation = PDFPageRotation.Rotate270 Then
            pdfDocument.Pages(readerPage.PageNumber).Rotation = PDFPageRotation.Rotate180
        ElseIf pdfDocument.Pages(readerPage.PageNumber).Rotation = PDFPageRotation.Rotate180 Then
            pdfDocument.Pages(readerPage.PageNumber).Rotation = PDFPageRotation.Rotate90
        ElseIf pdfDocument.Pages(readerPage.PageNumber).Rotation = PDFPageRotation.Rotate90 Then
            pdfDocument.Pages(readerPage.PageNumber).Rotation = PDFPageRotation.Rotate0
        ElseIf pdfDocument.Pages(readerPage.PageNumber).Rotation = PDFPageRotation.Rotate0 Then
            pdfDocument.Pages(readerPage.PageNumber).Rotation = PDFPageRotation.Rotate270
        End If
    End Sub

    ''' <summary>
    ''' Steps the current page's rotation up by 90 degrees, wrapping from 270 to 0.
    ''' </summary>
    Private Sub btnRotateRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRotateRight.Click
        If pdfDocument.Pages(readerPage.PageNumber).Rotation = PDFPageRotation.Rotate180 Then
            pdfDocument.Pages(readerPage.PageNumber).Rotation = PDFPageRotation.Rotate270
        ElseIf pdfDocument.Pages(readerPage.PageNumber).Rotation = PDFPageRotation.Rotate90 Then
            pdfDocument.Pages(readerPage.PageNumber).Rotation = PDFPageRotation.Rotate180
        ElseIf pdfDocument.Pages(readerPage.PageNumber).Rotation = PDFPageRotation.Rotate0 Then
            pdfDocument.Pages(readerPage.PageNumber).Rotation = PDFPageRotation.Rotate90
        ElseIf pdfDocument.Pages(readerPage.PageNumber).Rotation = PDFPageRotation.Rotate270 Then
            pdfDocument.Pages(readerPage.PageNumber).Rotation = PDFPageRotation.Rotate0
        End If
    End Sub

    Private Sub btnFitAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFitAll.Click
        readerPage.ZoomMode = PDFZoomMode.FitBoth
        view_mode = enViewModes.FIT_ALL
        Handle_Multiple_Page_Showing()
    End Sub

    Private Sub btnFitWidth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFitWidth.Click
        readerPage.ZoomMode = PDFZoomMode.FitWidth 'Fit width
        view_mode = enViewModes.FIT_WIDTH
        Handle_Multiple_Page_Showing()
    End Sub

    Private Sub btnFitHeight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFitHeight.Click
        readerPage.ZoomMode = PDFZoomMode.FitHeight 'Fit height
        view_mode = enViewModes.FIT_HEIGHT
        Handle_Multiple_Page_Showing()
    End Sub
    ''' <summary>
    ''' At 50 percent zoom or less, pages are laid out several to a row; above that, in two columns.
    ''' Every zoom change calls this.
    ''' </summary>
    Private Sub Handle_Multiple_Page_Showing()
        If readerPage.Zoom <= 50 Then
            readerPage.PageDisplayLayout = PDFPageDisplayLayout.MultiPages
        Else
            readerPage.PageDisplayLayout = PDFPageDisplayLayout.TwoColumnLeft
        End If

    End Sub

    ''' <summary>
    ''' The limit is checked before adding 25, so a zoom of 290 becomes 315.
    ''' </summary>
    Private Sub btnZoomIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomIn.Click
        If readerPage.Zoom < 300 Then
            readerPage.Zoom = readerPage.Zoom + 25
            view_mode = enViewModes.NONE

            Handle_Multiple_Page_Showing()
        End If

    End Sub

    ''' <summary>
    ''' Subtracts 25 but never goes below 10: 30 becomes 10.
    ''' </summary>
    Private Sub btnZoomOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomOut.Click
        If readerPage.Zoom > 10 Then
            readerPage.Zoom = Math.Max(readerPage.Zoom - 25, 10)
            view_mode = enViewModes.NONE
            Handle_Multiple_Page_Showing()
        End If
    End Sub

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
    ''' Allows digits and Backspace, treats Enter as leaving the box so the page jump runs at once,
    ''' and swallows any other key.
    ''' </summary>
    Private Sub txtPageNo_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPageNo.KeyPress
        Dim asciicode As Integer = Asc(e.KeyChar)
        If asciicode < 48 OrElse asciicode > 57 Then
            If asciicode = 13 Then
                txtPageNo_LostFocus(Me, Nothing)
            ElseIf asciicode <> 8 Then ' BACKSPACE
                e.Handled = True
            End If
        End If
    End Sub
    Private Sub txtSearch_enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearch.Enter
        txtSearch.SelectAll()
    End Sub

    Private Sub txtSearch_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSearch.KeyPress
        Dim asciicode As Integer = Asc(e.KeyChar)
        If asciicode = 27 Then
            txtSearch.Text = ""
        ElseIf asciicode = 13 Then
            btnSearch.PerformClick()
        End If
    End Sub

    ''' <summary>
    ''' Clamps the typed page number to 1..PageCount, writes the clamped value back, and moves the
    ''' viewer, whose PageNumber is zero-based. Example: '999' in a 12-page document shows 12 and
    ''' goes to index 11; text that is not a number goes to page 1.
    ''' </summary>
    Private Sub txtPageNo_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPageNo.LostFocus
        Try
            Dim pageNo As Integer = -1
            Try
                pageNo = Convert.ToInt32(txtPageNo.Text)
            Catch ex As Exception
                pageNo = 1
            End Try
            If (pageNo > pdfDocument.PageCount) Then
                pageNo = pdfDocument.PageCount
            End If
            If (pageNo < 1) Then
                pageNo = 1
            End If
            txtPageNo.Text = pageNo.ToString()
            If pageNo <> readerPage.PageNumber - 1 Then
                readerPage.PageNumber = pageNo - 1
            End If
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' An empty box resets last_search_value. A non-empty one searches and reports when the text is
    ''' found nowhere.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        If txtSearch.Text.Trim <> "" Then
            Dim lFound As Boolean = Find_Text(txtSearch.Text)
            If lFound = False Then
                Show_Message(My.Resources.Doküman_içerisinde + txtSearch.Text.Trim + My.Resources._bulunamadı)
            End If
        Else
            last_search_value = ""
        End If

    End Sub

    ''' <summary>
    ''' Positions already shown in the current step-through, each stored as 'OffsetX,OffsetY' of a
    ''' result's first text run.
    ''' </summary>
    Private gVisitedResults As List(Of String)
    ''' <summary>
    ''' Records the position and returns True when it is new; returns False when it was seen before.
    ''' </summary>
    Private Function Add_to_Visited_Results(ByVal pVal As String) As Boolean
        If IsNothing(gVisitedResults) Then
            gVisitedResults = New List(Of String)
        End If
        If gVisitedResults.Contains(pVal) = False Then
            gVisitedResults.Add(pVal)

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' False until a search's first pass has found a starting page; after that, Find_Text steps
    ''' through the viewer's highlighted results.
    ''' </summary>
    Dim gIncrementalSearchStarted As Boolean = False
    Dim gLastSearchValue As String = ""
    ''' <summary>
    ''' Finds the next match of pSearchBy, wrapping round the document, and returns False when no
    ''' usable page holds it. The first call scans from the current page to the end, then from the
    ''' start, jumps to the first page with a hit and highlights it. Later calls with the same text
    ''' step through that page's results. When those run out, it finds the next page with hits and
    ''' reruns the first pass there by calling itself.
    ''' </summary>
    Private Function Find_Text(ByVal pSearchBy As String) As Boolean
        ' New text, compared in lower case, restarts the search and clears the highlights;
        ' changing only the case of the same text counts as the same search.
        If pSearchBy.ToLower <> gLastSearchValue Then
            gVisitedResults = Nothing
            gIncrementalSearchStarted = False
            readerPage.ClearSearch()
        End If
        gLastSearchValue = pSearchBy.ToLower

        If gIncrementalSearchStarted = False Then
            Dim lResultCollection As PDFSearchTextResultCollection = Nothing
            Dim lFound As Boolean = False


            ' Visited positions are cleared each time the first pass runs, so they only ever cover
            ' the page being stepped through.
            gVisitedResults = Nothing
            For i As Integer = readerPage.PageNumber To pdfDocument.PageCount - 1
                lResultCollection = (pdfDocument.Pages(i)).SearchText(pSearchBy)
                If Not IsNothing(lResultCollection) AndAlso lResultCollection.Count > 0 Then
                    lFound = True
                    readerPage.PageNumber = i
                    readerPage.SearchText(pSearchBy)
                    readerPage.EnsureSearchResultVisible(lResultCollection.Item(0))
                    Exit For
                End If
            Next

            If lFound = False Then

                ' Wraps round to the pages before the current one.
                For i As Integer = 0 To readerPage.PageNumber - 1
                    lResultCollection = (pdfDocument.Pages(i)).SearchText(pSearchBy)
                    If Not IsNothing(lResultCollection) AndAlso lResultCollection.Count > 0 Then
                        lFound = True
                        readerPage.PageNumber = i
                        readerPage.SearchText(pSearchBy)
                        readerPage.EnsureSearchResultVisible(lResultCollection.Item(0))
                        Exit For
                    End If
                Next
            End If

            ' Records the first hit so that stepping does not stop on it again.
            If lFound = True AndAlso Not IsNothing(lResultCollection) AndAlso lResultCollection.Count > 0 Then
                Dim lVal As String = lResultCollection(0).TextRuns(0).TextMatrix.OffsetX.ToString() + "," + lResultCollection(0).TextRuns(0).TextMatrix.OffsetY.ToString()
                Add_to_Visited_Results(lVal)
            End If
            gIncrementalSearchStarted = True
            If lFound = False Then
                Return False
            End If
        Else
            Dim lResult As PDFSearchTextResult = Nothing
            Dim lFound As Boolean = False
            Dim lVal As String
            ' A repeated position and Nothing both end this loop with lFound True, because
            ' Continue Do jumps to the Loop While test, which then exits. A new position leaves
            ' lFound False, and the method returns True.
            Do
                lResult = readerPage.HighlightNextSearchResult()
                If Not IsNothing(lResult) Then
                    readerPage.EnsureSearchResultVisible(lResult)
                    lVal = lResult.TextRuns(0).TextMatrix.OffsetX.ToString() + "," + lResult.TextRuns(0).TextMatrix.OffsetY.ToString()
                    lFound = Not Add_to_Visited_Results(lVal)
                    If lFound Then
                        Continue Do
                    End If

                    Exit Do
                Else
                    lFound = True
                End If
            Loop While Not lFound

            ' lFound True here means this page's results are used up. The search moves to the next
            ' page with hits, wrapping to the start, and runs the first pass there.
            If lFound = True Then
                Dim lResultCollection As PDFSearchTextResultCollection = Nothing
                Dim lFound2 As Boolean = False
                For i As Integer = readerPage.PageNumber + 1 To pdfDocument.PageCount - 1
                    lResultCollection = (pdfDocument.Pages(i)).SearchText(pSearchBy)
                    If Not IsNothing(lResultCollection) AndAlso lResultCollection.Count > 0 Then
                        lFound2 = True
                        readerPage.PageNumber = i
                        gIncrementalSearchStarted = False
                        ' With gIncrementalSearchStarted False, the recursive call highlights the
                        ' first hit on page i and resets gVisitedResults.
                        Find_Text(pSearchBy)
                        Exit For
                    End If
                Next

                If lFound2 = False Then

                    For i As Integer = 0 To readerPage.PageNumber - 1
                        lResultCollection = (pdfDocument.Pages(i)).SearchText(pSearchBy)
                        If Not IsNothing(lResultCollection) AndAlso lResultCollection.Count > 0 Then
                            lFound2 = True
                            readerPage.PageNumber = i
                            gIncrementalSearchStarted = False
                            Find_Text(pSearchBy)
                            Exit For
                        End If
                    Next
                End If

                ' No other page has hits, so False is returned and the caller shows its not-found
                ' message.
                If lFound2 = False Then
                    Return False
                End If
            End If
        End If
        Return True

    End Function

    Private Sub itemRegisterExtension_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itemRegisterExtension.Click
        Dim lRegistered As Boolean = True

        If lRegistered = True Then
            Show_Message(My.Resources.solviTra_uzantısı_uygulama_ile0)
        Else
            Show_Message(My.Resources.solviTra_uzantısı_uygulama_ile)
        End If


    End Sub

    ''' <summary>
    ''' Reapplies the privilege-based enabled states; passing True keeps the button snapshot as it
    ''' is.
    ''' </summary>
    Private Sub tmrSecurity_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrSecurity.Tick
        Handle_Privileges(True)
    End Sub

    ''' <summary>
    ''' Builds a log line from the printer name, page range and copies, encrypts and URL-encodes it,
    ''' and posts it as LOGDATA. Printing starts only if the post succeeds. Example: pages 2 to 5
    ''' give the printer name followed by ' (2-5)' and then the copies text.
    ''' </summary>
    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        PrintDialog1.AllowSomePages = True
        PrintDialog1.AllowCurrentPage = True
        PrintDialog1.AllowSelection = False
        If (PrintDialog1.ShowDialog = Windows.Forms.DialogResult.OK) Then
            Dim lErr As String
            Dim lMsg As String = ""

            lMsg = lMsg + PrintDialog1.PrinterSettings.PrinterName
            If PrintDialog1.PrinterSettings.PrintRange = System.Drawing.Printing.PrintRange.AllPages Then
                lMsg = lMsg + My.Resources._Tüm_Sayfalar
            ElseIf PrintDialog1.PrinterSettings.PrintRange = System.Drawing.Printing.PrintRange.CurrentPage Then
                ' PageNumber is zero-based, so the logged page number is one higher.
                lMsg = lMsg + " (" + (readerPage.PageNumber + 1).ToString() + My.Resources._Sayfa
            ElseIf PrintDialog1.PrinterSettings.PrintRange = System.Drawing.Printing.PrintRange.SomePages Then
                lMsg = lMsg + " (" + PrintDialog1.PrinterSettings.FromPage.ToString() + "-" + PrintDialog1.PrinterSettings.ToPage.ToString() + ")"
            End If
            lMsg = lMsg + " " + PrintDialog1.PrinterSettings.Copies.ToString + My.Resources._Kopya

            lMsg = "LOGDATA=" + TELRATEC.Utilities.EncodeQueryString(TELRATEC.Utilities.Encrypt_Global_Key(lMsg), False, False)
            lErr = ""
            If Post_Log_Data(lMsg, True, lErr) = False Then
                MsgBox(lErr)
                Exit Sub
            End If

            ' Pages are scaled to the printable area, and the print job is named after the ticket
            ' title.
            Dim printSettings As PDFPrintSettings = New PDFPrintSettings(PrintDialog1.PrinterSettings)
            printSettings.PageScaling = PageScaling.FitToPrintArea
            printSettings.DocumentName = gTitle
            pdfDocument.Print(printSettings)
        End If


    End Sub

    ''' <summary>
    ''' The menu items go through the buttons, so the same checks and logging run.
    ''' </summary>
    Private Sub itemSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itemSave.Click
        btnSave.PerformClick()
    End Sub

    Private Sub itemPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itemPrint.Click
        btnPrint.PerformClick()
    End Sub

    ''' <summary>
    ''' Asks for a file name and adds '.pdf' when it is missing. It posts the chosen path as a save
    ''' log entry and writes the loaded document only after the server answers OK.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click

        Dim saveFileDialog1 As New SaveFileDialog()
        saveFileDialog1.Filter = "PDF Dosyası (*.pdf)|*.pdf"
        saveFileDialog1.FilterIndex = 0
        saveFileDialog1.RestoreDirectory = True

        If saveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim fsFileName As String = saveFileDialog1.FileName
            ' The extension test ignores case and trailing spaces, so 'Report.PDF' is kept as
            ' typed.
            If fsFileName.ToLower.Trim.EndsWith(".pdf") = False Then
                fsFileName = fsFileName + ".pdf"
            End If

            Dim lLogData As String = fsFileName
            lLogData = "LOGDATA=" + TELRATEC.Utilities.EncodeQueryString(TELRATEC.Utilities.Encrypt_Global_Key(lLogData), False, False)
            Dim lErr As String = ""
            If Post_Log_Data(lLogData, False, lErr) = False Then
                MsgBox(lErr)
                Exit Sub
            End If
            pdfDocument.Save(fsFileName)

        End If
    End Sub

    ''' <summary>
    ''' Shows or hides every redaction by rewriting its flags, and disables the add and edit
    ''' redaction buttons while redactions are hidden. Each button's Enabled state is kept in its
    ''' Tag, so showing again restores it, combined with the privilege snapshot from
    ''' Handle_Privileges.
    ''' </summary>
    Private Sub Toggle_All_Redactions(ByVal is_visible As Boolean)
        Dim lPage As PDFPage
        Dim lAnnot As PDFAnnotation
        For Each lPage In pdfDocument.Pages
            For Each lAnnot In lPage.Annotations
                If Is_SafeVision_Markup(lAnnot) = True AndAlso Is_Redaction_Type(lAnnot) = True Then
                    ' Only squares pass Is_Redaction_Type, and they are handled as rectangle
                    ' annotations here, as in pageView_BeforeAnnotationAdd.
                    Dim lRectAnnot As Annotations.PDFRectangleAnnotation = lAnnot
                    If is_visible = False Then
                        lRectAnnot.Flags = Annotations.PDFAnnotationFlags.Hidden
                    Else
                        lRectAnnot.Flags = gDefaultRedactionFlags
                    End If

                End If
            Next
        Next

        ' Redraws the view so the new flags take effect at once.
        readerPage.Refresh()
        If is_visible = False Then
            btnAddRedaction.Tag = btnAddRedaction.Enabled
            btnEditRedaction.Tag = btnEditRedaction.Enabled
            btnAddRedaction.Enabled = False
            btnEditRedaction.Enabled = False
        Else
            ' An empty or missing Tag counts as enabled, so on the first show the privilege
            ' snapshot alone decides.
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
    ''' Same scheme as Toggle_All_Redactions, applied to non-redaction markup and the add-annotation
    ''' button.
    ''' </summary>
    Private Sub Toggle_All_Annotations(ByVal is_visible As Boolean)
        Dim lPage As PDFPage
        Dim lAnnot As PDFAnnotation
        For Each lPage In pdfDocument.Pages
            For Each lAnnot In lPage.Annotations
                If Is_SafeVision_Markup(lAnnot) = True AndAlso Is_Redaction_Type(lAnnot) = False Then
                    If is_visible = False Then
                        lAnnot.Flags = Annotations.PDFAnnotationFlags.Hidden
                    Else
                        lAnnot.Flags = gDefaultAnnotationsFlags
                    End If
                End If
            Next
        Next

        readerPage.Refresh()
        If is_visible = False Then
            btnAnnotations.Tag = btnAnnotations.Enabled
            btnAnnotations.Enabled = False
        Else
            If IsNothing(btnAnnotations.Tag) OrElse btnAnnotations.Tag.ToString() = "" Then
                btnAnnotations.Tag = True
            End If
            btnAnnotations.Enabled = Convert.ToBoolean(btnAnnotations.Tag) AndAlso gAddAnnotationButtonEnabled

        End If
        Set_Status_Note()

    End Sub

    ''' <summary>
    ''' Walks each page's collection backwards so that RemoveAt does not shift annotations not yet
    ''' checked. Redactions are kept, and the annotation set is marked dirty.
    ''' </summary>
    Private Sub Remove_All_Annotations()
        Dim lPage As PDFPage
        Dim i As Integer
        For Each lPage In pdfDocument.Pages
            For i = lPage.Annotations.Count - 1 To 0 Step -1
                If Is_SafeVision_Markup(lPage.Annotations(i)) = True AndAlso Is_Redaction_Type(lPage.Annotations(i)) = False Then
                    lPage.Annotations.RemoveAt(i)
                    gAnnotations_Modified = True
                End If
            Next
        Next
        readerPage.Refresh()
    End Sub

    ''' <summary>
    ''' Returns the viewer to no tool after each add, so each tool click places one item. It also
    ''' records the new item as created this session, so its author may remove it later.
    ''' </summary>
    Private Sub readerPage_AfterAnnotationAdd(ByVal sender As Object, ByVal e As O2S.Components.PDFView4NET.AfterAnnotationAddEventArgs) Handles readerPage.AfterAnnotationAdd
        readerPage.WorkMode = UserInteractiveWorkMode.None
        gRedactionMode = False
        gArrowSelected = False
        gSelectedStamp = enumStamps.NONE
        gAnnotationsCreatedInThisSession.Add(e.Annotation)
        If Is_Redaction_Type(e.Annotation) = True Then
            gRedactions_Modified = True
        Else
            gAnnotations_Modified = True
        End If

    End Sub

    ''' <summary>
    ''' The text box is one-based while PageNumber is zero-based.
    ''' </summary>
    Private Sub reader_OnPageChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles readerPage.PageNumberChanged
        txtPageNo.Text = (readerPage.PageNumber + 1).ToString()
        gMostRecentlyFoundAnnotationPageNo = -1
    End Sub

    ''' <summary>
    ''' The next rectangle drawn becomes a redaction through pageView_BeforeAnnotationAdd.
    ''' </summary>
    Private Sub btnAddRedaction_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddRedaction.Click
        readerPage.WorkMode = UserInteractiveWorkMode.AddRectangleAnnotation
        gRedactionMode = True
    End Sub

    Private Sub readerPage_AnnotationDoubleClick(ByVal sender As Object, ByVal e As O2S.Components.PDFView4NET.AnnotationClickEventArgs) Handles readerPage.AnnotationDoubleClick

        If TypeOf e.Annotation Is Annotations.PDFTextAnnotation Then
        ElseIf TypeOf e.Annotation Is Annotations.PDFFreeTextAnnotation Then

        End If
    End Sub

    ''' <summary>
    ''' Maps a stamp value to its picture box image; NONE gives Nothing.
    ''' </summary>
    Private Function Get_Stamp_Image(ByVal stamp_type As enumStamps) As System.Drawing.Image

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
    ''' Fills in each new annotation before the viewer adds it: the creation time and, for markup
    ''' types, the ticket's author. A square drawn in redaction mode gets a dark grey (0x40) fill
    ''' and border, the REDACTION_CONTENT marker that later identifies it, and flags that print it
    ''' and lock its contents.
    ''' </summary>
    Private Sub pageView_BeforeAnnotationAdd(ByVal sender As Object, ByVal e As O2S.Components.PDFView4NET.BeforeAnnotationAddEventArgs) Handles readerPage.BeforeAnnotationAdd
        e.Annotation.CreationDate = DateTime.Now
        If TypeOf (e.Annotation) Is Annotations.PDFMarkupAnnotation Then
            CType(e.Annotation, Annotations.PDFMarkupAnnotation).Author = gAuthor
        End If
        Select Case e.Annotation.Type
            Case Annotations.PDFAnnotationType.Note

            Case Annotations.PDFAnnotationType.Square
                If gRedactionMode = True Then
                    Dim rect As Annotations.PDFRectangleAnnotation
                    rect = e.Annotation
                    rect.Color = New O2S.Components.PDFView4NET.Graphics.PDFRgbColor(&H40, &H40, &H40)
                    rect.InteriorColor = rect.Color
                    rect.Contents = REDACTION_CONTENT
                    rect.Flags = Annotations.PDFAnnotationFlags.Print Or Annotations.PDFAnnotationFlags.LockedContents

                End If
            Case Annotations.PDFAnnotationType.Stamp
                Dim stamp As Annotations.PDFStampAnnotation = e.Annotation
                ' The picture for gSelectedStamp is copied into a new Bitmap for the appearance,
                ' and the stamp is sized 137 by 50 units.
                Dim stamp_image As New Bitmap(Get_Stamp_Image(gSelectedStamp))
                Dim stamp_img_app As Annotations.PDFImageAppearance = New Annotations.PDFImageAppearance(stamp_image)

                stamp.Appearance = stamp_img_app
                stamp.PDFRectangle.Width = 137
                stamp.PDFRectangle.Height = 50
                stamp_image.Dispose()

            Case Annotations.PDFAnnotationType.Line
                ' Arrow and line share the line tool. gArrowSelected, set by btnAddArrow, adds an
                ' open arrowhead.
                If gArrowSelected = True Then
                    Dim line As Annotations.PDFLineAnnotation
                    line = e.Annotation
                    line.EndLineStyle = Annotations.PDFLineEndingStyle.OpenArrow
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Clicking markup switches the viewer to move-and-resize, except in redaction mode. In that
    ''' mode, clicking a redaction ends the mode and lets it be moved, while clicking other markup
    ''' is ignored.
    ''' </summary>
    Private Sub readerPage_AnnotationClick(ByVal sender As Object, ByVal e As O2S.Components.PDFView4NET.AnnotationClickEventArgs) Handles readerPage.AnnotationClick
        readerPage.WorkMode = UserInteractiveWorkMode.None

        If Is_SafeVision_Markup(e.Annotation) Then
            If e.Annotation.Type = PDFView4NET.Annotations.PDFAnnotationType.Square AndAlso _
                e.Annotation.Contents = REDACTION_CONTENT Then

                If gRedactionMode = True Then
                    gRedactionMode = False
                    readerPage.WorkMode = PDFView4NET.UserInteractiveWorkMode.MoveAndResizeAnnotations
                End If
            ElseIf gRedactionMode = True Then
                Exit Sub
            Else
                readerPage.WorkMode = PDFView4NET.UserInteractiveWorkMode.MoveAndResizeAnnotations
            End If

        End If
    End Sub

    ''' <summary>
    ''' The button's Tag holds 'on' or 'off'. Any value other than 'on' counts as off, so the click
    ''' turns redactions on.
    ''' </summary>
    Private Sub btnToggleRedactions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnToggleRedactions.Click
        If btnToggleRedactions.Tag.ToString() = "on" Then
            btnToggleRedactions.Tag = "off"
            Toggle_All_Redactions(False)
            btnToggleRedactions.Image = imgRedactionsOff.Image
        Else
            btnToggleRedactions.Tag = "on"
            Toggle_All_Redactions(True)
            btnToggleRedactions.Image = imgRedactionsOn.Image
        End If

    End Sub

    ''' <summary>
    ''' Only arms redaction mode; the next click on a redaction in readerPage_AnnotationClick makes
    ''' it movable.
    ''' </summary>
    Private Sub btnEditRedaction_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEditRedaction.Click
        gRedactionMode = True
    End Sub

    ''' <summary>
    ''' Builds the notes label from the two toggle Tags, including each part only when its panel is
    ''' visible.
    ''' </summary>
    Private Sub Set_Status_Note()
        lblNotes.Text = ""
        If pnlRedaction.Visible = True Then
            If btnToggleRedactions.Tag.ToString() = "on" Then
                lblNotes.Text = My.Resources.Gizlemeler_açık

            Else
                lblNotes.Text = My.Resources.Gizlemeler_kapalı
            End If
        End If

        If pnlAnnotations.Visible = True Then
            If btnToggleAnnotations.Tag.ToString() = "on" Then
                lblNotes.Text += My.Resources._Dipnotlar_açık
            Else
                lblNotes.Text += My.Resources._Dipnotlar_kapalı
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each stamp button picks the picture and puts the viewer in stamp mode; the stamp itself is
    ''' built in pageView_BeforeAnnotationAdd.
    ''' </summary>
    Private Sub btnAddStamp_Approved_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddStamp_Approved.Click
        gSelectedStamp = enumStamps.APPROVED
        readerPage.WorkMode = UserInteractiveWorkMode.AddStampAnnotation


    End Sub

    Private Sub btnAddStamp_Attention_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddStamp_Attention.Click
        gSelectedStamp = enumStamps.ATTENTION
        readerPage.WorkMode = UserInteractiveWorkMode.AddStampAnnotation

    End Sub

    Private Sub btnAddStamp_Draft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddStamp_Draft.Click
        gSelectedStamp = enumStamps.DRAFT
        readerPage.WorkMode = UserInteractiveWorkMode.AddStampAnnotation

    End Sub

    Private Sub btnAddStamp_Final_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddStamp_Final.Click
        gSelectedStamp = enumStamps.FINAL
        readerPage.WorkMode = UserInteractiveWorkMode.AddStampAnnotation

    End Sub

    Private Sub btnAddStamp_Private_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddStamp_Private.Click
        gSelectedStamp = enumStamps.PRIVATE
        readerPage.WorkMode = UserInteractiveWorkMode.AddStampAnnotation

    End Sub

    Private Sub btnAddStamp_Rejected_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddStamp_Rejected.Click
        gSelectedStamp = enumStamps.REJECTED
        readerPage.WorkMode = UserInteractiveWorkMode.AddStampAnnotation

    End Sub

    Private Sub btnAddStamp_Secret_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddStamp_Secret.Click
        gSelectedStamp = enumStamps.SECRET
        readerPage.WorkMode = UserInteractiveWorkMode.AddStampAnnotation
    End Sub
    Private Sub btnAddStamp_ControlledCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddStamp_ControlledCopy.Click
        gSelectedStamp = enumStamps.CONTROLLED_COPY
        readerPage.WorkMode = UserInteractiveWorkMode.AddStampAnnotation

    End Sub
    Private Sub btnAddStamp_FYI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddStamp_FYI.Click
        gSelectedStamp = enumStamps.FYI
        readerPage.WorkMode = UserInteractiveWorkMode.AddStampAnnotation
    End Sub

    ''' <summary>
    ''' Snapshot of button states from the last non-timer Handle_Privileges call, checked when
    ''' markup is shown again.
    ''' </summary>
    Dim gAddAnnotationButtonEnabled As Boolean = False
    Dim gRemoveAllAnnotationsButtonEnabled As Boolean = False
    Dim gToggleAnnotationsButtonEnabled As Boolean = False

    Dim gAddRedactionButtonEnabled As Boolean = False
    Dim gEditRedactionButtonEnabled As Boolean = False
    Dim gToggleRedactionsButtonEnabled As Boolean = False

    ''' <summary>
    ''' Uses the same 'on'/'off' Tag scheme as btnToggleRedactions_Click.
    ''' </summary>
    Private Sub btnToggleAnnotations_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnToggleAnnotations.Click
        If btnToggleAnnotations.Tag.ToString() = "on" Then
            btnToggleAnnotations.Tag = "off"
            Toggle_All_Annotations(False)
            btnToggleAnnotations.Image = imgAnnotationsOff.Image
        Else
            btnToggleAnnotations.Tag = "on"
            Toggle_All_Annotations(True)
            btnToggleAnnotations.Image = imgAnnotationsOn.Image
        End If

    End Sub

    ''' <summary>
    ''' Removes all non-redaction markup, but only after the user confirms.
    ''' </summary>
    Private Sub btnRemoveAllAnnotations_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveAllAnnotations.Click
        If MsgBox(My.Resources.Tüm_dipnotları_silmek_istediği, MsgBoxStyle.OkCancel, My.Resources.SafeVision) = MsgBoxResult.Ok Then
            Remove_All_Annotations()
        End If

    End Sub
    ''' <summary>
    ''' Uses the line tool. The flag makes pageView_BeforeAnnotationAdd give the line an arrowhead,
    ''' and the add handler clears the flag afterwards.
    ''' </summary>
    Private Sub btnAddArrow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddArrow.Click
        readerPage.WorkMode = UserInteractiveWorkMode.AddLineAnnotation
        gArrowSelected = True
    End Sub

    Private Sub btnAddDraw_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddDraw.Click
        readerPage.WorkMode = UserInteractiveWorkMode.AddInkAnnotation
    End Sub

    Private Sub btnAddEllipse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddEllipse.Click
        readerPage.WorkMode = UserInteractiveWorkMode.AddEllipseAnnotation
    End Sub

    Private Sub btnAddHighlight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddHighlight.Click
        readerPage.WorkMode = UserInteractiveWorkMode.HighlightAnnotation
    End Sub

    Private Sub btnAddLine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddLine.Click
        readerPage.WorkMode = UserInteractiveWorkMode.AddLineAnnotation
    End Sub

    Private Sub btnAddNote_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddNote.Click
        readerPage.WorkMode = UserInteractiveWorkMode.AddTextAnnotation
    End Sub

    Private Sub btnAddRectangle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddRectangle.Click
        readerPage.WorkMode = UserInteractiveWorkMode.AddRectangleAnnotation
    End Sub

    Private Sub btnAddText_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddText.Click
        readerPage.WorkMode = UserInteractiveWorkMode.AddTextBoxAnnotation
    End Sub


    ''' <summary>
    ''' Shows the annotation menu only for markup the user may delete. Redactions need
    ''' PRIV_REMOVE_REDACTIONS and other markup needs PRIV_EDIT_ANN, unless the item was created
    ''' this session. A refused item clears gSelectedAnnotation.
    ''' </summary>
    Private Sub readerPage_AnnotationContextMenu(ByVal sender As Object, ByVal e As O2S.Components.PDFView4NET.AnnotationContextMenuEventArgs) Handles readerPage.AnnotationContextMenu

        gSelectedAnnotation = e.Annotation

        If IsNothing(gSelectedAnnotation) Then
            Exit Sub
        End If

        If Is_Redaction_Type(gSelectedAnnotation) = True Then
            If ((gPrivileges And enumViewerPrivileges.PRIV_REMOVE_REDACTIONS) = 0) Then
                If gAnnotationsCreatedInThisSession.Contains(gSelectedAnnotation) = False Then
                    gSelectedAnnotation = Nothing
                    Exit Sub
                End If
            End If

        Else
            If ((gPrivileges And enumViewerPrivileges.PRIV_EDIT_ANN) = 0) Then
                'view only annotation created in this session
                If gAnnotationsCreatedInThisSession.Contains(gSelectedAnnotation) = False Then
                    gSelectedAnnotation = Nothing
                    Exit Sub
                End If

            End If
        End If

        menuAnnotation.Show(readerPage, e.MousePosition.X, e.MousePosition.Y)
    End Sub

    ''' <summary>
    ''' Repeats the context-menu permission check and asks for confirmation. It then removes the
    ''' item from whichever page holds it and marks the matching set dirty.
    ''' </summary>
    Private Sub itemDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itemDelete.Click
        If IsNothing(gSelectedAnnotation) Then
            Exit Sub
        End If

        If Is_Redaction_Type(gSelectedAnnotation) = True Then
            If ((gPrivileges And enumViewerPrivileges.PRIV_REMOVE_REDACTIONS) = 0) Then
                If gAnnotationsCreatedInThisSession.Contains(gSelectedAnnotation) = False Then
                    Exit Sub
                End If
            End If

        Else
            If ((gPrivileges And enumViewerPrivileges.PRIV_EDIT_ANN) = 0) Then
                'view only annotation created in this session
                If gAnnotationsCreatedInThisSession.Contains(gSelectedAnnotation) = False Then
                    Exit Sub
                End If

            End If
        End If

        Dim lName As String = My.Resources.dipnotu
        If Is_Redaction_Type(gSelectedAnnotation) = True Then
            lName = My.Resources.gizleme_objesini
        End If

        If MsgBox(My.Resources.Bu + lName + My.Resources._silmek_istediğinizden_emin_mi, MsgBoxStyle.YesNo, My.Resources.SafeVision) = MsgBoxResult.Yes Then
            For Each lPage As PDFPage In pdfDocument.Pages
                lPage.Annotations.Remove(gSelectedAnnotation)
            Next
            If gAnnotationsCreatedInThisSession.Contains(gSelectedAnnotation) = True Then
                gAnnotationsCreatedInThisSession.Remove(gSelectedAnnotation)
            End If
            If Is_Redaction_Type(gSelectedAnnotation) = True Then
                gRedactions_Modified = True
            Else
                gAnnotations_Modified = True
            End If
            gSelectedAnnotation = Nothing
        End If

    End Sub
    ''' <summary>
    ''' A redaction is a square annotation whose Contents equal REDACTION_CONTENT; any other square
    ''' is an ordinary rectangle annotation.
    ''' </summary>
    Private Function Is_Redaction_Type(ByVal pAnnot As Annotations.PDFAnnotation) As Boolean
        Dim lIsRedaction As Boolean = False

        If pAnnot.Type = Annotations.PDFAnnotationType.Square AndAlso _
            pAnnot.Contents = REDACTION_CONTENT Then
            lIsRedaction = True
        End If

        Return lIsRedaction
    End Function
    ''' <summary>
    ''' Lists the markup types this viewer manages. The toggle, remove, post, load and
    ''' next-annotation loops skip every other annotation type.
    ''' </summary>
    Private Function Is_SafeVision_Markup(ByVal pAnnot As Annotations.PDFAnnotation) As Boolean
        Dim lIsSafeVisionMarkup As Boolean = False

        If pAnnot.Type = Annotations.PDFAnnotationType.Square OrElse _
            pAnnot.Type = Annotations.PDFAnnotationType.Circle OrElse _
            pAnnot.Type = Annotations.PDFAnnotationType.Text OrElse _
            pAnnot.Type = Annotations.PDFAnnotationType.Highlight OrElse _
            pAnnot.Type = Annotations.PDFAnnotationType.Ink OrElse _
            pAnnot.Type = Annotations.PDFAnnotationType.Line OrElse _
            pAnnot.Type = Annotations.PDFAnnotationType.Stamp OrElse _
            pAnnot.Type = Annotations.PDFAnnotationType.Note Then

            lIsSafeVisionMarkup = True
        End If

        Return lIsSafeVisionMarkup
    End Function
    ''' <summary>
    ''' And binds after +, so the mask is 512 + 2048 + 4096 + 8192 = 14848. Any one of the edit,
    ''' create-annotation, create-redaction or remove-redaction bits allows posting.
    ''' </summary>
    Private Function Can_Post_Changes() As Boolean
        Return (gPrivileges And 512 + 2048 + 4096 + 8192) > 0
    End Function
    ''' <summary>
    ''' Posts each dirty set separately as a binary-serialised list of pairs, each an annotation and
    ''' its page index. Both dirty flags clear only when the combined answer equals the OK resource.
    ''' </summary>
    Private Function Post_Changes_to_Server(ByRef prefError As String) As Boolean
        prefError = ""
        If Can_Post_Changes() = False Then
            prefError = My.Resources.Değişiklikleri_kaydetme_hakkın
            Return False
        End If

        lblStatus.Text = My.Resources.Doküman_dipnot_bilgileri_gönde
        Application.DoEvents()

        Dim lVal As String = ""

        If gAnnotations_Modified = True Then

            Dim lArrAnnot As New List(Of KeyValuePair(Of Annotations.PDFAnnotation, Integer))

            For lPageIndex As Integer = 0 To pdfDocument.Pages.Count - 1
                For Each lAnnot As Annotations.PDFAnnotation In pdfDocument.Pages(lPageIndex).Annotations
                    If Is_SafeVision_Markup(lAnnot) = True AndAlso Is_Redaction_Type(lAnnot) = False Then
                        ' Flags are set to print and read-only before serialising, so the posted
                        ' copies carry those flags; the annotations on screen change as well.
                        lAnnot.Flags = PDFView4NET.Annotations.PDFAnnotationFlags.Print Or PDFView4NET.Annotations.PDFAnnotationFlags.ReadOnly
                        lArrAnnot.Add(New KeyValuePair(Of Annotations.PDFAnnotation, Integer)(lAnnot, lPageIndex))
                    End If
                Next
            Next

            Dim lData As Byte() = TELRATEC.Utilities.SerializeBinary(lArrAnnot)

            lblStatus.Text = My.Resources.Doküman_dipnot_bilgileri_sunuc0
            Application.DoEvents()
            Dim lClient As New System.Net.WebClient
            lClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            Dim lResponse() As Byte = lClient.UploadData(gAnnotationChangePostingURL, "POST", lData)
            lVal = System.Text.Encoding.Default.GetString(lResponse)

        End If

        If gRedactions_Modified = True Then
            Dim lArrAnnot2 As New List(Of KeyValuePair(Of Annotations.PDFAnnotation, Integer))

            For lPageIndex As Integer = 0 To pdfDocument.Pages.Count - 1
                For Each lAnnot As Annotations.PDFAnnotation In pdfDocument.Pages(lPageIndex).Annotations
                    If Is_SafeVision_Markup(lAnnot) = True AndAlso Is_Redaction_Type(lAnnot) = True Then
                        lAnnot.Flags = PDFView4NET.Annotations.PDFAnnotationFlags.Print Or PDFView4NET.Annotations.PDFAnnotationFlags.ReadOnly
                        lArrAnnot2.Add(New KeyValuePair(Of Annotations.PDFAnnotation, Integer)(lAnnot, lPageIndex))
                    End If
                Next
            Next

            Dim lData2 As Byte() = TELRATEC.Utilities.SerializeBinary(lArrAnnot2)

            lblStatus.Text = My.Resources.Doküman_dipnot_bilgileri_sunuc0
            Application.DoEvents()
            Dim lClient2 As New System.Net.WebClient
            lClient2.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            Dim lResponse2() As Byte = lClient2.UploadData(gRedactionChangePostingURL, "POST", lData2)
            ' The redaction answer replaces lVal only when the annotation answer was empty or OK,
            ' so an earlier error is the one reported. Example: if annotations answer OK and
            ' redactions answer an error text, that error text fails the post.
            If lVal = "" OrElse lVal = My.Resources.OK Then lVal = System.Text.Encoding.Default.GetString(lResponse2)
        End If

        lblStatus.Text = My.Resources.Hazır
        Application.DoEvents()

        ' Compared with the OK resource, whereas Post_Log_Data compares with the literal 'OK'.
        If lVal <> My.Resources.OK Then
            prefError = My.Resources.Değişiklikler_kaydedilemedi_Ha + lVal + My.Resources.res
            Return False
        End If

        gRedactions_Modified = False
        gAnnotations_Modified = False

        Return True
    End Function

    ''' <summary>
    ''' Checks the matching privilege again and posts pData to the log URL with LT=PR for printing
    ''' or LT=EX for saving. It succeeds only when the answer is exactly 'OK'.
    ''' </summary>
    Private Function Post_Log_Data(ByVal pData As String, ByVal pIsPrinting As Boolean, ByRef prefError As String) As Boolean
        prefError = ""
        If pIsPrinting = True Then
            If ((gPrivileges And enumViewerPrivileges.PRIV_PRINT) = 0) Then
                prefError = My.Resources.Bu_dokümanı_yazdırma_hakkınız_
                Return False
            End If
        Else
            If ((gPrivileges And enumViewerPrivileges.PRIV_SAVE) = 0) Then
                prefError = My.Resources.Bu_dokümanı_bilgisayarınıza_ka
                Return False
            End If

        End If

        If pIsPrinting = True Then
            lblStatus.Text = My.Resources.Yazdırma_bilgileri_sunucuya_gö0
        Else
            lblStatus.Text = My.Resources.Kaydetme_bilgileri_sunucuya_gö0
        End If
        Application.DoEvents()
        Dim lClient As New System.Net.WebClient
        lClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")


        Dim lTTT As String = ""
        If pIsPrinting = True Then
            lTTT = "&LT=PR"
        Else
            lTTT = "&LT=EX"
        End If
        Dim lResponse As String = lClient.UploadString(gLogDataPostingURL + lTTT, "POST", pData)
        lblStatus.Text = My.Resources.Hazır
        Application.DoEvents()

        If lResponse <> "OK" Then
            If pIsPrinting = True Then
                prefError = My.Resources.Yazdırma_bilgileri_sunucuya_gö + lResponse + My.Resources.res
            Else
                prefError = My.Resources.Kaydetme_bilgileri_sunucuya_gö + lResponse + My.Resources.res
            End If

            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Downloads the annotation or redaction list from its get URL and adds each entry to its page;
    ''' an empty URL skips the fetch. A reply starting with NONE adds nothing and one starting with
    ''' ERR is shown to the user; anything else is deserialised as pairs of annotation and page
    ''' index. Errors are shown in message boxes, not thrown.
    ''' </summary>
    Private Sub Get_Markup_Data(ByVal pIsAnnotations As Boolean)
        Dim lResponse As System.Net.HttpWebResponse = Nothing
        Try
            If pIsAnnotations = True AndAlso gGetAnnotationDataURL = "" Then
                Exit Sub
            End If
            If pIsAnnotations = False AndAlso gGetRedactionDataURL = "" Then
                Exit Sub
            End If

            lblStatus.Text = My.Resources.Doküman_dipnot_bilgileri_sunuc
            Application.DoEvents()

            Dim lRequest As System.Net.HttpWebRequest = Nothing

            If pIsAnnotations Then
                lRequest = DirectCast(Net.HttpWebRequest.Create(gGetAnnotationDataURL), Net.HttpWebRequest)
            Else
                lRequest = DirectCast(Net.HttpWebRequest.Create(gGetRedactionDataURL), Net.HttpWebRequest)
            End If


            lResponse = DirectCast(lRequest.GetResponse(), Net.HttpWebResponse)
            Dim lStream As Stream = lResponse.GetResponseStream()

            Application.DoEvents()
            Dim lReadBytes As Integer = 0
            Const PACKET_SIZE As Integer = 16384

            Dim lStrm As System.IO.MemoryStream = Nothing
            Dim lbyBuffer() As Byte = New Byte(PACKET_SIZE) {}


            lReadBytes = lStream.Read(lbyBuffer, 0, PACKET_SIZE)

            lStrm = New System.IO.MemoryStream

            Dim lStart As Long = Now.Ticks
            Dim lAvg As Decimal
            Dim lKBytesRead As Decimal
            Dim iSpinner As Integer = 0
            Dim lLabel As String = ""
            Dim lTotal As Decimal
            While lReadBytes > 0
                lStrm.Write(lbyBuffer, 0, lReadBytes)

                lReadBytes = lStream.Read(lbyBuffer, 0, PACKET_SIZE)
                iSpinner = iSpinner + 1
                If iSpinner > 50 Then
                    lAvg = CDec(Now.Ticks - lStart) / 10000000
                    If lAvg > 0 Then
                        lKBytesRead = CDec(CDec(CDec(CDec(lStrm.Length) / 1024) / 1024) / CDec(lAvg))
                        lKBytesRead = Math.Round(lKBytesRead, 2)
                    End If

                    lTotal = CDec(CDec(lStrm.Length) / 1024)

                    If lTotal > 10 * 1024 Then
                        lTotal = CDec(CDec(lTotal) / 1024)
                        lLabel = lTotal.ToString("#,###.00") + " MB"
                    Else
                        lLabel = lTotal.ToString("#,###") + " KB"
                    End If

                    lblStatus.Text = My.Resources.Dipnot_bilgileri_sunucudan_alı1 + lLabel + My.Resources.res0 + lKBytesRead.ToString + My.Resources.MB_saniye
                    Application.DoEvents()
                    iSpinner = 0
                End If

            End While


            lStrm.Position = 0
            lStream.Close()
            lStream.Dispose()
            lResponse.Close()
            lStream = Nothing
            lResponse = Nothing

            lblStatus.Text = My.Resources.Dipnotlar_gösterime_hazırlanıy
            Application.DoEvents()

            ' GetBuffer returns the whole internal buffer, which can be longer than the data. An
            ' empty reply gives an empty buffer, so reading 10 bytes throws, and the outer Catch
            ' reports it.
            Dim lData As Byte() = lStrm.GetBuffer
            lStrm.Close()
            lStrm.Dispose()
            lStrm = Nothing

            If IsNothing(lData) = False Then
                Dim lTestValue As String = System.Text.Encoding.Default.GetString(lData, 0, 10)
                If lTestValue.StartsWith("NONE") = True Then
                ElseIf lTestValue.StartsWith("ERR") = True Then
                    MsgBox(My.Resources.Dipnot_bilgileri_sunucudan_alı0 + lTestValue + My.Resources.res1)
                Else
                    Dim lArrAnnot As List(Of KeyValuePair(Of Annotations.PDFAnnotation, Integer)) = Nothing
                    Try
                        lArrAnnot = TELRATEC.Utilities.DeserializeBinary(lData)
                        For Each lKVP As KeyValuePair(Of Annotations.PDFAnnotation, Integer) In lArrAnnot
                            ' Entries whose page index lies outside the document, or whose type is
                            ' not managed, are skipped. Redactions are always added; other markup
                            ' is added only with PRIV_VIEW_ANN.
                            If lKVP.Value >= 0 AndAlso lKVP.Value < pdfDocument.PageCount AndAlso Is_SafeVision_Markup(lKVP.Key) = True Then
                                If Is_Redaction_Type(lKVP.Key) Then
                                    lKVP.Key.Flags = gDefaultRedactionFlags
                                    pdfDocument.Pages(lKVP.Value).Annotations.Add(lKVP.Key)
                                Else
                                    lKVP.Key.Flags = gDefaultAnnotationsFlags
                                    If (gPrivileges And enumViewerPrivileges.PRIV_VIEW_ANN) > 0 Then
                                        pdfDocument.Pages(lKVP.Value).Annotations.Add(lKVP.Key)
                                    End If
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        MsgBox(My.Resources.Dipnot_bilgileri_sunucudan_alı0 + ex.Message + My.Resources.res1)
                    End Try
                End If
            End If
            lblStatus.Text = My.Resources.Hazır
            Application.DoEvents()

        Catch ex As Exception
            MsgBox(My.Resources.Dipnot_bilgileri_sunucudan_alı)
        Finally
            If lResponse IsNot Nothing Then lResponse.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Checks posting rights and that something has changed, then posts. The success message is
    ''' skipped when the close prompt asked for the post.
    ''' </summary>
    Private Sub itemPostChanges_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itemPostChanges.Click
        If Can_Post_Changes() = False Then
            MsgBox(My.Resources.Bu_dokümandaki_dipnotlarda_değ)
            Exit Sub
        End If
        If gAnnotations_Modified = False AndAlso gRedactions_Modified = False Then
            MsgBox(My.Resources.Kaydedilecek_herhangi_bir_dipn)
            Exit Sub
        End If
        Dim lError As String = ""
        Dim lRes As Boolean = Post_Changes_to_Server(lError)
        If lRes = False Then
            MsgBox(lError)
        Else
            If gDoNotShowMsgAfterSave = False Then
                MsgBox(My.Resources.Değişiklikler_sunucuya_gönderi)
            End If
            gDoNotShowMsgAfterSave = False
        End If

    End Sub

    ''' <summary>
    ''' Moving or resizing marks the matching set dirty, so closing prompts to save and the next
    ''' post includes it.
    ''' </summary>
    Private Sub readerPage_AfterAnnotationMove(ByVal sender As Object, ByVal e As PDFView4NET.AfterAnnotationMoveEventArgs) Handles readerPage.AfterAnnotationMove
        If Is_Redaction_Type(e.Annotation) = True Then
            gRedactions_Modified = True
        Else
            gAnnotations_Modified = True
        End If
    End Sub

    Private Sub readerPage_AfterAnnotationResize(ByVal sender As Object, ByVal e As PDFView4NET.AfterAnnotationResizeEventArgs) Handles readerPage.AfterAnnotationResize
        If Is_Redaction_Type(e.Annotation) = True Then
            gRedactions_Modified = True
        Else
            gAnnotations_Modified = True
        End If
    End Sub

    Private Sub itemExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itemExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Goes to the next page that holds non-redaction markup, searching from the current page
    ''' onwards and then wrapping to the start, and skips the page found last time. Example: with
    ''' annotations on pages 3 and 7 (zero-based) while on page 3, the first click stays on 3 and
    ''' the next skips it and goes to 7.
    ''' </summary>
    Private Sub btnNextAnnotation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNextAnnotation.Click

        For i As Integer = readerPage.PageNumber To pdfDocument.Pages.Count - 1
            For Each lAnnot As Annotations.PDFAnnotation In pdfDocument.Pages(i).Annotations
                If gMostRecentlyFoundAnnotationPageNo <> i AndAlso Is_SafeVision_Markup(lAnnot) = True AndAlso Is_Redaction_Type(lAnnot) = False Then
                    readerPage.PageNumber = i
                    readerPage.Refresh()
                    gMostRecentlyFoundAnnotationPageNo = i
                    Exit Sub
                End If
            Next
        Next

        For i As Integer = 0 To readerPage.PageNumber - 1
            For Each lAnnot As Annotations.PDFAnnotation In pdfDocument.Pages(i).Annotations
                If gMostRecentlyFoundAnnotationPageNo <> i AndAlso Is_SafeVision_Markup(lAnnot) = True AndAlso Is_Redaction_Type(lAnnot) = False Then
                    readerPage.PageNumber = i
                    readerPage.Refresh()
                    gMostRecentlyFoundAnnotationPageNo = i
                    Exit Sub
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' Switches the interface language by culture code through clsMultiLanguage.
    ''' </summary>
    Private Sub itemEnglish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itemEnglish.Click
        clsMultiLanguage.ChangeLanguage("en", Me)
    End Sub

    Private Sub itemTurkish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itemTurkish.Click
        clsMultiLanguage.ChangeLanguage("tr", Me)
    End Sub

    Private Sub itemArabic_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itemArabic.Click
        clsMultiLanguage.ChangeLanguage("ar", Me)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim f = New frmSafeVision2
        f.Show()
    End Sub

    Private Sub itemSolvitra_Click(sender As System.Object, e As System.EventArgs) Handles itemSolvitra.Click

    End Sub
End Class
