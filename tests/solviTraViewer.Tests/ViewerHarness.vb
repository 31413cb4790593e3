Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

' The viewer's forms share one display and the program's shared state: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helper: the program's own main form (its default instance, as MyApplication starts it)
''' after its Load handler, with its private members reached by reflection and its message boxes
''' answered and recorded.
''' </summary>
Public Class ViewerHarness
    Implements IDisposable

    Private Const ALL As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
    Private ReadOnly mTimer As New System.Windows.Forms.Timer With {.Interval = 100}

    Public ReadOnly Form As frmSafeVision2
    ''' <summary>Texts of the message boxes shown so far (caption, a line break, then the text).</summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>The button each message box is answered with.</summary>
    Public Property Answer As DialogResult = DialogResult.OK

    Public Sub New()
        AddHandler mTimer.Tick, AddressOf Answer_Boxes
        mTimer.Start()
        Form = Default_Instance()
        [Call]("frmSafeVision2_Load", Form, EventArgs.Empty)
    End Sub

    Private Shared Function Default_Instance() As frmSafeVision2
        Dim lMyProject As Type = GetType(frmSafeVision2).Assembly.GetType("solviTra.Viewer.My.MyProject")
        Dim lForms As Object = lMyProject.GetProperty("Forms", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        Return lForms.GetType.GetProperty("frmSafeVision2").GetValue(lForms)
    End Function

    Private Sub Answer_Boxes(sender As Object, e As EventArgs)
        For Each lBox As Form In Application.OpenForms.Cast(Of Form).ToList
            If lBox Is Form OrElse Not lBox.Modal Then Continue For
            ' the framework's message box paints its text from a field; other dialogs hold it in controls
            Dim lTextField As FieldInfo = lBox.GetType.GetField("msgbox_text", ALL)
            Messages.Add(lBox.Text & vbLf & If(lTextField IsNot Nothing, CStr(lTextField.GetValue(lBox)), Texts(lBox)))
            lBox.DialogResult = Answer
        Next
    End Sub

    Private Shared Function Texts(pControl As Control) As String
        Return String.Join(vbLf, pControl.Controls.Cast(Of Control).Select(Function(c) c.Text & Texts(c)))
    End Function

    ''' <summary>A field or property of the form, whatever its access.</summary>
    Public Function [Get](pName As String) As Object
        Dim lField As FieldInfo = GetType(frmSafeVision2).GetField(pName, ALL)
        If lField IsNot Nothing Then Return lField.GetValue(Form)
        Return GetType(frmSafeVision2).GetProperty(pName, ALL).GetValue(Form)
    End Function

    Public Sub [Set](pName As String, pValue As Object)
        Dim lField As FieldInfo = GetType(frmSafeVision2).GetField(pName, ALL)
        If lField IsNot Nothing Then lField.SetValue(Form, pValue) Else GetType(frmSafeVision2).GetProperty(pName, ALL).SetValue(Form, pValue)
    End Sub

    ''' <summary>Calls a method of the form by name; ByRef arguments come back in pArgs.</summary>
    Public Function [Call](pName As String, ParamArray pArgs As Object()) As Object
        Try
            Return GetType(frmSafeVision2).GetMethod(pName, ALL).Invoke(Form, pArgs)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>A text of the viewer's own resources.</summary>
    Public Shared Function Resource(pName As String) As String
        Dim lResources As Type = GetType(frmSafeVision2).Assembly.GetType("solviTra.Viewer.My.Resources.Resources")
        Return CStr(lResources.GetProperty(pName, BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).GetValue(Nothing))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Stop()
        mTimer.Dispose()
        Form.Dispose()
    End Sub

End Class
