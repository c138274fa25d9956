' Wraps log4net so callers can log with integer levels and a file path. The first instance
' configures the process-wide log4net repository with one rolling file appender, and later
' instances reuse whatever appenders already exist. Setting a level or a path pushes both onto
' every file appender in that shared repository, so a change made through any instance affects all
' of them. WriteLog maps levels 1 to 3 onto Error, Info and Debug, and writes nothing while the
' level is 0 or the path is empty.
Imports log4net
Imports log4net.Appender
Imports log4net.Config
Imports log4net.Core

Public NotInheritable Class AppLogger

    ''' <summary>
    ''' 0 disables WriteLog; 1, 2 and 3 give the appenders Warn, Info and Trace thresholds through
    ''' ActivateLog.
    ''' </summary>
    Protected LogLevel As Integer
    Protected LogFilePath As String
    Protected LoggerName As String
    Public Sub New()
        LoggerName = "log"
        LogFilePath = String.Empty
        LogLevel = 0
        ConfigureLog()

    End Sub
    ''' <summary>
    ''' Applies the path and level to the shared appenders at once, so writing works straight after
    ''' construction when both are set.
    ''' </summary>
    Public Sub New(ByVal path As String, ByVal level As Integer, ByVal name As String)
        LoggerName = name
        LogFilePath = path
        LogLevel = level
        ConfigureLog()
        ActivateLog(level, path)

    End Sub
    Private Sub ConfigureLog()
        'This will configure the logger if it has not already
        Dim logrepository As log4net.Repository.ILoggerRepository = LogManager.GetRepository()

        ' An appender added by an earlier instance or by other configuration also counts, so only
        ' the first setup takes effect.
        If (logrepository.GetAppenders().Length > 0) Then
            Return
        End If


        Dim rfAppender As New RollingFileAppender()

        rfAppender.Name = "ROllingFile"
        rfAppender.AppendToFile = True
        ' The appender starts with no file and a Warn threshold; ActivateLog later assigns the
        ' real path and threshold.
        rfAppender.File = String.Empty
        rfAppender.MaximumFileSize = "5MB"
        rfAppender.LockingModel = New FileAppender.MinimalLock()
        rfAppender.Layout = New log4net.Layout.PatternLayout("%d %-7p - %m%n")
        rfAppender.ImmediateFlush = True
        rfAppender.Threshold = Level.Warn
        rfAppender.ActivateOptions()
        BasicConfigurator.Configure(rfAppender)


    End Sub
    Private Sub ActivateLog(ByVal threshold_level As Integer, ByVal path As String)
        Dim logrepository As log4net.Repository.ILoggerRepository = LogManager.GetRepository()

        Dim rflist() As IAppender = logrepository.GetAppenders
        For Each appe As IAppender In rflist
            Try
                ' An appender that is not a FileAppender fails this cast and is skipped by the
                ' empty Catch.
                Dim al As FileAppender = CType(appe, FileAppender)
                al.File = path
                Select Case threshold_level
                    Case 1
                        al.Threshold = Level.Warn
                    Case 2
                        al.Threshold = Level.Info
                    Case 3
                        al.Threshold = Level.Trace
                    ' Any other level, including 0, keeps the appender's current threshold.
                    Case Else

                End Select

                ' log4net applies the new File and Threshold only after ActivateOptions reopens
                ' the appender.
                al.ActivateOptions()

            Catch rf As Exception

            End Try
        Next


    End Sub

    Public Function GetLogLevel() As Integer
        Return LogLevel
    End Function
    Public Sub SetLogLevel(ByVal level As Integer)
        LogLevel = level
        ActivateLog(LogLevel, LogFilePath)
    End Sub
    Public Function GetLoggerName() As String
        Return LoggerName
    End Function
    Public Sub SetLoggerName(ByVal name As String)
        LoggerName = name
    End Sub
    Public Function GetLogFilePath() As String
        Return LogFilePath
    End Function
    Public Sub SetLogFilePath(ByVal path As String)
        LogFilePath = path
        ActivateLog(LogLevel, LogFilePath)
    End Sub
    Public Sub WriteLog(ByVal log_level As Integer, ByVal message As String, ByVal attributes() As Object)
        If LogLevel = 0 Or String.IsNullOrEmpty(LogFilePath) Then
            Return
        End If
        ' The logger is looked up on every call, so SetLoggerName takes effect on the next write.
        Dim logger As log4net.ILog = LogManager.GetLogger(LoggerName)
        message = message.Replace("%r", "%n")
        Try
            ' Error passes every threshold set here, Info needs level 2 or 3, and Debug needs
            ' level 3; any other log_level writes nothing.
            Select Case log_level
                Case 1
                    logger.ErrorFormat(message, attributes)
                Case 2
                    logger.InfoFormat(message, attributes)
                Case 3
                    logger.DebugFormat(message, attributes)
            End Select

        Catch er As Exception
            ' A format failure, such as a placeholder index beyond the attributes array, is logged
            ' as an error along with the exception.
            logger.ErrorFormat("Logging Error: ({0} - {1})-[{2}]", message, attributes, er)
        End Try
        Try
            If Not attributes Is Nothing Then
                If attributes.Length = 0 Then
                    Return
                End If
            End If

        Catch

        End Try


    End Sub
End Class
