Imports System.Deployment.Application
Imports System.IO
Imports System.Globalization
Imports System.Threading
Imports System.Collections.ObjectModel
Imports System.Security.Principal
Imports Microsoft.Win32

Namespace My
Partial Class MyApplication

    Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
        ' Runs on every start but only acts on the first run of a ClickOnce network deployment.
        SetAddRemoveProgramsIcon()
        Try
            Dim args As ReadOnlyCollection(Of String) = My.Application.CommandLineArgs

            ' With no command-line arguments (a start through ClickOnce activation data) the
            ' language screen and the splash screen run as for a ticket.
            If args.Count > 0 AndAlso args(0) = "REGISTER" Then
                solviTra.Viewer.frmSafeVision2.gRegisterOnly = True
            Else
                Dim lang As String
                ' The language comes only from the second argument, e.g. "Lang=TR" becomes "tr"
                ' and sets the UI culture; "Lang=none", a culture name that does not exist, or a
                ' missing or different second argument, shows the selection screen.
                If args.Count > 1 AndAlso args(1).StartsWith("Lang=") Then
                    lang = args(1).Replace("Lang=", "")
                    lang = lang.ToLower
                    If lang <> "none" AndAlso CultureInfo.GetCultures(CultureTypes.AllCultures).Any(Function(c) c.Name.ToLower = lang) Then
                        Dim newCulture As New CultureInfo(lang)
                        Thread.CurrentThread.CurrentUICulture = newCulture
                    Else
                        'Show Select language screen..
                        Dim objSelectLanguage As New solviTra.Viewer.SelectLanguage
                        objSelectLanguage.LoadSettingsAndShow(True)
                        objSelectLanguage.Dispose()
                        objSelectLanguage = Nothing
                    End If
                Else
                    'Show Select language screen..
                    Dim objSelectLanguage As New solviTra.Viewer.SelectLanguage
                    objSelectLanguage.LoadSettingsAndShow(True)
                    objSelectLanguage.Dispose()
                    objSelectLanguage = Nothing
                End If
                ' Reached only when the first argument is not REGISTER, after any language choice.
                solviTra.Viewer.frmSafeVision2.Show_Splash_Screen()
            End If
        Catch ex As Exception

        End Try


    End Sub

    Private Function IsRunAsAdministrator() As Boolean
        Dim wi As WindowsIdentity = WindowsIdentity.GetCurrent
        Dim wp As WindowsPrincipal = New WindowsPrincipal(wi)
        ' With UAC, a non-elevated token reports False here even for a member of the
        ' Administrators group.
        Return wp.IsInRole(WindowsBuiltInRole.Administrator)
    End Function
    Private Sub RunasAdministrator()
        ' If not elevated, this starts a new copy of this assembly with the first argument through
        ' the shell "runas" verb, which asks for elevation, and the current process keeps running;
        ' if already elevated, it shows the language screen and then the splash screen.
        If IsRunAsAdministrator() = False Then

            Dim args As ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
            MsgBox(args(0))

            Dim processInfo As ProcessStartInfo = New ProcessStartInfo(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
            processInfo.Arguments = args(0)
            MsgBox(processInfo.Arguments)
            processInfo.UseShellExecute = True
            processInfo.Verb = "runas"
            ' check user
            Try
                ' Declining the elevation prompt makes Process.Start throw, and the message is
                ' shown instead.
                Process.Start(processInfo)
            Catch ex As Exception
                MessageBox.Show("Sorry, this application must be run as Administrator.")
            End Try
        Else
            Dim objSelectLanguage As New solviTra.Viewer.SelectLanguage
            objSelectLanguage.LoadSettingsAndShow(False)
            objSelectLanguage.Dispose()
            objSelectLanguage = Nothing
            Try
                Dim processInfo As ProcessStartInfo

                MsgBox("Normal")
                processInfo = New ProcessStartInfo(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
                MsgBox("Normal" + processInfo.Arguments)
                solviTra.Viewer.frmSafeVision2.Show_Splash_Screen()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Shared Sub SetAddRemoveProgramsIcon()
        ' Sets DisplayIcon to solvitra.ico beside the executable on the per-user uninstall entry
        ' whose DisplayName is "solviTra.SafeVision"; it does nothing if the icon file is missing.
        If (ApplicationDeployment.IsNetworkDeployed AndAlso ApplicationDeployment.CurrentDeployment.IsFirstRun) Then
            Try
                Dim iconSourcePath As String = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "solvitra.ico")
                If File.Exists(iconSourcePath) = False Then Return

                Const uninstallRegistryPath As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall"
                Using myUninstallKey As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey(uninstallRegistryPath)
                    Dim mySubKeyNames() As String = myUninstallKey.GetSubKeyNames()

                    For i As Integer = 0 To mySubKeyNames.Length - 1
                        ' Opened writable so SetValue can store the icon; the loop stops at the first
                        ' match, and any registry error is swallowed by the empty Catch.
                        Using myKey As Microsoft.Win32.RegistryKey = myUninstallKey.OpenSubKey(mySubKeyNames(i), True)
                            Dim myValue As Object = myKey.GetValue("DisplayName")
                            If (myValue IsNot Nothing AndAlso myValue.ToString() = "solviTra.SafeVision") Then
                                myKey.SetValue("DisplayIcon", iconSourcePath)
                                Exit For
                            End If
                        End Using
                    Next
                End Using
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
End Namespace
