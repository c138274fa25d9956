Module Startup

    Private loggerMain As New Logger(StringResources.GetString(221365540), StringResources.GetString(221365546))

    <STAThread()>
    Public Sub Main()
        Try
            Application.EnableVisualStyles()

        Catch ex As Exception
            loggerMain.WriteLog(1, "EnableVisualStyles: [{0}]", ex)

        End Try

        Try
            RunCommandLine()

        Catch ex As Exception
            loggerMain.WriteLog(1, "Processing command line: [{0}]", ex)
            MessageBox.Show(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Check the command line and pass its arguments on for processing
    ''' </summary>
    Public Sub RunCommandLine()
        Dim appArg As String = Command()
        If appArg.Length = 0 Then
            loggerMain.WriteLog(1, "No arguments")
            Exit Sub
        End If

        loggerMain.WriteLog(2, "Command line : {0}", appArg)
        If appArg.Contains(StringResources.GetString(221365341)) Then

            If CheckForRunningInstance() Then
                ProcessCommandLineURL(appArg)
            Else
                loggerMain.WriteLog(2, "Multiple instance checking - no procesing")

                Dim loc As New FileCopier
                loc.HandleCommand(appArg)
            End If

        Else
            Dim loc As New FileCopier

            If Not CheckAppInstance() Then

                loggerMain.WriteLog(2, "No Instances running")
                loc.ShowTrialMessage()
            Else
                If CheckForRunningInstance() Then
                    appArg = String.Format(StringResources.GetString(221365453), appArg)
                End If

                loc.HandleCommand(appArg)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Simple check to ensure only one instance is running
    ''' </summary>
    Private Function CheckAppInstance() As Boolean
        Dim result As Boolean = True

        'Is app running under VS environment?
        Dim stackPath As String = Process.GetCurrentProcess.MainModule.ModuleName
        Dim fileName As String = IO.Path.GetFileNameWithoutExtension(stackPath)
        If (fileName.EndsWith("vshost")) Then Return result

        ' Check if there is another instance of the app running.
        Dim procs() As Process
        procs = ProcessLookup.GetProcessesByName(fileName)
        If procs.Length > 1 Then
            result = False
            If loggerMain.GetLevel() > 1 Then
                loggerMain.WriteLog(2, "Multiple instances of app already opened")
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Simple check whether an instance's window is open
    ''' </summary>
    Private Function CheckForRunningInstance() As Boolean
        Dim result As Boolean = True

        If NativeMethods.FindWindow(Nothing, StringResources.GetString(221365414)).Equals(IntPtr.Zero) Then
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Hands the command line to the open window of the running instance (WM_COPYDATA, code 32769),
    ''' whose FileCopier takes it as a request to cancel the send of the file it names.
    ''' </summary>
    Private Sub ProcessCommandLineURL(ByVal appArg As String)
        Dim data As New NativeMethods.COPYDATASTRUCT
        data.dwData = New IntPtr(32769)
        data.cbData = appArg.Length * Runtime.InteropServices.Marshal.SystemDefaultCharSize
        data.lpData = Runtime.InteropServices.Marshal.StringToHGlobalAuto(appArg)
        Try
            Dim handle As IntPtr = NativeMethods.FindWindow(Nothing, StringResources.GetString(221365414))
            If Not NativeMethods.SendMessage(handle, NativeMethods.WM_COPYDATA, IntPtr.Zero, data) Then
                loggerMain.WriteLog(1, "Running instance did not take the command line")
            End If
        Finally
            Runtime.InteropServices.Marshal.FreeHGlobal(data.lpData)
        End Try
    End Sub

End Module
