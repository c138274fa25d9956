' Wraps log4net so callers write leveled, printf-style messages to one rolling log file. The first
' Log created in the process installs a file appender in the default repository. File name and
' level then flow through ResetLogFileConfig into every file appender there, so settings made
' through one instance reach all instances.
Imports System.Diagnostics
Imports System.IO
Imports log4net


Namespace TelvoTra.Utils
Public Class Log

    ' Variables and constants
    Protected m_nLogLevel As Integer
    Protected m_sLogFile As String
    Protected m_sPrefix As String
    ' Constructors and initializers

    Public Sub New()
        m_sPrefix = "TelvoTra"
        m_sLogFile = String.Empty
        m_nLogLevel = 0
        InitLog4NetFile()
    End Sub

    ''' <summary>
    ''' Unlike the parameterless constructor, this one pushes the file and level into log4net at
    ''' once, so messages can be written as soon as it returns.
    ''' </summary>
    Public Sub New(ByVal sFileName As String, ByVal nLogLevel As Integer, ByVal sPrefix As String)
        Me.m_sPrefix = sPrefix
        m_sLogFile = sFileName
        m_nLogLevel = nLogLevel
        InitLog4NetFile()
        ResetLogFileConfig(nLogLevel, sFileName)
    End Sub

#Region "Log4Net Configurations"
    ''' <summary>
    ''' Returns early when the default repository already has any appender, so only the first Log
    ''' instance configures log4net and later instances share that appender.
    ''' </summary>
    Private Sub InitLog4NetFile()
        Dim rep As log4net.Repository.ILoggerRepository

        rep = log4net.LogManager.GetRepository()
        If (rep.GetAppenders().Length > 0) Then
            Exit Sub
        End If

        Dim appender As New log4net.Appender.RollingFileAppender()
        appender.Name = "RollingFileAppender"
        appender.AppendToFile = True
        appender.File = String.Empty     ' Mandatory, even if a dummy value - the real value is overriden in method "ResetLogFileConfig"
        appender.MaximumFileSize = "5000KB"
        appender.LockingModel = New log4net.Appender.FileAppender.MinimalLock()
        appender.Layout = New log4net.Layout.PatternLayout("%5p %d %t - %m%n")
        appender.ImmediateFlush = True
        appender.Threshold = log4net.Core.Level.WARN
        appender.ActivateOptions()
        log4net.Config.BasicConfigurator.Configure(appender)
    End Sub

    ''' <summary>
    ''' Casting an appender that is not a FileAppender throws, and the empty Catch skips it. Levels
    ''' 1, 2 and 3 map to WARN, INFO and TRACE; any other value keeps the current threshold.
    ''' ActivateOptions makes the new file name take effect.
    ''' </summary>
    Private Sub ResetLogFileConfig(ByVal nLevel As Integer, ByVal sFile As String)
        Dim rep As log4net.Repository.ILoggerRepository

        rep = log4net.LogManager.GetRepository()
        Dim appenders As log4net.Appender.IAppender() = rep.GetAppenders()

        For Each ap As log4net.Appender.IAppender In appenders
            Try
                With DirectCast(ap, log4net.Appender.FileAppender)
                    ' Update filename
                    .File = sFile
                    ' Update log levels according to app config 
                    Select Case nLevel
                        Case 1
                            .Threshold = log4net.Core.Level.WARN
                        Case 2
                            .Threshold = log4net.Core.Level.INFO
                        Case 3
                            .Threshold = log4net.Core.Level.TRACE
                    End Select
                    ' Activate changes for settings to take effect 
                    .ActivateOptions()
                End With
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Setting the level or the file reconfigures the shared appenders, so the change also applies
    ''' to every other Log instance.
    ''' </summary>
    Public Property LogLevel() As Integer
        Get
            Return m_nLogLevel
        End Get
        Set(ByVal Value As Integer)
            m_nLogLevel = Value
            ResetLogFileConfig(m_nLogLevel, m_sLogFile)
        End Set
    End Property

    ''' <summary>
    ''' The prefix is read only when LogMessage looks up a logger by that name, so changing it needs
    ''' no reconfiguration.
    ''' </summary>
    Public Property Prefix() As String
        Get
            Return m_sPrefix
        End Get
        Set(ByVal Value As String)
            m_sPrefix = Value
        End Set
    End Property

    Public Property LogFile() As String
        Get
            Return m_sLogFile
        End Get
        Set(ByVal Value As String)
            m_sLogFile = Value
            ResetLogFileConfig(m_nLogLevel, m_sLogFile)
        End Set
    End Property

    Public Sub LogMessage(ByVal nLevel As Integer, ByVal sExpression As String, ByVal ParamArray args As Object())
        ' Level 0 or an empty file name turns logging off for this instance, which is the state
        ' the parameterless constructor leaves.
        If (m_nLogLevel = 0 Or String.IsNullOrEmpty(m_sLogFile)) Then
            Return
        End If
        Dim m_Logger As log4net.ILog = log4net.LogManager.GetLogger(m_sPrefix)
        ' Each "%s" becomes the next index in turn, so "%s of %s" with args ("a", "b") prints "a of b".
        Dim nArgIndex As Integer = 0
        Dim nPos As Integer = sExpression.IndexOf("%s", StringComparison.Ordinal)
        While nPos >= 0
            Dim sToken As String = "{" & nArgIndex.ToString() & "}"
            sExpression = sExpression.Substring(0, nPos) & sToken & sExpression.Substring(nPos + 2)
            nArgIndex += 1
            nPos = sExpression.IndexOf("%s", nPos + sToken.Length, StringComparison.Ordinal)
        End While

        Try
            ' Message levels 1, 2 and 3 call Error, Info and Debug; other values write nothing.
            ' With the threshold at WARN only level 1 messages pass, while TRACE lets all three
            ' through.
            Select Case nLevel
                Case 1
                    m_Logger.ErrorFormat(sExpression, args)
                Case 2
                    m_Logger.InfoFormat(sExpression, args)
                Case 3
                    m_Logger.DebugFormat(sExpression, args)
            End Select
        Catch ex As Exception
            ' A format string that String.Format rejects, such as one with literal braces, lands
            ' here, and the converted expression is logged as an error instead.
            m_Logger.ErrorFormat("Log writing problem: Expression: {0}, Params: {1}, Exception: {2}", sExpression, args, ex)
        End Try

        Try
            If (Not (args Is Nothing)) Then
                If args.Length = 0 Then
                    Exit Sub
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Sends log4net's internal diagnostics through a Trace listener into log4netlog.txt in the
    ''' working directory, replacing that file each time.
    ''' </summary>
    Private Sub EnableExtensiveLog4NetLogging()
        Try
            Dim logStream As New FileStream("log4netlog.txt", System.IO.FileMode.Create, FileAccess.Write)
            Trace.Listeners.Add(New TextWriterTraceListener(logStream))
            log4net.Util.LogLog.InternalDebugging = True
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
