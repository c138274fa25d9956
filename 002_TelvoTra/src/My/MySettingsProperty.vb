Namespace My
    ''' <summary>
    ''' My.Settings: the library's own settings (it defines none of its own).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.TelvoTra.My.MySettings
            Get
                Return Global.TelvoTra.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
