Imports System.Drawing
Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports O2S.Components.PDFView4NET
Imports O2S.Components.PDFView4NET.Annotations

Partial Public Class ViewerJobsTests

    <Fact>
    Public Sub LanguageScreenSelectsTheSavedRegionOfItsLanguage()
        Dim lSettings As Type = Viewer_Type("solviTra.Viewer.mSettings")
        Dim lCultures As FieldInfo = lSettings.GetField("SupportedCultures")
        Dim lSupported As Object = lCultures.GetValue(Nothing)
        Dim lUICulture As CultureInfo = Thread.CurrentThread.CurrentUICulture
        lCultures.SetValue(Nothing, New String() {"en-US", "en-GB"})
        lSettings.GetField("SelectedCulture").SetValue(Nothing, New CultureInfo("en-GB"))
        Try
            Using lScreen As New SelectLanguage
                lScreen.Show()
                Dim lList As Telerik.WinControls.UI.RadListControl = GetType(SelectLanguage).GetProperty("lstCultures", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(lScreen)
                Assert.Equal("en-GB", CType(lList.SelectedValue, CultureInfo).Name)
            End Using
        Finally
            lCultures.SetValue(Nothing, lSupported)
            Thread.CurrentThread.CurrentUICulture = lUICulture
        End Try
    End Sub

End Class
