''' <summary>
''' Plain splash form shown by Show_Splash_Screen while the document is fetched; the main form
''' closes it when the document is shown or the start fails.
''' </summary>
Public Class frmSplashScreen
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Dim lblTitle As New Label
        lblTitle.Dock = DockStyle.Fill
        lblTitle.TextAlign = ContentAlignment.MiddleCenter
        lblTitle.Text = My.Resources.solviTra_SafeVision
        Me.Controls.Add(lblTitle)
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(360, 120)
    End Sub

End Class
