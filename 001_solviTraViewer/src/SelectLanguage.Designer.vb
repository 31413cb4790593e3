<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectLanguage
    Inherits Telerik.WinControls.UI.RadForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SelectLanguage))
        Me.rbSelected = New Telerik.WinControls.UI.RadRadioButton()
        Me.rbShow = New Telerik.WinControls.UI.RadRadioButton()
        Me.lblStartup = New Telerik.WinControls.UI.RadLabel()
        Me.rbDefault = New Telerik.WinControls.UI.RadRadioButton()
        Me.lstCultures = New Telerik.WinControls.UI.RadListControl()
        Me.Panel1 = New Telerik.WinControls.UI.RadPanel()
        Me.btOK = New Telerik.WinControls.UI.RadButton()
        Me.RadThemeManager1 = New Telerik.WinControls.RadThemeManager()
        Me.TelerikMetroTheme1 = New Telerik.WinControls.Themes.TelerikMetroTheme()
        Me.Office2013LightTheme1 = New Telerik.WinControls.Themes.Office2013LightTheme()
        Me.lblStatus = New Telerik.WinControls.UI.RadLabelElement()
        Me.Office2013DarkTheme1 = New Telerik.WinControls.Themes.Office2013DarkTheme()
        Me.TelerikMetroBlueTheme1 = New Telerik.WinControls.Themes.TelerikMetroBlueTheme()
        Me.VisualStudio2012LightTheme1 = New Telerik.WinControls.Themes.VisualStudio2012LightTheme()
        Me.RadLabelElement1 = New Telerik.WinControls.UI.RadLabelElement()
        Me.VisualStudio2012DarkTheme1 = New Telerik.WinControls.Themes.VisualStudio2012DarkTheme()
        Me.AquaTheme1 = New Telerik.WinControls.Themes.AquaTheme()
        Me.Windows7Theme1 = New Telerik.WinControls.Themes.Windows7Theme()
        Me.Windows8Theme1 = New Telerik.WinControls.Themes.Windows8Theme()
        CType(Me.rbSelected, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rbShow, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblStartup, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rbDefault, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lstCultures, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Panel1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.btOK, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'rbSelected
        '
        resources.ApplyResources(Me.rbSelected, "rbSelected")
        Me.rbSelected.Name = "rbSelected"
        '
        'rbSelected.RootElement
        '
        Me.rbSelected.RootElement.AccessibleDescription = resources.GetString("rbSelected.RootElement.AccessibleDescription")
        Me.rbSelected.RootElement.AccessibleName = resources.GetString("rbSelected.RootElement.AccessibleName")
        Me.rbSelected.RootElement.Alignment = CType(resources.GetObject("rbSelected.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.rbSelected.RootElement.AngleTransform = CType(resources.GetObject("rbSelected.RootElement.AngleTransform"), Single)
        Me.rbSelected.RootElement.FlipText = CType(resources.GetObject("rbSelected.RootElement.FlipText"), Boolean)
        Me.rbSelected.RootElement.Margin = CType(resources.GetObject("rbSelected.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.rbSelected.RootElement.Text = resources.GetString("rbSelected.RootElement.Text")
        Me.rbSelected.RootElement.TextOrientation = CType(resources.GetObject("rbSelected.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        '
        'rbShow
        '
        Me.rbShow.CheckState = System.Windows.Forms.CheckState.Checked
        resources.ApplyResources(Me.rbShow, "rbShow")
        Me.rbShow.Name = "rbShow"
        '
        'rbShow.RootElement
        '
        Me.rbShow.RootElement.AccessibleDescription = resources.GetString("rbShow.RootElement.AccessibleDescription")
        Me.rbShow.RootElement.AccessibleName = resources.GetString("rbShow.RootElement.AccessibleName")
        Me.rbShow.RootElement.Alignment = CType(resources.GetObject("rbShow.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.rbShow.RootElement.AngleTransform = CType(resources.GetObject("rbShow.RootElement.AngleTransform"), Single)
        Me.rbShow.RootElement.FlipText = CType(resources.GetObject("rbShow.RootElement.FlipText"), Boolean)
        Me.rbShow.RootElement.Margin = CType(resources.GetObject("rbShow.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.rbShow.RootElement.Text = resources.GetString("rbShow.RootElement.Text")
        Me.rbShow.RootElement.TextOrientation = CType(resources.GetObject("rbShow.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        Me.rbShow.ToggleState = Telerik.WinControls.Enumerations.ToggleState.On
        '
        'lblStartup
        '
        resources.ApplyResources(Me.lblStartup, "lblStartup")
        Me.lblStartup.Name = "lblStartup"
        '
        'lblStartup.RootElement
        '
        Me.lblStartup.RootElement.AccessibleDescription = resources.GetString("lblStartup.RootElement.AccessibleDescription")
        Me.lblStartup.RootElement.AccessibleName = resources.GetString("lblStartup.RootElement.AccessibleName")
        Me.lblStartup.RootElement.Alignment = CType(resources.GetObject("lblStartup.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.lblStartup.RootElement.AngleTransform = CType(resources.GetObject("lblStartup.RootElement.AngleTransform"), Single)
        Me.lblStartup.RootElement.FlipText = CType(resources.GetObject("lblStartup.RootElement.FlipText"), Boolean)
        Me.lblStartup.RootElement.Margin = CType(resources.GetObject("lblStartup.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.lblStartup.RootElement.Text = resources.GetString("lblStartup.RootElement.Text")
        Me.lblStartup.RootElement.TextOrientation = CType(resources.GetObject("lblStartup.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        '
        'rbDefault
        '
        resources.ApplyResources(Me.rbDefault, "rbDefault")
        Me.rbDefault.Name = "rbDefault"
        '
        'rbDefault.RootElement
        '
        Me.rbDefault.RootElement.AccessibleDescription = resources.GetString("rbDefault.RootElement.AccessibleDescription")
        Me.rbDefault.RootElement.AccessibleName = resources.GetString("rbDefault.RootElement.AccessibleName")
        Me.rbDefault.RootElement.Alignment = CType(resources.GetObject("rbDefault.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.rbDefault.RootElement.AngleTransform = CType(resources.GetObject("rbDefault.RootElement.AngleTransform"), Single)
        Me.rbDefault.RootElement.FlipText = CType(resources.GetObject("rbDefault.RootElement.FlipText"), Boolean)
        Me.rbDefault.RootElement.Margin = CType(resources.GetObject("rbDefault.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.rbDefault.RootElement.Text = resources.GetString("rbDefault.RootElement.Text")
        Me.rbDefault.RootElement.TextOrientation = CType(resources.GetObject("rbDefault.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        '
        'lstCultures
        '
        Me.lstCultures.DisplayMember = "NativeName"
        resources.ApplyResources(Me.lstCultures, "lstCultures")
        Me.lstCultures.Name = "lstCultures"
        '
        'lstCultures.RootElement
        '
        Me.lstCultures.RootElement.AccessibleDescription = resources.GetString("lstCultures.RootElement.AccessibleDescription")
        Me.lstCultures.RootElement.AccessibleName = resources.GetString("lstCultures.RootElement.AccessibleName")
        Me.lstCultures.RootElement.Alignment = CType(resources.GetObject("lstCultures.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.lstCultures.RootElement.AngleTransform = CType(resources.GetObject("lstCultures.RootElement.AngleTransform"), Single)
        Me.lstCultures.RootElement.FlipText = CType(resources.GetObject("lstCultures.RootElement.FlipText"), Boolean)
        Me.lstCultures.RootElement.Margin = CType(resources.GetObject("lstCultures.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.lstCultures.RootElement.Text = resources.GetString("lstCultures.RootElement.Text")
        Me.lstCultures.RootElement.TextOrientation = CType(resources.GetObject("lstCultures.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        '
        'Panel1
        '
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.rbDefault)
        Me.Panel1.Controls.Add(Me.rbSelected)
        Me.Panel1.Controls.Add(Me.rbShow)
        Me.Panel1.Controls.Add(Me.lblStartup)
        Me.Panel1.Name = "Panel1"
        '
        'Panel1.RootElement
        '
        Me.Panel1.RootElement.AccessibleDescription = resources.GetString("Panel1.RootElement.AccessibleDescription")
        Me.Panel1.RootElement.AccessibleName = resources.GetString("Panel1.RootElement.AccessibleName")
        Me.Panel1.RootElement.Alignment = CType(resources.GetObject("Panel1.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.Panel1.RootElement.AngleTransform = CType(resources.GetObject("Panel1.RootElement.AngleTransform"), Single)
        Me.Panel1.RootElement.FlipText = CType(resources.GetObject("Panel1.RootElement.FlipText"), Boolean)
        Me.Panel1.RootElement.Margin = CType(resources.GetObject("Panel1.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.Panel1.RootElement.Text = resources.GetString("Panel1.RootElement.Text")
        Me.Panel1.RootElement.TextOrientation = CType(resources.GetObject("Panel1.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        Me.Panel1.ThemeName = "ControlDefault"
        '
        'btOK
        '
        resources.ApplyResources(Me.btOK, "btOK")
        Me.btOK.Name = "btOK"
        '
        'btOK.RootElement
        '
        Me.btOK.RootElement.AccessibleDescription = resources.GetString("btOK.RootElement.AccessibleDescription")
        Me.btOK.RootElement.AccessibleName = resources.GetString("btOK.RootElement.AccessibleName")
        Me.btOK.RootElement.Alignment = CType(resources.GetObject("btOK.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.btOK.RootElement.AngleTransform = CType(resources.GetObject("btOK.RootElement.AngleTransform"), Single)
        Me.btOK.RootElement.FlipText = CType(resources.GetObject("btOK.RootElement.FlipText"), Boolean)
        Me.btOK.RootElement.Margin = CType(resources.GetObject("btOK.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.btOK.RootElement.Text = resources.GetString("btOK.RootElement.Text")
        Me.btOK.RootElement.TextOrientation = CType(resources.GetObject("btOK.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        '
        'lblStatus
        '
        resources.ApplyResources(Me.lblStatus, "lblStatus")
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.TextWrap = True
        '
        'RadLabelElement1
        '
        resources.ApplyResources(Me.RadLabelElement1, "RadLabelElement1")
        Me.RadLabelElement1.Name = "RadLabelElement1"
        Me.RadLabelElement1.TextWrap = True
        '
        'SelectLanguage
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lstCultures)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.btOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "SelectLanguage"
        '
        'SelectLanguage.RootElement
        '
        Me.RootElement.AccessibleDescription = resources.GetString("SelectLanguage.RootElement.AccessibleDescription")
        Me.RootElement.AccessibleName = resources.GetString("SelectLanguage.RootElement.AccessibleName")
        Me.RootElement.Alignment = CType(resources.GetObject("SelectLanguage.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.RootElement.AngleTransform = CType(resources.GetObject("SelectLanguage.RootElement.AngleTransform"), Single)
        Me.RootElement.ApplyShapeToControl = True
        Me.RootElement.FlipText = CType(resources.GetObject("SelectLanguage.RootElement.FlipText"), Boolean)
        Me.RootElement.Margin = CType(resources.GetObject("SelectLanguage.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.RootElement.Text = resources.GetString("SelectLanguage.RootElement.Text")
        Me.RootElement.TextOrientation = CType(resources.GetObject("SelectLanguage.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        Me.ShowIcon = False
        Me.TopMost = True
        CType(Me.rbSelected, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rbShow, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblStartup, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rbDefault, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lstCultures, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Panel1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.btOK, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents rbSelected As Telerik.WinControls.UI.RadRadioButton
    Friend WithEvents rbShow As Telerik.WinControls.UI.RadRadioButton
    Friend WithEvents lblStartup As Telerik.WinControls.UI.RadLabel
    Friend WithEvents rbDefault As Telerik.WinControls.UI.RadRadioButton
    Friend WithEvents lstCultures As Telerik.WinControls.UI.RadListControl
    Friend WithEvents Panel1 As Telerik.WinControls.UI.RadPanel
    Friend WithEvents btOK As Telerik.WinControls.UI.RadButton
    Friend WithEvents RadThemeManager1 As Telerik.WinControls.RadThemeManager
    Friend WithEvents TelerikMetroTheme1 As Telerik.WinControls.Themes.TelerikMetroTheme
    Friend WithEvents Office2013LightTheme1 As Telerik.WinControls.Themes.Office2013LightTheme
    Friend WithEvents lblStatus As Telerik.WinControls.UI.RadLabelElement
    Friend WithEvents Office2013DarkTheme1 As Telerik.WinControls.Themes.Office2013DarkTheme
    Friend WithEvents TelerikMetroBlueTheme1 As Telerik.WinControls.Themes.TelerikMetroBlueTheme
    Friend WithEvents VisualStudio2012LightTheme1 As Telerik.WinControls.Themes.VisualStudio2012LightTheme
    Friend WithEvents RadLabelElement1 As Telerik.WinControls.UI.RadLabelElement
    Friend WithEvents VisualStudio2012DarkTheme1 As Telerik.WinControls.Themes.VisualStudio2012DarkTheme
    Friend WithEvents AquaTheme1 As Telerik.WinControls.Themes.AquaTheme
    Friend WithEvents Windows7Theme1 As Telerik.WinControls.Themes.Windows7Theme
    Friend WithEvents Windows8Theme1 As Telerik.WinControls.Themes.Windows8Theme
End Class
