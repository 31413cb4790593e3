Imports O2S.Components.PDFView4NET
Imports O2S.Components.PDFView4NET.Annotations
Imports System.Deployment.Application
Imports O2S.Components.PDFView4NET.Rendering
Imports Telerik.WinControls
Imports Telerik.WinControls.UI
Imports System.Globalization
Imports System.Threading

Partial Public Class frmSafeVision2
    Inherits Telerik.WinControls.UI.RadRibbonForm

    Public WithEvents txtLog As Telerik.WinControls.UI.RadTextBox

    ''' <summary>
    ''' Appends one line to the log panel.
    ''' </summary>
    Private Sub Log(pMessage As String)
        txtLog.AppendText(pMessage & Environment.NewLine)
    End Sub

#Region "Localization"
    Private Shared gSplash As frmSplashScreen = Nothing
    Friend Shared gRegisterOnly As Boolean = False

    ''' <summary>
    ''' Shared, so one en-US CultureInfo is built when the type is first used and every form
    ''' instance reuses it.
    ''' </summary>
    Private Shared _gCulture_English As New CultureInfo("en-US")
    ''' <summary>
    ''' ApplicationThemeName is application-wide, so this restyles every Telerik control in the
    ''' program, not only this form.
    ''' </summary>
    Private Sub ChangeApplicationTheme(themeName As String)
        ThemeResolutionService.ApplicationThemeName = themeName
    End Sub
#End Region

    ''' <summary>
    ''' InitializeComponent must run first: it creates ribTabMain, itemChangeTheme and cmbThemes,
    ''' which the following lines use and which are Nothing before it.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' Selecting the main ribbon tab here makes the form open on that tab.
        ribTabMain.IsSelected = True

        PopulateTelerikThemes()

    End Sub


    ''' <summary>
    ''' Each call adds one entry to both the theme combo box and the theme menu, so the two lists
    ''' always hold the same names in the same order. Here the menu text and theme name are
    ''' identical, so what the user sees is exactly the name passed to ThemeResolutionService.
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

    ''' <summary>
    ''' menuName is only the visible text; themeName is what gets applied, because it is kept in the
    ''' item's Tag and read back by themeMenuItem_Click.
    ''' </summary>
    Private Sub CreateThemeMenuItem(parentMenu As RadMenuItem, menuName As String, themeName As String)
        cmbThemes.Items.Add(themeName)
        ' The second constructor argument becomes the item's Tag, which is why the click handler
        ' can cast Tag to String.
        Dim themeItem As New RadMenuItem(menuName, themeName)
        ' The handler is attached by AddHandler rather than Handles because these items are built
        ' at runtime; every item built here shares the one handler and is told apart only by its
        ' Tag.
        AddHandler themeItem.Click, AddressOf themeMenuItem_Click
        parentMenu.Items.Add(themeItem)
    End Sub

    ''' <summary>
    ''' sender is always one of the items built in CreateThemeMenuItem, so both DirectCasts succeed;
    ''' an item wired here with a non-String Tag would throw InvalidCastException.
    ''' </summary>
    Private Sub themeMenuItem_Click(sender As Object, e As EventArgs)
        Dim clickedItem As RadMenuItem = DirectCast(sender, RadMenuItem)
        ThemeResolutionService.ApplicationThemeName = DirectCast(clickedItem.Tag, String)
    End Sub

    ''' <summary>
    ''' The prompt appears only when annotations or redactions are flagged as modified; with neither
    ''' flag set the form closes without asking.
    ''' </summary>
    Private Sub frmSafeVision2_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If gAnnotations_Modified OrElse gRedactions_Modified Then
            Dim result As DialogResult

            ' The answer has three outcomes: Yes posts the changes and lets the close continue,
            ' Cancel keeps the form open, and any other answer such as No closes without posting.
            result = solviTra.MessageBox.Show(My.Resources.Çıkmadan_önce_yapılan_dipnot_d, My.Resources.Onay, RadMessageIcon.Exclamation, True)
            If result = System.Windows.Forms.DialogResult.Yes Then
                ' Set a flag here so that we don't show the message twice
                gDoNotShowMsgAfterSave = True

                ' PerformClick runs the post-changes item's click handling before this handler
                ' returns, so posting finishes before the form goes on closing.
                itemPostChanges.PerformClick()
            ElseIf result = Windows.Forms.DialogResult.Cancel Then
                ' Setting e.Cancel stops the close, so the form stays open with its unsaved
                ' changes and flags left as they were.
                e.Cancel = True
            End If
        End If

    End Sub


End Class
