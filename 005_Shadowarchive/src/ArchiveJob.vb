' Mirrors an archive's folder tree and documents into a local folder, deciding per item whether to
' export it again, rename it, keep it or delete it. The constructor picks a database gateway and
' sets up the archive adapter. Start stores the settings and status form and connects the adapter.
' RunJob then descends from the root through UpdateRecords, which calls ProcessSubfolders
' (recursing back into UpdateRecords for each child) before ProcessFiles. Each local folder keeps
' an XML settings file of records keyed by archive id, and comparing it with the archive listings
' and the disk listing drives every decision. Counters and the m_stopped flag are shared across
' the recursion and read by FinishProcessing and the Progress handler.
Option Strict Off
Option Explicit On

Partial Public NotInheritable Class ArchiveJob
    ''' <summary>
    ''' Starts as Nothing. The first builddata call fills it, and any later call reconnects the
    ''' hosts already in it instead of rebuilding it.
    ''' </summary>
    Private m_ExtensionsList As List(Of ComHostBase) = Nothing
    Private m_FilterDefs As ExtractionManifest = New ExtractionManifest
    Private m_StatusFile As PrintProgressForm
    ''' <summary>
    ''' Set only by Cancel. The folder and file loops test it between items, and m_archive_Progress
    ''' passes it to the adapter so that a running export can also be cancelled.
    ''' </summary>
    Private m_stopped As Boolean = False
    Private m_Completed As Boolean = False
    Private m_processorContext As AppSettings
    ''' <summary>
    ''' True from the start of RunJob until FinishProcessing succeeds, and IsRunning reports it.
    ''' </summary>
    Private m_scanning As Boolean = False
    Private Shared m_log As TelvoTra.Utils.Log
    Private m_isRichClient As Boolean = False
    Private Shared arThread As Threading.Thread
    Private Shared poThread As Threading.Thread
    ''' <summary>
    ''' The local root of the current run, that is LocalFolder joined with the archive name.
    ''' UpdateRecords cuts this prefix off every folder path to show relative names, so it must be
    ''' assigned before the first UpdateRecords call. It is Shared, so all instances see the last
    ''' value written.
    ''' </summary>
    Private Shared m_localTempFileName As String
    ''' <summary>
    ''' Run statistics, reset at the start of RunJob and passed to ShowErrorMessage in
    ''' FinishProcessing. The directory total starts at -1 because the root's own UpdateRecords call
    ''' raises it to 0, so only subfolders are counted.
    ''' </summary>
    Private m_TotalNoDirectories As Integer
    Private m_FoldersCreated As Integer
    Private m_FoldersDeleted As Integer
    Private m_TotalNoFiles As Integer
    Private m_FilesCopied As Integer
    Private m_FilesDeleted As Integer
    Private m_FilesFailed As Integer
    Private m_syncRoot As Object = New Object

    ''' <summary>
    ''' With UseDatabase set, DatabasePath is read as a list of keyed values through ExtractString,
    ''' and the first value picks an ODBC or a SQL gateway. Otherwise an OleDb gateway takes
    ''' DatabasePath directly as its data source. The archive adapter is created last, and Start
    ''' connects it through this gateway.
    ''' </summary>
    Friend Sub New(ByVal e As AppSettings)
        m_log = Shadowarchive.Main.m_log
        m_isRichClient = e.UseDatabase
        If m_isRichClient Then
            Dim strRC As String = e.DatabasePath
            Dim strTemp As String
            Dim logInDBServer As String
            Dim logInDBName As String
            ' ExtractString falls back to a fixed string table value when a key is missing, so the
            ' gateway choice below depends on that value whenever the key is absent.
            strTemp = ExtractString(strRC, StringTable.GetString(1423649791))
            logInDBServer = ExtractString(strRC, StringTable.GetString(1423649769))
            logInDBName = ExtractString(strRC, StringTable.GetString(1423649755))
            ' This is a case-insensitive containment test, not an equality test, so the marker may
            ' appear anywhere in the extracted value.
            If strTemp.IndexOf(StringTable.GetString(1423649739), StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                m_DatabaseConnection = New OdbcDataAccess
            Else
                m_DatabaseConnection = New SqlDatabase
            End If
            m_DatabaseConnection.SetDataSource(logInDBName)
            m_DatabaseConnection.SetServerName(logInDBServer)
            ' The settings' ExportTemplate and ReportTemplate fields are passed here as the
            ' session token and the database name.
            m_DatabaseConnection.SetSessionToken(e.ExportTemplate)
            m_DatabaseConnection.SetDatabaseName(e.ReportTemplate)
        Else
            m_DatabaseConnection = New OleDbDataAccess
            m_DatabaseConnection.SetDatabaseName(e.ReportTemplate)
            m_DatabaseConnection.SetDataSource(e.DatabasePath)
        End If
        m_archive = New AdapterSource
        m_archive.SetApplicationPath(System.Windows.Forms.Application.StartupPath)
        m_archive.SetTempFolder(FileArchiver.GetTempRootDirectory())
        ' Logging goes to the same file, level and prefix as the shared log, in append mode, so
        ' the adapter's entries are mixed into the application log.
        m_archive.GetLogOptions.SetLoggingEnabled(True)
        m_archive.GetLogOptions.SetLogFile(m_log.LogFile)
        m_archive.GetLogOptions.SetLogLevel(m_log.LogLevel)
        m_archive.GetLogOptions.SetLogPrefix(m_log.Prefix)
        m_archive.GetLogOptions.SetAppend(True)
    End Sub
    ''' <summary>
    ''' WithEvents lets m_archive_Progress receive the adapter's Progress events.
    ''' </summary>
    Private WithEvents m_archive As AdapterSource = Nothing
    Private m_DatabaseConnection As IQueryGateway
    Private m_importer As FileBatchImporter = New FileBatchImporter

    ''' <summary>
    ''' Returns the text that follows the first case-insensitive match of subStr, up to the next
    ''' separator or the end of s. For example, a key of length 4 found at index 3 gives endIndex 7,
    ''' and the value runs from 7 to the separator searched from 7, or to s.Length if there is none.
    ''' A missing key returns the fallback string.
    ''' </summary>
    Private Function ExtractString(ByVal s As String, ByVal subStr As String) As String
        Dim startIndex, endIndex As Integer
        Dim value As String
        startIndex = s.IndexOf(subStr, StringComparison.CurrentCultureIgnoreCase)
        If startIndex >= 0 Then
            endIndex = startIndex + Len(subStr)
            ' The separator search starts after the key, so separators inside the key text are
            ' ignored.
            startIndex = s.IndexOf(StringTable.GetString(1423649735), endIndex)
            If startIndex < 0 Then
                startIndex = s.Length
            End If
            If startIndex <> 0 Then
                value = s.Substring(endIndex, startIndex - endIndex)
            Else
                value = StringTable.GetString(1423649727)
            End If
        Else
            value = StringTable.GetString(1423649727)
        End If
        Return value
    End Function
    ''' <summary>
    ''' Reads the flag without locking, and the flag is written by RunJob on whatever thread runs
    ''' it.
    ''' </summary>
    Public Function IsRunning() As Boolean
        Return m_scanning
    End Function

    ''' <summary>
    ''' Only sets the flag, so work stops at the next loop check or Progress event rather than at
    ''' once.
    ''' </summary>
    Friend Sub Cancel()
        m_stopped = True
        m_log.LogMessage(1, StringTable.GetString(1423649716))
    End Sub
    Friend Sub OnIdle()
    End Sub
    ''' <summary>
    ''' Must be called before RunJob, because RunJob and its helpers read m_processorContext and
    ''' m_StatusFile, which are stored here. A failed connection shows a message box and returns
    ''' False. The temp folder cleanup thread is started either way.
    ''' </summary>
    Friend Function Start(ByVal processorContext As AppSettings, ByVal statFile As PrintProgressForm) As Boolean
        Dim success As Boolean = True
        Me.m_processorContext = processorContext
        Me.m_StatusFile = statFile
        m_log.LogMessage(1, StringTable.GetString(1423649694), processorContext.ToString)
        Dim status As LoginResult
        status = m_archive.Connect(m_DatabaseConnection)
        If status <> LoginResult.Connected Then
            m_log.LogMessage(1, StringTable.GetString(1423649660), status)
            'cannot connect
            Dim msg As String = DatabasePaths.GetHelpMsg(202, StringTable.GetString(1423649627))
            Dim title As String = DatabasePaths.GetHelpMsg(100, StringTable.GetString(1423649584))
            ' Known login results replace the general message 202 with a specific help message.
            ' Any other result keeps the general one.
            Select Case status
                Case LoginResult.InvalidUserNamePassword
                    ' invalid username/password
                    msg = DatabasePaths.GetHelpMsg(211, StringTable.GetString(1423649548))
                Case LoginResult.AccessDenied
                    ' Access Denied
                    msg = DatabasePaths.GetHelpMsg(212, StringTable.GetString(1423649507))
                Case LoginResult.LicenseInUse
                    ' Security Locked by other user
                    msg = DatabasePaths.GetHelpMsg(213, StringTable.GetString(1423649479))
                Case LoginResult.InvalidLicense
                    msg = DatabasePaths.GetHelpMsg(214, StringTable.GetString(1423649398))
                Case LoginResult.NoLoginRights
                    msg = DatabasePaths.GetHelpMsg(215, StringTable.GetString(1423649334))
            End Select
            Windows.Forms.MessageBox.Show(msg, title, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
            success = False
        End If
        ' This is a parameterised thread started without an argument, so pDummy receives Nothing.
        ' The thread is not joined, and Start returns while the deletion is still running.
        Dim deleteThread As New Threading.Thread(AddressOf DeleteOldTempRFDFolder)
        deleteThread.Start()
        Return success
    End Function

    '*******************************************************************
    '* Procedure: DeleteOldTempRFDFolder
    '* Parameters:
    '* Description: Delete old temp rfd folder
    '*******************************************************************
    Private Sub DeleteOldTempRFDFolder(ByVal pDummy As Object)
        ' Deletes one fixed subfolder under the temp root, including its contents. Failures are
        ' logged instead of thrown, because an unhandled exception on this background thread would
        ' end the process.
        Dim OldTempRFDFolder As String
        OldTempRFDFolder = FileArchiver.CombineRelativePath(FileArchiver.GetTempRootDirectory(), StringTable.GetString(1423649259))
        Try
            If IO.Directory.Exists(OldTempRFDFolder) Then
                m_log.LogMessage(1, StringTable.GetString(1423649253), OldTempRFDFolder)
                IO.Directory.Delete(OldTempRFDFolder, True)
            End If
        Catch e As Exception
            m_log.LogMessage(1, StringTable.GetString(1423649194), OldTempRFDFolder, e.ToString)
        End Try
    End Sub

    '*******************************************************************
    '* Procedure: RunJob
    '* Parameters:
    '* Description:
    '*******************************************************************
    Friend Sub RunJob(ByVal pDummy As Object)

        ' Runs the whole mirror once. The first Try block builds extensions, computes the progress
        ' total, resolves the archive name and the root path, then mirrors the tree. Every
        ' outcome, including a thrown exception, ends in FinishProcessing, which closes the form
        ' and clears m_scanning.
        m_scanning = True
        Dim totalCount As Integer
        Dim strCurrentArchiveFileName As String
        Dim strOriginalFileName As String
        Dim strArchiveFilePath As String
        Dim delExisting As Boolean
        Dim forceUpdate As Boolean
        Try
            ' A kind of None removes any status file left by an earlier run, so the file only ever
            ' holds errors from this run.
            UpdateProcessStatus(0, ErrorKind.None, StringTable.GetString(1423649155), String.Empty)

            m_TotalNoDirectories = -1
            m_FoldersCreated = 0
            m_FoldersDeleted = 0
            m_TotalNoFiles = 0
            m_FilesCopied = 0
            m_FilesDeleted = 0
            m_FilesFailed = 0

            ' builddata reads flags from m_processorContext, so Start must already have stored it.
            builddata()
            If m_archive Is Nothing Then
                m_log.LogMessage(1, StringTable.GetString(1423649112))
                'in case could not connect to archive, no copy but just report error
                Throw New Exception(StringTable.GetString(1423649112))
            End If

            ' The progress maximum is the last used id plus the free space reported for the
            ' current disk. UpdateRecords and ProcessFiles then advance the count by one per
            ' folder and per file.
            totalCount = m_archive.CurrentDisk.GetLastUsedID + m_archive.CurrentDisk.GetFreeSpace
            m_StatusFile.SetTotalCount(totalCount.ToString)
            m_StatusFile.UpdateProgress(0)

            strCurrentArchiveFileName = m_archive.CurrentDisk.GetStgFile

            ' Without the database mode, the name is cut to its bare file name with no extension.
            ' For example, C:\x\Store.dat becomes Store.
            If Not m_isRichClient Then
                strCurrentArchiveFileName = IO.Path.GetFileNameWithoutExtension(strCurrentArchiveFileName)
            End If

            strCurrentArchiveFileName = GeneralizeDATFileName(strCurrentArchiveFileName)

            ' An empty name records NoArchiveFile and throws. The Catch below then logs, counts
            ' another failure and records ProcessFailed as well.
            If String.IsNullOrEmpty(strCurrentArchiveFileName) Then
                m_FilesFailed = m_FilesFailed + 1
                strOriginalFileName = DatabasePaths.GetHelpMsg(201, StringTable.GetString(1423649627))
                UpdateProcessStatus(0, ErrorKind.NoArchiveFile, strOriginalFileName, String.Empty)
                Throw New Exception(DatabasePaths.GetHelpMsg(130, StringTable.GetString(1423649627)))
            End If

            Dim strBaseArchiveFileName As String = strCurrentArchiveFileName
            ' The context's RetryCount is used as the root folder id, both for building the path
            ' and for the top-level UpdateRecords call.
            strArchiveFilePath = strBaseArchiveFileName & m_archive.BuildFolderPath(m_processorContext.RetryCount, Nothing, 0)
            ' A false ConfirmDelete value means existing local files are kept, and this value
            ' travels down the recursion as keepExisting.
            delExisting = Not m_processorContext.ConfirmDelete
            If m_log.LogLevel > 1 Then
                m_log.LogMessage(2, StringTable.GetString(1423649080), m_processorContext.LocalFolder, delExisting)
            End If

            ' Assigned before UpdateRecords because that method slices this prefix off folder
            ' paths.
            m_localTempFileName = IO.Path.Combine(m_processorContext.LocalFolder, strCurrentArchiveFileName)
            ' forceUpdate keeps its default of False for the root.
            UpdateRecords(m_processorContext.RetryCount, strArchiveFilePath, m_processorContext.LocalFolder, String.Empty, delExisting, forceUpdate, m_archive)
            FinishProcessing()

        Catch excp As Exception
            ' Every failure lands here, including the two deliberate throws above.
            ' FinishProcessing is still called, so the status form closes.
            m_log.LogMessage(1, StringTable.GetString(1423649044), excp.Message, excp.ToString)
            m_FilesFailed = m_FilesFailed + 1
            strOriginalFileName = DatabasePaths.GetHelpMsg(201, StringTable.GetString(1423648998))
            UpdateProcessStatus(0, ErrorKind.ProcessFailed, strOriginalFileName, String.Empty)
            FinishProcessing()
        End Try

    End Sub

    ''' <summary>
    ''' Disconnects, shows the finished state and the counters, then closes the form. Any exception
    ''' is logged, and if it happens before the last step, m_scanning stays True.
    ''' </summary>
    Private Sub FinishProcessing()
        Try
            m_archive.Disconnect()
            m_StatusFile.ShowStatus(PrintProgressForm.StatusType.StatusTypeFinished, DatabasePaths.GetHelpMsg(133, StringTable.GetString(1423654411)))
            m_StatusFile.UpdateProgress(0)
            m_StatusFile.UpdatePartProgress(0)
            m_StatusFile.ShowErrorMessage(m_TotalNoDirectories, m_FoldersCreated, m_FoldersDeleted, m_TotalNoFiles, m_FilesCopied, m_FilesDeleted, m_FilesFailed)
            m_StatusFile.CompleteAndClose(False)
            m_scanning = False
        Catch exp As Exception
            m_log.LogMessage(1, StringTable.GetString(1423648965), exp)
        End Try
    End Sub

    '///////////////////////////////////////////////////////////////////////////////////////////////////////
    '/////////////////////** Table record methods
    '////////////////////////////////////////////////////////////////////////////////////////////////////////

    Private Sub UpdateRecords(ByVal folderId As Integer, ByVal folderName As String, ByVal folderPath As String, ByVal relativeFileName As String, _
                ByVal keepExisting As Boolean, ByVal forceUpdate As Boolean, ByVal archive As AdapterSource)
        ' Handles one folder: it counts the folder, resolves its local path, reports progress,
        ' opens the folder's settings file, gets or creates the folder's own record, and makes
        ' sure the directory exists. It then handles subfolders (which recurse back here) before
        ' files, and saves the settings. The tree is therefore walked depth first, and a folder's
        ' files are done after all of its descendants.
        m_TotalNoDirectories = m_TotalNoDirectories + 1
        folderPath = FileArchiver.CombineRelativePath(folderPath, folderName)
        ' For example, with a root of D:\out\Store (12 characters) and a folderPath of
        ' D:\out\Store\Sub, Substring(13) gives Sub.
        relativeFileName = folderPath.Substring(m_localTempFileName.Length + 1)
        ' update process status
        m_StatusFile.ShowStatus(PrintProgressForm.StatusType.StatusTypeProgress, relativeFileName)
        m_StatusFile.UpdateProgress(m_StatusFile.GetProcessedCount + 1)
        ' Each local folder carries its own settings file under a fixed name. DeleteOrphanFiles
        ' skips that name so the file is never swept away.
        Dim settingsPath As String = FileArchiver.CombineRelativePath(folderPath, StringTable.GetString(1423650233))
        Dim settingsFile As New XmlSettingsFile(settingsPath)
        ' Not binds tighter than Or. A keepExisting of False always reloads the record, while a
        ' keepExisting of True reloads it only when forceUpdate is True, which happens for renamed
        ' or moved subfolders.
        Dim updateExisting As Boolean = Not keepExisting Or forceUpdate
        Dim folderRecord As FileRecord = GetFolderRecord(settingsFile, folderId, updateExisting, folderPath, archive)
        If Not IO.Directory.Exists(folderPath) Then
            ' Creating the root folder is not counted when its id is 0 or less.
            If folderId > 0 Then
                m_FoldersCreated = m_FoldersCreated + 1
            End If
            IO.Directory.CreateDirectory(folderPath)
        End If
        ProcessSubfolders(settingsFile, folderId, folderName, folderPath, keepExisting, archive)
        ' A cancel raised while subfolders were being processed skips this folder's files, but the
        ' settings file is still saved below.
        If Not m_stopped Then
            ProcessFiles(settingsFile, folderId, folderPath, keepExisting, archive)
        End If
        settingsFile.Save()
    End Sub

    ''' <summary>
    ''' A known entry is reloaded from the archive only when updateExisting is True. Otherwise the
    ''' stored record is returned as it is. An unknown id gets a fresh record loaded from the
    ''' archive, named after the last segment of the unique directory path, and inserted.
    ''' </summary>
    Private Function GetFolderRecord(ByVal settingsFile As XmlSettingsFile, ByVal folderId As Integer, ByVal updateExisting As Boolean, ByVal folderPath As String, ByVal archive As AdapterSource) As FileRecord
        Dim record As FileRecord
        If settingsFile.HasEntry(folderId) Then
            record = settingsFile.GetEntry(folderId)
            If updateExisting Then
                record.Load(folderId, archive)
                settingsFile.UpdateEntry(record)
            End If
        Else
            record = New FileRecord
            record.Load(folderId, archive)
            folderPath = FileArchiver.GetUniqueDirectoryPath(folderPath)
            Dim dirInfo As New IO.DirectoryInfo(folderPath)
            record.SetFolderName(IO.Path.GetFileName(dirInfo.Name))
            settingsFile.UpsertEntry(record)
        End If
        Return record
    End Function

    '*******************************************************************
    '* Procedure: DatabaseBaseFileInfo
    '* Parameters: imageID, filePath, archive
    '* Description: Return the record of an archived file
    '*******************************************************************

    Private Function DatabaseBaseFileInfo(ByVal imageId As Integer, ByVal filePath As String, ByVal archive As AdapterSource) As ItemRecord
        ' The record is built from archive data, but its file name is taken from the file actually
        ' written. An export can end in a different name than the descriptor's, so the stored name
        ' matches the disk.
        Dim innerBaseFile As New ItemRecord
        innerBaseFile.Load(imageId, archive)
        innerBaseFile.SetFileName(IO.Path.GetFileName(filePath))
        Return innerBaseFile
    End Function

    ''' <summary>
    ''' The upper-cased, trimmed name is wrapped in a delimiter on both sides before the search, so
    ''' only a whole delimited entry in the fixed list matches, not a fragment of a longer entry.
    ''' </summary>
    Private Function Checksubstring(ByVal filename As String) As Boolean
        Dim fDayPat As String = StringTable.GetString(1423648941) & filename.ToUpper.Trim & StringTable.GetString(1423648941)
        Dim nResult As Integer = StringTable.GetString(1423648933).IndexOf(fDayPat)
        Return nResult >= 0
    End Function
    ''' <summary>
    ''' Returns the first host whose ParseBoolean accepts the extension and sets the ByRef argument
    ''' to that host. When no host matches, the argument is left as the caller passed it.
    ''' </summary>
    Private Function FindExtension(ByVal extension As String, ByRef extensionHost As ComHostBase) As Boolean
        Dim bExist As Boolean = False
        If m_ExtensionsList IsNot Nothing Then
            For Each line As ComHostBase In m_ExtensionsList
                If line IsNot Nothing AndAlso line.ParseBoolean(extension) Then
                    extensionHost = line
                    bExist = True
                    Exit For
                End If
            Next
        End If
        Return bExist
    End Function
    ''' <summary>
    ''' On the first call it creates the list and adds hosts according to two context flags.
    ''' AddExtension keeps only hosts that connect. On later calls it reconnects each stored host
    ''' and ignores the result.
    ''' </summary>
    Private Sub builddata()
        m_log.LogMessage(2, StringTable.GetString(1423648886), Threading.Thread.CurrentThread.ManagedThreadId)
        If m_ExtensionsList Is Nothing Then
            m_ExtensionsList = New List(Of ComHostBase)
            If m_processorContext.RememberFolder Then
                AddExtension(New ComAutomationHost)
            End If
            If m_processorContext.SkipHidden Then
                AddExtension(New DatabasePlugin)
            End If
        Else
            For Each extensionHost As ComHostBase In m_ExtensionsList
                If extensionHost IsNot Nothing Then
                    extensionHost.Connect()
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' A host that fails to connect is logged by type name and left out of the list.
    ''' </summary>
    Private Sub AddExtension(ByVal extensionHost As ComHostBase)
        If extensionHost.Connect() Then
            m_ExtensionsList.Add(extensionHost)
        Else
            m_log.LogMessage(1, StringTable.GetString(1423648846), extensionHost.GetType().FullName)
        End If
    End Sub
    ''' <summary>
    ''' Errors for each host are caught, so one failing host does not stop the loop. Setting the
    ''' list to Nothing makes the next builddata call build it again.
    ''' </summary>
    Private Sub UnloadExtensions()
        If m_ExtensionsList IsNot Nothing Then
            For Each extensionHost As ComHostBase In m_ExtensionsList
                Try
                    extensionHost.Connect()
                    extensionHost = Nothing
                Catch ex As Exception
                    m_log.LogMessage(1, StringTable.GetString(1423648806), ex.Message, ex.ToString)
                End Try
            Next
            m_ExtensionsList = Nothing
        End If
    End Sub

    ''' <summary>
    ''' By the time this runs, ProcessFiles has removed every id that matched an archive descriptor,
    ''' so each remaining entry is a file that is no longer in the archive. Its name is also taken
    ''' out of fileNames so DeleteOrphanFiles does not try it again. The record is dropped even when
    ''' the file is already gone.
    ''' </summary>
    Private Sub DeleteRemovedFiles(ByVal settingsFile As XmlSettingsFile, ByVal knownFiles As Hashtable, ByVal folderId As Integer, ByVal folderPath As String, ByVal fileNames As ArrayList)
        For Each item As ItemRecord In knownFiles.Values
            Dim filePath As String = FileArchiver.CombineRelativePath(folderPath, item.GetFileName)
            If IO.File.Exists(filePath) Then
                IO.File.Delete(filePath)
                fileNames.Remove(item.GetFileName)
                m_FilesDeleted = m_FilesDeleted + 1
            End If
            settingsFile.RemoveChildEntry(folderId, item.GetId)
        Next
        knownFiles.Clear()
    End Sub

    ''' <summary>
    ''' The same pattern applies to folders. Only entries whose ids were not matched by the
    ''' archive's subfolder list remain. Each name leaves dirNames whether or not the directory
    ''' exists, so the orphan sweep skips it.
    ''' </summary>
    Private Sub DeleteRemovedFolders(ByVal settingsFile As XmlSettingsFile, ByVal knownFolders As Hashtable, ByVal folderId As Integer, ByVal folderPath As String, ByVal dirNames As ArrayList)
        For Each record As FileRecord In knownFolders.Values
            Dim dirPath As String = FileArchiver.CombineRelativePath(folderPath, record.GetName)
            If IO.Directory.Exists(dirPath) Then
                m_FoldersDeleted = m_FoldersDeleted + 1
                IO.Directory.Delete(dirPath, True)
            End If
            dirNames.Remove(record.GetName)
            settingsFile.DeleteChildEntry(folderId, record.GetId)
        Next
        knownFolders.Clear()
    End Sub

    ''' <summary>
    ''' Walks the archive's files for this folder and matches each one by id against the stored
    ''' records. A file is exported when it is unknown, missing on disk or keepExisting is False.
    ''' Otherwise it is kept, and with UseProxy its companion file is ensured. Names matched here
    ''' are removed from fileNames, and whatever is left after the loop feeds the deletion steps.
    ''' </summary>
    Private Sub ProcessFiles(ByVal settingsFile As XmlSettingsFile, ByVal folderId As Integer, ByVal folderPath As String, ByVal keepExisting As Boolean, ByVal archive As AdapterSource)
        Dim fileNames As ArrayList = Nothing
        Dim entries As New List(Of PathEntry)
        Dim count As Integer = 0
        Dim knownFiles As Hashtable = settingsFile.GetOptions(folderId)
        fileNames = GetFileNames(folderPath)
        Dim descriptors As FileDescriptor() = archive.GetFileList(folderId).ToArray()
        For Each descriptor As FileDescriptor In descriptors
            Dim isModified As Boolean
            Dim item As ItemRecord
            Dim fileExists As Boolean
            Dim filePath As String
            Try
                count = count + 1
                ' When the context reports IsUnregistered, the loop leaves on the fourth
                ' descriptor, so at most three files per folder are handled.
                If count > 3 And m_processorContext.IsUnregistered Then
                    Exit For
                End If
                m_TotalNoFiles = m_TotalNoFiles + 1
                isModified = False
                ' Removing the id as it is matched leaves knownFiles holding only records that
                ' have no archive counterpart.
                item = DirectCast(knownFiles(descriptor.GetId), ItemRecord)
                knownFiles.Remove(descriptor.GetId)
                If item Is Nothing Then
                    fileExists = False
                    filePath = FileArchiver.CombineRelativePath(folderPath, GeneralizeDATFileName(descriptor.GetName))
                    If m_log.LogLevel > 1 Then
                        m_log.LogMessage(2, StringTable.GetString(1423648746), descriptor.GetId, descriptor.GetName)
                    End If
                Else
                    filePath = FileArchiver.CombineRelativePath(folderPath, GeneralizeDATFileName(item.GetFileName))
                    Dim extensionHost As ComHostBase = Nothing
                    Dim extension As String = IO.Path.GetExtension(filePath)
                    If Not IO.File.Exists(filePath) Then
                        fileExists = False
                        settingsFile.RemoveChildEntry(folderId, descriptor.GetId)
                        If m_log.LogLevel > 1 Then
                            m_log.LogMessage(2, StringTable.GetString(1423648681), folderId, item.GetFileName)
                        End If
                    Else
                        fileExists = True
                        ' A file that is present and matched is taken out of fileNames, so the
                        ' orphan sweep keeps it.
                        fileNames.Remove(item.GetFileName)
                    End If
                    ' When existing files are not kept, the old file and its companion are deleted
                    ' and the record dropped, so that the export below writes everything fresh.
                    If Not keepExisting Or isModified Then
                        If m_log.LogLevel > 1 Then
                            m_log.LogMessage(2, StringTable.GetString(1423648623), isModified, Not keepExisting, descriptor.GetId, item.GetFileName)
                        End If
                        If IO.File.Exists(filePath) Then
                            IO.File.Delete(filePath)
                        End If
                        Dim extraFile As String = filePath & StringTable.GetString(1423648542)
                        If IO.File.Exists(extraFile) Then
                            IO.File.Delete(extraFile)
                        End If
                        settingsFile.RemoveChildEntry(folderId, descriptor.GetId)
                    End If
                End If
                If isModified Or Not keepExisting Or Not fileExists Then
                    ' A descriptor with no extension, or with the one specific extension, is
                    ' exported in the image-only PDF format. Any other extension uses the default
                    ' format.
                    If String.IsNullOrEmpty(descriptor.GetExtension) OrElse descriptor.GetExtension.ToLower.Equals(StringTable.GetString(1423653462)) Then
                        Dim targetPath As String = ValueConverter.ResolveText(filePath & StringTable.GetString(1423653462))
                        targetPath = targetPath.Substring(0, targetPath.Length - StringTable.GetString(1423653462).Length)
                        filePath = archive.ExportDocument(descriptor.GetId, targetPath, OutputFormat.PDFImageOnly)
                    Else
                        ' ResolveText is applied to the full name and the extension is then cut
                        ' off again, so the adapter receives a base path. For example, Doc plus
                        ' .txt resolves Doc.txt and then drops 4 characters.
                        Dim targetPath As String = ValueConverter.ResolveText(filePath & descriptor.GetExtension)
                        targetPath = targetPath.Substring(0, targetPath.Length - descriptor.GetExtension.Length)
                        filePath = archive.ExportDocument(descriptor.GetId, targetPath, OutputFormat.UseDefault)
                    End If
                    ' If the export left no file, the original content is extracted under the
                    ' sanitized descriptor name plus its extension.
                    If Not IO.File.Exists(filePath) Then
                        filePath = FileArchiver.CombineRelativePath(folderPath, GeneralizeDATFileName(descriptor.GetName))
                        Dim originalPath As String = ValueConverter.ResolveText(filePath & descriptor.GetExtension)
                        m_archive.ExtractFile(descriptor.GetId, originalPath)
                        filePath = originalPath
                    End If
                    If IO.File.Exists(filePath) Then
                        Dim record As ItemRecord = DatabaseBaseFileInfo(descriptor.GetId, filePath, archive)
                        ' The record is stored under the descriptor's own folder id. A copy is
                        ' counted only when a file really exists on disk.
                        settingsFile.UpsertOption(descriptor.GetFolderId, record)
                        If m_processorContext.UseProxy Then
                            record.SetExtraFile(filePath & StringTable.GetString(1423648542))
                        End If
                        m_FilesCopied = m_FilesCopied + 1
                    Else
                        m_log.LogMessage(1, StringTable.GetString(1423648533), descriptor.GetId)
                        m_FilesFailed = m_FilesFailed + 1
                        Dim errorMessage As String = String.Format(DatabasePaths.GetHelpMsg(205, StringTable.GetString(1423648489)), String.Empty)
                        UpdateProcessStatus(descriptor.GetId, ErrorKind.ExportFailed, errorMessage, folderPath)
                    End If
                ElseIf m_processorContext.UseProxy Then
                    filePath = FileArchiver.CombineRelativePath(folderPath, item.GetFileName)
                    Dim extraFile As String = filePath & StringTable.GetString(1423648542)
                    If Not IO.File.Exists(extraFile) Then
                        item.SetExtraFile(extraFile)
                    Else
                        fileNames.Remove(IO.Path.GetFileName(extraFile))
                    End If
                End If
                If m_stopped Then
                    Exit For
                End If
                ' Saving after each file keeps the settings file in step with the disk if the run
                ' stops partway.
                If settingsFile.IsDirty Then
                    settingsFile.Save()
                End If
                m_StatusFile.UpdateProgress(m_StatusFile.GetProcessedCount + 1)
            Catch ex As Exception
                ' A failure on one file is logged and the loop moves on to the next descriptor.
                m_log.LogMessage(1, StringTable.GetString(1423648443), ex)
            End Try
        Next
        ' As with folders, deletions are skipped when the loop stopped early (a cancel, or the
        ' unregistered limit at the fourth file), so files it never reached are not removed as stale.
        If Not m_stopped AndAlso Not (count > 3 And m_processorContext.IsUnregistered) AndAlso fileNames IsNot Nothing Then
            DeleteRemovedFiles(settingsFile, knownFiles, folderId, folderPath, fileNames)
            If m_processorContext.RunAtStartup Then
                DeleteOrphanFiles(folderPath, fileNames)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works in two phases. The first loop classifies each archive subfolder as new, known, moved
    ''' or renamed, performs renames on disk, and queues a ChangeRecord. The second loop rewrites
    ''' records where needed and recurses into each child. Because of this split, every rename in
    ''' this folder happens before any child is descended into.
    ''' </summary>
    Private Sub ProcessSubfolders(ByVal settingsFile As XmlSettingsFile, ByVal folderId As Integer, ByVal relativePath As String, ByVal folderPath As String, ByVal keepExisting As Boolean, ByVal archive As AdapterSource)
        Dim knownFolders As Hashtable = Nothing
        Dim dirNames As ArrayList = Nothing
        Dim changes As New List(Of ChangeRecord)
        knownFolders = settingsFile.GetChildEntries(folderId)
        dirNames = GetDirectoryNames(folderPath)
        Dim categories As Category() = archive.GetSubfolderList(folderId).ToArray()
        Dim categoryName As String
        Dim isChanged As Boolean
        Dim record As FileRecord
        Dim subfolderPath As String
        Dim existed As Boolean
        Dim uniquePath As String
        Dim storedName As String
        Dim oldPath As String
        For Each subCategory As Category In categories
            Try
                categoryName = GeneralizeDATFileName(subCategory.GetName)
                isChanged = False
                ' As with files, removing the matched id leaves knownFolders with only the folders
                ' the archive no longer lists.
                record = DirectCast(knownFolders(subCategory.GetId), FileRecord)
                knownFolders.Remove(subCategory.GetId)
                subfolderPath = FileArchiver.CombineRelativePath(folderPath, categoryName)
                If record Is Nothing Then
                    existed = False
                    ' A new folder's queued name is the last segment of this unique path. It is
                    ' worked out again in the second phase just before use.
                    uniquePath = FileArchiver.GetUniqueDirectoryPath(subfolderPath)
                    If m_log.LogLevel > 1 Then
                        m_log.LogMessage(2, StringTable.GetString(1423648403), subCategory.GetId, categoryName)
                    End If
                Else
                    existed = True
                    ' This ArrayList comparison is case-sensitive. A stored name that is not
                    ' listed on disk marks the record as changed, and if that directory still
                    ' exists, the record is renamed to a unique path built from the current
                    ' category name.
                    If dirNames.Contains(record.GetFolderName) Then
                        dirNames.Remove(record.GetFolderName)
                    Else
                        subfolderPath = FileArchiver.CombineRelativePath(folderPath, record.GetFolderName)
                        If IO.Directory.Exists(subfolderPath) Then
                            If m_log.LogLevel > 1 Then
                                m_log.LogMessage(2, StringTable.GetString(1423648351), record.GetFolderName)
                            End If
                            subfolderPath = FileArchiver.CombineRelativePath(folderPath, categoryName)
                            uniquePath = FileArchiver.GetUniqueDirectoryPath(subfolderPath)
                            record.SetFolderName(uniquePath)
                        End If
                        isChanged = True
                    End If
                    storedName = GeneralizeDATFileName(record.GetName)
                    ' Both names are sanitized the same way before they are compared. A difference
                    ' means the category was renamed in the archive, and the old directory, if
                    ' present, is moved to the new name.
                    If Not categoryName.Equals(storedName) Then
                        subfolderPath = FileArchiver.CombineRelativePath(folderPath, categoryName)
                        oldPath = FileArchiver.CombineRelativePath(folderPath, storedName)
                        If m_log.LogLevel > 1 Then
                            m_log.LogMessage(2, StringTable.GetString(1423648303), oldPath, subfolderPath)
                        End If
                        isChanged = True
                        uniquePath = FileArchiver.GetUniqueDirectoryPath(subfolderPath)
                        If IO.Directory.Exists(oldPath) Then
                            IO.Directory.Move(oldPath, subfolderPath)
                            dirNames.Remove(storedName)
                        ElseIf m_log.LogLevel > 1 Then
                            m_log.LogMessage(2, StringTable.GetString(1423648233))
                        End If
                    Else
                        uniquePath = record.GetFolderName
                    End If
                    ' Dropping the entry here lets the second phase write a fresh record for it.
                    If Not keepExisting Or isChanged Then
                        settingsFile.DeleteChildEntry(folderId, subCategory.GetId)
                    End If
                End If
                changes.Add(New ChangeRecord(subCategory.GetId, IO.Path.GetFileName(uniquePath), folderPath, isChanged, existed))
                If m_stopped Then
                    Exit For
                End If
            Catch ex As Exception
                m_log.LogMessage(1, StringTable.GetString(1423648177), ex)
            End Try
        Next
        For Each change As ChangeRecord In changes
            If Not m_stopped Then
                ' For example, with keepExisting True, a known and unchanged folder is not
                ' rewritten but is still recursed into. A new folder always gets a record.
                If change.IsChanged Or Not keepExisting Or Not change.Exists Then
                    If Not change.Exists Then
                        subfolderPath = FileArchiver.CombineRelativePath(change.GetParentPath, change.GetName)
                        change.SetName(IO.Path.GetFileName(FileArchiver.GetUniqueDirectoryPath(subfolderPath)))
                    End If
                    record = New FileRecord
                    record.Load(change.GetId, archive)
                    record.SetFolderName(IO.Path.GetFileName(change.GetName))
                    settingsFile.UpsertChildEntry(folderId, record)
                End If
                ' IsChanged is passed as forceUpdate, so a renamed or moved folder reloads its own
                ' record inside the recursion.
                UpdateRecords(change.GetId, change.GetName, change.GetParentPath, relativePath, keepExisting, change.IsChanged, archive)
                settingsFile.Save()
            End If
        Next
        ' Folder deletions run only when the run was not cancelled, so folders the loops never
        ' reached are not removed.
        If Not m_stopped AndAlso dirNames IsNot Nothing Then
            If knownFolders IsNot Nothing Then
                DeleteRemovedFolders(settingsFile, knownFolders, folderId, folderPath, dirNames)
            End If
            If m_processorContext.RunAtStartup Then
                DeleteOrphanFolders(folderPath, dirNames)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns bare names of the files directly inside the folder, without recursing. UpdateRecords
    ''' creates the folder before this is reached.
    ''' </summary>
    Private Function GetFileNames(ByVal folderPath As String) As ArrayList
        Dim names As New ArrayList
        Dim files As String() = IO.Directory.GetFiles(folderPath)
        For Each filePath As String In files
            names.Add(IO.Path.GetFileName(filePath))
        Next
        Return names
    End Function

    ''' <summary>
    ''' Deletes every name still left in fileNames except the settings file, that is, files on disk
    ''' that no record or descriptor accounted for.
    ''' </summary>
    Private Sub DeleteOrphanFiles(ByVal folderPath As String, ByVal fileNames As ArrayList)
        For Each fileName As String In fileNames
            If Not fileName.Equals(StringTable.GetString(1423650233)) Then
                Dim filePath As String = FileArchiver.CombineRelativePath(folderPath, fileName)
                IO.File.Delete(filePath)
                m_FilesDeleted = m_FilesDeleted + 1
                If m_log.LogLevel > 1 Then
                    m_log.LogMessage(2, StringTable.GetString(1423648142), filePath)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns bare names of the directories directly inside the folder, without recursing.
    ''' </summary>
    Private Function GetDirectoryNames(ByVal folderPath As String) As ArrayList
        Dim names As New ArrayList
        Dim directories As String() = IO.Directory.GetDirectories(folderPath)
        For Each dirPath As String In directories
            names.Add(IO.Path.GetFileName(dirPath))
        Next
        Return names
    End Function

    ''' <summary>
    ''' Deletes leftover directories with their contents. Names that no longer exist, for example
    ''' ones already moved by a rename, are only logged.
    ''' </summary>
    Private Sub DeleteOrphanFolders(ByVal folderPath As String, ByVal dirNames As ArrayList)
        For Each dirName As String In dirNames
            Dim dirPath As String = FileArchiver.CombineRelativePath(folderPath, dirName)
            If IO.Directory.Exists(dirPath) Then
                m_FoldersDeleted = m_FoldersDeleted + 1
                IO.Directory.Delete(dirPath, True)
            Else
                m_log.LogMessage(2, StringTable.GetString(1423648118), dirPath)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses the same whole-entry delimiter match as Checksubstring, but against the context's
    ''' ServerAddress.
    ''' </summary>
    Private Function IsInServerList(ByVal name As String) As Boolean
        Dim pattern As String = StringTable.GetString(1423648941) & name.ToUpper.Trim & StringTable.GetString(1423648941)
        Dim position As Integer = m_processorContext.ServerAddress.IndexOf(pattern)
        Return position >= 0
    End Function

    ''' <summary>
    ''' Forwards the adapter's item progress directly to the status form.
    ''' </summary>
    Public Sub ReportProgress(ByVal current As Integer, ByVal total As Integer)
        m_StatusFile.UpdatePrintingProgress(current, total)
    End Sub

    ''' <summary>
    ''' The status file lives in a fixed subfolder of the user path, which is created if needed. A
    ''' kind of None deletes the file. Any other kind appends one formatted line with the id, the
    ''' numeric kind, the message and the location. Errors are logged and never propagate, so status
    ''' reporting cannot abort the run.
    ''' </summary>
    Private Sub UpdateProcessStatus(ByVal itemId As Integer, ByVal kind As ErrorKind, ByVal message As String, ByVal location As String)
        Dim statusPath As String = RegistryHelper.ReadUserPathOrFallback()
        Try
            statusPath = FileArchiver.CombineRelativePath(statusPath, StringTable.GetString(1423648044))
            If Not IO.Directory.Exists(statusPath) Then
                IO.Directory.CreateDirectory(statusPath)
            End If
            statusPath = FileArchiver.CombineRelativePath(statusPath, StringTable.GetString(1423648027))
            If kind = ErrorKind.None Then
                If IO.File.Exists(statusPath) Then
                    IO.File.Delete(statusPath)
                    Return
                End If
            Else
                Dim statusLine As String = String.Format(StringTable.GetString(1423648012), itemId, Convert.ToInt32(kind), message, location)
                Using writer As New IO.StreamWriter(statusPath, True)
                    writer.WriteLine(statusLine)
                End Using
            End If
        Catch ex As Exception
            m_log.LogMessage(1, StringTable.GetString(1423647974), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every name taken from the archive passes through here, so on-disk names, stored names and
    ''' archive names can be compared in the same form.
    ''' </summary>
    Private Function GeneralizeDATFileName(ByVal fileName As String) As String
        Dim result As String = fileName
        result = FileArchiver.SanitizeFileName(result, StringTable.GetString(1423647936))
        result = FileArchiver.TrimTrailingSeparator(result)
        Return result
    End Function

    ''' <summary>
    ''' Each Progress event pushes the current cancel flag to the adapter. The percentage is rounded
    ''' by CInt, so for example 25 of 200 gives 12.5, which rounds to 12.
    ''' </summary>
    Private Sub m_archive_Progress(ByVal sender As Object, ByVal e As AdapterSource.ProgressEventArgs) Handles m_archive.Progress
        e.SetCancel(m_stopped)
        Dim percent As Integer = CInt(e.GetPosition / e.GetTotal * 100.0R)
        m_StatusFile.UpdatePartProgress(percent)
    End Sub
End Class
