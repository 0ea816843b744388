Namespace My

    Partial Friend NotInheritable Class MySettings

        ' The Wake-on-LAN destination; runs and tests set it to 127.0.0.1 in the .config file.
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("255.255.255.255")>
        Public ReadOnly Property WolAddress() As String
            Get
                Return CType(Me("WolAddress"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.My.MySettings
            Get
                Return Global.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
