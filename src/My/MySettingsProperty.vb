' Exposes the project's default settings instance as My.Settings, through which Executable writes
' the Environment and CodePartner values.
Option Strict On
Option Explicit On

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleName(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.RalreVia.Settings
            Get
                Return Global.RalreVia.Settings.Default
            End Get
        End Property
    End Module
End Namespace
