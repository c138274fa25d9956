Imports log4net

Public Class Log
    Protected m_nLogLevel As Integer
    Protected m_sLogFile As String
    Protected m_sPrefix As String

    ''' <summary> Creates file appender for logging </summary>
    Private Sub CreateFileAppender()
        ' Only the first Log adds this appender to the root repository, and InitLog updates all
        ' of them.
        For Each existing As Appender.IAppender In LogManager.GetRepository().GetAppenders()
            If existing.Name = "RollingFileAppender" Then Exit Sub
        Next
        Dim appender As New Appender.RollingFileAppender
        appender.Name = "RollingFileAppender"
        appender.AppendToFile = True
        ' The file name stays empty until InitLog sets it.
        appender.File = ""
        ' Rolls over to a new file once the log reaches 4 MB.
        appender.MaximumFileSize = "4MB"
        ' The file is opened only for each write, so other processes can use it between writes.
        appender.LockingModel = New Appender.FileAppender.MinimalLock
        appender.Layout = New Layout.PatternLayout("%date [%-3thread] %-5level %logger - %message%newline")
        appender.ImmediateFlush = True
        ' Only errors and warnings pass until InitLog applies the requested level.
        appender.Threshold = Core.Level.Warn

        appender.ActivateOptions()
        Config.BasicConfigurator.Configure(appender)
    End Sub

    ''' <summary> Initializes log for logging to log file. </summary>
    Private Sub InitLog(ByVal nLogLevel As Integer, ByVal sFilename As String)
        ' http://logging.apache.org/log4net/release/manual/configuration.html
        For Each app As log4net.Appender.IAppender In log4net.LogManager.GetRepository().GetAppenders()
            ' Appenders that are not file appenders fail the cast and are skipped.
            Try
                Dim fileAppender As log4net.Appender.FileAppender = CType(app, log4net.Appender.FileAppender)
                fileAppender.File = sFilename
                ' 1 passes errors and warnings, 2 adds info, 3 passes everything including debug;
                ' other values keep the previous threshold.
                Select Case nLogLevel
                    Case 1
                        fileAppender.Threshold = log4net.Core.Level.Warn
                    Case 2
                        fileAppender.Threshold = log4net.Core.Level.Info
                    Case 3
                        fileAppender.Threshold = log4net.Core.Level.Trace
                End Select
                ' Needed so that the new file name and threshold take effect.
                fileAppender.ActivateOptions()
            Catch ex As Exception
            End Try
        Next
    End Sub

    Public Property LogLevel() As Integer
        Get
            Return m_nLogLevel
        End Get
        Set(ByVal value As Integer)
            m_nLogLevel = value
            ' Both setters reapply level and file together, so the order of setting them does not
            ' matter.
            InitLog(m_nLogLevel, m_sLogFile)
        End Set
    End Property

    Public Property Prefix() As String
        Get
            Return m_sPrefix
        End Get
        Set(ByVal value As String)
            m_sPrefix = value
        End Set
    End Property

    Public Property LogFile() As String
        Get
            Return m_sLogFile
        End Get
        Set(ByVal value As String)
            m_sLogFile = value
            InitLog(m_nLogLevel, m_sLogFile)
        End Set
    End Property

    ''' <summary> Log message in log file </summary>
    ''' <param name="nLevel"> Log level: 1 ... error, 2 ... info, 3 ... debug </param>
    Public Sub LogMessage(ByVal nLevel As Integer, ByVal sExpression As String, ByVal ParamArray args() As Object)
        ' Check if we're not about to log...
        If (m_nLogLevel = 0) Or String.IsNullOrEmpty(m_sLogFile) Then Exit Sub
        ' The prefix is the logger name shown by %logger. "{n}" is replaced before formatting
        ' because it is not a valid format item.
        Dim flog As log4net.ILog = log4net.LogManager.GetLogger(m_sPrefix)

        ' Make sure we have CRLF available for line breaks
        sExpression = sExpression.Replace("{n}", vbCrLf)

        Try
            ' Levels other than 1 to 3 are dropped; info and debug also need a log level at least
            ' that high.
            Select Case nLevel
                Case 1
                    flog.ErrorFormat(sExpression, args)
                Case 2
                    flog.InfoFormat(sExpression, args)
                Case 3
                    flog.DebugFormat(sExpression, args)
            End Select
        Catch ex As Exception
            flog.ErrorFormat("Error '{2}' while logging: '{0}' with args '{1}'", sExpression, args, ex)
        End Try
        Try
            If Not args Is Nothing AndAlso args.Length = 0 Then
                Exit Sub
            End If
        Catch
        End Try

    End Sub

    ''' <summary> Creates instance of logging object. </summary>
    Public Sub New()
        ' Level 0 and an empty file name mean nothing is logged until LogLevel and LogFile are
        ' set.
        m_sPrefix = "ENG"
        m_sLogFile = ""
        m_nLogLevel = 0
        CreateFileAppender()
    End Sub

    ''' <summary> Creates instance of logging object. </summary>
    ''' <param name="sFileName"> Filename of log file </param>
    ''' <param name="nLogLevel"> Specifies level of logging (0 .. no logging, 1 .. log just errors, 2 .. log errors and warnings, 3 .. log everything) </param>
    ''' <param name="sPrefix"> Prefix used for logging </param>
    Public Sub New(ByVal sFileName As String, ByVal nLogLevel As Integer, ByVal sPrefix As String)
        m_sPrefix = sPrefix
        m_sLogFile = sFileName
        m_nLogLevel = nLogLevel
        CreateFileAppender()
        InitLog(nLogLevel, sFileName)
    End Sub
End Class
