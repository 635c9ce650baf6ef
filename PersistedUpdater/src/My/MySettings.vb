' The My.Settings module that the settings designer file (MySettings.Designer.vb) leaves out.
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.PersistedUpdater.My.MySettings
            Get
                Return Global.PersistedUpdater.My.MySettings.Default
            End Get
        End Property
    End Module

    Partial Friend NotInheritable Class MySettings

        ' Mono reads a kept empty ProxyAddress back as an empty relative Uri; the settings mean Nothing.
        Private Sub MySettings_SettingsLoaded(ByVal sender As Object, ByVal e As Global.System.Configuration.SettingsLoadedEventArgs) Handles Me.SettingsLoaded
            If ProxyAddress IsNot Nothing AndAlso Not ProxyAddress.IsAbsoluteUri Then ProxyAddress = Nothing
        End Sub
    End Class
End Namespace
