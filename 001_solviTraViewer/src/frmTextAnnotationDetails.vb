Public Class frmTextAnnotationDetails
    ''' <summary>
    ''' Defaults to True, so a caller must set it to False before showing the form for editing; it
    ''' is checked only on Load.
    ''' </summary>
    Public gReadonly As Boolean = True

    Private Sub frmTextAnnotationDetails_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If gReadonly Then
            txtContents.ReadOnly = True
        End If
    End Sub
    Private Function Handle_ASC_13(ByVal pVal As String) As String
        ' Collapsing CRLF to CR first stops the next step from doubling it: "a\r\nb\rc" becomes
        ' "a\r\nb\r\nc". A lone LF is left untouched.
        pVal = pVal.Replace(vbCrLf, vbCr)
        pVal = pVal.Replace(vbCr, vbCrLf)
        Return pVal
    End Function
    Private Function Handle_ASC_13_10(ByVal pVal As String) As String
        pVal = pVal.Replace(vbCrLf, vbCr)
        Return pVal
    End Function

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' The whitespace test also covers empty text. Setting None cancels the close that btnOK's
        ' DialogResult.OK would otherwise cause.
        If String.IsNullOrEmpty(txtContents.Text) Or String.IsNullOrWhiteSpace(txtContents.Text) Then
            solviTra.MessageBox.Show(My.Resources.Resources.Lütfen_bir_not_giriniz, My.Resources.Resources.Uyarı, Telerik.WinControls.RadMessageIcon.Exclamation)
            txtContents.Focus()
            Me.DialogResult = System.Windows.Forms.DialogResult.None
        End If
    End Sub

    Private Sub txtContents_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtContents.TextChanged
        ' The remaining count is MaxLength minus the current length; with 150 characters typed,
        ' 2000 - 150 shows 1850.
        grpNote.Text = My.Resources.Resources.Metin & "(Max: " & txtContents.MaxLength.ToString & My.Resources.Resources._Toplam_Kalan & (txtContents.MaxLength - txtContents.Text.Length).ToString + ")"

    End Sub
End Class
