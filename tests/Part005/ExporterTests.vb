Imports System.Collections
Imports System.Windows.Forms
Imports Shadowarchive
Imports Tests.Part003.Dialogs

Namespace Part005
    ''' <summary>
    ''' The exporter's jobs on a settings file of their own: the start, the settings kept across a
    ''' restart, the progress form's command line, the export job's error summary, the orphan rules
    ''' and the sign-in.
    ''' </summary>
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
        End Sub

        <Fact>
        Public Sub StartMakesTheMainFormFromTheSettings()
            DatabasePaths.WriteKeyedString("Language", "107", "Exporter")
            DatabasePaths.WriteString("s1423650824", m_folder)
            Using form As Form = Bootstrapper.GetInstance().GetForm()
                Dim main As Main = Assert.IsType(Of Main)(form)
                Assert.Equal("Exporter", main.Text)
                Assert.Equal(m_folder, main.ExportPathBox.Text)
                Assert.Equal("Run", main.RunButton.Text)
            End Using
        End Sub

        <Fact>
        Public Sub FolderChoicesAreKeptAcrossARestart()
            Dim archive As String = Path.Combine(m_folder, "Archive.mdb")
            Dim export As String = Path.Combine(m_folder, "export")
            Using first As New Main()
                first.ArchivePathBox.Text = archive
                first.ExportPathBox.Text = export
                first.Main_FormClosing(first, New FormClosingEventArgs(CloseReason.UserClosing, False))
            End Using
            Using second As New Main()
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
        Public Sub ExportJobEndsInItsErrorSummary()
            DatabasePaths.WriteKeyedString("Language", "202", "no connection")
            DatabasePaths.WriteKeyedString("Language", "401", "folders {0}, failed {6}")
            Dim settings As New AppSettings()
            settings.UseDatabase = True
            settings.LocalFolder = m_folder
            settings.CompressBackups = True
            Dim messages As New List(Of String)
            Dim started As Boolean = True
            RunWithDialogs(Sub()
                               Dim job As New ArchiveJob(settings)
                               Using form As New PrintProgressForm(settings)
                                   started = job.Start(settings, form)
                                   job.RunJob(Nothing)
                               End Using
                           End Sub,
                           Sub(dialog)
                               messages.Add(MessageText(dialog))
                               dialog.Close()
                           End Sub)
            ' The database gets no user, so the connect stops; the job then fails as a whole and
            ' the summary counts that failure. Its error line goes to the status file.
            Assert.False(started)
            Assert.Equal(New String() {"no connection", "folders -1, failed 1"}, messages.ToArray())
            Dim statusFolder As String = Path.Combine(Environment.CurrentDirectory, "s1423648044")
            Try
                Dim line As String = File.ReadAllText(Path.Combine(statusFolder, "s1423648027"))
                Assert.Equal("s1423648012" & Environment.NewLine, line)
            Finally
                Directory.Delete(statusFolder, True)
            End Try
        End Sub

        <Fact>
        Public Sub OrphansGoButTheIndexStays()
            Dim settings As New AppSettings()
            settings.UseDatabase = True
            Dim job As New ArchiveJob(settings)
            File.WriteAllText(Path.Combine(m_folder, "gone.pdf"), "x")
            File.WriteAllText(Path.Combine(m_folder, "s1423650233"), "index")
            Directory.CreateDirectory(Path.Combine(m_folder, "old", "sub"))
            CallPrivate(job, "DeleteOrphanFiles", m_folder, New ArrayList(New String() {"gone.pdf", "s1423650233"}))
            CallPrivate(job, "DeleteOrphanFolders", m_folder, New ArrayList(New String() {"old", "never"}))
            Assert.Equal(New String() {"s1423650233"}, Directory.GetFiles(m_folder).Select(Function(f) Path.GetFileName(f)).Where(Function(f) f <> "Shadowarchive.ini").ToArray())
            Assert.False(Directory.Exists(Path.Combine(m_folder, "old")))
            Assert.Equal(1, CInt(GetField(GetType(ArchiveJob), job, "m_FilesDeleted")))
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
