Namespace My

    ''' <summary>
    ''' Lets callers write My.Settings without the module name.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.DalvaTix.My.MySettings
            Get
                ' Every read returns the one shared Default instance.
                Return Global.DalvaTix.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
