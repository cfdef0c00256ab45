Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The My.Settings accessor for MySettings (the part the settings designer writes beside the class).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.Valtatia.PCS.Mobile.WebService.My.MySettings
            Get
                Return Global.Valtatia.PCS.Mobile.WebService.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
