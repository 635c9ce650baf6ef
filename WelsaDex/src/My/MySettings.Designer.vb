' WelsaDex's settings (user scope): the web location of the versions summary, the local summary and
' the folders last chosen in the versions and summary dialogs; with the My.Settings module.
Namespace My
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "8.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Sub New()
        End Sub
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://www.updates.example/updates/"),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property RemoteVersionFileLocation() As String
            Get
                Return CType(Me("RemoteVersionFileLocation"),String)
            End Get
            Set
                Me("RemoteVersionFileLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute(""),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property LocalVersionsSummaryLocation() As String
            Get
                Return CType(Me("LocalVersionsSummaryLocation"),String)
            End Get
            Set
                Me("LocalVersionsSummaryLocation") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute(""),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property SummaryFilePath() As String
            Get
                Return CType(Me("SummaryFilePath"),String)
            End Get
            Set
                Me("SummaryFilePath") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute(""),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property VersionFilePath() As String
            Get
                Return CType(Me("VersionFilePath"),String)
            End Get
            Set
                Me("VersionFilePath") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.WelsaDex.My.MySettings
            Get
                Return Global.WelsaDex.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
