Partial Class frmSafeVision2
    
    Inherits Telerik.WinControls.UI.RadRibbonForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSafeVision2))
        Me.pnlLog = New Telerik.WinControls.UI.RadCollapsiblePanel()
        Me.txtLog = New Telerik.WinControls.UI.RadTextBox()
        Me.ribSafeVision = New Telerik.WinControls.UI.RadRibbonBar()
        Me.ribTabMain = New Telerik.WinControls.UI.RibbonTab()
        Me.ribGroupSave = New Telerik.WinControls.UI.RadRibbonBarGroup()
        Me.btnSave = New Telerik.WinControls.UI.RadButtonElement()
        Me.btnPrint = New Telerik.WinControls.UI.RadButtonElement()
        Me.ribGroupSettings = New Telerik.WinControls.UI.RadRibbonBarGroup()
        Me.btnRotateLeft = New Telerik.WinControls.UI.RadButtonElement()
        Me.btnRotateRight = New Telerik.WinControls.UI.RadButtonElement()
        Me.btnFitWidth = New Telerik.WinControls.UI.RadButtonElement()
        Me.btnFitHeight = New Telerik.WinControls.UI.RadButtonElement()
        Me.btnFitAll = New Telerik.WinControls.UI.RadButtonElement()
        Me.ribGroupView = New Telerik.WinControls.UI.RadRibbonBarGroup()
        Me.btnZoomIn = New Telerik.WinControls.UI.RadButtonElement()
        Me.btnZoomOut = New Telerik.WinControls.UI.RadButtonElement()
        Me.ribGroupPages = New Telerik.WinControls.UI.RadRibbonBarGroup()
        Me.btnFirst = New Telerik.WinControls.UI.RadButtonElement()
        Me.btnPrevious = New Telerik.WinControls.UI.RadButtonElement()
        Me.txtPageNo = New Telerik.WinControls.UI.RadTextBoxElement()
        Me.btnNext = New Telerik.WinControls.UI.RadButtonElement()
        Me.btnLast = New Telerik.WinControls.UI.RadButtonElement()
        Me.ribGroupSearch = New Telerik.WinControls.UI.RadRibbonBarGroup()
        Me.txtSearch = New Telerik.WinControls.UI.RadTextBoxElement()
        Me.btnSearch = New Telerik.WinControls.UI.RadButtonElement()
        Me.ribTabDraw = New Telerik.WinControls.UI.RibbonTab()
        Me.ribGroupDraw = New Telerik.WinControls.UI.RadRibbonBarGroup()
        Me.btnAddNote = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnAddText = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnAddRectangle = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnAddEllipse = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnAddLine = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnAddArrow = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnAddDraw = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnAddHighlight = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.ribGroupViewStamp = New Telerik.WinControls.UI.RadRibbonBarGroup()
        Me.btnNextAnnotation = New Telerik.WinControls.UI.RadButtonElement()
        Me.btnToggleAnnotations = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnRemoveAllAnnotations = New Telerik.WinControls.UI.RadButtonElement()
        Me.ribGroupRedaction = New Telerik.WinControls.UI.RadRibbonBarGroup()
        Me.btnAddRedaction = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnEditRedaction = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnToggleRedactions = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnNextRedaction = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.ribTabStamp = New Telerik.WinControls.UI.RibbonTab()
        Me.ribGroupStamp = New Telerik.WinControls.UI.RadRibbonBarGroup()
        Me.btnAddS_Approved = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnAddS_Rejected = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnAddS_Private = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnAddS_Secret = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnAddS_Draft = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnAddS_Final = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnAddS_Attention = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnAddS_ControlledCopy = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.btnAddS_FYI = New Telerik.WinControls.UI.RadToggleButtonElement()
        Me.ribTabTheme = New Telerik.WinControls.UI.RibbonTab()
        Me.ribGroupTheme = New Telerik.WinControls.UI.RadRibbonBarGroup()
        Me.cmbThemes = New Telerik.WinControls.UI.RadDropDownListElement()
        Me.btnSaveTheme = New Telerik.WinControls.UI.RadButtonElement()
        Me.itemSave = New Telerik.WinControls.UI.RadMenuItem()
        Me.itemPostChanges = New Telerik.WinControls.UI.RadMenuItem()
        Me.itemPrint = New Telerik.WinControls.UI.RadMenuItem()
        Me.RadMenuSeparatorItem1 = New Telerik.WinControls.UI.RadMenuSeparatorItem()
        Me.itemChangeTheme = New Telerik.WinControls.UI.RadMenuItem()
        Me.itemChangeLanguage = New Telerik.WinControls.UI.RadMenuItem()
        Me.itemEnglish = New Telerik.WinControls.UI.RadMenuItem()
        Me.itemTurkish = New Telerik.WinControls.UI.RadMenuItem()
        Me.itemArabic = New Telerik.WinControls.UI.RadMenuItem()
        Me.RadMenuSeparatorItem2 = New Telerik.WinControls.UI.RadMenuSeparatorItem()
        Me.itemExit = New Telerik.WinControls.UI.RadMenuItem()
        Me.itemDelete = New Telerik.WinControls.UI.RadMenuItem()
        Me.RadStatusStrip1 = New Telerik.WinControls.UI.RadStatusStrip()
        Me.lblStatus = New Telerik.WinControls.UI.RadLabelElement()
        Me.lblNotes = New Telerik.WinControls.UI.RadLabelElement()
        Me.Panel1 = New Telerik.WinControls.UI.RadPanel()
        Me.pnlHolder = New Telerik.WinControls.UI.RadPanel()
        Me.pnlDisabled = New Telerik.WinControls.UI.RadPanel()
        Me.btnReload = New System.Windows.Forms.Button()
        Me.imgFYI = New System.Windows.Forms.PictureBox()
        Me.imgControlledCopy = New System.Windows.Forms.PictureBox()
        Me.imgAnnotationsOff = New System.Windows.Forms.PictureBox()
        Me.imgAnnotationsOn = New System.Windows.Forms.PictureBox()
        Me.imgAttention = New System.Windows.Forms.PictureBox()
        Me.imgFinal = New System.Windows.Forms.PictureBox()
        Me.imgDraft = New System.Windows.Forms.PictureBox()
        Me.imgSecret = New System.Windows.Forms.PictureBox()
        Me.imgPrivate = New System.Windows.Forms.PictureBox()
        Me.imgRejected = New System.Windows.Forms.PictureBox()
        Me.imgApproved = New System.Windows.Forms.PictureBox()
        Me.imgRedactionsOff = New System.Windows.Forms.PictureBox()
        Me.imgRedactionsOn = New System.Windows.Forms.PictureBox()
        Me.readerPage = New O2S.Components.PDFView4NET.PDFPageView()
        Me.pdfDocument = New O2S.Components.PDFView4NET.PDFDocument(Me.components)
        Me.RadLabelElement1 = New Telerik.WinControls.UI.RadLabelElement()
        Me.tmrSecurity = New System.Windows.Forms.Timer(Me.components)
        Me.PrintDialog1 = New System.Windows.Forms.PrintDialog()
        Me.menuAnnotation = New Telerik.WinControls.UI.RadContextMenu(Me.components)
        Me.RadThemeManager1 = New Telerik.WinControls.RadThemeManager()
        Me.TelerikMetroTheme1 = New Telerik.WinControls.Themes.TelerikMetroTheme()
        Me.TelerikMetroBlueTheme1 = New Telerik.WinControls.Themes.TelerikMetroBlueTheme()
        Me.VisualStudio2012LightTheme1 = New Telerik.WinControls.Themes.VisualStudio2012LightTheme()
        Me.VisualStudio2012DarkTheme1 = New Telerik.WinControls.Themes.VisualStudio2012DarkTheme()
        Me.AquaTheme1 = New Telerik.WinControls.Themes.AquaTheme()
        Me.Windows7Theme1 = New Telerik.WinControls.Themes.Windows7Theme()
        Me.Windows8Theme1 = New Telerik.WinControls.Themes.Windows8Theme()
        Me.Office2013LightTheme1 = New Telerik.WinControls.Themes.Office2013LightTheme()
        Me.Office2013DarkTheme1 = New Telerik.WinControls.Themes.Office2013DarkTheme()
        CType(Me.pnlLog, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlLog.PanelContainer.SuspendLayout()
        CType(Me.txtLog, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ribSafeVision, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbThemes, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RadStatusStrip1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Panel1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.pnlHolder, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlHolder.SuspendLayout()
        CType(Me.pnlDisabled, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlDisabled.SuspendLayout()
        CType(Me.imgFYI, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgControlledCopy, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgAnnotationsOff, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgAnnotationsOn, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgAttention, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgFinal, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgDraft, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgSecret, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgPrivate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgRejected, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgApproved, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgRedactionsOff, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgRedactionsOn, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlLog
        '
        resources.ApplyResources(Me.pnlLog, "pnlLog")
        Me.pnlLog.ExpandDirection = Telerik.WinControls.UI.RadDirection.Up
        Me.pnlLog.Name = "pnlLog"
        '
        '
        '
        Me.pnlLog.OwnerBoundsCache = New System.Drawing.Rectangle(0, 463, 719, 318)
        Me.pnlLog.PanelContainer.Controls.Add(Me.txtLog)
        resources.ApplyResources(Me.pnlLog.PanelContainer, "pnlLog.PanelContainer")
        '
        '
        '
        Me.pnlLog.RootElement.AccessibleDescription = resources.GetString("pnlLog.RootElement.AccessibleDescription")
        Me.pnlLog.RootElement.AccessibleName = resources.GetString("pnlLog.RootElement.AccessibleName")
        Me.pnlLog.RootElement.Alignment = CType(resources.GetObject("pnlLog.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.pnlLog.RootElement.AngleTransform = CType(resources.GetObject("pnlLog.RootElement.AngleTransform"), Single)
        Me.pnlLog.RootElement.FlipText = CType(resources.GetObject("pnlLog.RootElement.FlipText"), Boolean)
        Me.pnlLog.RootElement.Margin = CType(resources.GetObject("pnlLog.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.pnlLog.RootElement.Text = resources.GetString("pnlLog.RootElement.Text")
        Me.pnlLog.RootElement.TextOrientation = CType(resources.GetObject("pnlLog.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        Me.pnlLog.ThemeName = "ControlDefault"
        '
        'txtLog
        '
        resources.ApplyResources(Me.txtLog, "txtLog")
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        '
        '
        '
        Me.txtLog.RootElement.AccessibleDescription = resources.GetString("txtLog.RootElement.AccessibleDescription")
        Me.txtLog.RootElement.AccessibleName = resources.GetString("txtLog.RootElement.AccessibleName")
        Me.txtLog.RootElement.Alignment = CType(resources.GetObject("txtLog.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.txtLog.RootElement.AngleTransform = CType(resources.GetObject("txtLog.RootElement.AngleTransform"), Single)
        Me.txtLog.RootElement.FlipText = CType(resources.GetObject("txtLog.RootElement.FlipText"), Boolean)
        Me.txtLog.RootElement.Margin = CType(resources.GetObject("txtLog.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.txtLog.RootElement.Text = resources.GetString("txtLog.RootElement.Text")
        Me.txtLog.RootElement.TextOrientation = CType(resources.GetObject("txtLog.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        '
        'ribSafeVision
        '
        Me.ribSafeVision.CommandTabs.AddRange(New Telerik.WinControls.RadItem() {Me.ribTabMain, Me.ribTabDraw, Me.ribTabStamp, Me.ribTabTheme})
        resources.ApplyResources(Me.ribSafeVision, "ribSafeVision")
        Me.ribSafeVision.Name = "ribSafeVision"
        '
        '
        '
        Me.ribSafeVision.RootElement.AccessibleDescription = resources.GetString("ribSafeVision.RootElement.AccessibleDescription")
        Me.ribSafeVision.RootElement.AccessibleName = resources.GetString("ribSafeVision.RootElement.AccessibleName")
        Me.ribSafeVision.RootElement.Alignment = CType(resources.GetObject("ribSafeVision.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.ribSafeVision.RootElement.AngleTransform = CType(resources.GetObject("ribSafeVision.RootElement.AngleTransform"), Single)
        Me.ribSafeVision.RootElement.AutoSizeMode = Telerik.WinControls.RadAutoSizeMode.WrapAroundChildren
        Me.ribSafeVision.RootElement.FlipText = CType(resources.GetObject("ribSafeVision.RootElement.FlipText"), Boolean)
        Me.ribSafeVision.RootElement.Margin = CType(resources.GetObject("ribSafeVision.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.ribSafeVision.RootElement.Text = resources.GetString("ribSafeVision.RootElement.Text")
        Me.ribSafeVision.RootElement.TextOrientation = CType(resources.GetObject("ribSafeVision.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        Me.ribSafeVision.StartButtonImage = My.Resources.Resources.solvitra
        Me.ribSafeVision.StartMenuItems.AddRange(New Telerik.WinControls.RadItem() {Me.itemSave, Me.itemPostChanges, Me.itemPrint, Me.RadMenuSeparatorItem1, Me.itemChangeTheme, Me.itemChangeLanguage, Me.RadMenuSeparatorItem2, Me.itemExit})
        Me.ribSafeVision.StartMenuWidth = 0
        '
        'ribTabMain
        '
        resources.ApplyResources(Me.ribTabMain, "ribTabMain")
        Me.ribTabMain.Description = "AnaSayfa"
        Me.ribTabMain.IsSelected = True
        Me.ribTabMain.Items.AddRange(New Telerik.WinControls.RadItem() {Me.ribGroupSave, Me.ribGroupSettings, Me.ribGroupView, Me.ribGroupPages, Me.ribGroupSearch})
        Me.ribTabMain.Name = "ribTabMain"
        '
        'ribGroupSave
        '
        resources.ApplyResources(Me.ribGroupSave, "ribGroupSave")
        Me.ribGroupSave.Items.AddRange(New Telerik.WinControls.RadItem() {Me.btnSave, Me.btnPrint})
        Me.ribGroupSave.Name = "ribGroupSave"
        '
        'btnSave
        '
        resources.ApplyResources(Me.btnSave, "btnSave")
        Me.btnSave.AutoSize = False
        Me.btnSave.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnSave.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnSave.Name = "btnSave"
        '
        'btnPrint
        '
        resources.ApplyResources(Me.btnPrint, "btnPrint")
        Me.btnPrint.AutoSize = False
        Me.btnPrint.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnPrint.Image = My.Resources.Resources.printer
        Me.btnPrint.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnPrint.Name = "btnPrint"
        '
        'ribGroupSettings
        '
        resources.ApplyResources(Me.ribGroupSettings, "ribGroupSettings")
        Me.ribGroupSettings.Items.AddRange(New Telerik.WinControls.RadItem() {Me.btnRotateLeft, Me.btnRotateRight, Me.btnFitWidth, Me.btnFitHeight, Me.btnFitAll})
        Me.ribGroupSettings.Name = "ribGroupSettings"
        '
        'btnRotateLeft
        '
        resources.ApplyResources(Me.btnRotateLeft, "btnRotateLeft")
        Me.btnRotateLeft.AutoSize = False
        Me.btnRotateLeft.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnRotateLeft.Image = My.Resources.Resources.rotate_left
        Me.btnRotateLeft.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnRotateLeft.Name = "btnRotateLeft"
        '
        'btnRotateRight
        '
        resources.ApplyResources(Me.btnRotateRight, "btnRotateRight")
        Me.btnRotateRight.AutoSize = False
        Me.btnRotateRight.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnRotateRight.Image = My.Resources.Resources.rotate_right
        Me.btnRotateRight.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnRotateRight.Name = "btnRotateRight"
        '
        'btnFitWidth
        '
        resources.ApplyResources(Me.btnFitWidth, "btnFitWidth")
        Me.btnFitWidth.AutoSize = False
        Me.btnFitWidth.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnFitWidth.Image = My.Resources.Resources.fit_width
        Me.btnFitWidth.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnFitWidth.Name = "btnFitWidth"
        '
        'btnFitHeight
        '
        resources.ApplyResources(Me.btnFitHeight, "btnFitHeight")
        Me.btnFitHeight.AutoSize = False
        Me.btnFitHeight.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnFitHeight.Image = My.Resources.Resources.fit_height
        Me.btnFitHeight.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnFitHeight.Name = "btnFitHeight"
        '
        'btnFitAll
        '
        resources.ApplyResources(Me.btnFitAll, "btnFitAll")
        Me.btnFitAll.AutoSize = False
        Me.btnFitAll.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnFitAll.Image = My.Resources.Resources.fit_all
        Me.btnFitAll.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnFitAll.Name = "btnFitAll"
        '
        'ribGroupView
        '
        resources.ApplyResources(Me.ribGroupView, "ribGroupView")
        Me.ribGroupView.Items.AddRange(New Telerik.WinControls.RadItem() {Me.btnZoomIn, Me.btnZoomOut})
        Me.ribGroupView.Name = "ribGroupView"
        '
        'btnZoomIn
        '
        resources.ApplyResources(Me.btnZoomIn, "btnZoomIn")
        Me.btnZoomIn.AutoSize = False
        Me.btnZoomIn.Bounds = New System.Drawing.Rectangle(0, 0, 40, 62)
        Me.btnZoomIn.Image = My.Resources.Resources.zoomIn
        Me.btnZoomIn.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnZoomIn.Name = "btnZoomIn"
        '
        'btnZoomOut
        '
        resources.ApplyResources(Me.btnZoomOut, "btnZoomOut")
        Me.btnZoomOut.AutoSize = False
        Me.btnZoomOut.Bounds = New System.Drawing.Rectangle(0, 0, 40, 62)
        Me.btnZoomOut.Image = My.Resources.Resources.zoomOut
        Me.btnZoomOut.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnZoomOut.Name = "btnZoomOut"
        '
        'ribGroupPages
        '
        resources.ApplyResources(Me.ribGroupPages, "ribGroupPages")
        Me.ribGroupPages.Items.AddRange(New Telerik.WinControls.RadItem() {Me.btnFirst, Me.btnPrevious, Me.txtPageNo, Me.btnNext, Me.btnLast})
        Me.ribGroupPages.Name = "ribGroupPages"
        '
        'btnFirst
        '
        resources.ApplyResources(Me.btnFirst, "btnFirst")
        Me.btnFirst.AutoSize = False
        Me.btnFirst.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnFirst.Image = My.Resources.Resources.first
        Me.btnFirst.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnFirst.Name = "btnFirst"
        '
        'btnPrevious
        '
        resources.ApplyResources(Me.btnPrevious, "btnPrevious")
        Me.btnPrevious.AutoSize = False
        Me.btnPrevious.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnPrevious.Image = My.Resources.Resources.previous
        Me.btnPrevious.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnPrevious.Name = "btnPrevious"
        '
        'txtPageNo
        '
        resources.ApplyResources(Me.txtPageNo, "txtPageNo")
        Me.txtPageNo.AutoSize = False
        Me.txtPageNo.Bounds = New System.Drawing.Rectangle(0, 0, 50, 30)
        Me.txtPageNo.FitToSizeMode = Telerik.WinControls.RadFitToSizeMode.FitToParentBounds
        Me.txtPageNo.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPageNo.MinSize = New System.Drawing.Size(140, 0)
        Me.txtPageNo.Name = "txtPageNo"
        Me.txtPageNo.PositionOffset = New System.Drawing.SizeF(0.0!, 0.0!)
        Me.txtPageNo.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnNext
        '
        resources.ApplyResources(Me.btnNext, "btnNext")
        Me.btnNext.AutoSize = False
        Me.btnNext.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnNext.Image = My.Resources.Resources._next
        Me.btnNext.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnNext.Name = "btnNext"
        '
        'btnLast
        '
        resources.ApplyResources(Me.btnLast, "btnLast")
        Me.btnLast.AutoSize = False
        Me.btnLast.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnLast.Image = My.Resources.Resources.last
        Me.btnLast.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnLast.Name = "btnLast"
        '
        'ribGroupSearch
        '
        resources.ApplyResources(Me.ribGroupSearch, "ribGroupSearch")
        Me.ribGroupSearch.Items.AddRange(New Telerik.WinControls.RadItem() {Me.txtSearch, Me.btnSearch})
        Me.ribGroupSearch.Name = "ribGroupSearch"
        '
        'txtSearch
        '
        resources.ApplyResources(Me.txtSearch, "txtSearch")
        Me.txtSearch.AutoSize = False
        Me.txtSearch.Bounds = New System.Drawing.Rectangle(0, 0, 100, 30)
        Me.txtSearch.FitToSizeMode = Telerik.WinControls.RadFitToSizeMode.FitToParentBounds
        Me.txtSearch.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSearch.MinSize = New System.Drawing.Size(140, 0)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.PositionOffset = New System.Drawing.SizeF(0.0!, 0.0!)
        Me.txtSearch.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnSearch
        '
        resources.ApplyResources(Me.btnSearch, "btnSearch")
        Me.btnSearch.AutoSize = False
        Me.btnSearch.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnSearch.Image = My.Resources.Resources.find
        Me.btnSearch.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnSearch.Name = "btnSearch"
        '
        'ribTabDraw
        '
        resources.ApplyResources(Me.ribTabDraw, "ribTabDraw")
        Me.ribTabDraw.IsSelected = False
        Me.ribTabDraw.Items.AddRange(New Telerik.WinControls.RadItem() {Me.ribGroupDraw, Me.ribGroupViewStamp, Me.ribGroupRedaction})
        Me.ribTabDraw.Name = "ribTabDraw"
        '
        'ribGroupDraw
        '
        resources.ApplyResources(Me.ribGroupDraw, "ribGroupDraw")
        Me.ribGroupDraw.Items.AddRange(New Telerik.WinControls.RadItem() {Me.btnAddNote, Me.btnAddText, Me.btnAddRectangle, Me.btnAddEllipse, Me.btnAddLine, Me.btnAddArrow, Me.btnAddDraw, Me.btnAddHighlight})
        Me.ribGroupDraw.Name = "ribGroupDraw"
        '
        'btnAddNote
        '
        resources.ApplyResources(Me.btnAddNote, "btnAddNote")
        Me.btnAddNote.AutoSize = False
        Me.btnAddNote.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddNote.ClickMode = Telerik.WinControls.ClickMode.Release
        Me.btnAddNote.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddNote.Name = "btnAddNote"
        Me.btnAddNote.ReadOnly = False
        Me.btnAddNote.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnAddNote.TextWrap = True
        '
        'btnAddText
        '
        resources.ApplyResources(Me.btnAddText, "btnAddText")
        Me.btnAddText.AutoSize = False
        Me.btnAddText.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddText.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddText.Name = "btnAddText"
        Me.btnAddText.ReadOnly = False
        Me.btnAddText.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnAddText.TextWrap = True
        Me.btnAddText.Visibility = Telerik.WinControls.ElementVisibility.Collapsed
        '
        'btnAddRectangle
        '
        resources.ApplyResources(Me.btnAddRectangle, "btnAddRectangle")
        Me.btnAddRectangle.AutoSize = False
        Me.btnAddRectangle.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddRectangle.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddRectangle.Name = "btnAddRectangle"
        Me.btnAddRectangle.ReadOnly = False
        Me.btnAddRectangle.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnAddRectangle.TextWrap = True
        '
        'btnAddEllipse
        '
        resources.ApplyResources(Me.btnAddEllipse, "btnAddEllipse")
        Me.btnAddEllipse.AutoSize = False
        Me.btnAddEllipse.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddEllipse.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddEllipse.Name = "btnAddEllipse"
        Me.btnAddEllipse.ReadOnly = False
        Me.btnAddEllipse.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnAddEllipse.TextWrap = True
        Me.btnAddEllipse.Visibility = Telerik.WinControls.ElementVisibility.Collapsed
        '
        'btnAddLine
        '
        resources.ApplyResources(Me.btnAddLine, "btnAddLine")
        Me.btnAddLine.AutoSize = False
        Me.btnAddLine.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddLine.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddLine.Name = "btnAddLine"
        Me.btnAddLine.ReadOnly = False
        Me.btnAddLine.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnAddLine.TextWrap = True
        Me.btnAddLine.Visibility = Telerik.WinControls.ElementVisibility.Collapsed
        '
        'btnAddArrow
        '
        resources.ApplyResources(Me.btnAddArrow, "btnAddArrow")
        Me.btnAddArrow.AutoSize = False
        Me.btnAddArrow.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddArrow.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddArrow.Name = "btnAddArrow"
        Me.btnAddArrow.ReadOnly = False
        Me.btnAddArrow.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnAddArrow.TextWrap = True
        Me.btnAddArrow.Visibility = Telerik.WinControls.ElementVisibility.Collapsed
        '
        'btnAddDraw
        '
        resources.ApplyResources(Me.btnAddDraw, "btnAddDraw")
        Me.btnAddDraw.AutoSize = False
        Me.btnAddDraw.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddDraw.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddDraw.Name = "btnAddDraw"
        Me.btnAddDraw.ReadOnly = False
        Me.btnAddDraw.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnAddDraw.TextWrap = True
        Me.btnAddDraw.Visibility = Telerik.WinControls.ElementVisibility.Collapsed
        '
        'btnAddHighlight
        '
        resources.ApplyResources(Me.btnAddHighlight, "btnAddHighlight")
        Me.btnAddHighlight.AutoSize = False
        Me.btnAddHighlight.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddHighlight.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddHighlight.Name = "btnAddHighlight"
        Me.btnAddHighlight.ReadOnly = False
        Me.btnAddHighlight.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnAddHighlight.TextWrap = True
        '
        'ribGroupViewStamp
        '
        resources.ApplyResources(Me.ribGroupViewStamp, "ribGroupViewStamp")
        Me.ribGroupViewStamp.Items.AddRange(New Telerik.WinControls.RadItem() {Me.btnNextAnnotation, Me.btnToggleAnnotations, Me.btnRemoveAllAnnotations})
        Me.ribGroupViewStamp.Name = "ribGroupViewStamp"
        '
        'btnNextAnnotation
        '
        resources.ApplyResources(Me.btnNextAnnotation, "btnNextAnnotation")
        Me.btnNextAnnotation.AutoSize = False
        Me.btnNextAnnotation.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnNextAnnotation.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnNextAnnotation.Name = "btnNextAnnotation"
        Me.btnNextAnnotation.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnNextAnnotation.TextWrap = True
        '
        'btnToggleAnnotations
        '
        resources.ApplyResources(Me.btnToggleAnnotations, "btnToggleAnnotations")
        Me.btnToggleAnnotations.AutoSize = False
        Me.btnToggleAnnotations.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnToggleAnnotations.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnToggleAnnotations.Name = "btnToggleAnnotations"
        Me.btnToggleAnnotations.ReadOnly = False
        Me.btnToggleAnnotations.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnToggleAnnotations.TextWrap = True
        '
        'btnRemoveAllAnnotations
        '
        resources.ApplyResources(Me.btnRemoveAllAnnotations, "btnRemoveAllAnnotations")
        Me.btnRemoveAllAnnotations.AutoSize = False
        Me.btnRemoveAllAnnotations.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnRemoveAllAnnotations.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnRemoveAllAnnotations.Name = "btnRemoveAllAnnotations"
        Me.btnRemoveAllAnnotations.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnRemoveAllAnnotations.TextWrap = True
        '
        'ribGroupRedaction
        '
        resources.ApplyResources(Me.ribGroupRedaction, "ribGroupRedaction")
        Me.ribGroupRedaction.Items.AddRange(New Telerik.WinControls.RadItem() {Me.btnAddRedaction, Me.btnEditRedaction, Me.btnToggleRedactions, Me.btnNextRedaction})
        Me.ribGroupRedaction.Name = "ribGroupRedaction"
        '
        'btnAddRedaction
        '
        resources.ApplyResources(Me.btnAddRedaction, "btnAddRedaction")
        Me.btnAddRedaction.AutoSize = False
        Me.btnAddRedaction.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddRedaction.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddRedaction.Name = "btnAddRedaction"
        Me.btnAddRedaction.ReadOnly = False
        Me.btnAddRedaction.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnAddRedaction.TextWrap = True
        '
        'btnEditRedaction
        '
        resources.ApplyResources(Me.btnEditRedaction, "btnEditRedaction")
        Me.btnEditRedaction.AutoSize = False
        Me.btnEditRedaction.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnEditRedaction.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnEditRedaction.Name = "btnEditRedaction"
        Me.btnEditRedaction.ReadOnly = False
        Me.btnEditRedaction.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnEditRedaction.TextWrap = True
        '
        'btnToggleRedactions
        '
        resources.ApplyResources(Me.btnToggleRedactions, "btnToggleRedactions")
        Me.btnToggleRedactions.AutoSize = False
        Me.btnToggleRedactions.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnToggleRedactions.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnToggleRedactions.Name = "btnToggleRedactions"
        Me.btnToggleRedactions.ReadOnly = False
        Me.btnToggleRedactions.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnToggleRedactions.TextWrap = True
        '
        'btnNextRedaction
        '
        resources.ApplyResources(Me.btnNextRedaction, "btnNextRedaction")
        Me.btnNextRedaction.AutoSize = False
        Me.btnNextRedaction.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnNextRedaction.Image = My.Resources.Resources.redactions_next
        Me.btnNextRedaction.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnNextRedaction.Name = "btnNextRedaction"
        Me.btnNextRedaction.ReadOnly = False
        Me.btnNextRedaction.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.btnNextRedaction.TextWrap = True
        '
        'ribTabStamp
        '
        resources.ApplyResources(Me.ribTabStamp, "ribTabStamp")
        Me.ribTabStamp.IsSelected = False
        Me.ribTabStamp.Items.AddRange(New Telerik.WinControls.RadItem() {Me.ribGroupStamp})
        Me.ribTabStamp.Name = "ribTabStamp"
        Me.ribTabStamp.Visibility = Telerik.WinControls.ElementVisibility.Collapsed
        '
        'ribGroupStamp
        '
        resources.ApplyResources(Me.ribGroupStamp, "ribGroupStamp")
        Me.ribGroupStamp.Items.AddRange(New Telerik.WinControls.RadItem() {Me.btnAddS_Approved, Me.btnAddS_Rejected, Me.btnAddS_Private, Me.btnAddS_Secret, Me.btnAddS_Draft, Me.btnAddS_Final, Me.btnAddS_Attention, Me.btnAddS_ControlledCopy, Me.btnAddS_FYI})
        Me.ribGroupStamp.Name = "ribGroupStamp"
        '
        'btnAddS_Approved
        '
        resources.ApplyResources(Me.btnAddS_Approved, "btnAddS_Approved")
        Me.btnAddS_Approved.AutoSize = False
        Me.btnAddS_Approved.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddS_Approved.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddS_Approved.Name = "btnAddS_Approved"
        Me.btnAddS_Approved.ReadOnly = False
        '
        'btnAddS_Rejected
        '
        resources.ApplyResources(Me.btnAddS_Rejected, "btnAddS_Rejected")
        Me.btnAddS_Rejected.AutoSize = False
        Me.btnAddS_Rejected.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddS_Rejected.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddS_Rejected.Name = "btnAddS_Rejected"
        Me.btnAddS_Rejected.ReadOnly = False
        '
        'btnAddS_Private
        '
        resources.ApplyResources(Me.btnAddS_Private, "btnAddS_Private")
        Me.btnAddS_Private.AutoSize = False
        Me.btnAddS_Private.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddS_Private.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddS_Private.Name = "btnAddS_Private"
        Me.btnAddS_Private.ReadOnly = False
        '
        'btnAddS_Secret
        '
        resources.ApplyResources(Me.btnAddS_Secret, "btnAddS_Secret")
        Me.btnAddS_Secret.AutoSize = False
        Me.btnAddS_Secret.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddS_Secret.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddS_Secret.Name = "btnAddS_Secret"
        Me.btnAddS_Secret.ReadOnly = False
        '
        'btnAddS_Draft
        '
        resources.ApplyResources(Me.btnAddS_Draft, "btnAddS_Draft")
        Me.btnAddS_Draft.AutoSize = False
        Me.btnAddS_Draft.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddS_Draft.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddS_Draft.Name = "btnAddS_Draft"
        Me.btnAddS_Draft.ReadOnly = False
        '
        'btnAddS_Final
        '
        resources.ApplyResources(Me.btnAddS_Final, "btnAddS_Final")
        Me.btnAddS_Final.AutoSize = False
        Me.btnAddS_Final.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddS_Final.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddS_Final.Name = "btnAddS_Final"
        Me.btnAddS_Final.ReadOnly = False
        '
        'btnAddS_Attention
        '
        resources.ApplyResources(Me.btnAddS_Attention, "btnAddS_Attention")
        Me.btnAddS_Attention.AutoSize = False
        Me.btnAddS_Attention.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddS_Attention.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddS_Attention.Name = "btnAddS_Attention"
        Me.btnAddS_Attention.ReadOnly = False
        '
        'btnAddS_ControlledCopy
        '
        resources.ApplyResources(Me.btnAddS_ControlledCopy, "btnAddS_ControlledCopy")
        Me.btnAddS_ControlledCopy.AutoSize = False
        Me.btnAddS_ControlledCopy.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddS_ControlledCopy.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddS_ControlledCopy.Name = "btnAddS_ControlledCopy"
        Me.btnAddS_ControlledCopy.ReadOnly = False
        '
        'btnAddS_FYI
        '
        resources.ApplyResources(Me.btnAddS_FYI, "btnAddS_FYI")
        Me.btnAddS_FYI.AutoSize = False
        Me.btnAddS_FYI.Bounds = New System.Drawing.Rectangle(0, 0, 60, 62)
        Me.btnAddS_FYI.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnAddS_FYI.Name = "btnAddS_FYI"
        Me.btnAddS_FYI.ReadOnly = False
        '
        'ribTabTheme
        '
        resources.ApplyResources(Me.ribTabTheme, "ribTabTheme")
        Me.ribTabTheme.Description = "Tema"
        Me.ribTabTheme.IsSelected = False
        Me.ribTabTheme.Items.AddRange(New Telerik.WinControls.RadItem() {Me.ribGroupTheme})
        Me.ribTabTheme.Name = "ribTabTheme"
        '
        'ribGroupTheme
        '
        resources.ApplyResources(Me.ribGroupTheme, "ribGroupTheme")
        Me.ribGroupTheme.AutoSizeMode = Telerik.WinControls.RadAutoSizeMode.FitToAvailableSize
        Me.ribGroupTheme.FitToSizeMode = Telerik.WinControls.RadFitToSizeMode.FitToParentBounds
        Me.ribGroupTheme.Items.AddRange(New Telerik.WinControls.RadItem() {Me.cmbThemes, Me.btnSaveTheme})
        Me.ribGroupTheme.Name = "ribGroupTheme"
        Me.ribGroupTheme.Orientation = System.Windows.Forms.Orientation.Vertical
        '
        'cmbThemes
        '
        resources.ApplyResources(Me.cmbThemes, "cmbThemes")
        Me.cmbThemes.ArrowButtonMinWidth = 17
        Me.cmbThemes.AutoCompleteAppend = Nothing
        Me.cmbThemes.AutoCompleteDataSource = Nothing
        Me.cmbThemes.AutoCompleteSuggest = Nothing
        Me.cmbThemes.AutoSize = False
        Me.cmbThemes.AutoSizeMode = Telerik.WinControls.RadAutoSizeMode.WrapAroundChildren
        Me.cmbThemes.Bounds = New System.Drawing.Rectangle(0, 0, 200, 30)
        Me.cmbThemes.DataMember = ""
        Me.cmbThemes.DataSource = Nothing
        Me.cmbThemes.DefaultValue = Nothing
        Me.cmbThemes.DisplayMember = ""
        Me.cmbThemes.DropDownAnimationEasing = Telerik.WinControls.RadEasingType.Linear
        Me.cmbThemes.DropDownAnimationEnabled = True
        Me.cmbThemes.DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList
        Me.cmbThemes.EditableElementText = "Default"
        Me.cmbThemes.EditorElement = Me.cmbThemes
        Me.cmbThemes.EditorManager = Nothing
        Me.cmbThemes.Filter = Nothing
        Me.cmbThemes.FilterExpression = ""
        Me.cmbThemes.Focusable = True
        Me.cmbThemes.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbThemes.FormatString = ""
        Me.cmbThemes.FormattingEnabled = True
        Me.cmbThemes.ItemHeight = 40
        Me.cmbThemes.MaxDropDownItems = 0
        Me.cmbThemes.MaxLength = 32767
        Me.cmbThemes.MaxValue = Nothing
        Me.cmbThemes.MinSize = New System.Drawing.Size(140, 0)
        Me.cmbThemes.MinValue = Nothing
        Me.cmbThemes.Name = "cmbThemes"
        Me.cmbThemes.NullValue = Nothing
        Me.cmbThemes.OwnerOffset = 0
        Me.cmbThemes.ShowImageInEditorArea = True
        Me.cmbThemes.SortStyle = Telerik.WinControls.Enumerations.SortStyle.Descending
        Me.cmbThemes.StretchVertically = False
        Me.cmbThemes.Value = Nothing
        Me.cmbThemes.ValueMember = ""
        '
        'btnSaveTheme
        '
        resources.ApplyResources(Me.btnSaveTheme, "btnSaveTheme")
        Me.btnSaveTheme.AutoSize = False
        Me.btnSaveTheme.Bounds = New System.Drawing.Rectangle(0, 0, 100, 45)
        Me.btnSaveTheme.ImageAlignment = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnSaveTheme.Name = "btnSaveTheme"
        Me.btnSaveTheme.Visibility = Telerik.WinControls.ElementVisibility.Hidden
        '
        'itemSave
        '
        resources.ApplyResources(Me.itemSave, "itemSave")
        Me.itemSave.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.itemSave.Name = "itemSave"
        '
        'itemPostChanges
        '
        resources.ApplyResources(Me.itemPostChanges, "itemPostChanges")
        Me.itemPostChanges.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.itemPostChanges.Name = "itemPostChanges"
        '
        'itemPrint
        '
        resources.ApplyResources(Me.itemPrint, "itemPrint")
        Me.itemPrint.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.itemPrint.Name = "itemPrint"
        '
        'RadMenuSeparatorItem1
        '
        resources.ApplyResources(Me.RadMenuSeparatorItem1, "RadMenuSeparatorItem1")
        Me.RadMenuSeparatorItem1.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.RadMenuSeparatorItem1.Name = "RadMenuSeparatorItem1"
        Me.RadMenuSeparatorItem1.Visibility = Telerik.WinControls.ElementVisibility.Hidden
        '
        'itemChangeTheme
        '
        resources.ApplyResources(Me.itemChangeTheme, "itemChangeTheme")
        Me.itemChangeTheme.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.itemChangeTheme.Image = My.Resources.Resources.change_language
        Me.itemChangeTheme.Name = "itemChangeTheme"
        Me.itemChangeTheme.Visibility = Telerik.WinControls.ElementVisibility.Collapsed
        '
        'itemChangeLanguage
        '
        resources.ApplyResources(Me.itemChangeLanguage, "itemChangeLanguage")
        Me.itemChangeLanguage.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.itemChangeLanguage.Image = My.Resources.Resources.change_language
        Me.itemChangeLanguage.Items.AddRange(New Telerik.WinControls.RadItem() {Me.itemEnglish, Me.itemTurkish, Me.itemArabic})
        Me.itemChangeLanguage.Name = "itemChangeLanguage"
        Me.itemChangeLanguage.Visibility = Telerik.WinControls.ElementVisibility.Collapsed
        '
        'itemEnglish
        '
        Me.itemEnglish.Image = My.Resources.Resources.England
        Me.itemEnglish.Name = "itemEnglish"
        resources.ApplyResources(Me.itemEnglish, "itemEnglish")
        '
        'itemTurkish
        '
        Me.itemTurkish.Image = My.Resources.Resources.Turkey
        Me.itemTurkish.Name = "itemTurkish"
        resources.ApplyResources(Me.itemTurkish, "itemTurkish")
        '
        'itemArabic
        '
        Me.itemArabic.Image = My.Resources.Resources.Saudi_Arabia
        Me.itemArabic.Name = "itemArabic"
        resources.ApplyResources(Me.itemArabic, "itemArabic")
        '
        'RadMenuSeparatorItem2
        '
        resources.ApplyResources(Me.RadMenuSeparatorItem2, "RadMenuSeparatorItem2")
        Me.RadMenuSeparatorItem2.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.RadMenuSeparatorItem2.Name = "RadMenuSeparatorItem2"
        '
        'itemExit
        '
        resources.ApplyResources(Me.itemExit, "itemExit")
        Me.itemExit.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.itemExit.Name = "itemExit"
        '
        'itemDelete
        '
        resources.ApplyResources(Me.itemDelete, "itemDelete")
        Me.itemDelete.Name = "itemDelete"
        '
        'RadStatusStrip1
        '
        Me.RadStatusStrip1.Items.AddRange(New Telerik.WinControls.RadItem() {Me.lblStatus, Me.lblNotes})
        resources.ApplyResources(Me.RadStatusStrip1, "RadStatusStrip1")
        Me.RadStatusStrip1.Name = "RadStatusStrip1"
        '
        '
        '
        Me.RadStatusStrip1.RootElement.AccessibleDescription = resources.GetString("RadStatusStrip1.RootElement.AccessibleDescription")
        Me.RadStatusStrip1.RootElement.AccessibleName = resources.GetString("RadStatusStrip1.RootElement.AccessibleName")
        Me.RadStatusStrip1.RootElement.Alignment = CType(resources.GetObject("RadStatusStrip1.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.RadStatusStrip1.RootElement.AngleTransform = CType(resources.GetObject("RadStatusStrip1.RootElement.AngleTransform"), Single)
        Me.RadStatusStrip1.RootElement.FlipText = CType(resources.GetObject("RadStatusStrip1.RootElement.FlipText"), Boolean)
        Me.RadStatusStrip1.RootElement.Margin = CType(resources.GetObject("RadStatusStrip1.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.RadStatusStrip1.RootElement.Text = resources.GetString("RadStatusStrip1.RootElement.Text")
        Me.RadStatusStrip1.RootElement.TextOrientation = CType(resources.GetObject("RadStatusStrip1.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        Me.RadStatusStrip1.SizingGrip = False
        '
        'lblStatus
        '
        resources.ApplyResources(Me.lblStatus, "lblStatus")
        Me.lblStatus.Name = "lblStatus"
        Me.RadStatusStrip1.SetSpring(Me.lblStatus, True)
        Me.lblStatus.TextWrap = True
        '
        'lblNotes
        '
        resources.ApplyResources(Me.lblNotes, "lblNotes")
        Me.lblNotes.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNotes.Name = "lblNotes"
        Me.RadStatusStrip1.SetSpring(Me.lblNotes, False)
        Me.lblNotes.TextWrap = True
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.pnlHolder)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.ForeColor = System.Drawing.Color.Transparent
        Me.Panel1.Name = "Panel1"
        '
        '
        '
        Me.Panel1.RootElement.AccessibleDescription = resources.GetString("Panel1.RootElement.AccessibleDescription")
        Me.Panel1.RootElement.AccessibleName = resources.GetString("Panel1.RootElement.AccessibleName")
        Me.Panel1.RootElement.Alignment = CType(resources.GetObject("Panel1.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.Panel1.RootElement.AngleTransform = CType(resources.GetObject("Panel1.RootElement.AngleTransform"), Single)
        Me.Panel1.RootElement.FlipText = CType(resources.GetObject("Panel1.RootElement.FlipText"), Boolean)
        Me.Panel1.RootElement.Margin = CType(resources.GetObject("Panel1.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.Panel1.RootElement.Text = resources.GetString("Panel1.RootElement.Text")
        Me.Panel1.RootElement.TextOrientation = CType(resources.GetObject("Panel1.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        '
        'pnlHolder
        '
        Me.pnlHolder.BackColor = System.Drawing.Color.Transparent
        Me.pnlHolder.Controls.Add(Me.pnlDisabled)
        Me.pnlHolder.Cursor = System.Windows.Forms.Cursors.NoMove2D
        resources.ApplyResources(Me.pnlHolder, "pnlHolder")
        Me.pnlHolder.Name = "pnlHolder"
        '
        '
        '
        Me.pnlHolder.RootElement.AccessibleDescription = resources.GetString("pnlHolder.RootElement.AccessibleDescription")
        Me.pnlHolder.RootElement.AccessibleName = resources.GetString("pnlHolder.RootElement.AccessibleName")
        Me.pnlHolder.RootElement.Alignment = CType(resources.GetObject("pnlHolder.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.pnlHolder.RootElement.AngleTransform = CType(resources.GetObject("pnlHolder.RootElement.AngleTransform"), Single)
        Me.pnlHolder.RootElement.FlipText = CType(resources.GetObject("pnlHolder.RootElement.FlipText"), Boolean)
        Me.pnlHolder.RootElement.Margin = CType(resources.GetObject("pnlHolder.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.pnlHolder.RootElement.Text = resources.GetString("pnlHolder.RootElement.Text")
        Me.pnlHolder.RootElement.TextOrientation = CType(resources.GetObject("pnlHolder.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        '
        'pnlDisabled
        '
        Me.pnlDisabled.Controls.Add(Me.pnlLog)
        Me.pnlDisabled.Controls.Add(Me.btnReload)
        Me.pnlDisabled.Controls.Add(Me.imgFYI)
        Me.pnlDisabled.Controls.Add(Me.imgControlledCopy)
        Me.pnlDisabled.Controls.Add(Me.imgAnnotationsOff)
        Me.pnlDisabled.Controls.Add(Me.imgAnnotationsOn)
        Me.pnlDisabled.Controls.Add(Me.imgAttention)
        Me.pnlDisabled.Controls.Add(Me.imgFinal)
        Me.pnlDisabled.Controls.Add(Me.imgDraft)
        Me.pnlDisabled.Controls.Add(Me.imgSecret)
        Me.pnlDisabled.Controls.Add(Me.imgPrivate)
        Me.pnlDisabled.Controls.Add(Me.imgRejected)
        Me.pnlDisabled.Controls.Add(Me.imgApproved)
        Me.pnlDisabled.Controls.Add(Me.imgRedactionsOff)
        Me.pnlDisabled.Controls.Add(Me.imgRedactionsOn)
        Me.pnlDisabled.Controls.Add(Me.readerPage)
        resources.ApplyResources(Me.pnlDisabled, "pnlDisabled")
        Me.pnlDisabled.Name = "pnlDisabled"
        '
        '
        '
        Me.pnlDisabled.RootElement.AccessibleDescription = resources.GetString("pnlDisabled.RootElement.AccessibleDescription")
        Me.pnlDisabled.RootElement.AccessibleName = resources.GetString("pnlDisabled.RootElement.AccessibleName")
        Me.pnlDisabled.RootElement.Alignment = CType(resources.GetObject("pnlDisabled.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.pnlDisabled.RootElement.AngleTransform = CType(resources.GetObject("pnlDisabled.RootElement.AngleTransform"), Single)
        Me.pnlDisabled.RootElement.FlipText = CType(resources.GetObject("pnlDisabled.RootElement.FlipText"), Boolean)
        Me.pnlDisabled.RootElement.Margin = CType(resources.GetObject("pnlDisabled.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.pnlDisabled.RootElement.Text = resources.GetString("pnlDisabled.RootElement.Text")
        Me.pnlDisabled.RootElement.TextOrientation = CType(resources.GetObject("pnlDisabled.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        '
        'btnReload
        '
        resources.ApplyResources(Me.btnReload, "btnReload")
        Me.btnReload.Name = "btnReload"
        Me.btnReload.UseVisualStyleBackColor = True
        '
        'imgFYI
        '
        resources.ApplyResources(Me.imgFYI, "imgFYI")
        Me.imgFYI.Name = "imgFYI"
        Me.imgFYI.TabStop = False
        '
        'imgControlledCopy
        '
        resources.ApplyResources(Me.imgControlledCopy, "imgControlledCopy")
        Me.imgControlledCopy.Name = "imgControlledCopy"
        Me.imgControlledCopy.TabStop = False
        '
        'imgAnnotationsOff
        '
        resources.ApplyResources(Me.imgAnnotationsOff, "imgAnnotationsOff")
        Me.imgAnnotationsOff.Name = "imgAnnotationsOff"
        Me.imgAnnotationsOff.TabStop = False
        '
        'imgAnnotationsOn
        '
        resources.ApplyResources(Me.imgAnnotationsOn, "imgAnnotationsOn")
        Me.imgAnnotationsOn.Name = "imgAnnotationsOn"
        Me.imgAnnotationsOn.TabStop = False
        '
        'imgAttention
        '
        resources.ApplyResources(Me.imgAttention, "imgAttention")
        Me.imgAttention.Name = "imgAttention"
        Me.imgAttention.TabStop = False
        '
        'imgFinal
        '
        resources.ApplyResources(Me.imgFinal, "imgFinal")
        Me.imgFinal.Name = "imgFinal"
        Me.imgFinal.TabStop = False
        '
        'imgDraft
        '
        resources.ApplyResources(Me.imgDraft, "imgDraft")
        Me.imgDraft.Name = "imgDraft"
        Me.imgDraft.TabStop = False
        '
        'imgSecret
        '
        resources.ApplyResources(Me.imgSecret, "imgSecret")
        Me.imgSecret.Name = "imgSecret"
        Me.imgSecret.TabStop = False
        '
        'imgPrivate
        '
        resources.ApplyResources(Me.imgPrivate, "imgPrivate")
        Me.imgPrivate.Name = "imgPrivate"
        Me.imgPrivate.TabStop = False
        '
        'imgRejected
        '
        resources.ApplyResources(Me.imgRejected, "imgRejected")
        Me.imgRejected.Name = "imgRejected"
        Me.imgRejected.TabStop = False
        '
        'imgApproved
        '
        resources.ApplyResources(Me.imgApproved, "imgApproved")
        Me.imgApproved.Name = "imgApproved"
        Me.imgApproved.TabStop = False
        '
        'imgRedactionsOff
        '
        resources.ApplyResources(Me.imgRedactionsOff, "imgRedactionsOff")
        Me.imgRedactionsOff.Name = "imgRedactionsOff"
        Me.imgRedactionsOff.TabStop = False
        '
        'imgRedactionsOn
        '
        resources.ApplyResources(Me.imgRedactionsOn, "imgRedactionsOn")
        Me.imgRedactionsOn.Name = "imgRedactionsOn"
        Me.imgRedactionsOn.TabStop = False
        '
        'readerPage
        '
        Me.readerPage.ActivePageBorderColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.readerPage, "readerPage")
        Me.readerPage.BackColor = System.Drawing.Color.White
        Me.readerPage.Document = Me.pdfDocument
        Me.readerPage.ForeColor = System.Drawing.Color.Transparent
        Me.readerPage.Name = "readerPage"
        Me.readerPage.PageBorderColor = System.Drawing.Color.Transparent
        Me.readerPage.PageNumber = 0
        Me.readerPage.ScrollPosition = New System.Drawing.Point(0, 0)
        Me.readerPage.SubstituteFonts = Nothing
        Me.readerPage.WorkMode = O2S.Components.PDFView4NET.UserInteractiveWorkMode.SelectionMode
        '
        'pdfDocument
        '
        Me.pdfDocument.Metadata = Nothing
        Me.pdfDocument.PageLayout = O2S.Components.PDFView4NET.PDFPageLayout.SinglePage
        Me.pdfDocument.PageMode = O2S.Components.PDFView4NET.PDFPageMode.None
        '
        'RadLabelElement1
        '
        resources.ApplyResources(Me.RadLabelElement1, "RadLabelElement1")
        Me.RadLabelElement1.Name = "RadLabelElement1"
        Me.RadLabelElement1.TextWrap = True
        '
        'PrintDialog1
        '
        Me.PrintDialog1.UseEXDialog = True
        '
        'menuAnnotation
        '
        Me.menuAnnotation.Items.AddRange(New Telerik.WinControls.RadItem() {Me.itemDelete})
        '
        'frmSafeVision2
        '
        Me.AllowAero = False
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.RadStatusStrip1)
        Me.Controls.Add(Me.ribSafeVision)
        Me.KeyPreview = True
        Me.Name = "frmSafeVision2"
        '
        '
        '
        Me.RootElement.AccessibleDescription = resources.GetString("frmSafeVision2.RootElement.AccessibleDescription")
        Me.RootElement.AccessibleName = resources.GetString("frmSafeVision2.RootElement.AccessibleName")
        Me.RootElement.Alignment = CType(resources.GetObject("frmSafeVision2.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.RootElement.AngleTransform = CType(resources.GetObject("frmSafeVision2.RootElement.AngleTransform"), Single)
        Me.RootElement.ApplyShapeToControl = True
        Me.RootElement.FlipText = CType(resources.GetObject("frmSafeVision2.RootElement.FlipText"), Boolean)
        Me.RootElement.Margin = CType(resources.GetObject("frmSafeVision2.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.RootElement.Text = resources.GetString("frmSafeVision2.RootElement.Text")
        Me.RootElement.TextOrientation = CType(resources.GetObject("frmSafeVision2.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        Me.pnlLog.PanelContainer.ResumeLayout(False)
        CType(Me.pnlLog, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtLog, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ribSafeVision, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbThemes, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RadStatusStrip1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Panel1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        CType(Me.pnlHolder, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlHolder.ResumeLayout(False)
        CType(Me.pnlDisabled, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlDisabled.ResumeLayout(False)
        CType(Me.imgFYI, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgControlledCopy, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgAnnotationsOff, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgAnnotationsOn, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgAttention, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgFinal, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgDraft, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgSecret, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgPrivate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgRejected, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgApproved, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgRedactionsOff, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgRedactionsOn, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
