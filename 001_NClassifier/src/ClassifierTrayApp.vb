' Runs a tray application that claims jobs from a queue table in a control database, carries them
' out with a classifier engine and writes each outcome back. It also answers text commands
' arriving over a named pipe. StartApplication builds the object and calls SetupTrayIcon, then
' Initialize (ReleaseResources, ConnectDatabases, InitializeDatabase), then StartService, which
' registers the instance, starts the pipe server and starts the ProcessQueue worker thread. The
' worker repeats TryGetNextJob, ExecuteJob and UpdateJob, and waits between passes. The flags
' mblnRunning, mblnBusy, mblnConnected, mblnCancelRequested and mblnProcessingEnabled are shared
' by the worker thread, the pipe handler and the tray menu, and StopService and
' ShutdownApplication end the whole process.
#Region " Imports "

Imports TelvoTra.Utils
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

#End Region

''' <summary>
''' Represents the classifier tray application that processes the job queue.
''' </summary>
Friend NotInheritable Class ClassifierTrayApp

#Region " Constants "

	''' <summary>
	''' Represents the buffer size used when saving result data.
	''' </summary>
	Private Const C_MAX_QUERY_BUFFER As Integer = 4048

	''' <summary>
	''' Represents the maximum length of the tray icon text.
	''' </summary>
	Private Const C_MAX_CLASSIFIER_BUFFER As Integer = 63

	''' <summary>
	''' Index used to set the owner window of a form.
	''' </summary>
	Private Const GWL_HWNDPARENT As Integer = -8

#End Region

#Region " Events "

	''' <summary>
	''' Signature for OnStatusBarUpdate listeners: each notification carries one status string.
	''' </summary>
	Public Delegate Sub StatusChangedHandler(ByVal status As String)

	''' <summary>
	''' Signature for OnPercentBarUpdate listeners: each notification carries a whole-number
	''' percentage.
	''' </summary>
	Public Delegate Sub ProgressChangedHandler(ByVal percent As Integer)

	Public Event OnStatusBarUpdate As StatusChangedHandler

	Public Event OnPercentBarUpdate As ProgressChangedHandler

#End Region

#Region " Fields "

	''' <summary>
	''' SetTrayText sets this icon's Text and caps it at C_MAX_CLASSIFIER_BUFFER characters.
	''' StartService shows the icon, and StopService and ShutdownApplication hide it.
	''' </summary>
	Private WithEvents m_objNotifyIcon As NotifyIcon
	''' <summary>
	''' Menu item 0 is the pause/resume toggle. ExecuteJob also rewrites MenuItems(0).Text, and
	''' mnuToggle_Click works out the current state from that text, so both must use the same
	''' Localizer strings (ids 100 and 102).
	''' </summary>
	Private WithEvents m_objMainMenu As ContextMenu
	Private WithEvents m_mnuSep1 As ToolStripSeparator

	'HINT: The engine that trains and classifies the items.
	Private WithEvents m_Classifier As ClassifierEngine

	'HINT: named pipe server to handle GUI requests.
	Private WithEvents m_namedPipeServer As PipeServer

	'Seconds to wait between two queue polls.
	Private mintCountdownSeconds As Integer

	'Flag to indicate that the service is running.
	Private Shared mblnRunning As Boolean = False

	'Flag to indicate that processing is enabled by the user.
	Private mblnProcessingEnabled As Boolean = True

	'Id under which this instance registered itself.
	Private mintInstanceId As Integer

	'Flag to indicate that a job is being processed.
	Private mblnBusy As Boolean = False

	'Flag to indicate that only local databases are used.
	Private mblnLocalMode As Boolean = False

	''' <summary>
	''' Created in SetupTrayIcon from a file that sits next to the executable.
	''' </summary>
	Private mobjResourceLookup As ResourceLookup = Nothing

	'HINT: This thread processes the job queue.
	Private mobjWorkerThread As Thread = Nothing

	'HINT: Defines the current culture to use.
	Private mstrCurrentCulture As String

	'Flag to skip the current wait between two queue polls.
	Private mblnSkipWait As Boolean = False

	''' <summary>
	''' The worker thread starts and resets this stopwatch in ExecuteJob. StopService reads it from
	''' whichever thread stops the service.
	''' </summary>
	Private Shared mobjJobStopwatch As New Stopwatch()

	''' <summary>
	''' Set just before ExecuteJob and not cleared afterwards, so after the worker goes idle it
	''' still refers to the last job that was claimed.
	''' </summary>
	Private mobjCurrentJob As ClassifyJob

	''' <summary>
	''' Assigned only in SetupTrayIcon. Initialize and most other methods log through it without a
	''' null check, so SetupTrayIcon must run first.
	''' </summary>
	Private mobjLog As Log

	''' <summary>
	''' Created on the first import job, then reused for later imports. The pipe cancel command
	''' calls its Cancel when it exists.
	''' </summary>
	Private Shared mobjFileImporter As PdfOcrWorker

	''' <summary>
	''' Throttles UpdateHeartbeat: while it is running and under 60000 ms have passed, no heartbeat
	''' is written.
	''' </summary>
	Private mobjHeartbeatStopwatch As New Stopwatch()

	''' <summary>
	''' Created in SetupTrayIcon with its own Log on the same log file. ImportResult uses it to
	''' write result blobs to disk.
	''' </summary>
	Private mobjResultArchiver As ResultArchiver

	'HINT: Holds the database with the job queue and the instances.
	Private Shared mobjControlDatabase As Database

	'HINT: Holds the database with the classifier data.
	Private Shared mobjDataDatabase As Database

	''' <summary>
	''' ConnectDatabases sets this to True only after OpenDatabases succeeds, and ReleaseResources
	''' sets it to False. The worker's inner loop needs it to be True, and a finished job is written
	''' back only while it is True.
	''' </summary>
	Private Shared mblnConnected As Boolean = False
	''' <summary>
	''' The pipe cancel command sets this and clears it again. ProcessBatch, ExecuteJob and the
	''' worker's inner loop check it. RenameDatabase may set it for a short time and always restores
	''' the earlier value.
	''' </summary>
	Private Shared mblnCancelRequested As Boolean = False
	''' <summary>
	''' Id of the data database's row in the database table. It stays 0 until looked up and is -1 in
	''' local mode or when the lookup fails. Outside local mode it is added to the queue queries and
	''' inserts.
	''' </summary>
	Private Shared mintDatabaseId As Integer = 0

	'Flag to indicate that large batches must be confirmed by the user.
	Private mblnAskConfirmation As Boolean

	'Handle of the window that owns the confirmation dialog.
	Private mintOwnerWindow As Integer

	''' <summary>
	''' Counts unrecognised pipe commands in a row. Any recognised command resets it, and a value
	''' above 10 stops the service.
	''' </summary>
	Private Shared mintUnknownCommands As Integer = 0

	''' <summary>
	''' Only GetSessionLabel and SetSessionLabel read or write this label.
	''' </summary>
	Private mstrSessionLabel As String

#End Region

#Region " Methods "

	Public Function GetSessionLabel() As String

		Return mstrSessionLabel

	End Function

	Public Sub SetSessionLabel(ByVal value As String)

		mstrSessionLabel = value

	End Sub

	''' <summary>
	''' Entry point of the application.
	''' </summary>
	Friend Shared Sub StartApplication()

		' The outer Try swallows every exception, including failures of the log itself, so
		' start-up problems never escape this method.
		Try

			Dim appLog As AppLog

			' GetProcessesByName also counts the current process, so a length above 1 means
			' another copy is already running. In that case only a log entry is written and no
			' tray app is created.
			If ProcessLookup.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length > 1 Then

				appLog = New AppLog(StringTable.GetString(1770417885), StringTable.GetString(1770417831))
				appLog.LogMessage(2, StringTable.GetString(1770417843))

				Return
			End If

			' SetupTrayIcon must come before Initialize. It assigns mobjLog and creates
			' m_Classifier, and Initialize uses both.
			Dim objClassifierApp As New ClassifierTrayApp()
			objClassifierApp.SetupTrayIcon(New Log(AppLog.ResolveLogFile( _
			 StringTable.GetString(1770417831)), AppEnvironment.GetLogLevel(), StringTable.GetString(1770417885)))

			objClassifierApp.Initialize()

			' GetCommandLineArgs puts the executable path at index 0, so index 1 is the
			' confirmation flag and index 2 is the owner window handle. For example, "app.exe
			' false 1234" turns confirmation off and uses owner 1234.
			Dim strArgs() As String = Environment.GetCommandLineArgs()
			' With fewer than three arguments, these defaults stay: ask for confirmation, and 0
			' for no owner window.
			Dim blnAskConfirmation As Boolean = True
			Dim intOwnerWindow As Integer = 0

			If strArgs.Length >= 3 Then

				objClassifierApp.mobjLog.LogMessage(2, _
				 StringTable.GetString(1770417764), _
				 strArgs(0), strArgs(1), strArgs(2))
				' On failure, TryParse writes the type's default into the variable. An argument
				' such as "yes" therefore turns confirmation off (False) instead of keeping the
				' True default, and a non-numeric handle becomes 0.
				Boolean.TryParse(strArgs(1), blnAskConfirmation)
				Integer.TryParse(strArgs(2), intOwnerWindow)
			Else
				objClassifierApp.mobjLog.LogMessage(2, _
				 StringTable.GetString(1770417778))
			End If

			Try

				' These are set before StartService because the worker thread it starts reads them
				' in ExecuteJob.
				objClassifierApp.mblnAskConfirmation = blnAskConfirmation
				objClassifierApp.mintOwnerWindow = intOwnerWindow

				' Passing True runs ProcessQueue on a separate thread, so this call returns right
				' away and the message loop below can drive the tray icon.
				objClassifierApp.StartService(True)

				objClassifierApp.mobjLog.LogMessage(2, _
				 StringTable.GetString(1770417750), _
				 blnAskConfirmation, intOwnerWindow)

				objClassifierApp.CheckEngineLoaded()

				' Blocks and pumps Windows messages for the tray icon and its menu until
				' Application.Exit is called in ShutdownApplication.
				Application.Run()

			Catch ex As Exception

				' Start-up errors are logged here; the method then goes on to the final log entry.
				objClassifierApp.mobjLog.LogMessage(1, _
				 StringTable.GetString(1770417725), _
				 ex.ToString)

			End Try

			objClassifierApp.mobjLog.LogMessage(2, StringTable.GetString(1770418150))

		Catch ex As Exception
			'Ignore any errors

		End Try

	End Sub

	''' <summary>
	''' Initializes the databases and the engine.
	''' </summary>
	Friend Function Initialize() As Boolean

		' Returns False when any step throws. The later steps are then skipped, so a failed
		' connection leaves the databases unopened and the engine not loaded.
		Dim bnlResult As Boolean = True

		mobjLog.LogMessage(3, StringTable.GetString(1770418171))

		Try

			' Runs first so that earlier connections are closed and a changed engine is saved and
			' unloaded before reconnecting. On the very first call every reference is still
			' Nothing and nothing happens.
			ReleaseResources()
			ConnectDatabases()
			InitializeDatabase()

		Catch ex As Exception

			mobjLog.LogMessage(1, _
			 StringTable.GetString(1770418135), _
			 ex.ToString)
			bnlResult = False

		End Try

		mobjLog.LogMessage(3, StringTable.GetString(1770418103))

		Return bnlResult

	End Function

	''' <summary>
	''' Queues the batch task.
	''' </summary>
	Friend Sub QueueShutdownTask()

		Try

			mobjLog.LogMessage(2, StringTable.GetString(1770418058))

			' Inserts a job with item id 0 and priority 99. Its type is the one ExecuteJob sends
			' to the confirmation-and-ProcessBatch branch. Any exception is logged and not
			' rethrown.
			InsertJob(0, StringTable.GetString(1770418030), String.Empty, 99)

		Catch ex As Exception

			mobjLog.LogMessage(1, _
			 StringTable.GetString(1770417989), _
			 ex.ToString)

		End Try

	End Sub

	''' <summary>
	''' Queues a training task for an item.
	''' </summary>
	Friend Sub EnqueueTask(ByVal itemId As Integer, ByVal parameters As String)

		Try

			' Training job with priority 50. The parameters string is stored unchanged. ExecuteJob
			' splits it on ';' and passes the first part to Train, and EnqueueChildItems passes
			' the parent id here.
			InsertJob(itemId, StringTable.GetString(1770417959), parameters, 50)

		Catch ex As Exception

			mobjLog.LogMessage(1, _
			 StringTable.GetString(1770417969), _
			 ex.ToString)

		End Try

	End Sub

	''' <summary>
	''' Queues an import task for an item.
	''' </summary>
	Friend Sub EnqueueTaskById(ByVal itemId As Integer)

		Try

			' Import job with priority 75. The item id is stored both as the item and as the
			' parameters text.
			InsertJob(itemId, StringTable.GetString(1770417942), itemId.ToString, 75)

		Catch ex As Exception

			mobjLog.LogMessage(1, _
			 StringTable.GetString(1770414312), _
			 ex.ToString)

		End Try

	End Sub

	''' <summary>
	''' Queues a rebuild task for an item.
	''' </summary>
	Friend Sub EnqueueSilentTask(ByVal itemId As Integer)

		Try

			' Rebuild job with priority 55 and no parameters. Errors are only logged, so
			' ProcessBatch goes on with the next item when one insert fails.
			InsertJob(itemId, StringTable.GetString(1770414291), String.Empty, 55)

		Catch ex As Exception

			mobjLog.LogMessage(1, _
			 StringTable.GetString(1770414252), _
			 ex.ToString)

		End Try

	End Sub

	Friend Function IsReady() As Boolean

		' Passes the question straight to the engine; nothing is cached here.
		Return m_Classifier.IsReady()

	End Function

	''' <summary>
	''' Classifies the given text for an item.
	''' </summary>
	Friend Function ClassifyItem(ByVal itemId As Integer, ByVal text As String) As String

		' Stays empty when classification throws, so a pipe client gets an empty reply instead of
		' an error.
		Dim strResult As String = String.Empty

		Try

			' The thread id is logged because pipe requests call this method on a different thread
			' from the queue worker.
			mobjLog.LogMessage(3, _
			 StringTable.GetString(1770414220), _
			 itemId, text, Thread.CurrentThread.ManagedThreadId.ToString)

			strResult = m_Classifier.Classify(itemId, text)

		Catch ex As Exception

			mobjLog.LogMessage(1, _
			 StringTable.GetString(1770414199), _
			 ex.ToString)

		End Try

		Return strResult

	End Function

	Friend Sub FlushQueue()

		Try

			' Failures are only logged. The pipe handler's own Catch around this call therefore
			' sees no exception from the engine.
			m_Classifier.Flush()

		Catch ex As Exception

			mobjLog.LogMessage(1, _
			 StringTable.GetString(1770429898), _
			 ex.ToString)

		End Try

	End Sub

	''' <summary>
	''' Returns the percentage of completed jobs.
	''' </summary>
	Friend Function ComputeProgressPercent() As Integer

		' An empty jobType drops the type filter in CountRecords, so completed jobs of every type
		' count. Only pending rebuild and pending training jobs are added to the total.
		Dim intCompleted As Integer = CountRecords(ClassifyJob.JobStatus.Completed, String.Empty)
		Dim intSilent As Integer = CountRecords(ClassifyJob.JobStatus.Pending, StringTable.GetString(1770414291))
		Dim intTasks As Integer = CountRecords(ClassifyJob.JobStatus.Pending, StringTable.GetString(1770417959))
		Dim intTotal As Integer = intCompleted + intSilent + intTasks
		Dim intPercent As Integer

		' With no matching jobs at all, progress is reported as finished (100) instead of dividing
		' by zero.
		If intTotal = 0 Then
			mobjLog.LogMessage(2, StringTable.GetString(1770414158))
			intPercent = 100
		Else
			' The VB "/" operator divides as Double. For example, 30 completed, 50 pending rebuild
			' and 20 pending training give 30/100*100 = 30. Math.Round rounds halves to even, so
			' 12.5 becomes 12.
			intPercent = Convert.ToInt32(Math.Round(intCompleted / intTotal * 100))
		End If

		Return intPercent

	End Function

	''' <summary>
	''' Cleans up internal resources.
	''' </summary>
	Friend Sub ReleaseResources()

		' Closes both databases but keeps the objects. The Open methods later reuse an object
		' whose connection string has not changed.
		If mobjControlDatabase IsNot Nothing Then
			mobjLog.LogMessage(3, StringTable.GetString(1770414135))
			mobjControlDatabase.Close()
		End If

		If mobjDataDatabase IsNot Nothing Then
			mobjLog.LogMessage(3, StringTable.GetString(1770414109))
			mobjDataDatabase.Close()
		End If

		If m_Classifier IsNot Nothing Then
			' A changed engine is saved before Unload, so trained data is not discarded.
			If m_Classifier.IsDirty() Then
				m_Classifier.SaveChanges()
			End If
			mobjLog.LogMessage(3, StringTable.GetString(1770414588))
			m_Classifier.Unload()
		End If

		' The worker's inner loop stops claiming jobs until ConnectDatabases sets this again.
		mblnConnected = False

	End Sub

	''' <summary>
	''' Processes a batch of items.
	''' </summary>
	Private Sub ProcessBatch(ByVal job As ClassifyJob)

		' Upper limit on item ids read per batch. It is used both in the query text and in the
		' read loop.
		Const C_MAX_BATCH_SIZE As Integer = 1000

		Try

			' Set to Completed first. Cancellation changes it to Pending and an exception to
			' Failed, and ExecuteJob returns whatever value is left.
			job.Status = ClassifyJob.JobStatus.Completed

			Dim sqlItems As New StringBuilder()
			Dim objItemIds As New List(Of Integer)()

			mobjLog.LogMessage(2, StringTable.GetString(1770430347))

			' Earlier queue rows tied to this job are removed before new ones are inserted. In
			' non-local mode this is limited to the current data database.
			DeleteRelatedJobs(job.JobId)
			LoadCategories()
			LoadDictionary()

			' The row-limit fragment goes at the end of the query for MySQL. For every other
			' database kind it comes directly after the first fragment.
			Dim blnLimitAtEnd As Boolean = mobjDataDatabase.Kind = DatabaseKind.MySql

			sqlItems.Append(StringTable.GetString(1770424670))
			If Not blnLimitAtEnd Then
				sqlItems.Append(StringTable.GetString(1770414470) & C_MAX_BATCH_SIZE.ToString)
			End If
			sqlItems.Append(StringTable.GetString(1770414485))
			sqlItems.Append(StringTable.GetString(1770424626))
			sqlItems.Append(StringTable.GetString(1770414491))
			sqlItems.Append(StringTable.GetString(1770414458))
			sqlItems.Append(StringTable.GetString(1770426274))
			sqlItems.Append(StringTable.GetString(1770414376))
			sqlItems.Append(StringTable.GetString(1770422408))
			sqlItems.Append(StringTable.GetString(1770414349))
			sqlItems.Append(StringTable.GetString(1770414821))
			sqlItems.Append(StringTable.GetString(1770414832))
			sqlItems.Append(StringTable.GetString(1770414799))
			sqlItems.Append(StringTable.GetString(1770414808))
			sqlItems.Append(StringTable.GetString(1770414770))
			sqlItems.Append(StringTable.GetString(1770414725))
			sqlItems.Append(StringTable.GetString(1770414736))
			sqlItems.Append(StringTable.GetString(1770414688))
			If blnLimitAtEnd Then
				sqlItems.Append(StringTable.GetString(1770414661) & C_MAX_BATCH_SIZE.ToString)
			End If

			' The query runs on the data database, not the control database.
			Dim rdItems As IDataReader = mobjDataDatabase.ExecuteReader(sqlItems.ToString)

			' Reading stops at cancellation or at 1000 ids, even if the query returns more rows.
			' All ids are collected and the reader is closed before any job is inserted.
			While rdItems IsNot Nothing AndAlso rdItems.Read() AndAlso Not mblnCancelRequested AndAlso objItemIds.Count < C_MAX_BATCH_SIZE
				objItemIds.Add(Convert.ToInt32(rdItems.GetValue(0)))
			End While

			If rdItems IsNot Nothing Then
				rdItems.Close()
			End If

			mobjLog.LogMessage(2, StringTable.GetString(1770414664))

			' For each item, one rebuild job is queued, then one training job per child. If
			' cancelled partway, the jobs already inserted stay queued and the batch job goes back
			' to Pending.
			For Each intItemId As Integer In objItemIds

				If mblnCancelRequested Then
					mobjLog.LogMessage(2, StringTable.GetString(1770414634))
					job.Status = ClassifyJob.JobStatus.Pending
					Exit For
				End If

				EnqueueSilentTask(intItemId)
				EnqueueChildItems(intItemId)

			Next

		Catch ex As Exception

			mobjLog.LogMessage(1, _
			 StringTable.GetString(1770414607), _
			 ex.ToString)
			' Any exception, including from the loads or the query, marks the batch Failed.
			' ExecuteJob passes that value on to the queue.
			job.Status = ClassifyJob.JobStatus.Failed

		End Try

	End Sub

	''' <summary>
	''' Counts the jobs with the given status and type.
	''' </summary>
	Public Function CountRecords(ByVal status As ClassifyJob.JobStatus, ByVal jobType As String) As Integer

		' Returns 0 when the query fails or returns no row; callers cannot tell that apart from a
		' real count of 0.
		Dim intCount As Integer = 0
		Dim sqlCount As New StringBuilder()
		Dim objDatabase As Database

		' In local mode the count runs on a separate LocalDatabase opened from the control
		' database's connection string and closed at the end. Otherwise the shared control
		' connection is used and left open.
		If mblnLocalMode Then
			objDatabase = New LocalDatabase(mobjControlDatabase.GetConnectionString())
		Else
			objDatabase = mobjControlDatabase
		End If

		Try

			sqlCount.Append(StringTable.GetString(1770424670))
			sqlCount.Append(StringTable.GetString(1770415073))
			sqlCount.Append(StringTable.GetString(1770424626))
			sqlCount.Append(StringTable.GetString(1770428551))
			sqlCount.Append(StringTable.GetString(1770426274))
			' The type filter is added only for a non-empty jobType, and quotes are doubled by
			' EscapeSql. The status is written as its integer value.
			If Not String.IsNullOrEmpty(jobType) Then
				sqlCount.Append(StringTable.GetString(1770415090) & EscapeSql(jobType) & StringTable.GetString(1770415043))
			End If
			sqlCount.Append(StringTable.GetString(1770415062) & Convert.ToInt32(status).ToString)
			' Outside local mode the count is limited to jobs of the current data database id.
			If Not mblnLocalMode Then
				sqlCount.Append(StringTable.GetString(1770415014))
				sqlCount.Append(StringTable.GetString(1770415028) & mintDatabaseId.ToString)
			End If

			Dim rdCount As IDataReader = objDatabase.ExecuteReader(sqlCount.ToString)

			If rdCount IsNot Nothing Then
				If rdCount.Read() Then
					intCount = Convert.ToInt32(rdCount.GetValue(0))
				End If
				rdCount.Close()
			End If

		Catch ex As Exception

			mobjLog.LogMessage(1, _
			 StringTable.GetString(1770414977), _
			 ex.ToString)

		End Try

		' Closes only the private copy made above, never the shared control database.
		If mblnLocalMode Then
			objDatabase.Close()
		End If

		Return intCount

	End Function

	''' <summary>
	''' Counts the items that are waiting to be processed.
	''' </summary>
	Private Function CountPendingItems() As Integer

		' Counts rows in the data database; ExecuteJob compares the result with 100 to decide
		' whether to ask for confirmation. Failures are logged and give 0.
		Dim sqlCount As New StringBuilder()
		Dim intCount As Integer = 0

		mobjLog.LogMessage(2, StringTable.GetString(1770414951))

		Dim rdCount As IDataReader

		Try

			sqlCount.Append(StringTable.GetString(1770424670))
			sqlCount.Append(StringTable.GetString(1770414972))
			sqlCount.Append(StringTable.GetString(1770424626))
			sqlCount.Append(StringTable.GetString(1770414921))
			sqlCount.Append(StringTable.GetString(1770426274))
			sqlCount.Append(StringTable.GetString(1770414939))
			sqlCount.Append(StringTable.GetString(1770422408))
			sqlCount.Append(StringTable.GetString(1770414896))

			rdCount = mobjDataDatabase.ExecuteReader(sqlCount.ToString)

			If rdCount IsNot Nothing Then
				If rdCount.Read() Then
					intCount = Convert.ToInt32(rdCount.GetValue(0))
				End If
				rdCount.Close()
			End If

		Catch ex As Exception

			mobjLog.LogMessage(1, _
			 StringTable.GetString(1770414857), _
			 ex.ToString)

		End Try

		mobjLog.LogMessage(2, StringTable.GetString(1770415339), intCount)

		Return intCount

	End Function

	''' <summary>
	''' Sets the log and creates the tray icon with its menu.
	''' </summary>
	Public Sub SetupTrayIcon(ByVal objLog As Log)

		' Assigned before anything else because every following step logs, including the error
		' handler.
		mobjLog = objLog
		' The archiver gets its own Log that writes to the same file under a different category
		' string.
		mobjResultArchiver = New ResultArchiver(New Log(objLog.LogFile, AppEnvironment.GetLogLevel(), StringTable.GetString(1770428819)))

		' Created here but started only in StartService.
		m_namedPipeServer = New PipeServer()

		mobjLog.LogMessage(2, _
		 StringTable.GetString(1770415316), _
		 mobjLog.LogLevel, ApplicationInformation.VersionInfoText)

		Try

			' The resource file path is resolved against the executable's folder, not the current
			' directory.
			Dim strAppPath As String = Path.GetDirectoryName(Application.ExecutablePath)

			Dim strFileName As String = CFileHelper.CombineRelativePath(strAppPath, StringTable.GetString(1770415246))

			m_Classifier = New ClassifierEngine(mobjLog)

			mobjResourceLookup = New ResourceLookup(strFileName, mobjLog)

			m_objNotifyIcon = New NotifyIcon()
			m_objNotifyIcon.Icon = AppIcons.GetTrayIcon()

			m_objMainMenu = New ContextMenu()
			' This toggle must stay at index 0: ExecuteJob changes MenuItems(0).Text when the user
			' declines a large batch.
			m_objMainMenu.MenuItems.Add(Localizer.GetString(100, StringTable.GetString(1770415262)), _
			 New EventHandler(AddressOf mnuToggle_Click))
			m_objNotifyIcon.ContextMenu = m_objMainMenu

			m_objMainMenu.MenuItems.Add(New MenuItem(StringTable.GetString(1770417411)))

			m_objMainMenu.MenuItems.Add(Localizer.GetString(101, StringTable.GetString(1770415229)), _
			 New EventHandler(AddressOf mnuExit_Click))

			m_objNotifyIcon.ContextMenu = m_objMainMenu

			' Number of one-second steps WaitWithCountdown waits between polls and while
			' StopService waits for a busy worker.
			mintCountdownSeconds = 5

		Catch ex As Exception

			mobjLog.LogMessage(1, _
			 StringTable.GetString(1770415181), _
			 ex.ToString)

		End Try

	End Sub

	''' <summary>
	''' Creates the missing tables and loads the engine.
	''' </summary>
	Private Sub InitializeDatabase()

		' Requires open databases, so Initialize runs this after ConnectDatabases.
		mobjLog.LogMessage(2, StringTable.GetString(1770415156))

		' Missing tables are created on the control database. In local mode the Create methods
		' only log an error and return.
		If Not mobjControlDatabase.TableExists(StringTable.GetString(1770415104)) Then
			CreateInstanceTable()
		End If

		If Not mobjControlDatabase.TableExists(StringTable.GetString(1770415123)) Then
			CreateJobTable()
		End If

		' The database table exists only outside local mode. When it has just been created, the
		' data database is registered right away so later queue rows can carry its id.
		If Not mblnLocalMode AndAlso Not mobjControlDatabase.TableExists(StringTable.GetString(1770415598)) Then
			CreateDatabaseTable()
			mintDatabaseId = GetDatabaseId()
		End If

		' The engine is loaded after the tables exist and before HasModel is asked.
		m_Classifier.Load()

		mobjLog.LogMessage(2, StringTable.GetString(1770415614))

		' When the engine has no model and no rebuild job is pending, a batch job is queued. That
		' job later queues rebuild and training jobs per item, so a second start before it runs
		' adds another batch job but no duplicate rebuilds.
		If Not m_Classifier.HasModel() AndAlso CountRecords(ClassifyJob.JobStatus.Pending, StringTable.GetString(1770414291)) = 0 Then
			mobjLog.LogMessage(2, StringTable.GetString(1770415521))
			QueueShutdownTask()
		End If

		mobjLog.LogMessage(2, StringTable.GetString(1770415482))

	End Sub

	Private Sub CreateInstanceTable()

		Dim sqlCreate As New StringBuilder()

		' Table creation is refused in local mode, with only an error logged.
		If mblnLocalMode Then
			mobjLog.LogMessage(1, StringTable.GetString(1770415394))
			Return
		End If

		mobjLog.LogMessage(2, StringTable.GetString(1770415384))

		sqlCreate.Append(StringTable.GetString(1770425534))
		sqlCreate.Append(StringTable.GetString(1770415864))
		sqlCreate.Append(StringTable.GetString(1770415830))
		sqlCreate.Append(StringTable.GetString(1770415793))
		sqlCreate.Append(StringTable.GetString(1770415718))
		sqlCreate.Append(StringTable.GetString(1770415691))
		sqlCreate.Append(StringTable.GetString(1770425742))

		mobjControlDatabase.ExecuteNonQuery(sqlCreate.ToString)

	End Sub

	''' <summary>
	''' The queue table's statement differs by database kind: one identity-column fragment each for
	''' SQLite and MySQL, a third for all others, and a trailing fragment that SQLite does not get.
	''' </summary>
	Private Sub CreateJobTable()

		Dim sqlCreate As New StringBuilder()

		If mblnLocalMode Then
			mobjLog.LogMessage(1, StringTable.GetString(1770415657))
			Return
		End If

		mobjLog.LogMessage(2, StringTable.GetString(1770416113))

		sqlCreate.Append(StringTable.GetString(1770425534))
		sqlCreate.Append(StringTable.GetString(1770416093))
		' Only the first column definition depends on the database kind; the remaining fragments
		' are shared.
		If mobjControlDatabase.Kind = DatabaseKind.SQLIteDB Then
			sqlCreate.Append(StringTable.GetString(1770416055))
		ElseIf mobjControlDatabase.Kind = DatabaseKind.MySql Then
			sqlCreate.Append(StringTable.GetString(1770415987))
		Else
			sqlCreate.Append(StringTable.GetString(1770415915))
		End If
		sqlCreate.Append(StringTable.GetString(1770420452))
		If Not mblnLocalMode Then
			sqlCreate.Append(StringTable.GetString(1770420423))
		End If
		sqlCreate.Append(StringTable.GetString(1770420384))
		sqlCreate.Append(StringTable.GetString(1770420363))
		sqlCreate.Append(StringTable.GetString(1770420345))
		sqlCreate.Append(StringTable.GetString(1770420256))
		sqlCreate.Append(StringTable.GetString(1770420237))
		sqlCreate.Append(StringTable.GetString(1770420726))
		sqlCreate.Append(StringTable.GetString(1770420700))
		If mobjControlDatabase.Kind <> DatabaseKind.SQLIteDB Then
			sqlCreate.Append(StringTable.GetString(1770420667))
		End If
		sqlCreate.Append(StringTable.GetString(1770425742))

		mobjControlDatabase.ExecuteNonQuery(sqlCreate.ToString)

	End Sub

	''' <summary>
	''' Runs StopService on the UI thread, which ends in ShutdownApplication killing the process.
	''' </summary>
	Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As EventArgs)

		mobjLog.LogMessage(2, StringTable.GetString(1770420583))

		StopService(Nothing)

	End Sub

	Private Sub mnuToggle_Click(ByVal sender As Object, ByVal e As EventArgs)

		Dim mnuItem As MenuItem = CType(sender, MenuItem)
		' The current state is read from the menu text. The "pause" text (Localizer id 100) means
		' processing is on, so this click turns it off and shows the "resume" text (id 102).
		Dim blnPause As Boolean = mnuItem.Text.Equals(Localizer.GetString(100, StringTable.GetString(1770415262)))

		If blnPause Then
			mnuItem.Text = Localizer.GetString(102, StringTable.GetString(1770420544))
		Else
			mnuItem.Text = Localizer.GetString(100, StringTable.GetString(1770415262))
		End If

		' Affects only later claims: TryGetNextJob adds an extra condition while paused, and a job
		' already running continues.
		mblnProcessingEnabled = Not blnPause

		mobjLog.LogMessage(2, StringTable.GetString(1770420518), mblnProcessingEnabled)

	End Sub

	''' <summary>
	''' Registers this instance and starts processing the job queue.
	''' </summary>
	Public Sub StartService(ByVal useThread As Boolean)

		Try

			' Culture settings apply per thread, so ProcessQueue applies the culture again on its
			' own thread. A null or empty culture only produces a log entry.
			SetApplicationCulture(mstrCurrentCulture)

			m_objNotifyIcon.Visible = True
			' Set before the worker starts, because ProcessQueue's outer loop exits at once while
			' this is False.
			mblnRunning = True

			mobjLog.LogMessage(2, StringTable.GetString(1770420511), useThread.ToString)

			' Stale instances and their jobs are released before this instance takes the next free
			' id.
			CleanupStaleInstances()
			RegisterInstance()

			m_namedPipeServer.SaveByPipe(StringTable.GetString(1770429104))
			m_namedPipeServer.startNamedPipeServer()

			' With useThread False, ProcessQueue runs on the caller's thread and this call returns
			' only when the queue loop ends.
			If useThread Then
				mobjWorkerThread = New Thread(New ParameterizedThreadStart(AddressOf ProcessQueue))
				mobjWorkerThread.Priority = ThreadPriority.BelowNormal
				mobjWorkerThread.Start()
			Else
				ProcessQueue(Nothing)
			End If

		Catch ex As Exception

			mobjLog.LogMessage(1, _
			 StringTable.GetString(1770420986), _
			 ex.ToString)

		End Try

	End Sub

	''' <summary>
	''' Stops the processing and exits the application.
	''' </summary>
	Public Sub StopService(ByVal state As Object)

		Dim intRetries As Integer

		Try

			' Allows a single wait round for a busy worker before the thread is aborted.
			intRetries = 1
			' Cleared first, so the worker loops stop taking new jobs and WaitWithCountdown ends
			' early once the worker is also not busy.
			mblnRunning = False

			mobjLog.LogMessage(2, StringTable.GetString(1770420959))

			m_Classifier.Stop()

			' While a job is still running, shows a balloon and waits up to mintCountdownSeconds
			' (5 seconds by default). WaitWithCountdown shows no countdown text because the format
			' is empty.
			Do While intRetries > 0 AndAlso mblnBusy

				m_objNotifyIcon.BalloonTipTitle = Localizer.GetString(101, StringTable.GetString(1770415229))
				m_objNotifyIcon.BalloonTipText = Localizer.GetString(116, StringTable.GetString(1770420917))
				m_objNotifyIcon.ShowBalloonTip(1000)

				mobjLog.LogMessage(2, StringTable.GetString(1770420872), intRetries.ToString)

				WaitWithCountdown(String.Empty)

				intRetries -= 1

			Loop

			m_objNotifyIcon.Visible = False

			If mobjWorkerThread IsNot Nothing Then

				mobjLog.LogMessage(2, StringTable.GetString(1770420857))

				Try

					' Aborts the worker, which may be in the middle of a job. The stopwatch check
					' below decides whether that job is marked TimedOut.
					mobjWorkerThread.Abort()

					' Only a job still running after 300000 ms (5 minutes) is marked TimedOut and
					' released with instance id 0. A shorter or finished job is left to
					' UnregisterInstance in ShutdownApplication.
					If mobjJobStopwatch.ElapsedMilliseconds > 300000 Then
						mobjCurrentJob.Status = ClassifyJob.JobStatus.TimedOut
						mobjLog.LogMessage(2, _
						 StringTable.GetString(1770420828), _
						 mobjCurrentJob.JobId, mobjJobStopwatch.ElapsedMilliseconds / 1000)
						mobjCurrentJob.InstanceId = 0
						' Written with no transaction, directly on the shared control connection.
						UpdateJob(mobjCurrentJob, Nothing)
					End If

				Catch ex As Exception

				End Try

			End If

			' Runs even when no worker thread exists, for example when StartService ran with
			' useThread False.
			ShutdownApplication()

		Catch ex As Exception

			mobjLog.LogMessage(1, _
			 StringTable.GetString(1770420743), _
			 ex.ToString)

		End Try

	End Sub

	''' <summary>
	''' Unregisters this instance and terminates the process.
	''' </summary>
	Private Sub ShutdownApplication()

		Try

			Try

				' Unregistering comes first because it needs the open control database, and
				' ReleaseResources below closes it.
				UnregisterInstance()

				' The pipe is shut before the databases are released, so no new request reaches
				' handlers that use closed connections.
				m_namedPipeServer.Dispose()

				mobjLog.LogMessage(2, StringTable.GetString(1770420761))

				ReleaseResources()

				mblnBusy = False
				m_objNotifyIcon.Visible = False

			Catch ex As Exception

				mobjLog.LogMessage(1, StringTable.GetString(1770421230), ex)

			End Try

			mobjLog.LogMessage(2, StringTable.GetString(1770421197))

			' Exit ends the message loop and DoEvents lets pending messages run. Kill then ends
			' the process, so nothing after this call runs, including code in the caller.
			Application.Exit()
			Application.DoEvents()
			Process.GetCurrentProcess().Kill()

		Catch ex As Exception

			mobjLog.LogMessage(1, StringTable.GetString(1770421202), ex)

		End Try

	End Sub

	''' <summary>
	''' Polls the job queue and processes the jobs.
	''' </summary>
	Private Sub ProcessQueue(ByVal state As Object)

		' One job object is filled by TryGetNextJob and replaced only after its outcome has been
		' written.
		Dim objJob As New ClassifyJob()
		Dim intErrors As Integer = 0
		' Five exceptions in a row end the worker. A pass that reaches the wait sets the count
		' back to 0.
		Dim intMaxErrors As Integer = 5

		SetApplicationCulture(mstrCurrentCulture)

		mobjLog.LogMessage(2, StringTable.GetString(1770421164), mobjControlDatabase.DatabasePath)
		mobjLog.LogMessage(2, StringTable.GetString(1770421137), AppEnvironment.GetWorkerMode())

		' The non-short-circuit And evaluates both operands. The loop goes on while running and
		' under five consecutive errors.
		Do While mblnRunning And intErrors < intMaxErrors

			Try

				' Inner loop: one job per iteration, until disconnected, stopped, cancelled, the
				' connection string is empty or no job is left.
				Do While mblnRunning AndAlso mblnConnected AndAlso Not mblnCancelRequested

					' The connection string is read again on each iteration; an empty one ends the
					' pass without claiming a job.
					Dim strConnection As String = AppEnvironment.GetConnectionString(False, String.Empty)

					mobjLog.LogMessage(3, StringTable.GetString(1770421096), strConnection)

					If String.IsNullOrEmpty(strConnection) Then
						Exit Do
					End If

					If Not TryGetNextJob(objJob, strConnection) Then
						Exit Do
					End If

					mobjLog.LogMessage(2, _
					 StringTable.GetString(1770421064), _
					 objJob.JobId.ToString, objJob.ItemId.ToString)

					' Marks the worker as busy. StopService and the pipe cancel command wait on
					' this flag.
					mblnBusy = True

					UpdateHeartbeat()

					mobjCurrentJob = objJob

					' The status ExecuteJob returns replaces the Running status that TryGetNextJob
					' wrote.
					objJob.Status = ExecuteJob(objJob)

					' A job that finishes after a stop or cancel request is put back to Pending,
					' so it is offered again.
					If Not (mblnRunning And Not mblnCancelRequested) Then
						objJob.Status = ClassifyJob.JobStatus.Pending
					End If

					' After ReleaseResources, for example from the pipe cancel command, the
					' outcome is only logged and the queue row keeps its Running status.
					If mblnConnected Then
						' Instance id 0 makes UpdateJob write its "no instance" fragment, which
						' releases the job from this instance.
						objJob.InstanceId = 0
						UpdateJob(objJob, Nothing)
						objJob = New ClassifyJob()
					Else
						mobjLog.LogMessage(1, _
						 StringTable.GetString(1770421038), _
						 objJob.JobType, objJob.Status)
					End If

				Loop

				' The cause of leaving the inner loop is logged. Only an empty queue, with the
				' stay-resident setting at 0, ends the application here.
				If Not mblnConnected Then
					mobjLog.LogMessage(3, StringTable.GetString(1770421477))
				ElseIf mblnCancelRequested Then
					mobjLog.LogMessage(3, StringTable.GetString(1770421498))
				Else
					mobjLog.LogMessage(3, StringTable.GetString(1770421458))
					If AppEnvironment.GetStayResident() = 0 Then
						ShutdownApplication()
						Exit Do
					End If
				End If

				mblnBusy = False

				' When still connected, a heartbeat is written before waiting. When disconnected
				' and not resident, the application shuts down.
				If mblnConnected Then
					UpdateHeartbeat()
				ElseIf AppEnvironment.GetStayResident() = 0 Then
					ShutdownApplication()
					Exit Do
				End If

				' Cleared right before the wait, so a skip request sent while a job was running
				' has no effect. Only a request that arrives during the wait shortens it.
				mblnSkipWait = False

				' The localized format receives the remaining seconds as {0}.
				WaitWithCountdown(Localizer.GetString(115, StringTable.GetString(1770421429)))

				intErrors = 0

			Catch ex As Exception

				mobjLog.LogMessage(1, _
				 StringTable.GetString(1770421378), _
				 intErrors.ToString, ex.ToString)
				intErrors += 1

			Finally

				' Runs after every pass, even one that threw, so engine changes are saved before
				' the next pass or the next error.
				If m_Classifier IsNot Nothing AndAlso m_Classifier.IsDirty() Then
					m_Classifier.SaveChanges()
				End If

			End Try

		Loop

	End Sub

	Private Sub CheckEngineLoaded()

		' Only writes a log entry; it neither loads the engine nor throws.
		If Not m_Classifier.IsLoaded() Then
			mobjLog.LogMessage(2, StringTable.GetString(1770421348))
		End If

	End Sub

	''' <summary>
	''' Waits between two queue polls and shows the remaining seconds.
	''' </summary>
	Private Sub WaitWithCountdown(ByVal format As String)

		' Waits up to mintCountdownSeconds seconds, one second per step. With 5 seconds, a
		' non-empty format shows 5, 4, 3, 2 and 1.
		Dim intSecond As Integer = 0

		Do While intSecond < mintCountdownSeconds

			If format.Length > 0 Then
				SetTrayText(String.Format(format, mintCountdownSeconds - intSecond), String.Empty)
			End If

			' Processes pending messages on the calling thread before each one-second sleep.
			Application.DoEvents()
			Thread.Sleep(1000)

			intSecond += 1

			' Checked after the sleep, so even a skip waits at least one second. The wait also
			' ends when the service is neither running nor busy. The non-short-circuit Or
			' evaluates both operands.
			If mblnSkipWait Or Not (mblnRunning OrElse mblnBusy) Then
				Exit Do
			End If

		Loop

	End Sub

	''' <summary>
	''' Claims the next pending job of the queue.
	''' </summary>
	Private Function TryGetNextJob(ByRef job As ClassifyJob, ByVal connection As String) As Boolean

		' Returns True only when a row was read and UpdateJob marked it Running for this instance
		' inside the transaction.
		Dim blnResult As Boolean
		Dim sqlJob As New StringBuilder()
		Dim strConnection As String

		' Outside local mode an empty connection triggers one retry with a freshly read, non-empty
		' connection string. If that fails too, the query below runs without the database-id
		' filter.
		If Not mblnLocalMode AndAlso String.IsNullOrEmpty(connection) Then
			strConnection = AppEnvironment.GetConnectionString(False, String.Empty)
			If Not String.IsNullOrEmpty(strConnection) AndAlso TryGetNextJob(job, strConnection) Then
				Return True
			End If
		End If

		sqlJob.Append(StringTable.GetString(1770424670))
		' SQL Server and Access get one extra fragment right after the first. SQL Server gets a
		' second extra fragment after the table part.
		If mobjControlDatabase.Kind = DatabaseKind.SqlServer Or mobjControlDatabase.Kind = DatabaseKind.MSAccess Then
			sqlJob.Append(StringTable.GetString(1770421315))
		End If
		sqlJob.Append(StringTable.GetString(1770421329))
		sqlJob.Append(StringTable.GetString(1770424626))
		sqlJob.Append(StringTable.GetString(1770421307))
		If mobjControlDatabase.Kind = DatabaseKind.SqlServer Then
			sqlJob.Append(StringTable.GetString(1770421276))
		End If
		sqlJob.Append(StringTable.GetString(1770426274))
		' Only jobs whose status equals the Pending integer can be claimed.
		sqlJob.Append(StringTable.GetString(1770421748) & Convert.ToInt32(ClassifyJob.JobStatus.Pending).ToString & StringTable.GetString(1770453057))
		' Limits claims to the current data database id, but only outside local mode and with a
		' non-empty connection.
		If Not mblnLocalMode AndAlso Not String.IsNullOrEmpty(connection) Then
			sqlJob.Append(StringTable.GetString(1770415014))
			sqlJob.Append(StringTable.GetString(1770415028) & mintDatabaseId.ToString & StringTable.GetString(1770453057))
		End If
		' A non-zero worker mode, or processing paused from the menu, adds one more condition to
		' the claim query.
		If AppEnvironment.GetWorkerMode() <> 0 OrElse Not mblnProcessingEnabled Then
			sqlJob.Append(StringTable.GetString(1770415014))
			sqlJob.Append(StringTable.GetString(1770421697))
		End If
		sqlJob.Append(StringTable.GetString(1770414736))
		sqlJob.Append(StringTable.GetString(1770421640))
		sqlJob.Append(StringTable.GetString(1770421600))
		' The trailing fragments depend on the database kind: none for SQL Server, one for SQLite,
		' two for all other kinds.
		If mobjControlDatabase.Kind <> DatabaseKind.SqlServer Then
			sqlJob.Append(StringTable.GetString(1770421616))
			If mobjControlDatabase.Kind <> DatabaseKind.SQLIteDB Then
				sqlJob.Append(StringTable.GetString(1770421568))
			End If
		End If

		Dim objCommand As IDbCommand = mobjControlDatabase.CreateCommand(sqlJob.ToString)
		' The SELECT and the UpdateJob that claims the row share one Serializable transaction on
		' the control connection.
		Dim objTransaction As IDbTransaction = mobjControlDatabase.GetConnection().BeginTransaction(IsolationLevel.Serializable)
		objCommand.Transaction = objTransaction

		Try

			Dim rdJob As IDataReader = objCommand.ExecuteReader()

			If rdJob IsNot Nothing Then
				' Columns 0, 1, 2 and 4 of the first row are read. The reader is closed before
				' UpdateJob because both use the same connection.
				If rdJob.Read() Then
					job.ItemId = Convert.ToInt32(rdJob.GetValue(0))
					job.JobType = rdJob.GetValue(1).ToString.Trim
					job.Parameters = rdJob.GetValue(2).ToString.Trim
					job.Status = ClassifyJob.JobStatus.Running
					job.InstanceId = mintInstanceId
					job.JobId = Convert.ToInt32(rdJob.GetValue(4))
					rdJob.Close()
					UpdateJob(job, objTransaction)
					blnResult = True
				Else
					rdJob.Close()
				End If
			Else
				blnResult = False
			End If

		Catch ex As Exception

			' Any error while reading or updating gives False, and the worker loop then ends its
			' pass.
			blnResult = False

		End Try

		' The transaction is committed on every path, including after an exception.
		objTransaction.Commit()

		Return blnResult

	End Function

	''' <summary>
	''' Executes a job according to its type.
	''' </summary>
	Private Function ExecuteJob(ByVal job As ClassifyJob) As ClassifyJob.JobStatus

		' Picks a branch by comparing JobType with four string-table values. Any other type is
		' logged and reported as Failed.
		Dim strDatabase As String = String.Empty
		Dim intStep As Integer = 0

		' The stopwatch is restarted for every job and reset when it ends. StopService reads it to
		' decide whether the current job has timed out.
		mobjJobStopwatch.Reset()
		mobjJobStopwatch.Start()

		mobjLog.LogMessage(3, StringTable.GetString(1770421597), intStep, mobjJobStopwatch.ElapsedMilliseconds)
		intStep += 1

		' Splitting an empty string gives one empty element, so strParameters(0) exists even for
		' jobs stored without parameters.
		Dim strParameters() As String = job.Parameters.Split(";"c)

		' Outside local mode the tray text gains a second line naming the data database file
		' without its extension.
		If Not mblnLocalMode Then
			strDatabase = Environment.NewLine & String.Format(Localizer.GetString(105, StringTable.GetString(1770421554)), _
			 Path.GetFileNameWithoutExtension(mobjDataDatabase.DatabasePath))
		End If

		Dim enmResult As ClassifyJob.JobStatus

		If job.JobType = StringTable.GetString(1770417959) Then

			mobjLog.LogMessage(3, StringTable.GetString(1770421519), intStep, mobjJobStopwatch.ElapsedMilliseconds)
			intStep += 1

			' The tray shows the current progress percentage, which costs three count queries for
			' every training job.
			SetTrayText(String.Format(Localizer.GetString(106, StringTable.GetString(1770422000)), _
			 ComputeProgressPercent().ToString, strDatabase), String.Empty)

			mobjLog.LogMessage(2, _
			 StringTable.GetString(1770421963), _
			 job.JobId.ToString, job.ItemId.ToString, strDatabase.Trim)

			Try

				m_Classifier.Prepare()
				' Only the first ';'-separated parameter is passed to Train; EnqueueChildItems
				' stores the parent id there.
				m_Classifier.Train(job.ItemId, strParameters(0), False)
				enmResult = ClassifyJob.JobStatus.Completed

			Catch ex As Exception

				enmResult = ClassifyJob.JobStatus.Failed
				mobjLog.LogMessage(1, StringTable.GetString(1770421937), ex)

			Finally

				' The engine is saved even when training threw.
				m_Classifier.SaveChanges()

			End Try

			mobjLog.LogMessage(3, StringTable.GetString(1770421519), intStep, mobjJobStopwatch.ElapsedMilliseconds)
			intStep += 1

		ElseIf job.JobType = StringTable.GetString(1770414291) Then

			SetTrayText(String.Format(Localizer.GetString(106, StringTable.GetString(1770422000)), _
			 ComputeProgressPercent().ToString, strDatabase), String.Empty)

			mobjLog.LogMessage(2, _
			 StringTable.GetString(1770421898), _
			 job.JobId.ToString, job.ItemId.ToString, strDatabase.Trim)

			Try

				m_Classifier.Prepare()
				m_Classifier.Rebuild(job.ItemId, False)

				' A cancel that arrives during the rebuild returns the job to Pending, so it is
				' offered again later.
				If mblnCancelRequested Then
					enmResult = ClassifyJob.JobStatus.Pending
				Else
					enmResult = ClassifyJob.JobStatus.Completed
				End If

			Catch ex As Exception

				enmResult = ClassifyJob.JobStatus.Failed
				mobjLog.LogMessage(1, StringTable.GetString(1770421878), ex)

			Finally

				m_Classifier.SaveChanges()

			End Try

		ElseIf job.JobType = StringTable.GetString(1770417942) Then

			SetTrayText(String.Format(Localizer.GetString(103, StringTable.GetString(1770421854)), _
			 GetItemName(job.ItemId)), String.Empty)

			mobjLog.LogMessage(2, StringTable.GetString(1770421822), job.ItemId.ToString)

			' ImportResult decides the status itself; there is no surrounding Try here, so its
			' exceptions reach ProcessQueue's error counter.
			enmResult = ImportResult(job)

		ElseIf job.JobType = StringTable.GetString(1770418030) Then

			SetTrayText(String.Format(Localizer.GetString(104, StringTable.GetString(1770421787)), strDatabase), String.Empty)

			mobjLog.LogMessage(2, StringTable.GetString(1770422211), strDatabase.Trim)

			Try

				' The non-short-circuit And means CountPendingItems runs even when confirmation is
				' off. The dialog is shown only with confirmation on and more than 100 pending
				' items.
				If mblnAskConfirmation And CountPendingItems() > 100 Then

					mobjLog.LogMessage(2, StringTable.GetString(1770422178))

					' Declining pauses processing and sets the menu toggle to its "resume" text,
					' so TryGetNextJob adds its paused condition from then on.
					If Not ConfirmWithAlert(mintOwnerWindow) Then
						mblnProcessingEnabled = False
						m_objMainMenu.MenuItems(0).Text = Localizer.GetString(102, StringTable.GetString(1770420544))
						mobjLog.LogMessage(2, StringTable.GetString(1770422149))
					End If

				End If

				' When processing is off, whether declined just now or paused earlier from the
				' menu, the batch job stays Pending without running.
				If mblnProcessingEnabled Then
					ProcessBatch(job)
					enmResult = job.Status
				Else
					enmResult = ClassifyJob.JobStatus.Pending
				End If

			Catch ex As Exception

				enmResult = ClassifyJob.JobStatus.Failed
				mobjLog.LogMessage(1, StringTable.GetString(1770422168), ex)

			End Try

		Else

			mobjLog.LogMessage(2, StringTable.GetString(1770422082), job.JobType)
			' Unknown job types are marked Failed instead of being left Pending, so they are not
			' claimed again and again.
			enmResult = ClassifyJob.JobStatus.Failed

		End If

		mobjLog.LogMessage(3, StringTable.GetString(1770421597), intStep, mobjJobStopwatch.ElapsedMilliseconds)
		intStep += 1
		' A finished job no longer runs, so its time ends here and no idle wait counts toward it.
		mobjJobStopwatch.Reset()

		Return enmResult

	End Function

	''' <summary>
	''' Asks the user to confirm a large batch, over the owner window.
	''' </summary>
	Private Function ConfirmWithAlert(ByVal owner As Integer) As Boolean

		' Without an owner handle, the modal dialog in ConfirmWithDialog is used instead.
		If owner = 0 Then
			mobjLog.LogMessage(3, StringTable.GetString(1770422051))
			Return ConfirmWithDialog(owner)
		End If

		' This form is created only to set its owner and read its size for positioning. It is
		' disposed before the alert appears.
		Dim frmMessage As New TelvoTra.frmClassifierMessage()

		ShellNative.SetWindowLong(frmMessage.Handle, GWL_HWNDPARENT, New IntPtr(owner))

		Dim rcOwner As ShellNative.WindowRect
		ShellNative.GetWindowRect(New IntPtr(owner), rcOwner)

		Dim rcBounds As Rectangle

		' Centres the form on the owner's rectangle. For example, Left 100, Right 900 and form
		' width 400 give x = 100 + (800 - 400) / 2 = 300. An empty or inverted rectangle falls
		' back to centring on the screen.
		If rcOwner.Right > rcOwner.Left And rcOwner.Bottom > rcOwner.Top Then
			rcBounds = New Rectangle( _
			 Convert.ToInt32(rcOwner.Left + (rcOwner.Right - rcOwner.Left - frmMessage.Width) / 2), _
			 Convert.ToInt32(rcOwner.Top + (rcOwner.Bottom - rcOwner.Top - frmMessage.Height) / 2), _
			 frmMessage.Width, frmMessage.Height)
		Else
			frmMessage.StartPosition = FormStartPosition.CenterScreen
			rcBounds = New Rectangle(frmMessage.Left, frmMessage.Top, frmMessage.Width, frmMessage.Height)
		End If

		' The alert receives the owner handle, the computed bounds and this tray app.
		Dim dlgAlert As New AlertDialog(New IntPtr(owner), rcBounds, Me)

		frmMessage.Dispose()

		' Polls every 50 ms and pumps messages on the worker thread until the alert closes; only
		' then is the answer known.
		Do While dlgAlert.IsShowing()
			Application.DoEvents()
			Thread.Sleep(50)
		Loop

		mobjLog.LogMessage(2, StringTable.GetString(1770422032), dlgAlert.Result)

		' Only an OK result counts as confirmation; every other result declines.
		Return dlgAlert.Result = DialogResult.OK

	End Function

	''' <summary>
	''' Asks the user to confirm a large batch with a modal dialog.
	''' </summary>
	Private Function ConfirmWithDialog(ByVal owner As Integer) As Boolean

		' Defaults to True, so only a Cancel result declines and any other way of closing
		' confirms.
		Dim blnResult As Boolean = True
		Dim frmMessage As New TelvoTra.frmClassifierMessage()

		ShellNative.SetWindowLong(frmMessage.Handle, GWL_HWNDPARENT, New IntPtr(owner))

		Dim rcOwner As ShellNative.WindowRect

		' With an owner, the form is centred on the owner's rectangle the same way as in
		' ConfirmWithAlert.
		If owner <> 0 Then

			ShellNative.GetWindowRect(New IntPtr(owner), rcOwner)

			frmMessage.TopMost = False

			If rcOwner.Right > rcOwner.Left And rcOwner.Bottom > rcOwner.Top Then
				frmMessage.StartPosition = FormStartPosition.Manual
				frmMessage.Bounds = New Rectangle( _
				 Convert.ToInt32(rcOwner.Left + (rcOwner.Right - rcOwner.Left - frmMessage.Width) / 2), _
				 Convert.ToInt32(rcOwner.Top + (rcOwner.Bottom - rcOwner.Top - frmMessage.Height) / 2), _
				 frmMessage.Width, frmMessage.Height)
			End If

		End If

		' StartPosition and TopMost are set again just before ShowDialog, so these values are in
		' effect when the dialog opens.
		frmMessage.StartPosition = FormStartPosition.CenterScreen
		frmMessage.TopMost = True

		If frmMessage.ShowDialog() = DialogResult.Cancel Then
			blnResult = False
		End If
		frmMessage.Dispose()

		Return blnResult

	End Function

	''' <summary>
	''' Saves the result data of an item to a file and imports it.
	''' </summary>
	Private Function ImportResult(ByVal job As ClassifyJob) As ClassifyJob.JobStatus

		' Starts as Failed and becomes Completed once ReadResult has returned a reader.
		Dim enmResult As ClassifyJob.JobStatus = ClassifyJob.JobStatus.Failed
		Dim strFolder As String = CFileHelper.CombineRelativePath(AppEnvironment.GetDataFolder(), StringTable.GetString(1770418429))
		Dim objDatabase As Database = mobjDataDatabase

		' Outside local mode, results come from a partition database picked by GetResultPartition.
		' In local mode the shared data database is used and never closed here.
		If Not mblnLocalMode Then
			objDatabase = OpenResultDatabase(job.ItemId)
		End If

		' The file name is the hex MD5 of the data database path in ASCII plus the item id, so the
		' same item id under two data databases gives two different file names.
		Dim objMd5 As MD5 = MD5.Create()
		Dim objEncoding As New ASCIIEncoding()
		Dim bytHash() As Byte = objMd5.ComputeHash(objEncoding.GetBytes(mobjDataDatabase.DatabasePath))
		Dim strHash As String = CFileHelper.ToHexString(bytHash)
		Dim strFile As String = strHash & StringTable.GetString(1770417411) & job.ItemId.ToString & StringTable.GetString(1770418374)

		strFile = CFileHelper.CombineRelativePath(strFolder, strFile)

		Dim rdResult As IDataReader = Nothing
		Try
			rdResult = ReadResult(objDatabase, job.ItemId)

			If rdResult IsNot Nothing Then

				If rdResult.Read() Then

					mobjLog.LogMessage(3, StringTable.GetString(1770418379), strFile)

					' Column 0 of the current row is written to the file in chunks of
					' C_MAX_QUERY_BUFFER (4048) bytes.
					mobjResultArchiver.SaveBlob(rdResult, 0, strFile, C_MAX_QUERY_BUFFER)

					' The importer runs only when the file was actually written; otherwise the
					' missing file is logged.
					If File.Exists(strFile) Then

						If mobjFileImporter Is Nothing Then
							mobjFileImporter = New PdfOcrWorker(mobjLog)
						End If

						mobjFileImporter.Import(strFile)

						mobjLog.LogMessage(3, StringTable.GetString(1770418350), strFile)

					Else
						mobjLog.LogMessage(1, StringTable.GetString(1770418307), strFile)
					End If

				Else
					mobjLog.LogMessage(1, StringTable.GetString(1770418280), job.ItemId)
				End If

				rdResult.Close()

				enmResult = ClassifyJob.JobStatus.Completed

			Else
				mobjLog.LogMessage(1, StringTable.GetString(1770418259), job.ItemId)
			End If

		Finally
			' Cleanup runs on every path: the reader is closed, the temporary file is deleted even
			' after a successful import, and only a partition database opened here is closed.
			If rdResult IsNot Nothing AndAlso Not rdResult.IsClosed Then
				rdResult.Close()
			End If
			If File.Exists(strFile) Then
				File.Delete(strFile)
			End If
			If Not mblnLocalMode AndAlso objDatabase IsNot Nothing Then
				objDatabase.Close()
			End If
		End Try

		Return enmResult

	End Function

	''' <summary>
	''' Local and remote modes read from different query shapes; both append the item id as a number
	''' literal.
	''' </summary>
	Private Function ReadResult(ByVal objDatabase As Database, ByVal itemId As Integer) As IDataReader

		Dim sqlResult As New StringBuilder()
		Dim rdResult As IDataReader

		If mblnLocalMode Then
			sqlResult.Append(StringTable.GetString(1770424670))
			sqlResult.Append(StringTable.GetString(1770418188))
			sqlResult.Append(StringTable.GetString(1770418203))
			sqlResult.Append(StringTable.GetString(1770418670))
			sqlResult.Append(StringTable.GetString(1770418638))
			sqlResult.Append(StringTable.GetString(1770426274))
			sqlResult.Append(StringTable.GetString(1770418613) & itemId.ToString)
			rdResult = objDatabase.ExecuteReader(sqlResult.ToString)
		Else
			sqlResult.Append(StringTable.GetString(1770424670))
			sqlResult.Append(StringTable.GetString(1770418567))
			sqlResult.Append(StringTable.GetString(1770418203))
			sqlResult.Append(StringTable.GetString(1770418576))
			sqlResult.Append(StringTable.GetString(1770426274))
			sqlResult.Append(StringTable.GetString(1770418540) & itemId.ToString)
			rdResult = objDatabase.ExecuteReader(sqlResult.ToString)
		End If

		Return rdResult

	End Function

	''' <summary>
	''' Opens the database file that holds the results of an item.
	''' </summary>
	Private Function OpenResultDatabase(ByVal itemId As Integer) As Database

		' The partition file lies next to the data database. Its name is the data database's base
		' name followed by a fixed fragment, the partition number and a second fragment. A failed
		' partition lookup gives partition 0.
		Dim intPartition As Integer = GetResultPartition(itemId)
		Dim strPath As String = mobjDataDatabase.DatabasePath
		Dim strFolder As String = Path.GetDirectoryName(strPath)
		Dim strName As String = Path.GetFileNameWithoutExtension(strPath)

		strName = strName & StringTable.GetString(1770418556) & intPartition.ToString & StringTable.GetString(1770418500)
		strFolder = CFileHelper.CombineRelativePath(strFolder, strName)

		Dim strConnection As String = LocalizedText.BuildConnectionString(strFolder, StringTable.GetString(1770418505))

		Return New FileDatabase(mobjLog, strConnection)

	End Function

	Private Function GetResultPartition(ByVal itemId As Integer) As Integer

		' Stays 0 when the data database returns no row for the item; the failure is logged, not
		' thrown.
		Dim intPartition As Integer = 0
		Dim sqlPartition As New StringBuilder()

		sqlPartition.Append(StringTable.GetString(1770424670))
		sqlPartition.Append(StringTable.GetString(1770418522))
		sqlPartition.Append(StringTable.GetString(1770418203))
		sqlPartition.Append(StringTable.GetString(1770418480))
		sqlPartition.Append(StringTable.GetString(1770426274))
		sqlPartition.Append(StringTable.GetString(1770418540) & itemId.ToString & StringTable.GetString(1770453057))
		sqlPartition.Append(StringTable.GetString(1770422408))
		sqlPartition.Append(StringTable.GetString(1770414939))

		Dim rdPartition As IDataReader = mobjDataDatabase.ExecuteReader(sqlPartition.ToString)

		If rdPartition IsNot Nothing AndAlso rdPartition.Read() Then
			intPartition = Convert.ToInt32(rdPartition.GetValue(0))
		Else
			mobjLog.LogMessage(1, StringTable.GetString(1770418445), itemId)
		End If

		If rdPartition IsNot Nothing Then
			rdPartition.Close()
		End If

		Return intPartition

	End Function

	''' <summary>
	''' Queues a training task for each child of an item.
	''' </summary>
	Private Sub EnqueueChildItems(ByVal parentId As Integer)

		' Child ids are read from the data database and the reader is closed before any training
		' job is inserted.
		Dim sqlChildren As New StringBuilder()
		Dim objChildIds As New List(Of Integer)()

		mobjLog.LogMessage(2, StringTable.GetString(1770418935), parentId.ToString)

		sqlChildren.Append(StringTable.GetString(1770424670))
		sqlChildren.Append(StringTable.GetString(1770418853))
		sqlChildren.Append(StringTable.GetString(1770424626))
		sqlChildren.Append(StringTable.GetString(1770414921))
		sqlChildren.Append(StringTable.GetString(1770426274))
		sqlChildren.Append(StringTable.GetString(1770418857))
		sqlChildren.Append(StringTable.GetString(1770422408))
		sqlChildren.Append(StringTable.GetString(1770418817))
		sqlChildren.Append(StringTable.GetString(1770422408))
		sqlChildren.Append(StringTable.GetString(1770418840) & parentId.ToString & StringTable.GetString(1770453057))

		Dim rdChildren As IDataReader = mobjDataDatabase.ExecuteReader(sqlChildren.ToString)

		objChildIds = New List(Of Integer)()

		While rdChildren IsNot Nothing AndAlso rdChildren.Read()
			objChildIds.Add(Convert.ToInt32(rdChildren.GetValue(0)))
		End While

		If rdChildren IsNot Nothing Then
			rdChildren.Close()
		End If

		mobjLog.LogMessage(2, StringTable.GetString(1770418805), parentId)

		' Each child gets a training job whose parameters text is the parent id, for example "17"
		' for parent 17.
		For Each intChildId As Integer In objChildIds
			EnqueueTask(intChildId, parentId.ToString)
		Next

	End Sub

	''' <summary>
	''' Writes the status of a job to the queue.
	''' </summary>
	Private Sub UpdateJob(ByVal job As ClassifyJob, ByVal transaction As IDbTransaction)

		' Builds an UPDATE for one queue row identified by JobId. The status is always written as
		' its integer value.
		Dim sqlUpdate As New StringBuilder()

		mobjLog.LogMessage(2, StringTable.GetString(1770418778), job.JobType, job.ItemId)

		sqlUpdate.Append(StringTable.GetString(1770418751))
		sqlUpdate.Append(StringTable.GetString(1770428551))
		sqlUpdate.Append(StringTable.GetString(1770418701))
		sqlUpdate.Append(StringTable.GetString(1770421748) & Convert.ToInt32(job.Status).ToString & StringTable.GetString(1770418710))

		' Pending gets an extra fragment and Running gets a start timestamp. Pending and Running
		' share one fragment, and every other status gets an end timestamp in the same date
		' format.
		If job.Status = ClassifyJob.JobStatus.Pending Then
			sqlUpdate.Append(StringTable.GetString(1770418713))
		ElseIf job.Status = ClassifyJob.JobStatus.Running Then
			sqlUpdate.Append(StringTable.GetString(1770419186) & Now.ToString(StringTable.GetString(1770419145)) & StringTable.GetString(1770419107))
		End If

		If job.Status = ClassifyJob.JobStatus.Pending OrElse job.Status = ClassifyJob.JobStatus.Running Then
			sqlUpdate.Append(StringTable.GetString(1770419125))
		Else
			sqlUpdate.Append(StringTable.GetString(1770419086) & Now.ToString(StringTable.GetString(1770419145)) & StringTable.GetString(1770419107))
		End If

		' A positive InstanceId writes this process's mintInstanceId, not the job's own value.
		' Zero or less writes the "no instance" fragment that releases the job.
		If job.InstanceId > 0 Then
			sqlUpdate.Append(StringTable.GetString(1770419044) & mintInstanceId.ToString & StringTable.GetString(1770453057))
		Else
			sqlUpdate.Append(StringTable.GetString(1770419058))
		End If

		sqlUpdate.Append(StringTable.GetString(1770426274))
		sqlUpdate.Append(StringTable.GetString(1770419031) & job.JobId.ToString & StringTable.GetString(1770453057))

		' When transaction is Nothing the command runs without one. TryGetNextJob passes its claim
		' transaction here.
		With mobjControlDatabase.CreateCommand(sqlUpdate.ToString)
			.Transaction = transaction
			.ExecuteNonQuery()
			mobjLog.LogMessage(2, StringTable.GetString(1770418976))
		End With

	End Sub

	''' <summary>
	''' Returns an empty string when the item is not found or the query gives no reader; both cases
	''' are logged with the database path.
	''' </summary>
	Private Function GetItemName(ByVal itemId As Integer) As String

		Dim sqlName As New StringBuilder()
		Dim strName As String = String.Empty

		sqlName.Append(StringTable.GetString(1770424670))
		sqlName.Append(StringTable.GetString(1770424620))
		sqlName.Append(StringTable.GetString(1770424626))
		sqlName.Append(StringTable.GetString(1770424582))
		sqlName.Append(StringTable.GetString(1770419002))
		sqlName.Append(StringTable.GetString(1770425060) & itemId.ToString)

		Dim rdName As IDataReader = mobjDataDatabase.ExecuteReader(sqlName.ToString)

		If rdName IsNot Nothing Then
			If rdName.Read() Then
				strName = rdName.GetValue(0).ToString
			Else
				mobjLog.LogMessage(1, _
				 StringTable.GetString(1770418958), _
				 itemId, mobjDataDatabase.DatabasePath)
			End If
			rdName.Close()
		Else
			mobjLog.LogMessage(1, _
			 StringTable.GetString(1770418958), _
			 itemId, mobjDataDatabase.DatabasePath)
		End If

		Return strName

	End Function

	''' <summary>
	''' Inserts a new job into the queue.
	''' </summary>
	Private Sub InsertJob(ByVal itemId As Integer, ByVal jobType As String, ByVal parameters As String, ByVal priority As Integer)

		' Builds an INSERT for the queue. The database-id column and its value are added under the
		' same mblnLocalMode test, so the column and value lists always match.
		Dim sqlInsert As New StringBuilder()

		sqlInsert.Append(StringTable.GetString(1770428586))
		sqlInsert.Append(StringTable.GetString(1770428551))
		sqlInsert.Append(StringTable.GetString(1770419450))
		If Not mblnLocalMode Then
			sqlInsert.Append(StringTable.GetString(1770419400))
		End If
		sqlInsert.Append(StringTable.GetString(1770419420))
		sqlInsert.Append(StringTable.GetString(1770428448))
		sqlInsert.Append(StringTable.GetString(1770428470) & itemId.ToString & StringTable.GetString(1770418710))
		If Not mblnLocalMode Then
			sqlInsert.Append(mintDatabaseId.ToString & StringTable.GetString(1770418710))
		End If
		' Job type and parameters are passed through EscapeSql. Every new job starts as Pending
		' with the given priority.
		sqlInsert.Append(StringTable.GetString(1770419353) & EscapeSql(jobType) & StringTable.GetString(1770428428) & _
		 EscapeSql(parameters) & StringTable.GetString(1770419297))
		sqlInsert.Append(Convert.ToInt32(ClassifyJob.JobStatus.Pending).ToString & StringTable.GetString(1770419306) & _
		 priority.ToString & StringTable.GetString(1770428917))

		With mobjControlDatabase.CreateCommand(sqlInsert.ToString)
			.ExecuteNonQuery()
		End With

	End Sub

	''' <summary>
	''' Registers this instance in the instance table.
	''' </summary>
	Private Sub RegisterInstance()

		Dim sqlInsert As New StringBuilder()

		' The new id is the highest existing instance id plus one.
		mintInstanceId = GetNextInstanceId()

		' The row records the host name and the current time in the shared date format used by the
		' heartbeat and stale-instance checks.
		Dim strHostName As String = System.Net.Dns.GetHostName()

		mobjLog.LogMessage(2, StringTable.GetString(1770419269), strHostName, mintInstanceId.ToString)

		sqlInsert.Append(StringTable.GetString(1770428586))
		sqlInsert.Append(StringTable.GetString(1770419236))
		sqlInsert.Append(StringTable.GetString(1770419251))
		sqlInsert.Append(StringTable.GetString(1770419216) & mintInstanceId.ToString & StringTable.GetString(1770419680) & _
		 strHostName & StringTable.GetString(1770447879) & Now.ToString(StringTable.GetString(1770419145)) & _
		 StringTable.GetString(1770419691))

		With mobjControlDatabase.CreateCommand(sqlInsert.ToString)
			.ExecuteNonQuery()
		End With

	End Sub

	Private Sub UnregisterInstance()

		' Running jobs are released before the instance row is deleted, while the id still
		' identifies them.
		ResetInstanceJobs(mintInstanceId)
		DeleteInstance(mintInstanceId)

	End Sub

	''' <summary>
	''' Updates the time stamp of this instance, at most once a minute.
	''' </summary>
	Private Sub UpdateHeartbeat()

		' The first call writes right away and starts the stopwatch. Later calls write only once
		' 60000 ms have passed; for example, calls at 0 s, 20 s and 70 s write at 0 s and 70 s.
		If mobjHeartbeatStopwatch.IsRunning Then
			If mobjHeartbeatStopwatch.ElapsedMilliseconds < 60000 Then
				Return
			End If
			mobjHeartbeatStopwatch.Reset()
		End If

		mobjHeartbeatStopwatch.Start()

		Dim sqlUpdate As New StringBuilder()

		sqlUpdate.Append(StringTable.GetString(1770419698))
		sqlUpdate.Append(StringTable.GetString(1770419236))
		sqlUpdate.Append(StringTable.GetString(1770418701))
		sqlUpdate.Append(StringTable.GetString(1770419649) & Now.ToString(StringTable.GetString(1770419145)) & StringTable.GetString(1770419676))
		sqlUpdate.Append(StringTable.GetString(1770426274))
		sqlUpdate.Append(StringTable.GetString(1770419623) & mintInstanceId.ToString)

		With mobjControlDatabase.CreateCommand(sqlUpdate.ToString)
			.ExecuteNonQuery()
		End With

	End Sub

	''' <summary>
	''' Removes the instances that stopped reporting and frees their jobs.
	''' </summary>
	Private Sub CleanupStaleInstances()

		Dim sqlInstances As New StringBuilder()
		' An instance counts as stale when its stored time is older than now minus one hour, using
		' the same date format as the heartbeat.
		Dim tsTimeout As TimeSpan = TimeSpan.FromHours(1)
		Dim objInstanceIds As New List(Of Integer)()

		mobjLog.LogMessage(2, StringTable.GetString(1770419626))

		sqlInstances.Append(StringTable.GetString(1770424670))
		sqlInstances.Append(StringTable.GetString(1770419603))
		sqlInstances.Append(StringTable.GetString(1770424626))
		sqlInstances.Append(StringTable.GetString(1770419236))
		sqlInstances.Append(StringTable.GetString(1770426274))
		sqlInstances.Append(StringTable.GetString(1770419566) & Now.Subtract(tsTimeout).ToString(StringTable.GetString(1770419145)) & _
		 StringTable.GetString(1770419676))

		Dim objCommand As IDbCommand = mobjControlDatabase.CreateCommand(sqlInstances.ToString)
		Dim rdInstances As IDataReader = objCommand.ExecuteReader()

		If rdInstances IsNot Nothing Then
			While rdInstances.Read()
				objInstanceIds.Add(Convert.ToInt32(rdInstances.GetValue(0)))
			End While
			rdInstances.Close()
		End If

		If objInstanceIds.Count > 0 Then
			' Each stale instance has its running jobs returned to Pending before its row is
			' deleted.
			For Each intInstanceId As Integer In objInstanceIds
				ResetInstanceJobs(intInstanceId)
				DeleteInstance(intInstanceId)
			Next
		End If

		' Afterwards, running jobs matched by ResetOrphanJobs are returned to Pending whether or
		' not a stale instance was found.
		ResetOrphanJobs()

	End Sub

	''' <summary>
	''' Running jobs of one instance are set back to Pending. The double Convert round-trip gives
	''' the same integer text as a single conversion.
	''' </summary>
	Private Sub ResetInstanceJobs(ByVal instanceId As Integer)

		Dim sqlUpdate As New StringBuilder()

		mobjLog.LogMessage(2, StringTable.GetString(1770419527), instanceId.ToString)

		sqlUpdate.Append(StringTable.GetString(1770419698))
		sqlUpdate.Append(StringTable.GetString(1770428551))
		sqlUpdate.Append(StringTable.GetString(1770418701))
		sqlUpdate.Append(StringTable.GetString(1770419501) & _
		 Convert.ToInt32(Convert.ToInt32(ClassifyJob.JobStatus.Pending).ToString).ToString & StringTable.GetString(1770418710))
		sqlUpdate.Append(StringTable.GetString(1770419519))
		sqlUpdate.Append(StringTable.GetString(1770419478))
		sqlUpdate.Append(StringTable.GetString(1770419944))
		sqlUpdate.Append(StringTable.GetString(1770426274))
		sqlUpdate.Append(StringTable.GetString(1770419906) & instanceId.ToString & StringTable.GetString(1770453057))
		sqlUpdate.Append(StringTable.GetString(1770422408))
		sqlUpdate.Append(StringTable.GetString(1770419501) & _
		 Convert.ToInt32(Convert.ToInt32(ClassifyJob.JobStatus.Running).ToString).ToString & StringTable.GetString(1770453057))

		With mobjControlDatabase.CreateCommand(sqlUpdate.ToString)
			.ExecuteNonQuery()
		End With

	End Sub

	''' <summary>
	''' Sets matching running jobs back to Pending and writes the same "no instance" fragment that
	''' UpdateJob uses.
	''' </summary>
	Private Sub ResetOrphanJobs()

		Dim sqlUpdate As New StringBuilder()

		mobjLog.LogMessage(2, StringTable.GetString(1770419929))

		sqlUpdate.Append(StringTable.GetString(1770419698))
		sqlUpdate.Append(StringTable.GetString(1770428551))
		sqlUpdate.Append(StringTable.GetString(1770418701))
		sqlUpdate.Append(StringTable.GetString(1770421748) & _
		 Convert.ToInt32(Convert.ToInt32(ClassifyJob.JobStatus.Pending).ToString).ToString & StringTable.GetString(1770418710))
		sqlUpdate.Append(StringTable.GetString(1770419519))
		sqlUpdate.Append(StringTable.GetString(1770419478))
		sqlUpdate.Append(StringTable.GetString(1770419058))
		sqlUpdate.Append(StringTable.GetString(1770426274))
		sqlUpdate.Append(StringTable.GetString(1770419899))
		sqlUpdate.Append(StringTable.GetString(1770419842))
		sqlUpdate.Append(StringTable.GetString(1770419815))
		sqlUpdate.Append(StringTable.GetString(1770414832))
		sqlUpdate.Append(StringTable.GetString(1770414799))
		sqlUpdate.Append(StringTable.GetString(1770419827))
		sqlUpdate.Append(StringTable.GetString(1770425742))
		sqlUpdate.Append(StringTable.GetString(1770419798))
		sqlUpdate.Append(StringTable.GetString(1770419803))
		sqlUpdate.Append(StringTable.GetString(1770414770))
		sqlUpdate.Append(StringTable.GetString(1770422408))
		sqlUpdate.Append(StringTable.GetString(1770419501) & _
		 Convert.ToInt32(Convert.ToInt32(ClassifyJob.JobStatus.Running).ToString).ToString & StringTable.GetString(1770453057))

		mobjControlDatabase.ExecuteNonQuery(sqlUpdate.ToString)

	End Sub

	''' <summary>
	''' Deletes one row from the instance table by id.
	''' </summary>
	Private Sub DeleteInstance(ByVal instanceId As Integer)

		Dim sqlDelete As New StringBuilder()

		mobjLog.LogMessage(2, StringTable.GetString(1770419772), instanceId.ToString)

		sqlDelete.Append(StringTable.GetString(1770419734))
		sqlDelete.Append(StringTable.GetString(1770419236))
		sqlDelete.Append(StringTable.GetString(1770426274))
		sqlDelete.Append(StringTable.GetString(1770420195) & instanceId.ToString & StringTable.GetString(1770453057))

		mobjControlDatabase.ExecuteNonQuery(sqlDelete.ToString)

	End Sub

	''' <summary>
	''' An empty table gives NULL, which is treated as 0, so the first instance gets id 1. With a
	''' highest id of 4, the result is 5.
	''' </summary>
	Private Function GetNextInstanceId() As Integer

		Dim sqlMax As New StringBuilder()
		Dim intId As Integer = 0

		sqlMax.Append(StringTable.GetString(1770424670))
		sqlMax.Append(StringTable.GetString(1770420215))
		sqlMax.Append(StringTable.GetString(1770424626))
		sqlMax.Append(StringTable.GetString(1770419236))

		Dim rdMax As IDataReader = mobjControlDatabase.ExecuteReader(sqlMax.ToString)

		If rdMax IsNot Nothing Then
			If rdMax.Read() AndAlso Not IsDBNull(rdMax.GetValue(0)) Then
				intId = Convert.ToInt32(rdMax.GetValue(0))
			End If
			rdMax.Close()
		End If

		intId += 1

		Return intId

	End Function

	''' <summary>
	''' Sets the tray icon text, shortened to the allowed length.
	''' </summary>
	Private Sub SetTrayText(ByVal text As String, ByVal detail As String)

		' Text over 63 characters is cut to 63 and the detail is dropped. When text plus detail
		' fit, they are joined as they are.
		Dim intLength As Integer = text.Length
		Dim strText As String

		If intLength > C_MAX_CLASSIFIER_BUFFER Then
			strText = text.Substring(0, C_MAX_CLASSIFIER_BUFFER)
		Else
			Dim intDetailLength As Integer = detail.Length
			If intLength + intDetailLength > C_MAX_CLASSIFIER_BUFFER Then
				strText = text
				' A long detail keeps its start and end around a separator fragment. For example,
				' text of 50 and detail of 30 leave 13 free. Convert.ToInt32(6.5) rounds to 6, so
				' 4 leading and 4 trailing characters are kept.
				Dim intFree As Integer = C_MAX_CLASSIFIER_BUFFER - intLength
				If intDetailLength > 5 Then
					strText = strText & detail.Substring(0, Convert.ToInt32(intFree / 2) - 2) & StringTable.GetString(1770420166) & _
					 detail.Substring(intDetailLength - Convert.ToInt32(intFree / 2) + 2)
				End If
			Else
				strText = text & detail
			End If
		End If

		m_objNotifyIcon.Text = strText

	End Sub

	''' <summary>
	''' Passes the request to the engine; ProcessBatch calls it before reading items.
	''' </summary>
	Private Sub LoadCategories()

		mobjLog.LogMessage(2, StringTable.GetString(1770420168))

		m_Classifier.LoadCategories()

	End Sub

	Private Sub LoadDictionary()

		mobjLog.LogMessage(2, StringTable.GetString(1770420142))

		m_Classifier.LoadDictionary()

	End Sub

	''' <summary>
	''' Deletes queue rows matched by the fragments below. Outside local mode it is limited to the
	''' current data database id, and the given job id is appended as the last condition. The number
	''' of affected rows is logged.
	''' </summary>
	Private Sub DeleteRelatedJobs(ByVal jobId As Integer)

		Dim sqlDelete As New StringBuilder()

		mobjLog.LogMessage(2, StringTable.GetString(1770420098))

		sqlDelete.Append(StringTable.GetString(1770419734))
		sqlDelete.Append(StringTable.GetString(1770428551))
		sqlDelete.Append(StringTable.GetString(1770426274))
		sqlDelete.Append(StringTable.GetString(1770419899))
		sqlDelete.Append(StringTable.GetString(1770420068))
		sqlDelete.Append(StringTable.GetString(1770420037))
		sqlDelete.Append(StringTable.GetString(1770420047))
		sqlDelete.Append(StringTable.GetString(1770420037))
		sqlDelete.Append(StringTable.GetString(1770420015))
		sqlDelete.Append(StringTable.GetString(1770414770))
		If Not mblnLocalMode Then
			sqlDelete.Append(StringTable.GetString(1770415014))
			sqlDelete.Append(StringTable.GetString(1770415028) & mintDatabaseId.ToString & StringTable.GetString(1770453057))
		End If
		sqlDelete.Append(StringTable.GetString(1770415014))
		sqlDelete.Append(StringTable.GetString(1770419977) & jobId.ToString & StringTable.GetString(1770453057))

		Dim intRows As Integer = mobjControlDatabase.ExecuteNonQuery(sqlDelete.ToString)

		mobjLog.LogMessage(2, StringTable.GetString(1770408167), intRows)

	End Sub

	Private Sub ConnectDatabases()

		' The local-mode flag is set before OpenDatabases, which uses it to choose between the
		' local and the remote set-up.
		Dim strConnection As String = AppEnvironment.GetConnectionString(False, String.Empty)

		mblnLocalMode = AppEnvironment.IsStandalone()

		OpenDatabases(strConnection)

		' Reached only when OpenDatabases did not throw, so a failed connect leaves the worker
		' disconnected.
		mblnConnected = True

	End Sub

	Private Sub OpenDatabases(ByVal connection As String)

		mobjLog.LogMessage(2, StringTable.GetString(1770408141))

		' An empty or whitespace connection string throws. Initialize and the pipe reconnect
		' command catch this and report failure.
		If connection.Trim.Length = 0 Then
			mobjLog.LogMessage(1, StringTable.GetString(1770408158))
			Throw New Exception(StringTable.GetString(1770408158))
		End If

		If mblnLocalMode Then
			OpenLocalDatabases(connection)
		Else
			OpenRemoteDatabases(connection)
		End If

	End Sub

	Private Sub OpenLocalDatabases(ByVal connection As String)

		' In local mode the control and data databases share one connection string. Each is
		' reopened only when its stored string differs from the new one.
		If mobjControlDatabase Is Nothing Then
			mobjControlDatabase = New LocalDatabase(connection)
			mobjLog.LogMessage(2, StringTable.GetString(1770408121), mobjControlDatabase.DatabasePath)
		ElseIf Not mobjControlDatabase.GetConnectionString().Equals(connection) Then
			mobjControlDatabase.Close()
			mobjControlDatabase = New LocalDatabase(connection)
			mobjLog.LogMessage(2, StringTable.GetString(1770408121), mobjControlDatabase.DatabasePath)
		End If

		If mobjDataDatabase Is Nothing Then
			mobjDataDatabase = New LocalDatabase(connection)
			mobjLog.LogMessage(2, StringTable.GetString(1770408036), mobjDataDatabase.DatabasePath)
		ElseIf Not mobjDataDatabase.GetConnectionString().Equals(connection) Then
			mobjDataDatabase.Close()
			mobjDataDatabase = New LocalDatabase(connection)
			mobjLog.LogMessage(2, StringTable.GetString(1770408036), mobjDataDatabase.DatabasePath)
		End If

		' A stored pause setting can turn processing off. A pause set from the menu is never
		' turned back on here.
		If mblnProcessingEnabled Then
			mblnProcessingEnabled = Not ReadPauseSetting()
		End If

		m_Classifier.SetSourceDatabase(connection)
		m_Classifier.SetTargetDatabase(connection)

	End Sub

	Private Sub OpenRemoteDatabases(ByVal connection As String)

		' The engine reads from the connection as given and writes to a file database built from
		' it plus a fixed fragment.
		m_Classifier.SetSourceDatabase(connection)

		If mobjDataDatabase Is Nothing Then
			mobjDataDatabase = New FileDatabase(mobjLog, LocalizedText.BuildConnectionString(connection, StringTable.GetString(1770418505)))
			mobjLog.LogMessage(2, StringTable.GetString(1770408004), mobjDataDatabase.DatabasePath)
		ElseIf Not mobjDataDatabase.DatabasePath.Equals(connection) Then
			mobjDataDatabase.Close()
			mobjDataDatabase = New FileDatabase(mobjLog, LocalizedText.BuildConnectionString(connection, StringTable.GetString(1770418505)))
			mobjLog.LogMessage(2, StringTable.GetString(1770408028), mobjDataDatabase.DatabasePath)
		End If

		m_Classifier.SetTargetDatabase(LocalizedText.BuildConnectionString(connection, StringTable.GetString(1770418505)))

		Dim strFolder As String = AppEnvironment.GetDataFolder()

		' The control database is a SqlDatabase at a fixed file name in the data folder, not at
		' the given connection.
		connection = StringTable.GetString(1770424505) & Path.Combine(strFolder, StringTable.GetString(1770407984)) & StringTable.GetString(1770449887)

		If mobjControlDatabase Is Nothing Then
			mobjControlDatabase = New SqlDatabase(connection)
			mobjLog.LogMessage(2, StringTable.GetString(1770407948), connection)
		ElseIf Not mobjControlDatabase.GetConnectionString().Equals(connection) Then
			mobjControlDatabase.Close()
			mobjControlDatabase = New SqlDatabase(connection)
			mobjLog.LogMessage(2, StringTable.GetString(1770408430), connection)
		End If

		' The id is looked up after both databases are open, because it matches the data database
		' path against the control database.
		mintDatabaseId = GetDatabaseId()

		m_Classifier.SetControlDatabase(connection)

	End Sub

	''' <summary>
	''' Renames a data database in the database table.
	''' </summary>
	Private Sub RenameDatabase(ByVal oldName As String, ByVal newName As String)

		' The earlier cancel flag is saved and restored in Finally, whatever happens.
		Dim blnCancelRequested As Boolean = mblnCancelRequested
		Dim sqlUpdate As New StringBuilder()

		mobjLog.LogMessage(2, StringTable.GetString(1770408404), oldName, newName)

		If mblnLocalMode Then
			mobjLog.LogMessage(1, StringTable.GetString(1770408372))
			Return
		End If

		Dim strFolder As String
		Dim strConnection As String
		Dim blnWasOpen As Boolean = True

		Try

			' Without a usable control connection, a temporary one is opened at the same fixed
			' path and closed again afterwards. The cancel flag is set meanwhile, which stops the
			' worker's inner loop.
			If Not mblnConnected Or mobjControlDatabase Is Nothing Then
				mblnCancelRequested = True
				strFolder = AppEnvironment.GetDataFolder()
				strConnection = StringTable.GetString(1770424505) & Path.Combine(strFolder, StringTable.GetString(1770407984)) & StringTable.GetString(1770449887)
				mobjControlDatabase = New SqlDatabase(strConnection)
				mobjLog.LogMessage(2, StringTable.GetString(1770407948), strConnection)
				blnWasOpen = False
			End If

			' Names are lower-cased to match GetDatabaseId, which stores and looks up lower-cased
			' paths.
			oldName = oldName.ToLower
			newName = newName.ToLower

			sqlUpdate.Append(StringTable.GetString(1770418751))
			sqlUpdate.Append(StringTable.GetString(1770408293))
			sqlUpdate.Append(StringTable.GetString(1770418701))
			sqlUpdate.Append(StringTable.GetString(1770408305) & EscapeSql(newName) & StringTable.GetString(1770419676))
			sqlUpdate.Append(StringTable.GetString(1770426274))
			sqlUpdate.Append(StringTable.GetString(1770408305) & EscapeSql(oldName) & StringTable.GetString(1770419676))

			mobjControlDatabase.ExecuteNonQuery(sqlUpdate.ToString)

			If Not blnWasOpen AndAlso mobjControlDatabase IsNot Nothing Then
				mobjLog.LogMessage(2, StringTable.GetString(1770408259), mobjControlDatabase.GetConnectionString())
				mobjControlDatabase.Close()
			End If

		Catch ex As Exception

			mobjLog.LogMessage(1, StringTable.GetString(1770408239), ex)

		Finally

			mblnCancelRequested = blnCancelRequested

		End Try

	End Sub

	Private Sub CreateDatabaseTable()

		Dim sqlCreate As New StringBuilder()

		' The database table is not created in local mode.
		If mblnLocalMode Then
			mobjLog.LogMessage(1, StringTable.GetString(1770408204))
			Return
		End If

		mobjLog.LogMessage(2, StringTable.GetString(1770408699))

		sqlCreate.Append(StringTable.GetString(1770425534))
		sqlCreate.Append(StringTable.GetString(1770408664))
		sqlCreate.Append(StringTable.GetString(1770408631))
		sqlCreate.Append(StringTable.GetString(1770408561))
		sqlCreate.Append(StringTable.GetString(1770425742))

		mobjControlDatabase.ExecuteNonQuery(sqlCreate.ToString)

	End Sub

	''' <summary>
	''' Returns the id of the data database, registering it when missing.
	''' </summary>
	Private Function GetDatabaseId() As Integer

		' Local mode has no database table, so -1 is returned right away.
		If mblnLocalMode Then
			mobjLog.LogMessage(1, StringTable.GetString(1770408539))
			Return -1
		End If

		Dim intId As Integer = -1
		Dim sqlSelect As New StringBuilder()
		' Lower-casing the path makes the lookup ignore case differences in the file path.
		Dim strPath As String = mobjDataDatabase.DatabasePath.ToLower

		mobjLog.LogMessage(3, StringTable.GetString(1770408456))

		Dim rdId As IDataReader

		Try

			sqlSelect.Append(StringTable.GetString(1770424670))
			sqlSelect.Append(StringTable.GetString(1770408935))
			sqlSelect.Append(StringTable.GetString(1770424626))
			sqlSelect.Append(StringTable.GetString(1770408293))
			sqlSelect.Append(StringTable.GetString(1770426274))
			sqlSelect.Append(StringTable.GetString(1770408948) & EscapeSql(strPath) & StringTable.GetString(1770419353))

			rdId = mobjControlDatabase.ExecuteReader(sqlSelect.ToString)

			If rdId IsNot Nothing Then
				If rdId.Read() Then
					intId = Convert.ToInt32(rdId.GetValue(0))
				End If
				rdId.Close()
			End If

			' When no row exists, the path is inserted and the same SELECT runs again to read the
			' new id. On error the result stays -1.
			If intId = -1 Then

				mobjLog.LogMessage(3, StringTable.GetString(1770408896))

				mobjControlDatabase.ExecuteNonQuery(StringTable.GetString(1770408864) & EscapeSql(strPath) & StringTable.GetString(1770419691))

				rdId = mobjControlDatabase.ExecuteReader(sqlSelect.ToString)

				If rdId IsNot Nothing Then
					If rdId.Read() Then
						intId = Convert.ToInt32(rdId.GetValue(0))
					End If
					rdId.Close()
				End If

				mobjLog.LogMessage(3, StringTable.GetString(1770408853), intId)

			End If

		Catch ex As Exception

			mobjLog.LogMessage(1, _
			 StringTable.GetString(1770414977), _
			 ex.ToString)

		End Try

		mobjLog.LogMessage(3, StringTable.GetString(1770408800), intId)

		Return intId

	End Function

	''' <summary>
	''' Processes a request received over the named pipe.
	''' </summary>
	Private Sub PipeServer_MessageReceived(ByVal message As String, ByRef response As String) Handles m_namedPipeServer.MessageReceived

		' Runs on the pipe server's thread, alongside the queue worker, and sets the reply through
		' the ByRef response.
		mobjLog.LogMessage(2, StringTable.GetString(1770408768), message)

		' The message is trimmed and lower-cased before matching, so parameters such as text to
		' classify or database names arrive lower-cased too.
		message = message.Trim.ToLower

		Dim blnRecognized As Boolean = True

		If message.Equals(StringTable.GetString(1770430179)) Then

			' StopService is queued on the thread pool so this handler can send its reply before
			' the process is killed.
			If mblnRunning Then
				Dim objWaitCallback As New WaitCallback(AddressOf StopService)
				ThreadPool.QueueUserWorkItem(objWaitCallback)
			End If

			response = StringTable.GetString(1770436477)

		ElseIf message.Equals(StringTable.GetString(1770408745)) Then

			' Shortens only a wait already in progress: ProcessQueue clears this flag just before
			' each wait.
			mblnSkipWait = True
			response = StringTable.GetString(1770436477)

		ElseIf message.StartsWith(StringTable.GetString(1770408755)) Then

			mobjLog.LogMessage(2, StringTable.GetString(1770408704), message)

			' Classification is refused in a non-zero worker mode or when the engine is not
			' loaded. The message must have exactly three ';' parts, so "<cmd>;12;some text"
			' classifies for item 12.
			If AppEnvironment.GetWorkerMode() <> 0 Then
				mobjLog.LogMessage(1, StringTable.GetString(1770409191))
				response = String.Empty
			ElseIf m_Classifier.IsLoaded() Then
				Dim strParameters() As String = message.Split(";"c)
				' Text that itself contains ';' gives more than three parts and is rejected with
				' an empty reply.
				If strParameters.Length <> 3 Then
					response = String.Empty
					mobjLog.LogMessage(1, StringTable.GetString(1770409210), message)
				Else
					Dim intItemId As Integer = Convert.ToInt32(strParameters(1))
					Dim strText As String = strParameters(2)
					response = ClassifyItem(intItemId, strText)
				End If
			Else
				response = String.Empty
				mobjLog.LogMessage(1, StringTable.GetString(1770409121))
			End If

			mobjLog.LogMessage(2, StringTable.GetString(1770409108), response)

		ElseIf message.StartsWith(StringTable.GetString(1770426858)) Then

			mobjLog.LogMessage(3, StringTable.GetString(1770409064))

			' Replies in priority order: worker-mode refusal, then "rebuild pending" when pending
			' rebuild jobs exist, then a loaded reply, otherwise the engine's own status.
			If AppEnvironment.GetWorkerMode() <> 0 Then
				mobjLog.LogMessage(1, StringTable.GetString(1770409191))
				response = StringTable.GetString(1770409044)
			ElseIf CountRecords(ClassifyJob.JobStatus.Pending, StringTable.GetString(1770414291)) > 0 Then
				mobjLog.LogMessage(2, StringTable.GetString(1770409055))
				response = StringTable.GetString(1770409020)
			ElseIf m_Classifier.IsLoaded() Then
				response = StringTable.GetString(1770423531)
			Else
				response = m_Classifier.GetStatus().ToString
			End If

			mobjLog.LogMessage(2, StringTable.GetString(1770408967), response)

		ElseIf message.StartsWith(StringTable.GetString(1770409443)) Then

			' Expects "<cmd>;<itemId>" and replies with the engine's result for that item.
			Dim strParameters() As String = message.Split(";"c)
			If strParameters.Length <> 2 Then
				response = StringTable.GetString(1770409470)
				mobjLog.LogMessage(1, StringTable.GetString(1770409414), message)
			Else
				Dim intItemId As Integer = Convert.ToInt32(strParameters(1))
				response = m_Classifier.GetResult(intItemId).ToString
			End If

		ElseIf message.StartsWith(StringTable.GetString(1770409387)) Then

			Dim strParameters() As String = message.Split(";"c)
			If strParameters.Length <> 3 Then
				response = StringTable.GetString(1770426950)
				mobjLog.LogMessage(1, StringTable.GetString(1770409345), message)
			Else
				Dim intItemId As Integer = Convert.ToInt32(strParameters(1))
				' Convert.ToBoolean accepts only "true" or "false", ignoring case; anything else
				' throws out of this handler.
				Dim blnValue As Boolean = Convert.ToBoolean(strParameters(2))
				response = m_Classifier.UpdateItem(intItemId, blnValue).ToString
			End If

		ElseIf message.Equals(StringTable.GetString(1770429058)) Then

			' The reply is set to success first and replaced on failure. Reconnecting repeats the
			' database part of start-up without ReleaseResources.
			response = StringTable.GetString(1770436477)

			Try

				ConnectDatabases()
				InitializeDatabase()
				CheckEngineLoaded()

			Catch ex As Exception

				mobjLog.LogMessage(1, StringTable.GetString(1770409333), ex)
				response = StringTable.GetString(1770426950)

			End Try

		ElseIf message.Equals(StringTable.GetString(1770429018)) Then

			response = StringTable.GetString(1770436477)

			Try

				' The flag stops ProcessBatch and the worker loop. The engine and importer are
				' also asked to cancel.
				mblnCancelRequested = True

				m_Classifier.Cancel()

				If mobjFileImporter IsNot Nothing Then
					mobjFileImporter.Cancel()
				End If

				Dim intSeconds As Integer = 5

				' Waits up to five one-second steps for the current job to finish before the
				' resources are released anyway.
				Do While intSeconds > 0 AndAlso mblnBusy
					mobjLog.LogMessage(2, StringTable.GetString(1770409297), intSeconds.ToString)
					Application.DoEvents()
					Thread.Sleep(1000)
					intSeconds -= 1
				Loop

				If mblnBusy Then
					mobjLog.LogMessage(2, StringTable.GetString(1770409236))
				End If

				' Closes the databases and unloads the engine, which leaves the worker
				' disconnected until a reconnect command arrives.
				ReleaseResources()

			Catch ex As Exception

				mobjLog.LogMessage(1, StringTable.GetString(1770409686), ex)
				response = StringTable.GetString(1770426950)

			Finally

				' Cleared in every case so later jobs are not treated as cancelled.
				mblnCancelRequested = False

			End Try

		ElseIf message.Equals(StringTable.GetString(1770429869)) Then

			response = StringTable.GetString(1770436477)

			Try

				FlushQueue()

			Catch ex As Exception

				mobjLog.LogMessage(1, StringTable.GetString(1770409663), ex)
				response = StringTable.GetString(1770426950)

			End Try

		ElseIf message.StartsWith(StringTable.GetString(1770409580)) Then

			response = StringTable.GetString(1770436477)

			' Expects "<cmd>;<itemId>;<parameters>" and queues a training job with those
			' parameters.
			Dim strParameters() As String = message.Split(";"c)
			If strParameters.Length <> 3 Then
				mobjLog.LogMessage(1, StringTable.GetString(1770409596), message)
				response = StringTable.GetString(1770426950)
			Else
				Dim intItemId As Integer = Convert.ToInt32(strParameters(1))
				Dim strTaskParameters As String = strParameters(2)
				EnqueueTask(intItemId, strTaskParameters)
			End If

		ElseIf message.Equals(StringTable.GetString(1770430311)) Then

			response = StringTable.GetString(1770436477)
			' Queues the batch job that ExecuteJob sends to ProcessBatch.
			QueueShutdownTask()

		ElseIf message.StartsWith(StringTable.GetString(1770409562)) Then

			response = StringTable.GetString(1770436477)

			' Expects "<cmd>;<itemId>" and queues an import job for that item.
			Dim strParameters() As String = message.Split(";"c)
			If strParameters.Length <> 2 Then
				mobjLog.LogMessage(1, StringTable.GetString(1770409523), message)
				response = StringTable.GetString(1770426950)
			Else
				Dim intItemId As Integer = Convert.ToInt32(strParameters(1))
				EnqueueTaskById(intItemId)
			End If

		ElseIf message.Equals(StringTable.GetString(1770426487)) Then

			response = ComputeProgressPercent().ToString

		ElseIf message.StartsWith(StringTable.GetString(1770409952)) Then

			response = StringTable.GetString(1770436477)

			' Expects "<cmd>;<old>;<new>"; RenameDatabase lower-cases both names again itself.
			Try

				Dim strParameters() As String = message.Split(";"c)
				If strParameters.Length <> 3 Then
					mobjLog.LogMessage(1, StringTable.GetString(1770409969), message)
					response = StringTable.GetString(1770426950)
				Else
					Dim strOldName As String = strParameters(1)
					Dim strNewName As String = strParameters(2)
					RenameDatabase(strOldName, strNewName)
				End If

			Catch ex As Exception

				mobjLog.LogMessage(1, StringTable.GetString(1770409901), ex)
				response = StringTable.GetString(1770426950)

			End Try

		ElseIf message.Equals(StringTable.GetString(1770428683)) Then

			' Replies with a fixed string and changes no state.
			response = StringTable.GetString(1770427207)

		Else

			mobjLog.LogMessage(1, StringTable.GetString(1770427208), message)
			blnRecognized = False
			' Only unrecognised commands in a row count. The eleventh stops the service through
			' the thread pool, as the stop command does.
			mintUnknownCommands += 1

			If mintUnknownCommands > 10 Then
				mobjLog.LogMessage(1, StringTable.GetString(1770409870), mintUnknownCommands)
				If mblnRunning Then
					Dim objWaitCallback As New WaitCallback(AddressOf StopService)
					ThreadPool.QueueUserWorkItem(objWaitCallback)
				End If
			End If

		End If

		' Any recognised command, even a malformed one, resets the unknown-command count.
		If blnRecognized Then
			mintUnknownCommands = 0
		End If

	End Sub

	''' <summary>
	''' Sets the current culture for the current thread.
	''' </summary>
	''' <param name="CultureId">Represent the locale CultureId.</param>
	Private Sub SetApplicationCulture(ByVal CultureId As String)

		' Both culture and UI culture are set on the calling thread only, so StartService and
		' ProcessQueue each call this. An invalid culture name throws and is logged.
		Try

			If Not String.IsNullOrEmpty(CultureId) Then

				Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(CultureId)
				Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(CultureId)

				Return
			End If

			mobjLog.LogMessage(2, StringTable.GetString(1770409794))

		Catch ex As Exception

			mobjLog.LogMessage(1, StringTable.GetString(1770409782), ex)

		End Try

	End Sub

	''' <summary>
	''' Reads whether processing is switched off in the data database.
	''' </summary>
	Private Function ReadPauseSetting() As Boolean

		' Returns True only when the first column of the first row equals 1. No row, no reader, a
		' NULL value or an error all give False.
		Dim sqlSetting As New StringBuilder()
		Dim blnResult As Boolean = False

		sqlSetting.Append(StringTable.GetString(1770424670))
		sqlSetting.Append(StringTable.GetString(1770409737))
		sqlSetting.Append(StringTable.GetString(1770424626))
		sqlSetting.Append(StringTable.GetString(1770409758))
		sqlSetting.Append(StringTable.GetString(1770419002))
		sqlSetting.Append(StringTable.GetString(1770406123))

		Try

			' The Using block disposes the reader once the value is read, even when conversion
			' throws.
			Using rdSetting As IDataReader = mobjDataDatabase.ExecuteReader(sqlSetting.ToString)

				If rdSetting IsNot Nothing Then
					If rdSetting.Read() Then
						blnResult = Convert.ToInt32(rdSetting.GetValue(0)) = 1
						If blnResult Then
							mobjLog.LogMessage(2, StringTable.GetString(1770406102))
						End If
					Else
						mobjLog.LogMessage(3, StringTable.GetString(1770405988))
					End If
				Else
					mobjLog.LogMessage(3, StringTable.GetString(1770405964))
				End If

			End Using

		Catch ex As Exception

			mobjLog.LogMessage(1, StringTable.GetString(1770405927), ex)

		End Try

		Return blnResult

	End Function

	''' <summary>
	''' Doubles the single quotes of a value that is written into SQL text.
	''' </summary>
	Private Shared Function EscapeSql(ByVal value As String) As String

		' Nothing is returned unchanged. Each single quote is doubled, so "it's" becomes "it''s"
		' inside a quoted SQL literal.
		If value Is Nothing Then
			Return value
		End If

		Return value.Replace("'", "''")

	End Function

#End Region

End Class
