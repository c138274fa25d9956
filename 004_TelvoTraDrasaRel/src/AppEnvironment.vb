Imports System.IO

''' <summary>
''' How the classifier's library runs: in its caller's desktop session, from the folder it is
''' installed in, which holds the tray program beside it. Its logs take the suite's log level.
''' The classifier tray (001) reads its settings from the [NClassifier] section of the settings
''' file (AppDirectory.SettingsFile), each with its default where it is missing.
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

    Private Shared Function GetSetting(ByVal key As String, ByVal defaultValue As String) As String
        Dim value As String = Localizer.GetString("NClassifier", key)
        If value.Length = 0 Then
            Return defaultValue
        End If
        Return value
    End Function

    ''' <summary>
    ''' The tray's data folder (DataFolder; by default the folder of the settings file), made where
    ''' it is missing.
    ''' </summary>
    Public Shared Function GetDataFolder() As String
        Dim folder As String = GetSetting("DataFolder", AppDirectory.LogFolder)
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' The folder below which the tray makes its temporary folders: the data folder.
    ''' </summary>
    Public Shared Function GetDataPath() As String
        Return GetDataFolder()
    End Function

    ''' <summary>
    ''' The folder of the tray's log: the data folder.
    ''' </summary>
    Public Shared Function GetCurrentPath() As String
        Return GetDataFolder()
    End Function

    ''' <summary>
    ''' LogLevel, by default the suite's log level.
    ''' </summary>
    Public Shared Function GetLogLevel() As Integer
        Return CInt(GetSetting("LogLevel", GetEnvironment().ToString))
    End Function

    Public Shared Function GetClientLogLevel() As Integer
        Return GetLogLevel()
    End Function

    Public Shared Function GetServiceLogLevel() As Integer
        Return GetLogLevel()
    End Function

    Public Shared Function GetApplicationType() As String
        Return getAppExecutionMode().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' WorkerMode, 0 by default: a tray that classifies and takes every job.
    ''' </summary>
    Public Shared Function GetWorkerMode() As Integer
        Return CInt(GetSetting("WorkerMode", "0"))
    End Function

    ''' <summary>
    ''' StayResident, 1 by default: the tray keeps polling when its queue is empty (0 ends it).
    ''' </summary>
    Public Shared Function GetStayResident() As Integer
        Return CInt(GetSetting("StayResident", "1"))
    End Function

    ''' <summary>
    ''' Standalone, True by default: queue and data share the one database of ConnectionString.
    ''' </summary>
    Public Shared Function IsStandalone() As Boolean
        Return CBool(GetSetting("Standalone", "True"))
    End Function

    ''' <summary>
    ''' ConnectionString; where it is missing, strDefault when blnDefault is True, else the SQLite
    ''' file NClassifier.db in the data folder.
    ''' </summary>
    Public Shared Function GetConnectionString(ByVal blnDefault As Boolean, ByVal strDefault As String) As String
        If blnDefault Then
            Return GetSetting("ConnectionString", strDefault)
        End If
        Return GetSetting("ConnectionString", "Data Source=" & Path.Combine(GetDataFolder(), "NClassifier.db"))
    End Function

End Class
