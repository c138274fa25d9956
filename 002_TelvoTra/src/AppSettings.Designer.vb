<Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend Module AppSettings

    Friend Function GetSettings() As Global.TelvoTra.My.MySettings
        Return Global.TelvoTra.My.MySettings.Default
    End Function
End Module
