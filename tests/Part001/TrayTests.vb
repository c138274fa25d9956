Imports System.Data.SQLite
Imports System.Diagnostics
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports TelvoTra.DrasaRel
Imports TelvoTra.Utils

Namespace Part001
    ''' <summary>
    ''' The classifier tray: the program as it starts, its pipe commands and its jobs. Its keywords
    ''' are hidden strings, so they go as their tokens; its queue SQL is hidden too, so the queue
    ''' steps end in the tray's own error handling. StartService stops there before it opens the
    ''' pipe, so the pipe tests open the tray's own pipe server under a pipe name of their own.
    ''' </summary>
    Public Class TrayTests

        Private Shared Function Token(ByVal id As Integer) As String
            Return StringTable.GetString(id)
        End Function

        ''' <summary>
        ''' A private field of the tray; a WithEvents field is kept under its name with "_" before it.
        ''' </summary>
        Private Shared Function Member(ByVal name As String) As FieldInfo
            Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
            Return If(GetType(ClassifierTrayApp).GetField(name, flags), GetType(ClassifierTrayApp).GetField("_" & name, flags))
        End Function

        ''' <summary>
        ''' A tray as StartApplication sets it up, in local mode, its classifier loaded from
        ''' words.db and its queue in queue.db of folder, its pipe open under pipeName.
        ''' </summary>
        Private Shared Function NewTray(ByVal folder As String, ByVal pipeName As String) As ClassifierTrayApp
            Dim tray As New ClassifierTrayApp()
            tray.SetupTrayIcon(New Log())
            Member("mblnLocalMode").SetValue(tray, True)
            Member("mobjControlDatabase").SetValue(Nothing, New LocalDatabase("Data Source=" & Path.Combine(folder, "queue.db")))
            Dim engine As ClassifierEngine = DirectCast(Member("m_Classifier").GetValue(tray), ClassifierEngine)
            engine.SetTargetDatabase("Data Source=" & Path.Combine(folder, "words.db"))
            engine.Load()
            Dim pipe As PipeServer = DirectCast(Member("m_namedPipeServer").GetValue(tray), PipeServer)
            pipe.SaveByPipe(pipeName)
            pipe.startNamedPipeServer()
            Return tray
        End Function

        Private Shared Sub CloseTray(ByVal tray As ClassifierTrayApp, ByVal folder As String)
            DirectCast(Member("m_namedPipeServer").GetValue(tray), PipeServer).Dispose()
            tray.ReleaseResources()
            Member("mobjControlDatabase").SetValue(Nothing, Nothing)
            Directory.Delete(folder, True)
        End Sub

        Private Shared Function RunJob(ByVal tray As ClassifierTrayApp, ByVal jobType As String, ByVal itemId As Integer, ByVal parameters As String) As ClassifyJob.JobStatus
            Dim job As New ClassifyJob()
            job.JobType = jobType
            job.ItemId = itemId
            job.Parameters = parameters
            Return DirectCast(GetType(ClassifierTrayApp).GetMethod("ExecuteJob", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(tray, New Object() {job}), ClassifyJob.JobStatus)
        End Function

        <Fact>
        Public Sub TrayStartsWithItsClassifierKeepsRunningAndAllowsOneInstance()
            Dim home As String = NewTempFolder()
            Dim database As String = Path.Combine(home, "TelvoTra", "NClassifier.db")
            Dim first As Process = StartTray(home)
            Try
                Dim deadline As Date = Now.AddSeconds(60)
                Do Until HasTable(database, "classifiable_folders") OrElse first.HasExited OrElse Now > deadline
                    Thread.Sleep(500)
                Loop
                Assert.True(HasTable(database, "words"))
                Thread.Sleep(2000)
                Assert.False(first.HasExited)
                ' The one-instance check opens no pipe of the file sender's (003) in the tray.
                Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), "CoreFxPipe_App." & first.Id)))
                ' The queue's hidden SQL fails in StartService, which logs it and goes on.
                Using reader As New StreamReader(New FileStream(Path.Combine(home, "TelvoTra", "TelvoTraArchive.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    Assert.Contains(Token(1770420986), reader.ReadToEnd())
                End Using
                Dim second As Process = StartTray(home)
                Assert.True(second.WaitForExit(30000))
                Assert.False(first.HasExited)
            Finally
                If Not first.HasExited Then
                    first.Kill()
                    first.WaitForExit()
                End If
                Directory.Delete(home, True)
            End Try
        End Sub

        <Fact>
        Public Sub InRemoteModeTheClassifierLoadsTheWordsFileOfItsConnectionFolder()
            Dim folder As String = NewTempFolder()
            ' A words file as the engine writes it, under the data database's name.
            Dim words As New ClassifierEngine(New Log())
            words.SetTargetDatabase("Data Source=" & Path.Combine(folder, Token(1770418505)))
            words.Load()
            words.Classify(1, "apple pear plum")
            words.Train(1, "10", True)
            words.Unload()
            Directory.CreateDirectory(AppDirectory.LogFolder)
            File.WriteAllLines(AppDirectory.SettingsFile, {"[NClassifier]", "Standalone=False", "ConnectionString=" & folder})
            Dim tray As New ClassifierTrayApp()
            tray.SetupTrayIcon(New Log())
            Try
                ' The control database's connection string is a hidden template: Initialize stops at
                ' its tables, after the engine has been pointed at the words file.
                Assert.False(tray.Initialize())
                Dim engine As ClassifierEngine = DirectCast(Member("m_Classifier").GetValue(tray), ClassifierEngine)
                engine.Load()
                Assert.Equal("10", engine.Classify(2, "a ripe pear"))
            Finally
                File.Delete(AppDirectory.SettingsFile)
                tray.ReleaseResources()
                Member("mobjControlDatabase").SetValue(Nothing, Nothing)
                Member("mobjDataDatabase").SetValue(Nothing, Nothing)
                Directory.Delete(folder, True)
            End Try
        End Sub

        Private Shared Function StartTray(ByVal home As String) As Process
            Dim info As New ProcessStartInfo("mono", """" & Path.Combine(PartOutput("001_NClassifier"), "NClassifier.exe") & """ False 0")
            info.UseShellExecute = False
            info.WorkingDirectory = home
            info.EnvironmentVariables("HOME") = home
            info.EnvironmentVariables("XDG_CONFIG_HOME") = home
            Return Process.Start(info)
        End Function

        Private Shared Function HasTable(ByVal database As String, ByVal table As String) As Boolean
            If Not File.Exists(database) Then
                Return False
            End If
            Using connection As New SQLiteConnection("Data Source=" & database)
                connection.Open()
                Using command As New SQLiteCommand("SELECT COUNT(*) FROM sqlite_master WHERE name = @name", connection)
                    command.Parameters.AddWithValue("@name", table)
                    Return Convert.ToInt32(command.ExecuteScalar()) > 0
                End Using
            End Using
        End Function

        <Fact>
        Public Sub TrayAnswersClassifyStatusResultAndUpdateOverItsPipe()
            Dim folder As String = NewTempFolder()
            Dim pipeName As String = "nclassifier-" & Guid.NewGuid().ToString("N")
            Dim tray As ClassifierTrayApp = NewTray(folder, pipeName)
            Try
                Assert.Equal(Token(1770427207), PipeServer.ReadMessage(pipeName, Token(1770428683)))
                ' Nothing taught: no folder fits. The text is kept for item 1.
                Assert.Equal(String.Empty, PipeServer.ReadMessage(pipeName, Token(1770408755) & ";1;Apple, pear and plum"))
                Assert.Equal(ClassifyJob.JobStatus.Completed, RunJob(tray, Token(1770417959), 1, "10"))
                Assert.Equal("10", PipeServer.ReadMessage(pipeName, Token(1770408755) & ";2;A ripe PEAR"))
                ' A text holding ';' does not split into three parts and gets no answer.
                Assert.Equal(String.Empty, PipeServer.ReadMessage(pipeName, Token(1770408755) & ";3;pear;plum"))
                ' The queue count fails in its hidden SQL and counts 0: the loaded classifier is ready.
                Assert.Equal(Token(1770423531), PipeServer.ReadMessage(pipeName, Token(1770426858)))
                Assert.Equal("0", PipeServer.ReadMessage(pipeName, Token(1770409443) & ";10"))
                Assert.Equal("True", PipeServer.ReadMessage(pipeName, Token(1770409387) & ";10;TRUE"))
                Assert.Equal("1", PipeServer.ReadMessage(pipeName, Token(1770409443) & ";10"))
                Assert.Equal(Token(1770409470), PipeServer.ReadMessage(pipeName, Token(1770409443)))
                Assert.Equal(Token(1770436477), PipeServer.ReadMessage(pipeName, Token(1770429869)))
                ' Cancel releases the classifier: it no longer classifies, and status tells the
                ' seconds its load still takes, unknown here.
                Assert.Equal(Token(1770436477), PipeServer.ReadMessage(pipeName, Token(1770429018)))
                Assert.Equal(String.Empty, PipeServer.ReadMessage(pipeName, Token(1770408755) & ";4;pear"))
                Assert.Equal("-1", PipeServer.ReadMessage(pipeName, Token(1770426858)))
            Finally
                CloseTray(tray, folder)
            End Try
        End Sub

        <Fact>
        Public Sub UnknownCommandsAreCountedUntilAKnownOneAndTheEleventhStopsTheService()
            Dim folder As String = NewTempFolder()
            Dim pipeName As String = "nclassifier-" & Guid.NewGuid().ToString("N")
            Dim tray As ClassifierTrayApp = NewTray(folder, pipeName)
            Try
                For i As Integer = 1 To 10
                    Assert.Equal(String.Empty, PipeServer.ReadMessage(pipeName, "hello"))
                Next
                Assert.Equal(10, Member("mintUnknownCommands").GetValue(Nothing))
                PipeServer.ReadMessage(pipeName, Token(1770428683))
                Assert.Equal(0, Member("mintUnknownCommands").GetValue(Nothing))
                ' The service is not running here, so the 11th is only counted.
                For i As Integer = 1 To 11
                    PipeServer.ReadMessage(pipeName, "hello")
                Next
                Assert.Equal(11, Member("mintUnknownCommands").GetValue(Nothing))
            Finally
                Member("mintUnknownCommands").SetValue(Nothing, 0)
                CloseTray(tray, folder)
            End Try
        End Sub

        <Fact>
        Public Sub JobsEndCompletedFailedOrPendingAndTheQueueFailsInItsOwnHandling()
            Dim folder As String = NewTempFolder()
            Dim tray As ClassifierTrayApp = NewTray(folder, "nclassifier-" & Guid.NewGuid().ToString("N"))
            Try
                ' Training an item whose text is unknown fails; once classified, it trains.
                Assert.Equal(ClassifyJob.JobStatus.Failed, RunJob(tray, Token(1770417959), 1, "10"))
                tray.ClassifyItem(1, "apple pear")
                Assert.Equal(ClassifyJob.JobStatus.Completed, RunJob(tray, Token(1770417959), 1, "10"))
                Assert.Equal(ClassifyJob.JobStatus.Completed, RunJob(tray, Token(1770414291), 10, String.Empty))
                ' A rebuild that ends while a cancel is asked stays queued.
                Member("mblnCancelRequested").SetValue(Nothing, True)
                Assert.Equal(ClassifyJob.JobStatus.Pending, RunJob(tray, Token(1770414291), 10, String.Empty))
                Member("mblnCancelRequested").SetValue(Nothing, False)
                Assert.Equal(ClassifyJob.JobStatus.Failed, RunJob(tray, "unknown", 1, String.Empty))
                ' A finished job's time stops, so a later exit does not find it timed out.
                Assert.False(DirectCast(Member("mobjJobStopwatch").GetValue(Nothing), Stopwatch).IsRunning)
                ' Queueing and counting run on hidden SQL: logged, not thrown; an empty count shows 100 %.
                tray.EnqueueTask(1, "10")
                Assert.Equal(0, tray.CountRecords(ClassifyJob.JobStatus.Pending, String.Empty))
                Assert.Equal(100, tray.ComputeProgressPercent())
                ' The tray menu's first item pauses and resumes the queue.
                Dim toggle As MenuItem = DirectCast(Member("m_objMainMenu").GetValue(tray), ContextMenu).MenuItems(0)
                toggle.PerformClick()
                Assert.False(DirectCast(Member("mblnProcessingEnabled").GetValue(tray), Boolean))
                toggle.PerformClick()
                Assert.True(DirectCast(Member("mblnProcessingEnabled").GetValue(tray), Boolean))
            Finally
                Member("mblnCancelRequested").SetValue(Nothing, False)
                CloseTray(tray, folder)
            End Try
        End Sub

    End Class
End Namespace
