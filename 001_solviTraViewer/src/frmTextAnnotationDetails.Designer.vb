<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTextAnnotationDetails
    Inherits Telerik.WinControls.UI.RadForm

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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTextAnnotationDetails))
        Me.btnOK = New Telerik.WinControls.UI.RadButton()
        Me.btnCancel = New Telerik.WinControls.UI.RadButton()
        Me.txtContents = New Telerik.WinControls.UI.RadTextBox()
        Me.Label1 = New Telerik.WinControls.UI.RadLabel()
        Me.lblUserName = New Telerik.WinControls.UI.RadLabel()
        Me.grpNote = New Telerik.WinControls.UI.RadGroupBox()
        CType(Me.btnOK, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.btnCancel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtContents, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Label1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblUserName, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grpNote, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpNote.SuspendLayout()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        resources.ApplyResources(Me.btnOK, "btnOK")
        Me.btnOK.Name = "btnOK"
        '
        '
        '
        Me.btnOK.RootElement.AccessibleDescription = resources.GetString("btnOK.RootElement.AccessibleDescription")
        Me.btnOK.RootElement.AccessibleName = resources.GetString("btnOK.RootElement.AccessibleName")
        Me.btnOK.RootElement.Alignment = CType(resources.GetObject("btnOK.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.btnOK.RootElement.AngleTransform = CType(resources.GetObject("btnOK.RootElement.AngleTransform"), Single)
        Me.btnOK.RootElement.FlipText = CType(resources.GetObject("btnOK.RootElement.FlipText"), Boolean)
        Me.btnOK.RootElement.Margin = CType(resources.GetObject("btnOK.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.btnOK.RootElement.Text = resources.GetString("btnOK.RootElement.Text")
        Me.btnOK.RootElement.TextOrientation = CType(resources.GetObject("btnOK.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.Name = "btnCancel"
        '
        '
        '
        Me.btnCancel.RootElement.AccessibleDescription = resources.GetString("btnCancel.RootElement.AccessibleDescription")
        Me.btnCancel.RootElement.AccessibleName = resources.GetString("btnCancel.RootElement.AccessibleName")
        Me.btnCancel.RootElement.Alignment = CType(resources.GetObject("btnCancel.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.btnCancel.RootElement.AngleTransform = CType(resources.GetObject("btnCancel.RootElement.AngleTransform"), Single)
        Me.btnCancel.RootElement.FlipText = CType(resources.GetObject("btnCancel.RootElement.FlipText"), Boolean)
        Me.btnCancel.RootElement.Margin = CType(resources.GetObject("btnCancel.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.btnCancel.RootElement.Text = resources.GetString("btnCancel.RootElement.Text")
        Me.btnCancel.RootElement.TextOrientation = CType(resources.GetObject("btnCancel.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        '
        'txtContents
        '
        Me.txtContents.AcceptsReturn = True
        resources.ApplyResources(Me.txtContents, "txtContents")
        Me.txtContents.MaxLength = 2000
        Me.txtContents.Multiline = True
        Me.txtContents.Name = "txtContents"
        '
        '
        '
        Me.txtContents.RootElement.AccessibleDescription = resources.GetString("txtContents.RootElement.AccessibleDescription")
        Me.txtContents.RootElement.AccessibleName = resources.GetString("txtContents.RootElement.AccessibleName")
        Me.txtContents.RootElement.Alignment = CType(resources.GetObject("txtContents.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.txtContents.RootElement.AngleTransform = CType(resources.GetObject("txtContents.RootElement.AngleTransform"), Single)
        Me.txtContents.RootElement.FlipText = CType(resources.GetObject("txtContents.RootElement.FlipText"), Boolean)
        Me.txtContents.RootElement.Margin = CType(resources.GetObject("txtContents.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.txtContents.RootElement.Text = resources.GetString("txtContents.RootElement.Text")
        Me.txtContents.RootElement.TextOrientation = CType(resources.GetObject("txtContents.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        '
        '
        Me.Label1.RootElement.AccessibleDescription = resources.GetString("Label1.RootElement.AccessibleDescription")
        Me.Label1.RootElement.AccessibleName = resources.GetString("Label1.RootElement.AccessibleName")
        Me.Label1.RootElement.Alignment = CType(resources.GetObject("Label1.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.Label1.RootElement.AngleTransform = CType(resources.GetObject("Label1.RootElement.AngleTransform"), Single)
        Me.Label1.RootElement.FlipText = CType(resources.GetObject("Label1.RootElement.FlipText"), Boolean)
        Me.Label1.RootElement.Margin = CType(resources.GetObject("Label1.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.Label1.RootElement.Text = resources.GetString("Label1.RootElement.Text")
        Me.Label1.RootElement.TextOrientation = CType(resources.GetObject("Label1.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        '
        'lblUserName
        '
        resources.ApplyResources(Me.lblUserName, "lblUserName")
        Me.lblUserName.Name = "lblUserName"
        '
        '
        '
        Me.lblUserName.RootElement.AccessibleDescription = resources.GetString("lblUserName.RootElement.AccessibleDescription")
        Me.lblUserName.RootElement.AccessibleName = resources.GetString("lblUserName.RootElement.AccessibleName")
        Me.lblUserName.RootElement.Alignment = CType(resources.GetObject("lblUserName.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.lblUserName.RootElement.AngleTransform = CType(resources.GetObject("lblUserName.RootElement.AngleTransform"), Single)
        Me.lblUserName.RootElement.FlipText = CType(resources.GetObject("lblUserName.RootElement.FlipText"), Boolean)
        Me.lblUserName.RootElement.Margin = CType(resources.GetObject("lblUserName.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.lblUserName.RootElement.Text = resources.GetString("lblUserName.RootElement.Text")
        Me.lblUserName.RootElement.TextOrientation = CType(resources.GetObject("lblUserName.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        '
        'grpNote
        '
        Me.grpNote.AccessibleRole = System.Windows.Forms.AccessibleRole.Grouping
        Me.grpNote.Controls.Add(Me.txtContents)
        resources.ApplyResources(Me.grpNote, "grpNote")
        Me.grpNote.Name = "grpNote"
        '
        'frmTextAnnotationDetails
        '
        Me.AcceptButton = Me.btnOK
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.Controls.Add(Me.grpNote)
        Me.Controls.Add(Me.lblUserName)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmTextAnnotationDetails"
        '
        '
        '
        Me.RootElement.AccessibleDescription = resources.GetString("frmTextAnnotationDetails.RootElement.AccessibleDescription")
        Me.RootElement.AccessibleName = resources.GetString("frmTextAnnotationDetails.RootElement.AccessibleName")
        Me.RootElement.Alignment = CType(resources.GetObject("frmTextAnnotationDetails.RootElement.Alignment"), System.Drawing.ContentAlignment)
        Me.RootElement.AngleTransform = CType(resources.GetObject("frmTextAnnotationDetails.RootElement.AngleTransform"), Single)
        Me.RootElement.ApplyShapeToControl = True
        Me.RootElement.FlipText = CType(resources.GetObject("frmTextAnnotationDetails.RootElement.FlipText"), Boolean)
        Me.RootElement.Margin = CType(resources.GetObject("frmTextAnnotationDetails.RootElement.Margin"), System.Windows.Forms.Padding)
        Me.RootElement.Text = resources.GetString("frmTextAnnotationDetails.RootElement.Text")
        Me.RootElement.TextOrientation = CType(resources.GetObject("frmTextAnnotationDetails.RootElement.TextOrientation"), System.Windows.Forms.Orientation)
        Me.ShowInTaskbar = False
        CType(Me.btnOK, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.btnCancel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtContents, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Label1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblUserName, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grpNote, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpNote.ResumeLayout(False)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents btnOK As Telerik.WinControls.UI.RadButton
    Private WithEvents btnCancel As Telerik.WinControls.UI.RadButton
    Private WithEvents Label1 As Telerik.WinControls.UI.RadLabel
    Public WithEvents txtContents As Telerik.WinControls.UI.RadTextBox
    Public WithEvents lblUserName As Telerik.WinControls.UI.RadLabel
    Friend WithEvents grpNote As Telerik.WinControls.UI.RadGroupBox
End Class
