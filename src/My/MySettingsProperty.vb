Namespace My
    ''' <summary>
    ''' The accessor behind My.Settings: the designer file stops before it.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        <Global.System.ComponentModel.Design.HelpKeyword("My.Settings")>
        Friend ReadOnly Property Settings() As Global.vplib.My.MySettings
            Get
                Return Global.vplib.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
