Imports System.Collections
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Shadowarchive
Imports Tests.Part003.Dialogs

Namespace Part005
    ''' <summary>
    ''' The exporter's jobs on a settings file of their own: the start, the choices kept across a
    ''' restart, the settings round trip, Run and the progress form (command line, tray, cancel,
    ''' rerun countdown, error summary), the index file's rules and the sign-in. Other classes that
    ''' change DatabasePaths.SettingsFile join this collection.
    ''' </summary>
    <Collection("Part005 settings")>
    Public Class ExporterTests
        Implements IDisposable

        Private ReadOnly m_folder As String = NewTempFolder()
        Private ReadOnly m_settingsFile As String = DatabasePaths.SettingsFile

        Public Sub New()
            DatabasePaths.SettingsFile = Path.Combine(m_folder, "Shadowarchive.ini")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The log's one appender writes into the folder it was last given: it is taken away
            ' first, or it writes the folder back.
            Shadowarchive.Main.m_log.LogFile = String.Empty
            DatabasePaths.SettingsFile = m_settingsFile
            Directory.Delete(m_folder, True)
            ' What the hidden names put in the working folder: the folder of the error status file.
            Dim statusFolder As String = Path.Combine(Environment.CurrentDirectory, "s1423648044")
            If Directory.Exists(statusFolder) Then Directory.Delete(statusFolder, True)
        End Sub

        Private Shared Sub SetMember(ByVal target As Object, ByVal name As String, ByVal value As Object)
            Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
            Dim field As FieldInfo = target.GetType().GetField(name, flags)
            If field IsNot Nothing Then field.SetValue(target, value) Else target.GetType().GetProperty(name, flags).SetValue(target, value)
        End Sub

        Private Shared Function Values(ByVal settings As AppSettings) As Object()
            Return New Object() {settings.ShowPreview, settings.VerboseLogging, settings.RememberFolder, settings.SkipHidden, settings.ShowSplash,
                settings.ServerAddress, settings.TimeoutSeconds, settings.RetryCount, settings.ShowNotifications, settings.CompressBackups,
                settings.ConfirmDelete, settings.UseProxy, settings.RunAtStartup, settings.DatabasePath, settings.LocalFolder}
        End Function

        <Fact>
        Public Sub StartMakesTheMainFormFromTheSettings()
            DatabasePaths.WriteKeyedString("Language", "107", "Exporter")
            DatabasePaths.WriteString("s1423650824", m_folder)
            ' With its log on (a level in the registry), the start writes to it.
            Dim log As String = Path.Combine(m_folder, "Shadowarchive.log")
            Dim level As Integer = Shadowarchive.Main.m_log.LogLevel
            Shadowarchive.Main.m_log.LogFile = log
            Shadowarchive.Main.m_log.LogLevel = 2
            Try
                Using form As Form = Bootstrapper.GetInstance().GetForm()
                    Dim main As Main = Assert.IsType(Of Main)(form)
                    Assert.Equal("Exporter", main.Text)
                    Assert.Equal(m_folder, main.ExportPathBox.Text)
                    Assert.Equal("Run", main.RunButton.Text)
                End Using
            Finally
                Shadowarchive.Main.m_log.LogLevel = level
            End Try
            Assert.Contains("Started", File.ReadAllText(log))
        End Sub

        <Fact>
        Public Sub FolderAndArchiveChoicesAreKeptAcrossARestart()
            Dim archive As String = Path.Combine(m_folder, "Archive.mdb")
            Dim export As String = Path.Combine(m_folder, "export")
            Using first As New Main()
                first.ArchivePathBox.Text = archive
                first.ExportPathBox.Text = export
                first.Main_FormClosing(first, New FormClosingEventArgs(CloseReason.UserClosing, False))
            End Using
            Using second As New Main()
                Assert.Equal(archive, second.ArchivePathBox.Text)
                Assert.Equal(export, second.ExportPathBox.Text)
            End Using
            ' Each archive keeps its own export folder, found whatever the case of its path; the
            ' licence server refuses, so the settings say unregistered.
            Dim settings As New AppSettings()
            Assert.Equal(export, settings.ResolveFolder(archive.ToUpper()))
            Assert.Equal(settings.LocalFolder, settings.ResolveFolder(Path.Combine(m_folder, "other.mdb")))
            Assert.True(settings.IsUnregistered)
        End Sub

        <Fact>
        Public Sub SettingsComeBackAsTheyWereSaved()
            Assert.Equal(New Object() {True, True, False, False, False, "s1423650699", 600, 0, False, True, False, False, False, String.Empty, String.Empty},
                         Values(New AppSettings()))
            Dim saved As New AppSettings()
            saved.ShowPreview = False
            saved.VerboseLogging = False
            saved.RememberFolder = True
            saved.SkipHidden = True
            saved.ShowSplash = True
            saved.ServerAddress = "|SRV1|SRV2|"
            saved.TimeoutSeconds = 30
            saved.RetryCount = 7
            saved.ShowNotifications = True
            saved.CompressBackups = False
            saved.ConfirmDelete = True
            saved.UseProxy = True
            saved.RunAtStartup = True
            saved.DatabasePath = Path.Combine(m_folder, "Archive.mdb")
            saved.LocalFolder = Path.Combine(m_folder, "export")
            saved.SaveSettings()
            Assert.Equal(Values(saved), Values(New AppSettings()))
        End Sub

        <Fact>
        Public Sub RunOpensTheProgressFormWhichStopsAtTheConnect()
            DatabasePaths.WriteKeyedString("Language", "202", "no connection")
            Dim export As String = Path.Combine(m_folder, "export")
            Directory.CreateDirectory(export)
            DatabasePaths.WriteString("s1423650824", export)
            Dim messages As New List(Of String)
            Dim loading As Boolean = False
            Dim progress As PrintProgressForm = Nothing
            RunWithDialogs(Sub()
                               Using main As New Main()
                                   CallPrivate(main, "RunButton_Click", main.RunButton, EventArgs.Empty)
                                   progress = DirectCast(GetField(GetType(Main), main, "m_progressDlg"), PrintProgressForm)
                               End Using
                           End Sub,
                           Sub(dialog)
                               If TypeOf dialog Is PrintProgressForm Then
                                   loading = True
                               Else
                                   messages.Add(MessageText(dialog))
                                   dialog.Close()
                               End If
                           End Sub)
            ' The archive's hidden connection template opens nothing, which the licence check does
            ' not count as a refusal, so the progress form loads and starts the job; the archive's
            ' connect fails (no data source), and the form closes after its message.
            Assert.Equal(New String() {"no connection"}, messages.ToArray())
            Assert.True(loading)
            Assert.False(progress.Visible)
            Assert.False(progress.IsRunning())
            Assert.Equal(export, DatabasePaths.ReadValue("s1423650824", String.Empty))
        End Sub

        <Fact>
        Public Sub CommandLineSetsTheRun()
            Dim settings As New AppSettings()
            Using form As New PrintProgressForm(settings)
                ' The switches' separator is a hidden pattern, typed as its token.
                Dim sep As String = "s1423653554"
                CallPrivate(form, "LoadCMD", New Object() {New String() {"Shadowarchive.exe", sep & "/autoexit" & sep & m_folder, sep & "/waittime" & sep & "12",
                    sep & "/hide" & sep & "1", sep & "/terminate" & sep & "1", sep & "/pagesRotate" & sep & "1"}})
                Assert.Equal(m_folder, settings.LocalFolder)
                Assert.Equal(12, settings.RetryCount)
                Assert.True(settings.ShowNotifications)
                Assert.True(settings.CompressBackups)
                Assert.True(settings.ConfirmDelete)

                ' A value that is no number turns the switch off; a lone program path changes nothing.
                CallPrivate(form, "LoadCMD", New Object() {New String() {"Shadowarchive.exe", sep & "/waittime" & sep & "x", sep & "/hide" & sep & "no"}})
                Assert.Equal(0, settings.RetryCount)
                Assert.False(settings.ShowNotifications)
                CallPrivate(form, "LoadCMD", New Object() {New String() {"Shadowarchive.exe"}})
                Assert.Equal(m_folder, settings.LocalFolder)
            End Using
        End Sub

        <Fact>
        Public Sub HiddenProgressGoesToTheTrayWhoseExitCancels()
            Dim settings As New AppSettings()
            settings.CompressBackups = False
            Using form As New PrintProgressForm(settings)
                Dim job As New ArchiveJob(settings)
                SetMember(form, "m_objShadowArchive", job)
                Dim tray As NotifyIcon = DirectCast(GetField(GetType(PrintProgressForm), form, "_m_objNotifyIcon"), NotifyIcon)
                CallPrivate(form, "btnHide_Click", form.btnHide, EventArgs.Empty)
                Assert.True(tray.Visible)
                form.ShowStatus(PrintProgressForm.StatusType.StatusTypeProgress, "Invoices")
                form.SetTotalCount("4")
                form.UpdateProgress(1)
                Assert.Equal("Invoices25", tray.Text)
                Assert.Equal(0, form.ctlProgress.Value)

                CallPrivate(form, "m_mnuExit_Click", tray, EventArgs.Empty)
                Assert.True(CBool(GetField(GetType(ArchiveJob), job, "m_stopped")))
                Assert.True(settings.CompressBackups)
                Assert.False(tray.Visible)
                Assert.True(CBool(GetField(GetType(PrintProgressForm), form, "m_bTerminated")))
            End Using
        End Sub

        <Fact>
        Public Sub ExportJobEndsInItsErrorSummaryAndRunsAgainAfterTheCountdown()
            DatabasePaths.WriteKeyedString("Language", "202", "no connection")
            DatabasePaths.WriteKeyedString("Language", "401", "folders {0}, failed {6}")
            DatabasePaths.WriteKeyedString("Language", "122", "Exit")
            Dim settings As New AppSettings()
            settings.LocalFolder = m_folder
            settings.CompressBackups = False
            Dim messages As New List(Of String)
            Dim started As Boolean = True
            Dim form As PrintProgressForm = Nothing
            RunWithDialogs(Sub()
                               form = New PrintProgressForm(settings)
                               ' The job's threads call the form, which hands the calls to this thread.
                               Dim handle As IntPtr = form.Handle
                               Dim job As New ArchiveJob(settings)
                               SetMember(form, "m_objShadowArchive", job)
                               SetMember(form, "m_intNextScanTime", 1)
                               started = job.Start(settings, form)
                               CallPrivate(form, "CheckForNextRun")
                               While Not CBool(GetField(GetType(PrintProgressForm), form, "m_bTerminated"))
                                   Application.DoEvents()
                                   Thread.Sleep(20)
                               End While
                           End Sub,
                           Sub(dialog)
                               messages.Add(MessageText(dialog))
                               ' After the rerun's summary, /terminate ends the form.
                               If messages.Count = 3 Then settings.CompressBackups = True
                               dialog.Close()
                           End Sub)
            ' The archive gets no data source, so the connect stops; each run then fails as a whole
            ' and its summary counts that failure, and the countdown (its Exit button) starts the
            ' next run. The failure's line goes to the status file.
            Assert.False(started)
            Assert.Equal(New String() {"no connection", "folders -1, failed 1", "folders -1, failed 1"}, messages.ToArray())
            Assert.Equal("Exit", form.btnCancel.Text)
            Assert.False(form.IsRunning())
            Dim line As String = File.ReadAllText(Path.Combine(Environment.CurrentDirectory, "s1423648044", "s1423648027"))
            Assert.Equal("s1423648012" & Environment.NewLine, line)
            form.Dispose()
        End Sub

        <Fact>
        Public Sub RemovedAndOrphanItemsGoButTheIndexStays()
            Dim job As New ArchiveJob(New AppSettings())
            Dim index As String = Path.Combine(m_folder, "s1423650233")
            File.WriteAllText(index, "index")
            File.WriteAllText(Path.Combine(m_folder, "removed.pdf"), "x")
            File.WriteAllText(Path.Combine(m_folder, "gone.pdf"), "x")
            Directory.CreateDirectory(Path.Combine(m_folder, "old", "sub"))
            Dim fileNames As New ArrayList(New String() {"s1423650233", "removed.pdf", "gone.pdf"})
            ' An item the archive no longer has loses its file, which the orphan pass then skips;
            ' its index entry is found by a hidden XPath, where the removal stops.
            Dim known As New Hashtable()
            known.Add(5, New ItemRecord With {.Id = 5, .Name = "removed.pdf"})
            Assert.ThrowsAny(Of TargetInvocationException)(Sub() CallPrivate(job, "DeleteRemovedFiles", New XmlSettingsFile(index), known, 0, m_folder, fileNames))
            CallPrivate(job, "DeleteOrphanFiles", m_folder, fileNames)
            CallPrivate(job, "DeleteOrphanFolders", m_folder, New ArrayList(New String() {"old", "never"}))
            Assert.Equal(New String() {"s1423650233"}, Directory.GetFiles(m_folder).Select(Function(f) Path.GetFileName(f)).Where(Function(f) f <> "Shadowarchive.ini").ToArray())
            Assert.False(Directory.Exists(Path.Combine(m_folder, "old")))
            Assert.Equal(2, CInt(GetField(GetType(ArchiveJob), job, "m_FilesDeleted")))
            Assert.Equal(1, CInt(GetField(GetType(ArchiveJob), job, "m_FoldersDeleted")))
        End Sub

        <Fact>
        Public Sub SignInIsRefused()
            DatabasePaths.WriteKeyedString("Language", "304", "refused")
            Dim selection As New ArchiveSelection()
            Dim messages As New List(Of String)
            Dim answered As New HashSet(Of Form)
            Dim clicked As Boolean = False
            Dim selected As Boolean = True
            RunWithDialogs(Sub() selected = Bootstrapper.GetInstance().GetSelector().SelectArchive(selection, Nothing),
                           Sub(dialog)
                               Dim login As Login = TryCast(dialog, Login)
                               If login Is Nothing Then
                                   If answered.Add(dialog) Then messages.Add(MessageText(dialog))
                                   dialog.Close()
                               ElseIf Not clicked Then
                                   clicked = True
                                   login.UsernameTextBox.Text = "user"
                                   login.PasswordTextBox.Text = "secret"
                                   ' Clicked after this answer returns: the click waits in the message box
                                   ' it opens.
                                   login.BeginInvoke(New MethodInvoker(AddressOf login.OkButton.PerformClick))
                               ElseIf messages.Count > 0 Then
                                   login.Close()
                               End If
                           End Sub)
            Assert.False(selected)
            Assert.Equal(New String() {"refused"}, messages.ToArray())
            Assert.False(selection.HasSelection())
        End Sub
    End Class
End Namespace
