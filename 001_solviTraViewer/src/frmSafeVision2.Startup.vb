' Starts the viewer form and loads the document it is asked to show. At load it sets up the ribbon
' and log panel, and it closes if started for registration or with no usable arguments. Once
' shown, it reads a ticket file named by the first argument, downloads and decrypts the document,
' and displays it. The ticket fills shared globals such as the key, title, URLs, search text,
' version info and privilege mask, and that mask then decides which ribbon controls work and
' whether existing markups are locked. Get_URL_to_Download_File must run before Get_File, because
' it sets gKey, which Get_File needs to decrypt.
Imports O2S.Components.PDFView4NET
Imports O2S.Components.PDFView4NET.Annotations
Imports System.IO
Imports System.ComponentModel
Imports TELRATEC
Imports TELRATEC.Utilities
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Security.Permissions
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Net

Partial Public Class frmSafeVision2
    Inherits Telerik.WinControls.UI.RadRibbonForm

    Private Sub frmSafeVision2_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load


        ' Must run before the log line and the registration test below, both of which read
        ' gIsDeployedClickOnce.
        CheckIsDeployedByClickOnce()
        If My.Settings.VISIBLE_LOGPANEL Then
            pnlLog.IsExpanded = True
            pnlLog.Visible = True
        Else
            pnlLog.Visible = False
        End If



        With ribSafeVision
            .OptionsButton.Visibility = Telerik.WinControls.ElementVisibility.Collapsed
            .ExitButton.Visibility = Telerik.WinControls.ElementVisibility.Collapsed
            ' A zero width leaves the application menu with no right-hand column.
            .RibbonBarElement.ApplicationMenuRightColumnWidth = 0

        End With


        ' Both lists start empty on each load: created annotations are kept as objects, and
        ' deleted ones are kept only as integers.
        gAnnotations_InThisSession_Created = New List(Of PDFAnnotation)
        gAnnotations_InThisSession_Deleted = New List(Of Integer)

        Log("ClickOnce: " & gIsDeployedClickOnce.ToString)

        pdfDocument.SerialNumber = "YOUR-PDFVIEW4NET-SERIAL-NUMBER"


        'If executable is run with REGISTER parameter, simply close
        'The work to register the file had already been done in static sub Main of this class
        'Can leave this logic here still to be safe
        If My.MySettings.Default.REGISTER_FROM_SETTINGS And Not gIsDeployedClickOnce Then
            ' simply close
        Else
            ' On any exception this catch closes the form but does not return, so control falls
            ' through to the second block, which reads the arguments again and returns.
            Try
                Dim args As List(Of String) = GetArguments()
                If args(0) = "REGISTER" Then
                    Me.Close()
                    Return
                End If

            Catch ex As Exception
                If gIsDeployedClickOnce Then
                    solviTra.MessageBox.Show(My.Resources.SafeVision_düzgün_çalışmaktadı & Environment.NewLine &
                        My.Resources.Lütfen_solviTra_da_dökümanı_Sa, My.Resources.Bilgi,
                                      Telerik.WinControls.RadMessageIcon.Info)
                End If
                Me.Close()

            End Try
        End If

        ' With no arguments, args(0) throws ArgumentOutOfRangeException, and if GetArguments
        ' returned Nothing it throws a different exception; both paths close the form and stop the
        ' rest of the load.
        Try
            Dim args As List(Of String) = GetArguments()
            If args(0) = "REGISTER" Then
                Me.Close()
                Return
            End If
        Catch ex As ArgumentOutOfRangeException
            Me.Close()

            Return
        Catch ex As Exception
            Me.Close()

            Return


        End Try

        ' False makes Handle_Privileges also save the enabled state of the buttons. At this point
        ' gPrivileges holds whatever it held before any ticket was read, and
        ' Get_URL_to_Download_File calls this again once the ticket's mask is known.
        Handle_Privileges(False)

        txtPageNo.Text = "1"
        lblStatus.Text = My.Resources.Hazır


        Me.Text = My.Resources.solviTra_Title0

        ' cmbThemes was filled in the constructor, so FindString can match a saved theme name
        ' here; a name not in the list gives -1, which leaves nothing selected.
        mSettings.LoadSettings()
        If Not String.IsNullOrEmpty(mSettings.SelectedTheme) Then
            cmbThemes.SelectedIndex = cmbThemes.FindString(mSettings.SelectedTheme)
        End If

    End Sub

    Private Sub CheckIsDeployedByClickOnce()
        ' IsNetworkDeployed is True only when the running copy was installed through ClickOnce.
        If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed = True Then
            gIsDeployedClickOnce = True
        Else
            gIsDeployedClickOnce = False
        End If
    End Sub

    Private Function GetArguments() As List(Of String)
        Dim args As List(Of String)
        Try

            ' Command-line arguments are tried first; the activation data below is read only when
            ' there are none.
            args = New List(Of String)(My.Application.CommandLineArgs)
            'If not found try via SetupInformation.ActivationArguments
            'One example of this would be if user double clicks a file which is associated with SafeVision
            'In many RDPs/Terminal Services connections the user just double-clicks a file
            'This is beyond our control can't capture it via Command Line Arguments
            ' Parameter 1 would contain the file
            If args.Count = 0 Then

                For Each item In AppDomain.CurrentDomain.SetupInformation.ActivationArguments.ActivationData
                    Dim s = item

                    If s.Contains("http") Then
                    ElseIf s.Contains("file:///") Then
                        s = s.Replace("file:///", "")
                        args.Add(s)


                    End If
                    Log("Args: " & s)

                Next
            End If
            Return args
        Catch ex As Exception
            Log("GetArguments: " & ex.Message)
            ' Callers get Nothing, not an empty list, so Load and Shown reach their exception
            ' handlers when they use the result.
            Return Nothing
        End Try
    End Function

    Friend Shared Sub Show_Splash_Screen()

        ' In register-only mode no splash is created, so gSplash stays Nothing and every later
        ' close check skips it.
        If gRegisterOnly Then
            Return
        End If

        gSplash = New frmSplashScreen
        gSplash.TopMost = False
        gSplash.Show()
        ' DoEvents handles pending window messages so the splash can paint before the caller goes
        ' on with its work.
        Application.DoEvents()
    End Sub

    Private Sub Show_Message(pMessage As String)


        ' The splash is closed first, so the message is not shown while the splash is still open.
        If Not IsNothing(gSplash) Then
            gSplash.Close()
        End If

        solviTra.MessageBox.Show(pMessage)
    End Sub

    Private Sub frmSafeVision2_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
        ' Mono raises Shown even after Load closed the form (REGISTER, no ticket); .NET does not.
        If Me.IsDisposed Then Return
        Try

            ' A Nothing result makes tickets.Count throw, which the catch below reports through
            ' Show_Message.
            Dim tickets As List(Of String) = GetArguments()


            Dim ticket As String = String.Empty

            If tickets.Count = 0 Then
                Show_Message(My.Resources.solviTra_SafeVision_için_gerek)


                Me.Close()
                Return
            Else
                ticket = tickets(0)
            End If
            Application.DoEvents()

            Application.DoEvents()

            Dim versionError As Boolean = False
            Dim prefVersionErrorDisplayed As Boolean = False

            Log("Ticket File: " & ticket)
            ' Both flags are passed ByRef: versionError tells a failed version check apart from a
            ' bad ticket, and the second flag records that Validate_Version already showed its own
            ' dialog, so no second message appears.
            Dim URL As String = Get_URL_to_Download_File(ticket, versionError, prefVersionErrorDisplayed)
            Log("URL: " & URL)
            If versionError Then
                If Not prefVersionErrorDisplayed Then
                    Show_Message(My.Resources.solviTra_SafeVision_versiyon_b)
                End If


                Me.Close()
                Return
            End If

            If URL = "" Then
                Show_Message(My.Resources.solviTra_SafeVision_Ticket_dos)
                Me.Close()
                Return
            End If


            ' The URL is kept in gDocumentURL before the download, so it is set even if Get_File
            ' then fails.
            gDocumentURL = URL
            If Get_File(URL) = False Then
                If Not IsNothing(gSplash) Then
                    gSplash.Close()
                End If

                Me.Close()
                Return
            End If

            ' gSearchBy comes from the ticket and has already been decrypted there; an empty value
            ' skips the search.
            If Not gSearchBy = "" Then
                txtSearch.Text = gSearchBy
                Find_Text(gSearchBy)
            End If

            If Not IsNothing(gSplash) Then
                gSplash.Close()
            End If

            ribSafeVision.Text = My.Resources.solviTra_SafeVision & gTitle

        Catch ex As Exception
            Show_Message(ex.Message)
        Finally
            ' This runs on every path, including the early returns and the catch, so the splash
            ' never outlives this handler.
            If Not IsNothing(gSplash) Then
                gSplash.Close()
            End If
        End Try


    End Sub

    Private Sub Handle_Privileges(pCalledFromTimer As Boolean)

        ' Each control below is enabled when its bits in gPrivileges overlap the tested mask, that
        ' is, when the AND is greater than zero. For example, a mask with privPrintDocument set
        ' enables both the print button and the print menu item.
        Me.pnlDisabled.Enabled = True

        btnPrint.Enabled = (gPrivileges And enumPrivilege.privPrintDocument) > 0
        itemPrint.Enabled = btnPrint.Enabled
        btnSave.Enabled = (gPrivileges And enumPrivilege.privExportAsImage) > 0
        itemSave.Enabled = btnSave.Enabled

        'Draw
        Me.ribTabDraw.Enabled = (gPrivileges And 128) > 0
        'Stamp tab
        Me.ribTabStamp.Enabled = Me.ribTabDraw.Enabled


        btnAddNote.Enabled = (gPrivileges And SOLVITRA_FLAG) > 0

        'Annotations
        btnRemoveAllAnnotations.Enabled = (gPrivileges And enumPrivilege.privAnnotate) > 0
        btnToggleAnnotations.Enabled = (gPrivileges And enumPrivilege.privAnnotate) > 0

        'Redaction
        ribGroupRedaction.Visibility = IIf((gPrivileges And 28672) > 0,
                                         Telerik.WinControls.ElementVisibility.Visible,
                                         Telerik.WinControls.ElementVisibility.Hidden)
        btnAddRedaction.Enabled = (gPrivileges And 4096) > 0
        btnEditRedaction.Enabled = (gPrivileges And enumPrivilege.privManageRedactions) > 0
        btnToggleRedactions.Enabled = (gPrivileges And 16384) > 0


        ' The post-changes item is not tied to one bit; it follows Can_Post_Changes.
        itemPostChanges.Enabled = Can_Post_Changes()

        ' Only calls not made from the timer overwrite the saved button states, so a timer call
        ' cannot replace the states recorded when the ticket was read.
        If Not pCalledFromTimer Then

            gAddAnnotationButtonEnabled = btnAddNote.Enabled
            gRemoveAllAnnotationsButtonEnabled = btnRemoveAllAnnotations.Enabled
            gToggleAnnotationsButtonEnabled = btnToggleAnnotations.Enabled

            gAddRedactionButtonEnabled = btnAddRedaction.Enabled
            gEditRedactionButtonEnabled = btnEditRedaction.Enabled
            gToggleRedactionsButtonEnabled = btnToggleRedactions.Enabled

        End If


    End Sub

    Private Function Get_URL_to_Download_File(pTicketPath As String, ByRef pVersionError As Boolean,
                                              ByRef prefVersionErrorDisplayed As Boolean, Optional deleteTicket As Boolean = True) As String
        Try
            ' Both output flags are reset first, so any early return reports no version error.
            prefVersionErrorDisplayed = False
            pVersionError = False

            ' The "%20" sequences are turned into spaces so that a path passed in URL form names
            ' the file on disk.
            If pTicketPath.Contains("%20") Then
                pTicketPath = pTicketPath.Replace("%20", " ")
            End If
            Dim content As String = My.Computer.FileSystem.ReadAllText(pTicketPath)

            If IsNothing(content) OrElse content.Length = 0 Then
                Return ""
            End If


            ' The ticket's first VIEWER_DELIMITER_LENGTH characters form a prefix: its reverse is
            ' replaced by "=" throughout the content, and Encrypt_Global_Key of the prefix becomes
            ' the field separator. A ticket shorter than the prefix makes Substring throw, and the
            ' outer catch then returns "".
            Dim ticketPrefix As String = content.Substring(0, VIEWER_DELIMITER_LENGTH)
            content = content.Replace(StrReverse(ticketPrefix), "=")
            Dim fieldDelimiter = Encrypt_Global_Key(ticketPrefix)

            Dim arr As String() = Split(content, fieldDelimiter)

            If arr.Length < 11 Then
                Return ""
            End If

            ' The globals are assigned before the checks below, so a ticket that fails later still
            ' leaves these values set.
            gKey = arr(2)

            Dim firstField As String = arr(0)

            Dim lastField As String = arr(12)

            gTitle = Decrypt_Global_Key(arr(3))
            gAuthor = Decrypt_Global_Key(arr(4))


            gAnnotationChangePostingURL = arr(5)
            gGetAnnotationDataURL = arr(6)

            gRedactionChangePostingURL = arr(7)
            gGetRedactionDataURL = arr(8)

            gSearchBy = arr(9)

            ' Fields 9 and 11 are decrypted only when not empty, so an absent search term or
            ' version stays "".
            If Not gSearchBy = "" Then
                gSearchBy = Decrypt_Global_Key(arr(9))
            End If

            gLogDataPostingURL = arr(10)

            gVersionInfo = arr(11)
            If Not gVersionInfo = "" Then
                gVersionInfo = Decrypt_Global_Key(gVersionInfo)
            End If


            ' Fields 0, 2 and 12 must hold more than whitespace; otherwise the ticket is treated
            ' as invalid and "" is returned.
            If IsNothing(gKey) OrElse gKey.Trim = "" Then
                Return ""
            End If

            If IsNothing(firstField) OrElse firstField.Trim = "" Then
                Return ""
            End If

            If IsNothing(lastField) OrElse lastField.Trim = "" Then
                Return ""
            End If

            ' A failed version check is the only path that sets pVersionError, so the caller can
            ' show a version message instead of the invalid-ticket one.
            If Not Validate_Version(gVersionInfo, prefVersionErrorDisplayed) Then
                pVersionError = True
                Return ""
            End If

            Dim encodedPrivilegesAndEncryptionData As String = arr(1)

            ' Field 1 decrypts to "privileges#documentURL". The part before "#" must parse as
            ' Int32, and a value that does not parse gives gPrivileges = 0, which turns off every
            ' privilege-gated control.
            Dim combinedInfo As String = Decrypt_Global_Key(encodedPrivilegesAndEncryptionData)

            Dim items As String() = Split(combinedInfo, "#")
            Try
                gPrivileges = Convert.ToInt32(items(0))
            Catch ex As Exception
                gPrivileges = 0
            End Try
            Dim documentURL = items(1)

            If IsNothing(documentURL) OrElse documentURL.Length = 0 Then
                Return ""
            End If

            ' The ticket file is deleted only after it has been parsed successfully, and any error
            ' from the delete is ignored.
            If deleteTicket Then
                Try
                    System.IO.File.Delete(pTicketPath)
                Catch ex As Exception
                End Try
            End If

            ' Now that gPrivileges comes from the ticket, the ribbon is updated and the button
            ' states are saved again.
            Handle_Privileges(False)
            Return documentURL
        Catch ex As Exception
            Log("Get_URL_to_Download_File: " & ex.Message)
        End Try

        Return ""

    End Function

    ' If version is invalid returns false. Valid version pattern: 2.0.1.13844 
    ' Example of version info: 2.0.0.14451|2.0.1.14470|2012.11.15|<download URL>^2.0.0.14556||2012.11.15|
    Private Function Validate_Version(pVersionInfo As String, ByRef prefVersionMessageIsDisplayed As Boolean) As Boolean

        ' The flag is set True only where this method itself opens a dialog and then returns
        ' False.
        prefVersionMessageIsDisplayed = False

        ' The "^" split must give exactly two non-empty parts, "published|...|date|url" and
        ' "older|...". Any other count fails the check without a message.
        Dim items As String() = pVersionInfo.Split("^".ToCharArray,
                                                   StringSplitOptions.RemoveEmptyEntries)
        ' Given below is an example of version info string from solviTra
        ' The caret separates the older info from the newer one              
        ' SerialNumber         ': ABCD-EFGH|ABCD-EFGH|Date|Path
        ' SafeVisible Version  : 2.0.0.13844

        If items.Length <> 2 Then
            Return False
        End If

        Dim versionNewItems As String() = items(0).Split("|"c)

        Dim versionOldItems As String() = items(1).Split("|"c)

        ' Check if version info is valid
        Dim programVersion As New Integer

        Dim publishedVersion As New Integer


        ' Both sides are compared as padded integers over their first three parts. For example,
        ' published "2.0.1.14470" gives 2000001, and a ProductVersion of "2.0.0.13844" becomes
        ' "2.0.0", which gives 2000000.
        publishedVersion = Get_Numeric_Version_Info(versionNewItems(0))

        programVersion = Get_Numeric_Version_Info(ExcludeBuildNumber(Application.ProductVersion))


        'Match
        If programVersion = publishedVersion Then
            Return True
        End If

        ' With an empty first field in the second part, -1 is kept, so this test can never exceed
        ' the program version.
        Dim oldVersionNextNewVersion As Integer = -1

        If Not versionOldItems(0) = "" Then
            oldVersionNextNewVersion = Get_Numeric_Version_Info(versionOldItems(0))
        End If

        ' When that older entry is newer than the running program, the user is only informed, the
        ' download page in the first part's fourth field opens, and the check fails.
        If oldVersionNextNewVersion > programVersion Then
            'This is a logic that is the opposite of second part. Here prev version is higher than current version
            'prev version will be in the second part (index 1). Condition will be satisifed if the previous version is higher 
            'than the current

            'Show message but don't wait for parent to close so call thru OpenURL
            solviTra.MessageBox.Show(My.Resources.solviTra_SafeVision_ın & versionNewItems(0) &
                            My.Resources._numaralı_yeni_versiyonu & versionNewItems(2) & My.Resources._tarihinde_yayınlanmıştır & vbNewLine + vbNewLine &
                            My.Resources.solviTra_SafeVision_ın_çalışma & vbNewLine + vbNewLine &
                            My.Resources.Bu_sayfanın_açılmaması_ya_da_g,
                            My.Resources.solviTra_SafeVision_Yeni_Versi, Telerik.WinControls.RadMessageIcon.Exclamation)
            prefVersionMessageIsDisplayed = True

            OpenURL(versionNewItems(3))

            Return False
            'Check if version of application is greater than current version
        ElseIf programVersion < publishedVersion Then

            ' When the program is behind the published version, the user decides. Yes opens the
            ' download page and fails the check, while any other answer falls through to the final
            ' Return True, so the older program keeps running.
            If solviTra.MessageBox.Show(My.Resources.solviTra_SafeVision_ın & versionNewItems(0) &
                               My.Resources._numaralı_yeni_versiyonu & versionNewItems(2) & My.Resources._tarihinde_yayınlanmıştır & vbNewLine & vbNewLine &
                               My.Resources.Yeni_sürümü_kurmak_için_kullan,
                               My.Resources.solviTra_SafeVision_Yeni_Versi, Telerik.WinControls.RadMessageIcon.Question, False) = Windows.Forms.DialogResult.Yes Then
                prefVersionMessageIsDisplayed = True
                OpenURL(versionNewItems(3))
                Return False
            End If
        Else
            ' A program newer than the published version passes.
            Return True

        End If

        Return True

    End Function


    Private Sub OpenURL(url As String)

        Dim target As Uri = Nothing
        ' Only absolute http or https addresses are handed to Process.Start; anything else is only
        ' logged.
        If Uri.TryCreate(url, UriKind.Absolute, target) AndAlso
            (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps) Then
            System.Diagnostics.Process.Start(url)
        Else
            Log("OpenURL: " & url)
        End If

    End Sub

    Private Function Get_Numeric_Version_Info(pVersion As String) As Integer

        Try

            ' An empty version gives 0, and so does any segment that makes Convert.ToInt32 throw.
            If pVersion = "" Then
                Return 0
            End If
            'Example version: 2.00.123
            Dim items As String() = pVersion.Split(".".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

            Dim numericString As String = ""
            ' The build number, a fourth segment, is left out, as ExcludeBuildNumber leaves it out of the program's own version
            For Each item In items.Take(3)
                Dim toAdd As String = item
                If toAdd.Length = 1 Then 'Pad to three digits
                    toAdd = "00" & toAdd
                ElseIf toAdd.Length = 2 Then
                    toAdd = "0" & toAdd
                ElseIf toAdd.Length = 0 Then
                    toAdd = "000"
                End If
                numericString &= toAdd
            Next
            ' Segments shorter than three digits are padded, for example "2.0.13" becomes
            ' "002000013", which gives 2000013. Longer segments are kept whole, so their digits
            ' shift the result.
            Return Convert.ToInt32(numericString)
        Catch ex As Exception
            Return 0
        End Try
    End Function
    'Product version will always come in 4 segment-format:2.00.00.12345
    'We want ExcludeBuildNumber so result here would be : 2.00.00
    Private Function ExcludeBuildNumber(version As String) As String
        ' A version with no "." gives -1 here, and Substring then throws
        ' ArgumentOutOfRangeException.
        Dim index As Integer = version.LastIndexOf(".")

        Return version.Substring(0, index)

    End Function

    Private Sub Set_Reader_Properties()

        readerPage.MouseWheelScrollDelta = 100
        readerPage.VerticalPageSpacing = 30
        readerPage.HorizontalPageSpacing = 30
        ' The alpha of 128 makes the search highlight half transparent, so the matched text stays
        ' visible under it.
        readerPage.SearchResultHighlightColor = System.Drawing.Color.FromArgb(128, 0, 255, 246)
        readerPage.Zoom = 100
        'Introduced in 2.0.0.9662
        'There were reported issues of slow loading of large files (50+ pages)
        'The "Continuous" layout is used for a continuous appearance
        readerPage.PageDisplayLayout = PDFPageDisplayLayout.Continuous
        'End Introduced in 2.0.0.9662

        If IsNothing(pdfDocument.ViewerPreferences) Then
            ' The preferences object is created when missing, so the With block below never works
            ' on Nothing.
            pdfDocument.ViewerPreferences = New PDFViewerPreferences
        End If

        With pdfDocument.ViewerPreferences

            .HideMenubar = True
            .HideToolbar = True
            .HideWindowUI = True
            .DisplayDocTitle = False

        End With

        'Redaction Default Flags
        If (gPrivileges And enumPrivilege.privManageRedactions) = 0 Then

            gDefaultRedactionFlags = PDFAnnotationFlags.Print Or
                PDFAnnotationFlags.ReadOnly Or
                PDFAnnotationFlags.Locked Or
                PDFAnnotationFlags.LockedContents

            For Each pdfPage As PDFPage In pdfDocument.Pages
                For Each annot As PDFAnnotation In pdfPage.Annotations
                    If (Is_SafeVision_Markup(annot)) Then
                        If (Is_Redaction_Type(annot)) Then
                            annot.Flags = gDefaultRedactionFlags
                        End If
                    End If
                Next
            Next
        End If
        ' Without privAnnotate, the same locked flags go on every non-redaction markup.
        ' Annotations that Is_SafeVision_Markup rejects are never touched.
        If (gPrivileges And enumPrivilege.privAnnotate) = 0 Then

            gDefaultAnnotationsFlags = PDFAnnotationFlags.Print Or
                PDFAnnotationFlags.ReadOnly Or
                PDFAnnotationFlags.Locked Or
                PDFAnnotationFlags.LockedContents

            For Each pdfPage As PDFPage In pdfDocument.Pages
                For Each annot As PDFAnnotation In pdfPage.Annotations
                    If (Is_SafeVision_Markup(annot)) Then
                        If (Not Is_Redaction_Type(annot)) Then
                            annot.Flags = gDefaultAnnotationsFlags
                        End If
                    End If
                Next
            Next
        End If
    End Sub

    Private Sub pnlHolder_MouseWheel(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel

        Dim bCtrl As Boolean = False

        ' Zooming happens only while Ctrl is held; a plain wheel turn changes nothing here.
        If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            bCtrl = True
        End If



        If bCtrl = True Then


            If e.Delta > 0 Then

                ' Zoom moves in steps of 10 and stays within 10 to 300. For example, 295 goes up
                ' to 300 rather than 305, and 15 goes down to 10 rather than 5.
                If readerPage.Zoom < 300 Then
                    If readerPage.Zoom <= 290 Then
                        readerPage.Zoom += 10

                    Else
                        readerPage.Zoom = 300
                    End If


                    ' Setting view_mode to NONE before Handle_Multiple_Page_Showing drops any fit
                    ' mode, so the manual zoom is what gets shown.
                    view_mode = enViewModes.NONE

                    Handle_Multiple_Page_Showing()


                End If


            Else
                If readerPage.Zoom > 10 Then

                    If readerPage.Zoom >= 20 Then
                        readerPage.Zoom -= 10
                    Else
                        readerPage.Zoom = 10
                    End If


                    view_mode = enViewModes.NONE

                    Handle_Multiple_Page_Showing()

                End If

            End If
        End If


    End Sub

    Public Shared Function SSLResult(ByVal sender As Object, ByVal c As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' A certificate is accepted only when there are no SSL policy errors of any kind.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    Public Function Get_File(pURL As String) As Boolean

        lblStatus.Text = My.Resources.Doküman_sunucuda_gösterim_için
        Application.DoEvents()

        'http://www.codeproject.com/Articles/2097/Downloading-files-using-HttpWebRequest-and-HttpWe

        Dim myRequest As HttpWebRequest = DirectCast(WebRequest.Create(pURL), HttpWebRequest)

        ' Validate the server certificate
        System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf SSLResult)

        ' An HTTP or network error throws here with nothing to catch it in this method, so it
        ' reaches the catch in the Shown handler.
        Dim myResponse As HttpWebResponse = DirectCast(myRequest.GetResponse(), HttpWebResponse)


        Dim Stream As Stream = myResponse.GetResponseStream

        Application.DoEvents()

        Dim bufferSize As Integer = 16384
        Dim downloaded As MemoryStream = Nothing
        Try

            ' In VB, New Byte(bufferSize) has bufferSize + 1 elements, and each Read asks for at
            ' most bufferSize bytes.
            Dim buffer As Byte() = New Byte(bufferSize) {}
            Dim size As Integer = Stream.Read(buffer, 0, bufferSize)
            downloaded = New MemoryStream
            Dim firstTicks As Long = Now.Ticks
            Dim cycleCount As Integer = 0
            Dim megabytesPerSecond As Decimal = 0
            Dim downloadedSize As String = ""
            Dim totalLengthinKBs As Decimal
            Dim totalTimeElapsed As Decimal

            While (size > 0)
                downloaded.Write(buffer, 0, size)

                size = Stream.Read(buffer, 0, bufferSize)

                cycleCount += 1

                ' Progress is shown once every 51 reads. Ticks are 100 ns, so dividing by
                ' 10,000,000 gives seconds, and 20 MB read in 4 s shows as 5.00 MB per second.
                If cycleCount > 50 Then
                    totalTimeElapsed = System.Convert.ToDecimal(Now.Ticks - firstTicks) / 10000000
                    If totalTimeElapsed > 0 Then
                        megabytesPerSecond = System.Math.Round(System.Convert.ToDecimal(downloaded.Length) / 1024 / 1024 / totalTimeElapsed, 2)
                    End If

                    totalLengthinKBs = System.Convert.ToDecimal(downloaded.Length) / 1024
                    ' Sizes above 10240 KB are shown in MB with two decimals, so 20480 KB shows as
                    ' "20.00 MB", while 5120 KB shows as "5,120 KB".
                    If totalLengthinKBs > 10240 Then
                        totalLengthinKBs = totalLengthinKBs / 1024
                        downloadedSize = totalLengthinKBs.ToString("#,###.00") & " MB"
                    Else
                        downloadedSize = totalLengthinKBs.ToString("#,###") & " KB"

                    End If

                    lblStatus.Text = My.Resources.Doküman_sunucudan_alınıyor & downloadedSize & ") - " &
                        megabytesPerSecond.ToString & My.Resources.MB_saniye
                    Application.DoEvents()
                    cycleCount = 0
                End If

            End While


            ' The stream is rewound so that decryption reads it from the first byte.
            downloaded.Position = 0

            Stream.Close()
            Stream.Dispose()
            myResponse.Close()
            Stream = Nothing
            ' Setting the response to Nothing after closing it stops the Finally block from
            ' closing it again on the normal path.
            myResponse = Nothing
        Finally
            ' A failed read leaves the response open; closing it closes its stream too
            If myResponse IsNot Nothing Then myResponse.Close()
        End Try

        lblStatus.Text = My.Resources.Doküman_şifresi_çözülüyor
        Application.DoEvents()

        ' Fewer than 20 bytes is treated as a failed download, before any decryption is tried.
        If downloaded.Length < 20 Then
            Show_Message(My.Resources.Doküman_sunucudan_alınamadı_Do)
            Return False
        End If


        ' Decode the file as chances are, the user may cancel loading due to network speeds
        Dim documentBytes() As Byte = Nothing

        ' gKey is kept encrypted in the ticket, so it is decrypted here. The plain document comes
        ' back through documentBytes only when the call returns True.
        Dim decrypted As Boolean = New TELRATECEncryption().DecryptFile_InMemory(downloaded, documentBytes, Decrypt_Global_Key(gKey))
        If Not decrypted Then
            Show_Message(My.Resources.Doküman_şifresi_çözülemedi)


            Return False
        End If

        lblStatus.Text = My.Resources.Doküman_gösterime_hazırlanıyor
        Application.DoEvents()

        downloaded.Close()
        downloaded.Dispose()
        downloaded = Nothing
        Dim ms As MemoryStream = New MemoryStream(documentBytes)
        Try
            pdfDocument.Load(ms)
        Catch ex As Exception
            If Not Me.IsDisposed Then
                Show_Message(ex.Message)
                lblStatus.Text = ex.Message
                Return False
            End If

        End Try


        ' The viewer is hidden while annotations are fetched, reader settings are applied and
        ' redactions are toggled, and it is shown again once all three are done.
        readerPage.Hide()


        Get_Annotations_From_Server_Flash(True)
        Set_Reader_Properties()
        Toggle_All_Redactions(True)

        readerPage.Show()

        lblStatus.Text = My.Resources.Hazır & My.Resources._Toplam_Sayfa_Sayısı & pdfDocument.PageCount.ToString & My.Resources.res2

        Application.DoEvents()

        ' The security timer starts only after a successful load and fires every 5000 ms.
        tmrSecurity.Interval = 5000
        tmrSecurity.Enabled = True
        tmrSecurity.Start()

        Return True

    End Function



End Class
