''' <summary>
''' TEMP-BRIDGE: the part of 001_NClassifier's missing AppEnvironment that AppLog calls, until 001
''' writes the class: the program's folder, the system temp folder as data folder, and log level 0
''' (AppLog then writes nothing).
''' </summary>
Friend NotInheritable Class AppEnvironment

    Friend Shared Function GetCurrentPath() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    Friend Shared Function GetDataPath() As String
        Return IO.Path.GetTempPath()
    End Function

    Friend Shared Function GetApplicationType() As String
        Return String.Empty
    End Function

    Friend Shared Function GetLogLevel() As Integer
        Return 0
    End Function

    Friend Shared Function GetServiceLogLevel() As Integer
        Return 0
    End Function

    Friend Shared Function GetClientLogLevel() As Integer
        Return 0
    End Function

End Class
