Namespace Utils
    ''' <summary>
    ''' Log <br/>
    ''' Wrapper class for application logging facilities.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class Log

        ''' <summary>
        ''' The log will record all the info and debug messages and errors.
        ''' </summary>
        Protected m_nLogLevel As Integer

        ''' <summary>
        ''' Fully qualified path of the log file.
        ''' </summary>
        Protected m_sLogFile As String

        ''' <summary>
        ''' Messages prefix - usually aplication name.
        ''' </summary>
        Protected m_sPrefix As String

        Public Sub New()
            m_sPrefix = "Telvotra_Utils"
            m_sLogFile = String.Empty
            m_nLogLevel = 0

            SetupRootLoggerDefaults()
        End Sub

        Public Sub New(ByVal sFileName As String, ByVal nLogLevel As Integer, ByVal sPrefix As String)
            m_sPrefix = sPrefix
            m_sLogFile = sFileName
            m_nLogLevel = nLogLevel

            SetupRootLoggerDefaults()
            SetupRootLogger(nLogLevel, sFileName)
        End Sub

        ''' <summary> Gets  the logging level to report. </summary>
        Public Property LogLevel() As Integer
            Get
                Return m_nLogLevel
            End Get
            Set(ByVal value As Integer)
                m_nLogLevel = value
                SetupRootLogger(m_nLogLevel, m_sLogFile)
            End Set
        End Property

        ''' <summary> Data prefix. </summary>
        Public Property Prefix() As String
            Get
                Return m_sPrefix
            End Get
            Set(ByVal value As String)
                m_sPrefix = value
            End Set
        End Property

        ''' <summary> Gets the fully qualified path of the log file. </summary>
        Public Property LogFile() As String
            Get
                Return m_sLogFile
            End Get
            Set(ByVal value As String)
                m_sLogFile = value
                SetupRootLogger(m_nLogLevel, m_sLogFile)
            End Set
        End Property

        ''' <summary>
        ''' Logging of a message with the specified level.
        ''' </summary>
        ''' <param name="nLevel">
        ''' The level to use.
        ''' </param>
        ''' <param name="sExpression">
        ''' A statement to be logged.
        ''' </param>
        ''' <param name="args">
        ''' A list of parameters.
        ''' </param>
        Public Sub LogMessage(ByVal nLevel As Integer, ByVal sExpression As String, ByVal ParamArray args As Object())
            If m_nLogLevel = 0 Or String.IsNullOrEmpty(m_sLogFile) Then Exit Sub

            Dim logger As log4net.ILog = log4net.LogManager.GetLogger(m_sPrefix)

            'fix the message so it won't throw an exception of string.format
            sExpression = sExpression.Replace("{", StringResources.DecodeString(1342540069))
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
                logger.ErrorFormat("sExpression = <{0}>. args = <{1}>. Exception : <{2}>.", sExpression, args, ex)
            End Try

            Try
                If args IsNot Nothing AndAlso args.Length = 0 Then Exit Sub
            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' Setups the defaults for the root Logger.
        ''' </summary>
        Private Sub SetupRootLoggerDefaults()

            Dim repository As log4net.Repository.ILoggerRepository = log4net.LogManager.GetRepository()

            If repository.GetAppenders.Length > 0 Then Exit Sub

            Dim appender As log4net.Appender.RollingFileAppender = New log4net.Appender.RollingFileAppender

            appender.Name = "LogAppender"
            'FileAppender
            appender.AppendToFile = True
            appender.File = String.Empty

            'RollingFileAppender
            appender.MaximumFileSize = "5MB"

            'Minimal Locking
            appender.LockingModel = New log4net.Appender.FileAppender.MinimalLock()

            'TextWriterAppender
            appender.Layout = New log4net.Layout.PatternLayout(StringResources.DecodeString(1342544272))
            appender.ImmediateFlush = True

            'AppenderSkeleton
            appender.Threshold = log4net.Core.Level.Warn

            appender.ActivateOptions()

            log4net.Config.BasicConfigurator.Configure(appender)
        End Sub

        ''' <summary>
        ''' Setups the root logger.
        ''' </summary>
        ''' <param name="nLogLevel">The logger level.</param>
        ''' <param name="sLogFile">Fully qualified path of the log file.</param>
        Private Sub SetupRootLogger(ByVal nLogLevel As Integer, ByVal sLogFile As String)
            Dim repository As log4net.Repository.ILoggerRepository = log4net.LogManager.GetRepository()

            For Each appender As log4net.Appender.IAppender In repository.GetAppenders
                Try

                    Dim a As log4net.Appender.FileAppender = CType(appender, log4net.Appender.FileAppender)
                    a.File = sLogFile

                    Select Case nLogLevel

                        Case 0
                            'there is no such a level in Log4Net
                        Case 1 ' WARN
                            a.Threshold = log4net.Core.Level.Warn

                        Case 2 ' INFO
                            a.Threshold = log4net.Core.Level.Info

                        Case 3 ' TRACE
                            a.Threshold = log4net.Core.Level.Trace

                    End Select

                    're-activate
                    a.ActivateOptions()
                Catch ex As Exception
                End Try
            Next
        End Sub

    End Class
End Namespace
