' Exposes the application's default settings object as My.Settings, so callers can read settings
' without naming the settings class or its Default member.
Namespace My

    ' My.Settings: the settings class is in MySettings.Designer.vb.
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.IRIS_Net_Project_Generator.My.MySettings
            Get
                Return Global.IRIS_Net_Project_Generator.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
