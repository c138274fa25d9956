Namespace Part003
    ''' <summary>
    ''' The dispatch of Startup.RunCommandLine, with the program run as a process under Mono. It runs
    ''' as "Sender.exe", a copy of 003's App.exe, so that the other programs named App don't count as
    ''' its instances; its log and work files go to a temp folder (XDG_CONFIG_HOME, TMPDIR).
    ''' </summary>
    Public Class StartTests
        Implements IDisposable

        Private ReadOnly folder As String = NewTempFolder()
        Private ReadOnly program As String = Path.Combine(folder, "bin", "Sender.exe")
        Private ReadOnly logFile As String = Path.Combine(folder, "cfg", "TelvoTra", "s221365546")
        Private ReadOnly started As New List(Of Process)

        Public Sub New()
            Directory.CreateDirectory(Path.GetDirectoryName(logFile))
            Directory.CreateDirectory(Path.Combine(folder, "tmp"))
            Directory.CreateDirectory(Path.GetDirectoryName(program))
            For Each source As String In Directory.GetFiles(PartOutput("003_part"))
                File.Copy(source, Path.Combine(folder, "bin", Path.GetFileName(source).Replace("App.exe", "Sender.exe")))
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each running As Process In started
                If Not running.HasExited Then running.Kill()
                running.WaitForExit()
            Next
            Directory.Delete(folder, True)
        End Sub

        Private Function Start(ByVal arguments As String) As Process
            Dim info As New ProcessStartInfo("mono", """" & program & """ " & arguments)
            info.UseShellExecute = False
            info.EnvironmentVariables("XDG_CONFIG_HOME") = Path.Combine(folder, "cfg")
            info.EnvironmentVariables("TMPDIR") = Path.Combine(folder, "tmp")
            Dim running As Process = Process.Start(info)
            started.Add(running)
            Return running
        End Function

        ''' <summary>Waits until the log holds the line, from any of the instances.</summary>
        Private Sub WaitForLog(ByVal line As String)
            Dim timer As Stopwatch = Stopwatch.StartNew()
            Do Until File.Exists(logFile) AndAlso ReadLog().Any(Function(l) l.EndsWith(line))
                If timer.Elapsed.TotalSeconds > 60 Then Throw New TimeoutException("No log line " & line & ": " & String.Join("|", ReadLog()))
                Threading.Thread.Sleep(200)
            Loop
        End Sub

        Private Function ReadLog() As String()
            If Not File.Exists(logFile) Then Return New String() {}
            Using reader As New StreamReader(New FileStream(logFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                Return reader.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.TrimEnd(vbCr)).ToArray()
            End Using
        End Function

        <Fact>
        Public Sub WithoutArgumentsNothingIsDone()
            Assert.True(Start("").WaitForExit(60000))
            WaitForLog("No arguments")
        End Sub

        <Fact>
        Public Sub EachBranchOfTheDispatchIsReached()
            Dim package As String = Path.Combine(folder, "doc.pkg")
            File.WriteAllText(package, "x")

            ' The main file, alone: it goes to FileCopier.HandleCommand and waits at the sign-in.
            Dim first As Process = Start("s221374467 " & package)
            WaitForLog("s221376046")

            ' The URL marker while the first instance's window is open: the command line goes to it,
            ' and it takes it as the request to cancel the send of that file.
            Assert.True(Start("s221365341 " & package).WaitForExit(60000))
            WaitForLog("s221377544")
            WaitForLog("s221377669")

            ' Anything else while an instance runs: the trial message.
            Dim second As Process = Start("s221374480 " & folder)
            WaitForLog("Multiple instances of app already opened")
            WaitForLog("No Instances running")
            second.Kill()
            first.Kill()
            first.WaitForExit()

            ' The URL marker with no instance open: the command goes to HandleCommand itself.
            Start("s221365341 " & package)
            WaitForLog("Multiple instance checking - no procesing")
        End Sub
    End Class
End Namespace
