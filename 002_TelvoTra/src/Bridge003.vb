' TEMP-BRIDGE: what 003's TextHelper and ShellNative need of 003 (MainForm, SendMessageTimeoutFlags), until 003 lands on main and 002
' references it; then this file goes.
Friend NotInheritable Class MainForm
    Public Shared Function GetDecimalSeparator() As String
        Return Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    End Function

    Public Shared Function GetThousendSeparator() As String
        Return Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator
    End Function
End Class

Public Enum SendMessageTimeoutFlags
    SMTO_NORMAL = 0
    SMTO_BLOCK = 1
    SMTO_ABORTIFHUNG = 2
    SMTO_NOTIMEOUTIFNOTHUNG = 8
End Enum
