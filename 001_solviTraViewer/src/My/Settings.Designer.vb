Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The viewer's settings (My.Settings); their values can be set in solviTraViewer.exe.config.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Private Shared addedHandler As Boolean

        ' SaveMySettingsOnExit saves the settings when the application shuts down.
        Private Shared Sub AutoSaveSettings(sender As Global.System.Object, e As Global.System.EventArgs)
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                If Not addedHandler Then
                    addedHandler = True
                    AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                End If
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' Shows the log panel (txtLog) at the bottom of the main form.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public ReadOnly Property VISIBLE_LOGPANEL() As Boolean
            Get
                Return CType(Me("VISIBLE_LOGPANEL"), Boolean)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public ReadOnly Property REGISTER_FROM_SETTINGS() As Boolean
            Get
                Return CType(Me("REGISTER_FROM_SETTINGS"), Boolean)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.solviTra.Viewer.My.MySettings
            Get
                Return Global.solviTra.Viewer.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
