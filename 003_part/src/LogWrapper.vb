Imports log4net
Imports log4net.Appender
Imports log4net.Config
Imports log4net.Layout

Imports System.IO

''' <summary>
''' Routes formatted messages to log4net through one rolling file appender kept in the global
''' repository. CreateLogger adds that appender only when the repository has none, so every instance
''' shares it. Configure retargets every file appender to the given file and sets its threshold from
''' the level, and it runs again whenever the file or level changes. WriteFormatted writes nothing
''' while the level is 0 or the file name is empty, and otherwise maps levels 1 to 3 to Error, Info
''' and Debug calls.
''' </summary>
Public NotInheritable Class LogWrapper

    Protected LogLevel As Integer
    Protected LogFile As String
    Protected LoggerName As String

    Public Sub New()
        LoggerName = "CONSv6"
        LogFile = String.Empty
        LogLevel = 0
        ' This constructor never calls Configure, so the appender keeps an empty file and this
        ' instance's WriteFormatted exits early.
        CreateLogger()

    End Sub

    Public Sub New(fname As String, lev As Integer, newname As String)

        LoggerName = newname
        LogFile = fname
        LogLevel = lev

        CreateLogger()
        Configure(lev, fname)

    End Sub

    Private Sub CreateLogger()
        Dim es = LogManager.GetRepository()
        ' Because the repository is global, a later instance reuses the existing appender and only
        ' retargets it in Configure.
        If es.GetAppenders().Length > 0 Then Exit Sub

        Dim App As New RollingFileAppender
        App.Name = "LogManager"
        App.AppendToFile = True
        App.File = String.Empty
        'Create a rolling log file with a maximum size
        App.MaximumFileSize = "10MB"
        'Allow multiple processes to log to same file
        App.LockingModel = New FileAppender.MinimalLock
        'use the a TTCC layout
        App.Layout = New PatternLayout("%date [%5.5thread] %-5.5level %-20.30logger{3} - %message%newline")
        'we want to see it immediately
        App.ImmediateFlush = True
        ' Warn is the starting threshold until Configure raises it for level 2 or 3.
        App.Threshold = log4net.Core.Level.Warn
        App.ActivateOptions()
        BasicConfigurator.Configure(App)
    End Sub

    Private Sub Configure(lev As Integer, fname As String)
        Dim es = LogManager.GetRepository()
        Dim alist = es.GetAppenders
        For Each m In alist

            Try
                ' An appender that is not a FileAppender fails the cast, and the exception is
                ' caught and that appender is skipped.
                Dim app As FileAppender = m
                app.File = fname

                ' Levels outside 1 to 3, including 0, leave the current threshold unchanged.
                Select Case lev
                    Case 1
                        app.Threshold = log4net.Core.Level.Warn
                    Case 2
                        app.Threshold = log4net.Core.Level.Info
                    Case 3
                        app.Threshold = log4net.Core.Level.Trace
                End Select
                ' ActivateOptions is needed for the new file and threshold to take effect.
                app.ActivateOptions()
            Catch ex As Exception

            End Try

        Next
    End Sub

    Public Function GetLogLevel() As Integer
        Return LogLevel
    End Function

    Public Sub SetLogLevel(lev As Integer)
        LogLevel = lev
        Configure(LogLevel, LogFile)
    End Sub

    Public Function GetLoggerName() As String
        Return LoggerName
    End Function

    Public Sub SetLoggerName(newname As String)
        ' No reconfiguration is needed, because WriteFormatted looks the logger up by this name on
        ' each call.
        LoggerName = newname
    End Sub

    Public Function GetLogFile() As String
        Return LogFile
    End Function

    Public Sub SetLogFile(fname As String)
        LogFile = fname
        Configure(LogLevel, LogFile)
    End Sub

    Public Sub WriteFormatted(lev As Integer, str As String, ParamArray omyobj As Object())

        If ((LogLevel = 0) Or (String.IsNullOrEmpty(LogFile))) Then
            Exit Sub
        End If

        Dim m_types As ILog = LogManager.GetLogger(LoggerName)  'Name of the ILog
        str = str.Replace(StringResources.GetString(221365848), StringResources.GetString(221365919))
        Try
            ' The appender threshold does the actual filtering: at level 1 the threshold is Warn,
            ' so a level 2 InfoFormat call is dropped.
            Select Case lev
                Case 1
                    m_types.ErrorFormat(str, omyobj)
                Case 2
                    m_types.InfoFormat(str, omyobj)
                Case 3
                    m_types.DebugFormat(str, omyobj)
            End Select

        Catch ex As Exception
            ' On a formatting failure, the raw message, its arguments and the exception are logged
            ' at Error level instead.
            m_types.ErrorFormat("Error writing to log str=[{0}]--omyobj--[{1}]--erro=[{2}]", str, omyobj, ex)
        End Try

        Try
            If omyobj IsNot Nothing AndAlso omyobj.Length = 0 Then Exit Sub

        Catch
        End Try

    End Sub

    Private Sub PrintStaticErrorsToTraceFile()
        Try
            ' Creates or truncates this file in the current working directory.
            Dim ostream As New FileStream("Log4NetInternalErrors.txt", FileMode.Create, FileAccess.Write)

            Trace.Listeners.Add(New TextWriterTraceListener(ostream))
            ' Turns on log4net's internal debug output, which goes to the trace listeners,
            ' including the file added above.
            log4net.Util.LogLog.InternalDebugging = True
        Catch ex As Exception
            'throw away, cannot trace to file

        End Try
    End Sub

End Class
