<HideModuleName()> _
<DebuggerNonUserCode()> _
Friend Module AppSettings2

    Friend Function GetSettings() As My.MySettings
        Return My.MySettings.Default
    End Function

End Module
