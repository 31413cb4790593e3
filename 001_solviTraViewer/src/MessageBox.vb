Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports Telerik.WinControls


Namespace Global.solviTra
    ''' <summary>
    ''' Every overload passes frmSafeVision2 as the owner, so the Telerik box opens over that
    ''' form.
    ''' </summary>
    Public Class MessageBox
        Public Shared Sub Show(ByVal text As String)
            RadMessageBox.Show(Global.solviTra.Viewer.My.MyProject.Forms.frmSafeVision2, text)
        End Sub
        Public Shared Sub Show(ByVal text As String, ByVal caption As String)
            RadMessageBox.Show(Global.solviTra.Viewer.My.MyProject.Forms.frmSafeVision2, text, caption)
        End Sub
        ''' <summary>
        ''' No return type is declared, so the dialog result comes back as Object.
        ''' </summary>
        Public Shared Function Show(ByVal text As String, ByVal caption As String, ByVal icon As RadMessageIcon)
            Return RadMessageBox.Show(Global.solviTra.Viewer.My.MyProject.Forms.frmSafeVision2, text, caption, MessageBoxButtons.OK, icon)
        End Function

        ''' <summary>
        ''' With the cancel flag, the buttons are Yes, No and Cancel, and Cancel is the default;
        ''' without it, No is the default. Either way, pressing Enter does not choose Yes.
        ''' </summary>
        Public Shared Function Show(ByVal text As String, ByVal caption As String, ByVal icon As RadMessageIcon, ByVal showCancelButton As Boolean) As Windows.Forms.DialogResult
            If showCancelButton Then
                Return RadMessageBox.Show(Global.solviTra.Viewer.My.MyProject.Forms.frmSafeVision2, text, caption, MessageBoxButtons.YesNoCancel, icon, MessageBoxDefaultButton.Button3)
            Else
                Return RadMessageBox.Show(Global.solviTra.Viewer.My.MyProject.Forms.frmSafeVision2, text, caption, MessageBoxButtons.YesNo, icon, MessageBoxDefaultButton.Button2)
            End If
        End Function

    End Class
End Namespace
