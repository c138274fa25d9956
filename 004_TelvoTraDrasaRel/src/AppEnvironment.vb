Imports System.IO

''' <summary>
''' How the classifier's library runs: in its caller's desktop session, from the folder it is
''' installed in, which holds the tray program beside it. Its logs take the suite's log level.
''' </summary>
Friend NotInheritable Class AppEnvironment

    ''' <summary>
    ''' The level of the library's logs: the level that the suite's loggers take.
    ''' </summary>
    Public Shared Function GetEnvironment() As Integer
        Return RegistryHelper.GetCounter()
    End Function

    ''' <summary>
    ''' The level of PipeClient's log, the same level.
    ''' </summary>
    Public Shared Function GetUserDataPath() As Integer
        Return GetEnvironment()
    End Function

    ''' <summary>
    ''' "Service" for a caller that runs as a service, without a desktop to start the tray program
    ''' on. The suite has no service host, so the library runs as an application.
    ''' </summary>
    Public Shared Function getAppExecutionMode() As String
        Return "Application"
    End Function

    ''' <summary>
    ''' The folder below the machine's common application data that holds subFolder, made when
    ''' create is True.
    ''' </summary>
    Public Shared Function getAppCommonAppdata(ByVal create As Boolean, ByVal subFolder As String) As String
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), subFolder)
        If create Then
            Directory.CreateDirectory(folder)
        End If
        Return folder
    End Function

    ''' <summary>
    ''' The folder the library is installed in, where LaunchProcess finds the tray program.
    ''' </summary>
    Public Shared Function getComCommonAppDataFilePath() As String
        Return Path.GetDirectoryName(GetType(AppEnvironment).Assembly.Location)
    End Function

End Class
