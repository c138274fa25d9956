''' <summary>
''' The levels of TelvoTra.Utils.Log by name: 1 warnings and errors, 2 information, 3 details.
''' </summary>
Public Enum LogLevel
    Warning = 1
    Info = 2
    Verbose = 3
End Enum
