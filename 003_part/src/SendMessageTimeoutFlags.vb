''' <summary>
''' The fuFlags of user32's SendMessageTimeout (ShellNative).
''' </summary>
<Flags()>
Public Enum SendMessageTimeoutFlags
    SMTO_NORMAL = &H0
    SMTO_BLOCK = &H1
    SMTO_ABORTIFHUNG = &H2
    SMTO_NOTIMEOUTIFNOTHUNG = &H8
End Enum
