Option Strict Off
Option Explicit On


''' <summary>
''' Summary description for clsClipboardHandler.
''' </summary>
Partial Public Class frmClipboardHandler
    Inherits System.Windows.Forms.Form
    Private Const WM_DRAWCLIPBOARD As Integer = &H308
    Private Const WM_CHANGECBCHAIN As Integer = &H30D

    ''' <summary>
    ''' Next window in the clipboard viewer chain; every clipboard message must be passed on to it,
    ''' and it is replaced when the chain changes.
    ''' </summary>
    Private mNextClipBoardViewerHWnd As IntPtr

    Declare Auto Function SetClipboardViewer Lib "user32" (ByVal HWnd As IntPtr) As IntPtr
    Declare Auto Function ChangeClipboardChain Lib "user32" (ByVal HWnd As IntPtr, ByVal HWndNext As IntPtr) As Boolean

    Declare Auto Function SendMessage Lib "User32" (ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Long


    Public Sub New()
        InitializeComponent()
        Try
            ' Joins the clipboard viewer chain so this window gets WM_DRAWCLIPBOARD on each
            ' clipboard change; Dispose leaves the chain again through ChangeClipboardChain.
            mNextClipBoardViewerHWnd = SetClipboardViewer(Me.Handle)
        Catch ex As Exception
            MsgBox(ex)
        End Try

    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Select Case m.Msg
            Case WM_DRAWCLIPBOARD
                Try
                    Label1.Text = Clipboard.GetData(DataFormats.StringFormat) & " - " & Now.Ticks
                Catch ex As Exception
                    Label1.Text = Now.Ticks
                End Try
                ' Any copied image is removed after the warning, so images do not stay on the
                ' clipboard while this form is in the chain.
                If Clipboard.ContainsImage Then
                    MsgBox("seni gidi seni!")
                    Clipboard.Clear()
                End If
                SendMessage(mNextClipBoardViewerHWnd, m.Msg, m.WParam, m.LParam)
            Case WM_CHANGECBCHAIN
                ' When the window leaving the chain is our next viewer, link past it to its
                ' successor given in LParam; otherwise pass the notice on down the chain.
                If m.WParam = mNextClipBoardViewerHWnd Then
                    mNextClipBoardViewerHWnd = m.LParam
                Else
                    SendMessage(mNextClipBoardViewerHWnd, m.Msg, m.WParam, m.LParam)
                End If

        End Select
        MyBase.WndProc(m)
    End Sub

End Class
