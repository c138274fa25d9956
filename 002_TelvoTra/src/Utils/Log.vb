Imports log4net.Config
Imports log4net

Namespace Utils

    ''' <summary>
    ''' Logger class, uses Apache log4net library log
    ''' </summary>
    ''' <remarks>log4net library - The Apache Software Foundation - http://logging.apache.org/log4net/ </remarks> 
    Public Class Log

        ''' <summary>
        ''' The message levels: 1 error, 2 info, 3 debug.
        ''' </summary>
        Public Enum LogLevels
            llError = 1
            llInfo = 2
            llDebug = 3
        End Enum

        Protected m_nLogLevel As Int32
        Protected m_sLogFile As String
        Protected m_sPrefix As String

        ''' <summary>
        ''' Default logger object
        ''' </summary>
        ''' <remarks>With the default logger object it is possible to register loggers to multiple log files dynamically.</remarks> 
        Public Sub New()
            m_sPrefix = "RalsaVia"
            m_sLogFile = String.Empty
            m_nLogLevel = 0
            ' Register default appender with pattern layout, warn level
            RegisterAppenders()
        End Sub

        ''' <summary>
        ''' Logger of a class: the default logger object, with the class's name as its prefix.
        ''' </summary>
        Public Sub New(ByVal type As Type)
            Me.New()
            m_sPrefix = type.Name
        End Sub

        ''' <summary>
        ''' Explicit logger object (single log file, single prefix)
        ''' </summary>
        ''' <param name="sFileName">Log file</param>
        ''' <param name="nLogLevel">Log level</param>
        ''' <param name="sPrefix">Line prefix</param>
        Public Sub New(ByVal sFileName As String, ByVal nLogLevel As Int32, ByVal sPrefix As String)
            m_sPrefix = sPrefix
            m_sLogFile = sFileName
            m_nLogLevel = nLogLevel
            RegisterAppenders()
            ConfigureAppenders(nLogLevel, sFileName)
        End Sub

        Private Sub RegisterAppenders()
            ' The appender is registered once; later loggers share it.
            If log4net.LogManager.GetRepository().GetAppenders().Length > 0 Then Exit Sub
            ' Create rolling file appender, 20Mb file limit, immediate flush, threshold level warn and higher
            Dim roller As New log4net.Appender.RollingFileAppender
            roller.Name = "RSlog"
            roller.AppendToFile = True
            roller.File = String.Empty
            roller.MaximumFileSize = "20Mb"
            roller.LockingModel = New log4net.Appender.FileAppender.MinimalLock()
            roller.Layout = New log4net.Layout.PatternLayout("%date [%thread] %-5level %logger {%method} - %message%newline")
            roller.ImmediateFlush = True
            roller.Threshold = log4net.Core.Level.Warn
            ' Activate appender
            roller.ActivateOptions()
            ' Register appender
            BasicConfigurator.Configure(roller)
        End Sub

        Private Sub ConfigureAppenders(ByVal nLogLevel As Int32, ByVal sFileName As String)
            Dim repository As log4net.Repository.ILoggerRepository
            Dim fileAppenderVar As log4net.Appender.FileAppender
            Dim appenders() As log4net.Appender.IAppender

            repository = log4net.LogManager.GetRepository()
            appenders = repository.GetAppenders()

            For Each appender As log4net.Appender.IAppender In appenders
                Try
                    fileAppenderVar = CType(appender, log4net.Appender.FileAppender)
                    fileAppenderVar.File = sFileName
                    Select Case nLogLevel
                        Case 1
                            fileAppenderVar.Threshold = log4net.Core.Level.Warn
                        Case 2
                            fileAppenderVar.Threshold = log4net.Core.Level.Info
                        Case 3
                            fileAppenderVar.Threshold = log4net.Core.Level.Trace
                    End Select
                    fileAppenderVar.ActivateOptions()
                Catch ex As Exception
                End Try

            Next
        End Sub

        ''' <summary>
        ''' Log level
        ''' </summary>
        Public Property LogLevel() As Int32
            Get
                Return m_nLogLevel
            End Get
            Set(ByVal Value As Int32)
                m_nLogLevel = Value
                ConfigureAppenders(m_nLogLevel, m_sLogFile)
            End Set
        End Property

        ''' <summary>
        '''  Default line prefix (used with default logger only)
        ''' </summary>
        Public Property Prefix() As String
            Get
                Return m_sPrefix
            End Get
            Set(ByVal Value As String)
                m_sPrefix = Value
            End Set
        End Property

        ''' <summary>
        ''' Default log file (used with default logger only)
        ''' </summary>
        Public Property LogFile() As String
            Get
                Return m_sLogFile
            End Get
            Set(ByVal Value As String)
                m_sLogFile = Value
                ConfigureAppenders(m_nLogLevel, m_sLogFile)
            End Set
        End Property

        ''' <summary>
        ''' Writes a log message
        ''' </summary>
        ''' <param name="nLevel">Log level</param>
        ''' <param name="args">Args</param>
        ''' <param name="sExpression">Message expression</param>
        ''' <remarks>1 =  Error; 2 = Info; 3 = Debug; </remarks>
        Public Sub LogMessage(ByVal nLevel As Int32, ByVal sExpression As String, ByVal ParamArray args() As Object)
            If m_nLogLevel = 0 Or String.IsNullOrEmpty(m_sLogFile) Then Exit Sub
            Dim logger As log4net.ILog = log4net.LogManager.GetLogger(m_sPrefix)

            'Replace the % characters with an escaped code in the log string 
            sExpression = sExpression.Replace("%", "&#037;")

            Try
                Select Case nLevel
                    Case 1
                        logger.ErrorFormat(sExpression, args)
                    Case 2
                        logger.InfoFormat(sExpression, args)
                    Case 3
                        logger.DebugFormat(sExpression, args)
                End Select
            Catch ex As Exception
                logger.ErrorFormat("can not log message: {0} {1} {2}", sExpression, args, ex)
            End Try

            Try
                If ((Not args Is Nothing) AndAlso (args.Length = 0)) Then Exit Sub
            Catch ex As Exception
            End Try

        End Sub

    End Class

End Namespace
