Imports System.Resources
Imports System.ComponentModel
Imports System.Globalization

Public Class clsMultiLanguage
    Public Shared Sub ChangeLanguage(ByVal lang As String, ByVal form As Form)
        Dim ctl As Control
        For Each ctl In form.Controls
            Dim resources As New ComponentResourceManager(form.GetType())
            ' Re-reads each top-level control's localized properties for the given culture, keyed
            ' by its Name; nested child controls are not visited.
            resources.ApplyResources(ctl, ctl.Name, New CultureInfo(lang))
        Next
    End Sub
End Class
