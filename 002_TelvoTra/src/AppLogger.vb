''' <summary>
''' The part's log as its classes reach it: AppLogger.Logger is LogModule's one shared log. The
''' data classes name the levels through LogMessageSeverity or Enums.LogType.
''' </summary>
Friend NotInheritable Class AppLogger
    Public Shared ReadOnly Property Logger() As Log
        Get
            Return LogModule.g_oLog
        End Get
    End Property
End Class

Friend Enum LogMessageSeverity
    svError = 1
    svInfo = 2
    svDebug = 3
End Enum

Friend NotInheritable Class Enums
    Friend Enum LogType
        Important = 1
        Verbose = 2
        Debug = 3
    End Enum
End Class
