''' <summary>
''' Main window of an exporter that copies an archive database into a destination folder. The
''' constructor loads AppSettings into the controls. signToIniFile writes the controls back and
''' saves them, both before an export and on close, so both must map each control to the same
''' setting. RunExport runs a chain of checks: an export already running, archive selection in
''' database mode, the license, a usable database name, and a non-empty target folder without
''' index.xml. Only when all of them pass does it open PrintProgressForm modally with the settings.
''' CheckExport guards both RunExport and FormClosing so a running export is not cut off unless the
''' user agrees.
''' </summary>
Public Class Main
    ''' <summary>
    ''' One shared log per process; its level is read from a registry user value, and level-2
    ''' messages are written only when LogLevel exceeds 1, as the guards throughout this class
    ''' check.
    ''' </summary>
    Public Shared m_log As New TelvoTra.Utils.Log(DatabasePaths.LogPath, RegistryHelper.ReadUserIntValue(), "Shadowarchive")
    ''' <summary>
    ''' Settings shared by the constructor, RunExport and signToIniFile; RunExport also writes
    ''' templates and ConfirmDelete into it before handing it to the progress form.
    ''' </summary>
    Dim m_ini As New AppSettings
    ''' <summary>
    ''' Stays Nothing until an export passes every check; CheckExport and FormClosing test it before
    ''' touching the dialog.
    ''' </summary>
    Dim m_progressDlg As PrintProgressForm

    Public Sub New()
        If (m_log.LogLevel > 1) Then
            m_log.LogMessage(2, "MV Extractor Version = {0} Started ==>> {1}", m_log.LogLevel, SystemInfo.GetCurrentDateTimeString())
        End If

        ' Called before InitializeComponent so the controls it creates pick up visual styles.
        Application.EnableVisualStyles()

        InitializeComponent()
        ' Must follow InitializeComponent because it sets Text on controls that only exist
        ' afterwards.
        InitLanguage()

        ' Setting up controls from INI file
        If m_ini.UseDatabase Then
            ' In database mode the source box is read-only, the file picker is hidden, and the box
            ' shows the name the ODBC connection reports rather than the stored path.
            ArchivePathBox.Enabled = False
            SelectArchiveButton.Visible = False
            Dim connection As New OdbcDatabaseConnection(m_ini.DatabasePath)
            ArchivePathBox.Text = connection.GetDatabaseName()
        Else
            ArchivePathBox.Text = m_ini.DatabasePath
        End If

        ExportPathBox.Text = m_ini.LocalFolder
        TelvoTraDocsCheckBox.Checked = m_ini.VerboseLogging
        ' This box always starts unchecked, whatever signToIniFile saved from it last time.
        OtherDocsCheckBox.Checked = False
        MetaDataExportCheckBox.Checked = m_ini.UseProxy
        ' Shown inverted: a stored ConfirmDelete of True leaves the box unchecked, and
        ' signToIniFile inverts it back.
        UpdateCheckBox.Checked = Not m_ini.ConfirmDelete

    End Sub


    <STAThread()> _
    Public Shared Sub Start()
        ' The form comes from the Bootstrapper singleton instead of being created here.
        Application.Run(Bootstrapper.GetInstance().GetForm())
    End Sub

#Region "Language"
    Private Sub InitLanguage()
        ' Each caption is looked up by numeric id, with the English text as fallback.
        RunButton.Text = DatabasePaths.GetText(109, "Run")
        PdfaGroupBox.Text = DatabasePaths.GetText(110, "Archive")
        CloseButton.Text = DatabasePaths.GetText(117, "Close")
        TelvoTraDocsCheckBox.Text = DatabasePaths.GetText(111, "Restore Metadata file")
        OtherDocsCheckBox.Text = DatabasePaths.GetText(112, "Extract OCR files")
        MetaDataExportCheckBox.Text = DatabasePaths.GetText(113, "Overwrite existing documents (in case the file has already been exported)")
        UpdateCheckBox.Text = DatabasePaths.GetText(114, "Include non MVOFFICEPDF documents")
        OutputDirLabel.Text = DatabasePaths.GetText(120, "Destination:")
        ArchiveLabel.Text = DatabasePaths.GetText(121, "Source:")
        Text = DatabasePaths.GetText(107, "RS Shadow Archive Exporter")
    End Sub
#End Region

#Region "Buttons"
    Private Sub SelectOutputDirButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SelectOutputDirButton.Click
        If FolderBrowser.ShowDialog() = DialogResult.OK Then
            ExportPathBox.Text = FolderBrowser.SelectedPath
        End If
    End Sub

    Private Sub SelectArchiveButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SelectArchiveButton.Click
        Dim filter As String = DatabasePaths.GetText(135, "All files (*.*)|*.*")
        ArchiveFileDialog.FileName = ArchivePathBox.Text
        ArchiveFileDialog.Filter = filter
        If ArchiveFileDialog.ShowDialog() = DialogResult.OK Then
            ArchivePathBox.Text = ArchiveFileDialog.FileName
            ' Picking an archive replaces any destination chosen earlier with the folder
            ' ResolveFolder derives from the archive path.
            ExportPathBox.Text = m_ini.ResolveFolder(ArchivePathBox.Text)
        End If
    End Sub

    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CloseButton.Click
        Close()
    End Sub

    Private Sub RunButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RunButton.Click
        ' The confirm flag only reaches the export through m_ini.ConfirmDelete, set just before
        ' the progress form opens.
        RunExport(False)
    End Sub

    Private Sub RunWithConfirm_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        RunExport(True)
    End Sub

    Private Sub RunExport(ByVal confirm As Boolean)
        ' True means the user chose to keep a running export, so nothing else happens.
        If Not CheckExport() Then
            ' Saving first makes m_ini.DatabasePath and LocalFolder match the text boxes used
            ' below.
            signToIniFile()
            Dim exportFolder As String = m_ini.LocalFolder
            Dim exporter As New ImageExporter
            Dim databaseOptions As String = Nothing
            If m_ini.UseDatabase Then
                Dim selection As New ArchiveSelection
                ' If the selector returns False, the export stops without a message from this
                ' method.
                If Not Bootstrapper.GetInstance().GetSelector().SelectArchive(selection, m_log) Then
                    Return
                End If
                If Not selection.HasSelection() Then
                    Dim message As String = DatabasePaths.GetText(309, "No archive was selected.")
                    Dim caption As String = DatabasePaths.GetText(100, "RS Shadow Archive Exporter")
                    m_log.LogMessage(1, message)
                    MessageBox.Show(message, caption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return
                End If
                ' Templates from the selection replace the stored ones; file mode fixes
                ' ReportTemplate to "Default" and opens the database with Nothing as options.
                m_ini.ExportTemplate = selection.GetExportTemplate()
                m_ini.ReportTemplate = selection.GetReportTemplate()
                databaseOptions = selection.GetDatabaseOptions()
            Else
                m_ini.ReportTemplate = "Default"
            End If

            Dim archiveDb As Database = exporter.OpenDatabase(m_ini.DatabasePath, databaseOptions)
            Dim validator As New LicenseValidator(New TelvoTra.Utils.Log())
            ' A failed license check logs and shows a message; no progress dialog opens.
            If Not validator.IsLicenseValid(archiveDb) Then
                Dim licenseMessage As String = DatabasePaths.GetText(139, "The license is not valid.")
                Dim licenseCaption As String = DatabasePaths.GetText(100, "RS Shadow Archive Exporter")
                m_log.LogMessage(1, licenseMessage)
                MessageBox.Show(licenseMessage, licenseCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                Dim databaseName As String = archiveDb.GetDatabaseName()
                If String.IsNullOrEmpty(databaseName) Then
                    Dim nameMessage As String = DatabasePaths.GetText(202, "The database name could not be determined.")
                    Dim nameCaption As String = DatabasePaths.GetText(100, "RS Shadow Archive Exporter")
                    MessageBox.Show(nameMessage, nameCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If
                If Not m_ini.UseDatabase Then
                    ' In file mode the name is treated as a path, so directories and extension are
                    ' dropped: "D:\data\Sales.mdb" becomes "Sales".
                    databaseName = System.IO.Path.GetFileNameWithoutExtension(databaseName)
                End If
                databaseName = FileArchiver.SanitizeFileName(databaseName, "_")
                databaseName = FileArchiver.TrimTrailingSeparator(databaseName)
                Dim targetFolder As String = FileArchiver.CombineRelativePath(exportFolder, databaseName)
                ' Exists is tested first because GetFiles and GetDirectories throw on a missing
                ' folder; a missing or empty folder passes straight through.
                If System.IO.Directory.Exists(targetFolder) AndAlso (System.IO.Directory.GetFiles(targetFolder).Length > 0 Or System.IO.Directory.GetDirectories(targetFolder).Length > 0) Then
                    Dim markerFile As String = FileArchiver.CombineRelativePath(targetFolder, "index.xml")
                    ' A non-empty folder is accepted only if it holds index.xml, so an earlier
                    ' export's folder can be reused while any other non-empty folder is refused.
                    If Not System.IO.File.Exists(markerFile) Then
                        Dim folderMessage As String = DatabasePaths.GetText(138, "The folder {0} is not empty and was not created by this program.")
                        folderMessage = String.Format(folderMessage, targetFolder)
                        Dim folderCaption As String = DatabasePaths.GetText(100, "RS Shadow Archive Exporter")
                        MessageBox.Show(folderMessage, folderCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    End If
                End If
                ' This overrides the value signToIniFile just saved from UpdateCheckBox; the next
                ' signToIniFile sets it from the checkbox again.
                m_ini.ConfirmDelete = confirm
                m_progressDlg = New PrintProgressForm(m_ini)
                ' Modal, so this call blocks until the progress dialog closes.
                m_progressDlg.ShowDialog(Me)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when a progress dialog exists, IsRunning returns True and the user
    ''' answers No. Callers then abort: RunExport does nothing and FormClosing cancels the close.
    ''' Answering Yes cancels the dialog and returns False.
    ''' </summary>
    Private Function CheckExport() As Boolean
        ' With no dialog, or one not running, the result stays False and the caller proceeds.
        Dim cancel As Boolean = False
        If Not (m_progressDlg Is Nothing) AndAlso m_progressDlg.IsRunning() Then
            Dim message As String = DatabasePaths.GetText(104, "An export is running. Do you want to stop it?")
            ' Button2 (No) is the default, so pressing Enter keeps the export running.
            Dim answer As DialogResult = MessageBox.Show(message, DatabasePaths.GetText(100, "RS Shadow Archive Exporter"), MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)
            If answer = DialogResult.No Then
                cancel = True
            ElseIf answer = DialogResult.Yes Then
                ' Answering Yes cancels and returns False: RunExport then starts a new export and
                ' a close goes ahead.
                m_progressDlg.CancelPrinting()
                If m_log.LogLevel > 1 Then
                    m_log.LogMessage(2, "Export cancelled by user")
                End If
            End If
        End If
        Return cancel
    End Function

    Private Sub ShowFeatureNotice()
        ' A Static local keeps its value across calls, so the notice appears at most once per form
        ' instance, whichever handler fires.
        Static noticeShown As Boolean = False
        If Not noticeShown Then
            noticeShown = True
            ' {0} is filled with "this version" and {1} with the option caption, with "&" mnemonic
            ' markers removed.
            Dim message As String = String.Format(DatabasePaths.GetText(101, "The option ""{1}"" is not available in {0}."), "this version", DatabasePaths.GetText(114, "Restore Metadata file").Replace("&", String.Empty))
            MessageBox.Show(message, DatabasePaths.GetText(100, "RS Shadow Archive Exporter"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub FeatureNotice_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ShowFeatureNotice()
    End Sub

    Private Sub FeatureNotice_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ShowFeatureNotice()
    End Sub

    Private Sub FeatureNotice_MouseClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ShowFeatureNotice()
    End Sub

    Private Sub FeatureNotice_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
        ShowFeatureNotice()
    End Sub

    Private Sub FeatureNotice_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ShowFeatureNotice()
    End Sub
#End Region

#Region "Open/Close works"
    ' check to see if only one instance of a program is running
    Private Function CheckForSingleInstance() As Boolean
        Dim retVal As Boolean = True
        Dim currentProcName As String = System.Diagnostics.Process.GetCurrentProcess().MainModule.ModuleName
        ' The module name minus its extension is the process name, e.g. "App.exe" gives "App".
        Dim appName As String = System.IO.Path.GetFileNameWithoutExtension(currentProcName)

        ' Under the debugger hosting process the check is skipped and always passes.
        If appName.EndsWith("vshost") Then
            Return True
        End If

        Dim runningProcesses As Process() = System.Diagnostics.Process.GetProcessesByName(appName)
        ' The list includes this process, so a count above one means another instance is running.
        If runningProcesses.Length > 1 Then
            retVal = False
            If m_log.LogLevel > 1 Then
                m_log.LogMessage(2, "Single instance violation")
            End If
        End If

        Return retVal
    End Function

    Public Sub Main_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If CheckExport() Then
            ' The user chose to keep the export running, so the window stays open.
            e.Cancel = True
            If m_log.LogLevel > 1 Then
                m_log.LogMessage(2, "Closing disabled")
            End If
            Return
        End If

        ' Settings are saved on every close that is not cancelled.
        signToIniFile()

        If Not (m_progressDlg Is Nothing) Then
            ' Finishes the dialog before disposing it, since it may still exist after its modal
            ' run.
            m_progressDlg.CompleteAndClose(False)
            m_progressDlg.Dispose()
        End If
    End Sub

    Public Sub Main_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not CheckForSingleInstance() Then
            Dim str As String = DatabasePaths.GetText(105, "RS Shadow Archive Exporter is already running!")
            MessageBox.Show(str, DatabasePaths.GetText(100, "RS Shadow Archive Exporter"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ' Runs in Load, so a second instance exits before its window is used.
            Application.[Exit]()
        End If
    End Sub

    Private Sub signToIniFile()
        m_ini.DatabasePath = ArchivePathBox.Text
        m_ini.LocalFolder = ExportPathBox.Text
        ' Three settings all take their value from OtherDocsCheckBox.
        m_ini.ShowPreview = OtherDocsCheckBox.Checked
        m_ini.VerboseLogging = TelvoTraDocsCheckBox.Checked
        m_ini.RememberFolder = OtherDocsCheckBox.Checked
        m_ini.SkipHidden = OtherDocsCheckBox.Checked
        m_ini.UseProxy = MetaDataExportCheckBox.Checked
        m_ini.ConfirmDelete = Not UpdateCheckBox.Checked
        ' Persists everything assigned above, including fields the constructor never reads back.
        m_ini.SaveSettings()
    End Sub

#End Region

#Region "About"
    Private Sub Main_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Shown fires once per form, so the About dialog appears modally at each start.
        Dim aboutDlg As New AboutForm(m_ini)
        aboutDlg.ShowDialog(Me)

    End Sub
#End Region
End Class
