Imports System.Threading
Imports System.IO
Imports System.Collections.Generic

Public Class frmInstalling

    ''' <summary>
    ''' Default MAXWAIT value written to the setup's config file; used when the "w" parameter yields
    ''' 0.
    ''' </summary>
    Private Const DEF_WAIT As Integer = 5000

    ''' <summary>
    ''' Exit codes reported by the setup program and interpreted in InstallUpdate; codes 5 and 6 are
    ''' also assigned locally when the setup file is missing or cannot be run.
    ''' </summary>
    Private Const SETUP_ERR_FILE_INUSE As Integer = 1
    Private Const SETUP_ERR_FILE_NOT_FOUND As Integer = 2
    Private Const SETUP_ERR_INVALID_VERSION As Integer = 3
    Private Const SETUP_ERR_UNREGISTERED As Integer = 4
    Private Const SETUP_ERR_NOT_FOUND As Integer = 5
    Private Const SETUP_ERR_COULD_NOT_EXECUTE As Integer = 6

    Private Const SETUP_SUCCESS As Integer = 0

    ''' <summary>
    ''' Parsed command line, built in the Load handler before any other member reads it.
    ''' </summary>
    Private m_cmdLine As CommandLine
    ''' <summary>
    ''' Set by the "debug" argument; it shows the debug text box, allows Escape to quit and
    ''' suppresses the automatic Application.Exit calls.
    ''' </summary>
    Private m_bDebug As Boolean

    ''' <summary>
    ''' Starts a program without waiting for it and returns True when the started process has a
    ''' non-zero handle; any exception is logged and turned into False.
    ''' </summary>
    Private Function LaunchApplication(ByVal sFileName As String, Optional ByVal sArguments As String = "") As Boolean

        LogMessage(1, "Starting application '{0}'...", (sFileName & " " & sArguments).Trim)
        If File.Exists(sFileName) Then
            Try
                Dim pProc As System.Diagnostics.Process

                If String.IsNullOrEmpty(sArguments) Then
                    pProc = System.Diagnostics.Process.Start(sFileName)
                Else
                    pProc = System.Diagnostics.Process.Start(sFileName, sArguments)
                End If
                Return Not pProc.Handle.Equals(IntPtr.Zero)
            Catch ex As Exception
                LogMessage(1, "Failed to start application! {0}", ex.ToString)
            End Try
        Else
            LogMessage(1, "Failed to start application! File does not exist!")
        End If
        Return False

    End Function


    ''' <summary>
    ''' Runs the setup program and waits for it; returns its exit code, or
    ''' SETUP_ERR_COULD_NOT_EXECUTE when the file is missing or the start or wait throws.
    ''' </summary>
    Private Function ExecuteSetup(ByVal sFileName As String, Optional ByVal sArguments As String = "") As Integer

        Dim nRetValue As Integer = SETUP_ERR_COULD_NOT_EXECUTE

        LogMessage(1, "Execute setup '{0}'...", (sFileName & " " & sArguments).Trim)
        If File.Exists(sFileName) Then
            Try
                Dim pProc As System.Diagnostics.Process

                If String.IsNullOrEmpty(sArguments) Then
                    pProc = System.Diagnostics.Process.Start(sFileName)
                Else
                    pProc = System.Diagnostics.Process.Start(sFileName, sArguments)
                End If
                ' The wait is capped at 600000 ms (10 minutes). If the setup is still running
                ' then, ExitCode throws, the Catch logs it and the result stays 6.
                pProc.WaitForExit(10 * 60 * 1000)
                nRetValue = pProc.ExitCode
            Catch ex As Exception
                LogMessage(1, "Failed to run setup! {0}", ex.ToString)
            End Try
        Else
            LogMessage(1, "Failed to start application! File does not exist!")
        End If
        Return nRetValue

    End Function



    ''' <summary>
    ''' Writes the settings file for silent installation next to the setup program and returns its
    ''' path, or an empty string if anything fails.
    ''' </summary>
    Private Function CreateConfigurationFile(ByVal sSetupFileName As String, _
                                             ByVal sSetupType As String, _
                                             Optional ByVal nMaxWait As Integer = DEF_WAIT) As String
        Try
            Dim sConfigFileName As String
            Dim sBuilder As New System.Text.StringBuilder

            LogMessage(1, "Creating configuration file...")
            ' For example, "C:\tmp\setup.exe" becomes "C:\tmp\setup.cfg". A name without a dot
            ' makes LastIndexOf return -1, so Substring throws and the function returns an empty
            ' string.
            sConfigFileName = sSetupFileName.Substring(0, sSetupFileName.LastIndexOf(".")) & ".cfg"

            ' Build config..
            sBuilder.AppendLine("SILENT=1")
            sBuilder.AppendFormat("MAXWAIT={0}", nMaxWait).AppendLine()
            sBuilder.AppendFormat("INSTALLTYPE={0}", sSetupType).AppendLine()
            ' The setup is given the same log file only when one was configured on the command
            ' line.
            If Not String.IsNullOrEmpty(g_log.LogFile) Then
                sBuilder.AppendFormat("LOGFILE={0}", g_log.LogFile).AppendLine()
            End If
            File.WriteAllText(sConfigFileName, sBuilder.ToString)
            Return sConfigFileName
        Catch ex As Exception
            LogMessage(1, "Error while creating config file. {0}", ex.ToString)
        End Try
        Return String.Empty
    End Function

    Private Function ApplicationPath() As String
        Return Path.GetDirectoryName(Application.ExecutablePath)
    End Function

    Private Delegate Sub SetupFinishedDelegate(ByVal nResult As Integer)
    ''' <summary>
    ''' Reports the final result. It may be called from the worker thread started in Load, so it
    ''' re-enters itself on the UI thread via Invoke, which blocks the caller until this finishes.
    ''' </summary>
    Private Sub SetupFinished(ByVal nResult As Integer)

        If InvokeRequired Then
            Invoke(New SetupFinishedDelegate(AddressOf SetupFinished), nResult)
        Else
            Close()
            ' Passes the result code to the archive program, for example "-u 0" after a successful
            ' install.
            LaunchApplication(Path.Combine(ApplicationPath, "TelvoTraArchive.exe"), String.Format("-u {0}", nResult))
            If Not m_bDebug Then
                Application.Exit()
            End If
        End If

    End Sub


    ''' <summary>
    ''' Runs the whole update: reads the setup file (s), install type (t) and wait (w) parameters,
    ''' writes the config file, runs the setup, logs the outcome, deletes both files and then calls
    ''' SetupFinished with the result.
    ''' </summary>
    Private Function InstallUpdate() As Integer

        Dim nRetValue As Integer = SETUP_ERR_COULD_NOT_EXECUTE

        Dim nWait As Integer
        Dim sSetupFileName As String
        Dim sSetupType As String
        Dim sConfigFileName As String
        Dim sArguments As String

        sSetupFileName = m_cmdLine.GetParameter("s")
        sSetupType = m_cmdLine.GetParameter("t")
        ' Wait
        nWait = EInt(m_cmdLine.GetParameter("w"))
        ' A missing or zero "w" parameter falls back to 5000.
        If nWait = 0 Then nWait = DEF_WAIT

        ' Check setup file.
        If System.IO.File.Exists(sSetupFileName) Then
            ' Wait for file becoming available.
            Thread.Sleep(4000)
            ' Create config file.
            sConfigFileName = CreateConfigurationFile(sSetupFileName, sSetupType, nWait)
            ' Execute setup with arguments...
            sArguments = "/s /m=""" & sConfigFileName & """"
            ' The arguments take the form /s /m="C:\tmp\setup.cfg". If config creation failed, the
            ' quoted path is empty.
            nRetValue = ExecuteSetup(sSetupFileName, sArguments)

            LogMessage(1, "Setup exit code: {0}", nRetValue)
            ' Exit codes not listed here, such as 5 or unknown values, are reported only by the
            ' preceding exit-code line.
            Select Case nRetValue
                Case SETUP_SUCCESS
                    LogMessage(1, "Installation has finished successfully...")
                Case SETUP_ERR_FILE_INUSE
                    LogMessage(1, "Installation ended with an error. File was in use!")
                Case SETUP_ERR_FILE_NOT_FOUND
                    LogMessage(1, "Installation ended with an error. File was not found!")
                Case SETUP_ERR_INVALID_VERSION
                    LogMessage(1, "Installation ended with an error. Incorrect file version!")
                Case SETUP_ERR_UNREGISTERED
                    LogMessage(1, "Installation could not continue. Unregistered version!")
                Case SETUP_ERR_COULD_NOT_EXECUTE
                    LogMessage(1, "Installation ended with an error. Could not execute file!")
            End Select
            LogMessage(1, "Cleaning up...")
            ' Cleanup runs whatever the exit code was, so the setup file is removed even after a
            ' failed install.
            Pub.TryDelete(sConfigFileName)
            Pub.TryDelete(sSetupFileName)
        Else
            nRetValue = SETUP_ERR_NOT_FOUND
            LogMessage(1, "Setup file '{0}' was not found!", sSetupFileName)
        End If
        ' Relaunch application.
        SetupFinished(nRetValue)
        Return nRetValue

    End Function

    Private Delegate Sub AddToDebugDelegate(ByVal sText As String)
    ''' <summary>
    ''' Appends one line to the debug box, marshalling onto the control's thread when called from
    ''' the install thread.
    ''' </summary>
    Private Sub AddToDebug(ByVal sText As String)
        If txtDebug.InvokeRequired Then
            txtDebug.Invoke(New AddToDebugDelegate(AddressOf AddToDebug), sText)
        Else
            txtDebug.Text = txtDebug.Text & sText & vbNewLine
        End If
    End Sub


    ' Logging...
    Private Sub LogMessage(ByVal nLevel As Integer, ByVal sMessage As String, ByVal ParamArray args() As Object)
        ' Exceptions are swallowed, for example a format error from mismatched placeholders, so
        ' logging can never abort the installation.
        Try
            If m_bDebug Then
                AddToDebug(String.Format(sMessage, args))
            End If
            ' The log receives the unformatted template and arguments; only the debug box gets the
            ' formatted text.
            g_log.LogMessage(nLevel, sMessage, args)
        Catch ex As Exception
        End Try
    End Sub


    Private Sub frmInstalling_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Stops the user from closing the window while the install is running.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
        End If
    End Sub

    Private Sub frmInstalling_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Escape quits only in debug mode; every other key press is marked as handled.
        If (e.KeyCode = Keys.Escape And m_bDebug) Then
            Application.Exit()
        Else
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Sets up the command line and logging first, because every LogMessage call depends on g_log,
    ''' and then starts the install either inline or on a background thread.
    ''' </summary>
    Private Sub frmInstalling_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim sFilePath As String
        Dim sLogFile As String
        Dim nLogLevel As Integer
        Dim bStartAfter As Boolean

        ' Init/resources
        m_cmdLine = New CommandLine(New List(Of String)(My.Application.CommandLineArgs))
        g_log = New Log

        m_bDebug = m_cmdLine.HasArgument("debug")

        ' Logging
        sLogFile = m_cmdLine.GetParameter("logfile")
        nLogLevel = EInt(m_cmdLine.GetParameter("loglevel"))
        g_log.LogFile = sLogFile
        g_log.LogLevel = nLogLevel

        ' With "st", InstallUpdate runs synchronously inside Load on the UI thread; otherwise it
        ' runs on a separate thread so the form can show first.
        bStartAfter = m_cmdLine.HasArgument("st")

        ' Font...
        If System.Environment.OSVersion.Version.Major >= 6 Then
            lblProgress.Font = New Font("Segoe UI", lblProgress.Font.Size, FontStyle.Regular)
        End If

        Text = LookupStr(101, "TelvoTra Archief - Bezig met installeren update...")
        lblProgress.Text = LookupStr(102, "Bezig met installeren update. Een ogenblik geduld a.u.b.")
        If m_bDebug Then
            txtDebug.Visible = True
            ' Enlarges the window so the debug text box is visible.
            Height = 192
        Else
            txtDebug.Visible = False
        End If

        LogMessage(3, "Command: '{0}'", m_cmdLine.ToString)

        ' Get setup file name
        sFilePath = m_cmdLine.GetParameter("s")
        ' InstallUpdate checks the same file again, so a file removed in between is still reported
        ' as SETUP_ERR_NOT_FOUND.
        If Not File.Exists(sFilePath) Then
            LogMessage(1, "Invalid argument: '{0}'!", m_cmdLine.ToString)
            ' In debug mode the window stays open so the logged error can be read.
            If Not m_bDebug Then Application.Exit()
        Else
            If bStartAfter Then
                InstallUpdate()
            Else
                Dim oThread As System.Threading.Thread
                ' InstallUpdate's return value is discarded here; its result reaches the user only
                ' through SetupFinished.
                oThread = New System.Threading.Thread(AddressOf InstallUpdate)
                oThread.Start()
            End If
        End If

    End Sub
End Class
