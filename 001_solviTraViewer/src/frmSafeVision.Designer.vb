<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSafeVision
    Inherits Telerik.WinControls.UI.RadRibbonForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ribSafeVision As Telerik.WinControls.UI.RadRibbonBar
    Friend WithEvents RadStatusStrip1 As Telerik.WinControls.UI.RadStatusStrip
    Friend WithEvents Panel1 As Telerik.WinControls.UI.RadPanel
    Friend WithEvents itemExit As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents itemChangeTheme As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents itemChangeLanguage As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents itemSolvitra As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents itemPrint As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents RadMenuSeparatorItem1 As Telerik.WinControls.UI.RadMenuSeparatorItem
    Friend WithEvents RadMenuSeparatorItem2 As Telerik.WinControls.UI.RadMenuSeparatorItem
    Friend WithEvents btnIxtaRel As Telerik.WinControls.UI.RadButtonElement
    Friend WithEvents lblStatus As Telerik.WinControls.UI.RadLabelElement
    Friend WithEvents pnlToolbar As Telerik.WinControls.UI.RadPanel
    Friend WithEvents pnlHolder As Telerik.WinControls.UI.RadPanel
    Friend WithEvents pnlDisabled As Telerik.WinControls.UI.RadPanel
    Friend WithEvents txtPageNo As Telerik.WinControls.UI.RadTextBox
    Friend WithEvents txtSearch As Telerik.WinControls.UI.RadTextBox
    Friend WithEvents btnSearch As Telerik.WinControls.UI.RadButton
    Friend WithEvents btnRotateRight As Telerik.WinControls.UI.RadButton
    Friend WithEvents btnRotateLeft As Telerik.WinControls.UI.RadButton
    Friend WithEvents btnZoomOut As Telerik.WinControls.UI.RadButton
    Friend WithEvents btnZoomIn As Telerik.WinControls.UI.RadButton
    Friend WithEvents btnFitHeight As Telerik.WinControls.UI.RadButton
    Friend WithEvents btnFitWidth As Telerik.WinControls.UI.RadButton
    Friend WithEvents btnFitAll As Telerik.WinControls.UI.RadButton
    Friend WithEvents btnLast As Telerik.WinControls.UI.RadButton
    Friend WithEvents btnNext As Telerik.WinControls.UI.RadButton
    Friend WithEvents btnPrevious As Telerik.WinControls.UI.RadButton
    Friend WithEvents btnFirst As Telerik.WinControls.UI.RadButton
    Friend WithEvents btnPrint As Telerik.WinControls.UI.RadButton
    Friend WithEvents itemRegisterExtension As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents tmrSecurity As System.Windows.Forms.Timer
    Friend WithEvents itemSave As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnSave As Telerik.WinControls.UI.RadButton
    Friend WithEvents readerPage As O2S.Components.PDFView4NET.PDFPageView
    Friend WithEvents pdfDocument As O2S.Components.PDFView4NET.PDFDocument
    Friend WithEvents pnlRedaction As Telerik.WinControls.UI.RadPanel
    Friend WithEvents btnAddRedaction As Telerik.WinControls.UI.RadButton
    Friend WithEvents btnToggleRedactions As Telerik.WinControls.UI.RadButton
    Friend WithEvents btnEditRedaction As Telerik.WinControls.UI.RadButton
    Friend WithEvents PrintDialog1 As System.Windows.Forms.PrintDialog
    Friend WithEvents imgRedactionsOn As System.Windows.Forms.PictureBox
    Friend WithEvents imgRedactionsOff As System.Windows.Forms.PictureBox
    Friend WithEvents lblNotes As Telerik.WinControls.UI.RadLabel
    Friend WithEvents RadLabelElement1 As Telerik.WinControls.UI.RadLabelElement
    Friend WithEvents pnlAnnotations As Telerik.WinControls.UI.RadPanel
    Friend WithEvents btnAnnotations As Telerik.WinControls.UI.RadDropDownButton
    Friend WithEvents btnAddNote As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnAddText As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnAddStamp As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnAddRectangle As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnAddEllipse As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnAddLine As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnAddArrow As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnAddDraw As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnAddHighlight As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnAddStamp_Approved As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnAddStamp_Rejected As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnAddStamp_Private As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnAddStamp_Secret As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnAddStamp_Draft As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnAddStamp_Final As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnAddStamp_Attention As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents imgRejected As System.Windows.Forms.PictureBox
    Friend WithEvents imgApproved As System.Windows.Forms.PictureBox
    Friend WithEvents imgAttention As System.Windows.Forms.PictureBox
    Friend WithEvents imgFinal As System.Windows.Forms.PictureBox
    Friend WithEvents imgDraft As System.Windows.Forms.PictureBox
    Friend WithEvents imgSecret As System.Windows.Forms.PictureBox
    Friend WithEvents imgPrivate As System.Windows.Forms.PictureBox
    Friend WithEvents btnToggleAnnotations As Telerik.WinControls.UI.RadButton
    Friend WithEvents btnRemoveAllAnnotations As Telerik.WinControls.UI.RadButton
    Friend WithEvents imgAnnotationsOff As System.Windows.Forms.PictureBox
    Friend WithEvents imgAnnotationsOn As System.Windows.Forms.PictureBox
    Friend WithEvents menuAnnotation As Telerik.WinControls.UI.RadContextMenu
    Friend WithEvents itemDelete As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents itemPostChanges As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnNextAnnotation As Telerik.WinControls.UI.RadButton
    Friend WithEvents imgFYI As System.Windows.Forms.PictureBox
    Friend WithEvents imgControlledCopy As System.Windows.Forms.PictureBox
    Friend WithEvents btnAddStamp_ControlledCopy As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents btnAddStamp_FYI As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents itemEnglish As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents itemTurkish As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents itemArabic As Telerik.WinControls.UI.RadMenuItem
    Friend WithEvents RadThemeManager1 As Telerik.WinControls.RadThemeManager
    Friend WithEvents TelerikMetroTheme1 As Telerik.WinControls.Themes.TelerikMetroTheme
    Friend WithEvents TelerikMetroBlueTheme1 As Telerik.WinControls.Themes.TelerikMetroBlueTheme
    Friend WithEvents VisualStudio2012LightTheme1 As Telerik.WinControls.Themes.VisualStudio2012LightTheme
    Friend WithEvents VisualStudio2012DarkTheme1 As Telerik.WinControls.Themes.VisualStudio2012DarkTheme
    Friend WithEvents AquaTheme1 As Telerik.WinControls.Themes.AquaTheme
    Friend WithEvents Windows7Theme1 As Telerik.WinControls.Themes.Windows7Theme
    Friend WithEvents Windows8Theme1 As Telerik.WinControls.Themes.Windows8Theme
    Friend WithEvents Office2013LightTheme1 As Telerik.WinControls.Themes.Office2013LightTheme
    Friend WithEvents Office2013DarkTheme1 As Telerik.WinControls.Themes.Office2013DarkTheme
    Friend WithEvents RibbonTab1 As Telerik.WinControls.UI.RibbonTab
    Friend WithEvents Button1 As System.Windows.Forms.Button
End Class
