Imports System.Globalization
Imports Telerik.WinControls
Imports Telerik.WinControls.UI

Public Class SelectLanguage

    ''' <summary>
    ''' Loads the settings and applies the saved theme, then shows the dialog modally only when
    ''' ForceShow is set or the saved mode asks for it. After that it switches the UI culture,
    ''' unless the mode is UseDefaultCulture or no culture is saved.
    ''' </summary>
    Public Sub LoadSettingsAndShow(Optional ByVal ForceShow As Boolean = False)
        mSettings.LoadSettings()
        Telerik.WinControls.ThemeResolutionService.ApplicationThemeName = mSettings.SelectedTheme
        If ForceShow OrElse mSettings.StartupMode = enumStartupMode.ShowDialog Then
            ' The saved culture is set first so that ChangeLanguage labels the controls in that
            ' language before the dialog appears.
            System.Threading.Thread.CurrentThread.CurrentUICulture = mSettings.SelectedCulture
            ChangeLanguage()
            Application.DoEvents()
            Me.ShowDialog()
            ' Reads the selection again after the modal loop ends, so a choice also counts when
            ' the form is closed without pressing OK.
            If Me.lstCultures.SelectedItem IsNot Nothing Then
                mSettings.SelectedCulture = TryCast(Me.lstCultures.SelectedValue, System.Globalization.CultureInfo)
            End If
            ' Saves whatever mSettings now holds, including the culture written live by the list
            ' handler and the mode set by btOK_Click.
            mSettings.SaveSettings()
        End If
        If mSettings.StartupMode <> enumStartupMode.UseDefaultCulture AndAlso mSettings.SelectedCulture IsNot Nothing Then
            System.Threading.Thread.CurrentThread.CurrentUICulture = mSettings.SelectedCulture
            ' The notice is shown only when the user opened the dialog on purpose, not on a normal
            ' startup.
            If ForceShow Then
                solviTra.MessageBox.Show(My.Resources.The_settings_have_been_saved & vbNewLine & My.Resources.The_language_change_will_take_, My.Resources.Select_language, RadMessageIcon.None)
            End If
        End If

    End Sub

    Private Sub ChangeLanguage()

        ' My.Resources looks these strings up for the thread's current UI culture, so the caller
        ' must set CurrentUICulture before calling this.
        lblStartup.Text = My.Resources.Bir_dahaki_sefer
        rbShow.Text = My.Resources.Bu_ekranı_tekrar_göster
        rbSelected.Text = My.Resources.Seçilen_dili_kullan
        rbDefault.Text = My.Resources.Varsayılan_dili_kullan

    End Sub


    Private Sub SelectLanguage_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim mostMatch As enumCultureMatch = enumCultureMatch.None
        Dim match As enumCultureMatch
        ' The list handler overwrites mSettings.SelectedCulture while the list fills, so the saved
        ' culture is compared from this copy.
        Dim savedCulture As CultureInfo = mSettings.SelectedCulture
        ' A code that CultureInfo cannot parse throws, and the Catch below skips it, so the list
        ' holds only valid cultures.
        For Each cultureCode As String In mSettings.SupportedCultures
            Try
                Dim culture As CultureInfo = New CultureInfo(cultureCode)

                ' Add this to the list
                Dim item As New RadListDataItem()
                item.Text = culture.NativeName
                item.Value = culture
                ' The item's Value holds the CultureInfo itself, and the other handlers cast
                ' SelectedValue back to it.
                lstCultures.Items.Add(item)
                ' Work out if this is the selected language
                If savedCulture.Equals(culture) Then

                    ' Exact match
                    match = enumCultureMatch.Region
                Else

                    ' Same language, different region.  Is one a neutral match?
                    If culture.TwoLetterISOLanguageName = savedCulture.TwoLetterISOLanguageName Then
                        If culture.IsNeutralCulture Then
                            match = enumCultureMatch.Neutral
                        Else
                            match = enumCultureMatch.Language
                        End If
                    End If
                End If

                ' Keep track the best match so far, and if we find one select it by default
                If match > mostMatch Then
                    mostMatch = match
                    ' A later culture replaces the selection only when its match level compares
                    ' strictly higher, so on a tie the first one listed stays selected. This
                    ' assignment can raise SelectedValueChanged, which writes
                    ' mSettings.SelectedCulture and relabels the form.
                    lstCultures.SelectedValue = culture
                End If

            Catch

                ' Ignore errors parsing culture names
            End Try
        Next

        ' Set the startup mode radio buttons
        Select Case mSettings.StartupMode

            ' Mirrors the saved startup mode into the radio buttons; btOK_Click maps them back.
            Case enumStartupMode.ShowDialog
                rbShow.IsChecked = True

            Case enumStartupMode.UseDefaultCulture
                rbDefault.IsChecked = True

            Case enumStartupMode.UseSavedCulture
                rbSelected.IsChecked = True

        End Select
    End Sub

    ''' <summary>
    ''' Also handles a double-click on the list, so a double-click confirms the choice just as OK
    ''' does.
    ''' </summary>
    Private Sub btOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btOK.Click, lstCultures.DoubleClick

        ' Save the culture
        If Me.lstCultures.SelectedItem IsNot Nothing Then
            mSettings.SelectedCulture = TryCast(Me.lstCultures.SelectedValue, System.Globalization.CultureInfo)
        End If

        ' Save the startup mode
        If rbDefault.IsChecked Then
            mSettings.StartupMode = enumStartupMode.UseDefaultCulture
        ElseIf rbSelected.IsChecked Then
            mSettings.StartupMode = enumStartupMode.UseSavedCulture
        ElseIf rbShow.IsChecked Then
            ' If no button is checked, the saved StartupMode is left unchanged.
            mSettings.StartupMode = enumStartupMode.ShowDialog
        End If

        ' Close this form
        Me.Close()

    End Sub

    ''' <summary>
    ''' Relabels the open dialog at once each time a language is picked, and stores it as the
    ''' selected culture.
    ''' </summary>
    Private Sub lstCultures_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstCultures.SelectedValueChanged

        If Me.lstCultures.SelectedItem IsNot Nothing Then
            mSettings.SelectedCulture = TryCast(Me.lstCultures.SelectedValue, System.Globalization.CultureInfo)
            ' Automatically change the language if the form is active
            System.Threading.Thread.CurrentThread.CurrentUICulture = mSettings.SelectedCulture
            ChangeLanguage()
            Application.DoEvents()
        End If

    End Sub

End Class
