' Runs a job queue stored in a database from a tray icon, with a named-pipe command channel
' alongside it. StartApplication builds the controller and opens the classifier and data-storage
' databases through InitializeServices. It then registers the controller in StartProcessing and
' starts ProcessQueue on a background thread before entering the message loop. ProcessQueue claims
' one queued job at a time through GetNextJob, dispatches it by type in RunJob and writes the
' outcome back with UpdateJob; some job types queue further jobs through InsertJob, so one run
' fans out into per-record and per-step jobs. The pipe handler, the tray menu and the queue thread
' share the flags m_blnIsRunning, m_blnDatabasesOpen, m_blnProcessingJob and
' m_blnTerminateEventRequested, and every exit ends in ShutDown, which returns this controller's
' claimed jobs to the queue and kills the process.
Imports System.Text
Imports System.IO
Imports System.Threading
Imports System.Net
Imports System.Globalization
Imports System.Security.Cryptography

''' <summary>
''' Tray controller which processes the classifier job queue
''' </summary>
Friend NotInheritable Class ClassifierTray

    ''' <summary>
    ''' Declaration for the status message callback event
    ''' </summary>
    ''' <param name="strMessage"></param>
    Public Delegate Sub MessageHandler(ByVal strMessage As String)
    ''' <summary>
    ''' Declaration for the percent done callback event
    ''' </summary>
    ''' <param name="intPercentDone"></param>
    Public Delegate Sub ProgressHandler(ByVal intPercentDone As Integer)

    ''' <summary>
    ''' Event for status messages
    ''' </summary>
    Public Event statusMessage As MessageHandler
    ''' <summary>
    ''' Event for the percentage of jobs done
    ''' </summary>
    Public Event percentDone As ProgressHandler

    ''' <summary>
    ''' The NotifyIcon object.
    ''' </summary>
    Private WithEvents m_objNotifyIcon As NotifyIcon
    ''' <summary>
    ''' The pop-up menu
    ''' </summary>
    Private WithEvents m_objMainMenu As ContextMenu
    Private WithEvents m_mnuSep1 As ToolStripSeparator
    ''' <summary>
    ''' The classifier
    ''' </summary>
    Private WithEvents m_Classifier As ClassifierClient
    ''' <summary>
    ''' The named pipe server object
    ''' </summary>
    Private WithEvents m_namedPipeServer As PipeServer
    ''' <summary>
    ''' The number of seconds to wait between queue checks
    ''' </summary>
    Private m_intWaitSeconds As Integer
    ''' <summary>
    ''' Flag set by the user from the tray menu to allow processing
    ''' </summary>
    Private m_blnProcessingEnabled As Boolean = True
    ''' <summary>
    ''' The controller identifier
    ''' </summary>
    Private m_intControllerId As Integer
    ''' <summary>
    ''' Flag which tells me that a job is being processed
    ''' </summary>
    Private m_blnProcessingJob As Boolean = False
    ''' <summary>
    ''' Flag which tells me that the server database is used
    ''' </summary>
    Private m_blnUseServerDatabase As Boolean = False
    ''' <summary>
    ''' The file logger
    ''' </summary>
    Private m_objFileLogger As FileLogger = Nothing
    ''' <summary>
    ''' The thread that process the jobs in the queue
    ''' </summary>
    Private m_objQueueDatabaseThread As Thread = Nothing
    ''' <summary>
    ''' The culture used by the processing thread
    ''' </summary>
    Private m_strCulture As String
    ''' <summary>
    ''' Flag to tell the system that new jobs have been added to the queue
    ''' </summary>
    Private m_blnNewJobsAdded As Boolean = False
    ''' <summary>
    ''' Current job
    ''' </summary>
    Private m_objCurrentJob As ClassifyJob
    ''' <summary>
    ''' The log handle
    ''' </summary>
    Private m_log As Logger2
    ''' <summary>
    ''' The text recognition worker
    ''' </summary>
    Private Shared m_objPdfOcrWorker As PdfOcrWorker
    Private m_blnUserInitiatedExit As Boolean = True
    ''' <summary>
    ''' The stopwatch which limits the controller heartbeat updates
    ''' </summary>
    Private m_objStopWatch As Stopwatch = New Stopwatch
    ''' <summary>
    ''' The document exporter
    ''' </summary>
    Private m_objBlobExporter As BlobExporter
    ''' <summary>
    ''' The classifier database
    ''' </summary>
    Private Shared m_ClassifierDatabase As DatabaseConnection
    ''' <summary>
    ''' The data storage database
    ''' </summary>
    Private Shared m_DataStorageDatabase As DatabaseConnection
    ''' <summary>
    ''' Flag to which tells me this machine is a database server
    ''' </summary>
    Private m_blnIsDatabaseServer As Boolean
    ''' <summary>
    ''' The handle of the parent window
    ''' </summary>
    Private m_intParentWindow As Integer
    ''' <summary>
    ''' The status text
    ''' </summary>
    Private m_strStatusText As String
    ''' <summary>
    ''' Flag to let me know that the controller is running
    ''' </summary>
    Private Shared m_blnIsRunning As Boolean = False
    ''' <summary>
    ''' The stopwatch which helps me keep track of how long a job is being processed
    ''' </summary>
    Private Shared m_objClockJobTime As Stopwatch = New Stopwatch
    ''' <summary>
    ''' Flag to let me know that the databases are open
    ''' </summary>
    Private Shared m_blnDatabasesOpen As Boolean = False
    ''' <summary>
    ''' Flag to let user know that a termination event has been requested
    ''' </summary>
    Private Shared m_blnTerminateEventRequested As Boolean = False
    ''' <summary>
    ''' The database identifier
    ''' </summary>
    Private Shared m_intDatabaseId As Integer = 0
    ''' <summary>
    ''' The number of unknown commands received in a row
    ''' </summary>
    Private Shared m_intInvalidCommandCount As Integer = 0

    ''' <summary>
    ''' Returns whatever SetStatusText last stored; no other code in this class assigns
    ''' m_strStatusText, so it stays Nothing until SetStatusText has been called.
    ''' </summary>
    Public Function GetStatusText() As String
        Return m_strStatusText
    End Function

    Public Sub SetStatusText(ByVal strText As String)
        m_strStatusText = strText
    End Sub

    ''' <summary>
    ''' Entry point for the tray process. It refuses to start a second copy, builds and initializes
    ''' the controller, reads two optional command-line arguments, starts the queue thread and then
    ''' blocks in the message loop until Application.Exit ends it.
    ''' </summary>
    <STAThread()>
    Friend Shared Sub StartApplication()
        Try
            'Make sure only instance of active window is being displayed
            Dim objAppPaths As AppPaths
            ' GetProcessesByName includes the current process, so a count above one means another
            ' process with the same name is already running; in that case this copy makes the
            ' single bbi call and returns before any database or tray work is done.
            If Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length > 1 Then
                objAppPaths = New AppPaths(StringResources.crv(264881408), StringResources.crv(264881418))
                objAppPaths.bbi(2, StringResources.crv(264881446))
                Exit Sub
            End If

            'Instantiate logging
            Dim objController As New ClassifierTray
            ' SetupTray must run before InitializeServices, because it assigns m_log and
            ' m_Classifier, and both are used by StopWorkers, EnsureTables and the open methods
            ' that InitializeServices reaches.
            objController.SetupTray(New Logger2(AppPaths.das(StringResources.crv(264881418)), AppEnvironment.clm(), StringResources.crv(264881408)))
            ' The result is not checked. If opening fails, InitializeDatabases never reaches the
            ' line that sets m_blnDatabasesOpen, so the inner loop of ProcessQueue does not claim
            ' jobs until a pipe command reopens the databases.
            objController.InitializeServices()

            Dim strCmdLine() As String
            strCmdLine = Environment.GetCommandLineArgs()

            ' These defaults apply only when fewer than three arguments arrive. Index 0 of
            ' GetCommandLineArgs is the program itself, so the two real arguments sit at indexes 1
            ' and 2.
            Dim blnIsDatabaseServer As Boolean = True
            Dim intParentWindow As Integer = 0

            If strCmdLine.Length >= 3 Then
                objController.m_log.atw(2, StringResources.crv(264881483), strCmdLine(0), strCmdLine(1), strCmdLine(2))
                ' TryParse writes the type's default when parsing fails, so a malformed first
                ' argument such as "yes" turns the default True into False, and a malformed window
                ' handle becomes 0. A handle of 0 later sends ConfirmLargeJob down its plain modal
                ' dialog path.
                Boolean.TryParse(strCmdLine(1), blnIsDatabaseServer)
                Integer.TryParse(strCmdLine(2), intParentWindow)
            Else
                objController.m_log.atw(2, StringResources.crv(264881505))
            End If

            Try
                objController.m_blnIsDatabaseServer = blnIsDatabaseServer
                objController.m_intParentWindow = intParentWindow
                ' Passing True puts ProcessQueue on its own thread, so this thread can go on to
                ' CheckClassifier and the message loop, which serves the tray icon and its menu.
                objController.StartProcessing(True)

                objController.m_log.atw(2, StringResources.crv(264881797), blnIsDatabaseServer, intParentWindow)

                objController.CheckClassifier()

                'Run the message loop
                Application.Run()

            Catch ex As Exception
                objController.m_log.atw(1, StringResources.crv(264881824), ex.ToString())
            End Try

            ' Reached only after Application.Run returns, that is after Application.Exit has been
            ' called on this thread's message loop, or straight after the inner handler has logged
            ' a startup exception.
            objController.m_log.atw(2, StringResources.crv(264881877))

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when any step throws; the exception is logged and not rethrown. StopWorkers
    ''' runs first, so a repeated call starts from released connections and a cleared
    ''' m_blnDatabasesOpen before reopening.
    ''' </summary>
    Friend Function InitializeServices() As Boolean
        Dim blnReturnValue As Boolean = True
        m_log.atw(3, StringResources.crv(264881902))

        Try
            'Clear out connections
            StopWorkers()
            ' The order matters: EnsureTables checks tables on m_ClassifierDatabase and calls
            ' QueryCount, so the connections opened by InitializeDatabases must exist first.
            InitializeDatabases()
            EnsureTables()

        Catch ex As Exception
            m_log.atw(1, StringResources.crv(264881914), ex.ToString())
            blnReturnValue = False
        End Try

        m_log.atw(3, StringResources.crv(264881690))

        'Return the value
        Return blnReturnValue
    End Function

    ''' <summary>
    ''' Queues a job of the type that RunJob routes to RunClassification, with id 0, no parameters
    ''' and priority 99. The step reporters below use priorities 50, 55 and 75 for their own job
    ''' types.
    ''' </summary>
    Friend Sub FinishJob()
        Try
            m_log.atw(2, StringResources.crv(264881721))
            InsertJob(0, StringResources.crv(264881757), String.Empty, 99)
        Catch ex As Exception
            m_log.atw(1, StringResources.crv(264881768), ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Queues a job of the type handled by RunJob's first branch. strStatus is stored as the job's
    ''' parameters, and RunJob passes only the text before the first ';' to the classifier.
    ''' ProcessRecord calls this with a record id as the status, and the pipe handler calls it with
    ''' text from the message.
    ''' </summary>
    Friend Sub ReportStepStatus(ByVal intId As Integer, ByVal strStatus As String)
        Try
            InsertJob(intId, StringResources.crv(264882058), strStatus, 50)
        Catch ex As Exception
            m_log.atw(1, StringResources.crv(264882084), ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' The step number is stored both as the job id and as the parameter text. RunJob's third
    ''' branch uses the id to name the record in the tray text and hands the job to
    ''' ExportAndRecognize.
    ''' </summary>
    Friend Sub ReportStepNumber(ByVal intStep As Integer)
        Try
            InsertJob(intStep, StringResources.crv(264882117), intStep.ToString(), 75)
        Catch ex As Exception
            m_log.atw(1, StringResources.crv(264882143), ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' The job type used here is also the one ComputePercentComplete, EnsureTables and the pipe
    ''' status command count among queued jobs, so these jobs take part in progress and busy checks.
    ''' </summary>
    Friend Sub ReportEndStep(ByVal intId As Integer)
        Try
            InsertJob(intId, StringResources.crv(264881926), String.Empty, 55)
        Catch ex As Exception
            m_log.atw(1, StringResources.crv(264881939), ex.ToString())
        End Try
    End Sub

    Friend Function IsClassifierRunning() As Boolean
        Return m_Classifier.cyt()
    End Function

    ''' <summary>
    ''' Returns an empty string when the classifier call throws, so the pipe caller gets the same
    ''' reply for a failure as for an empty result.
    ''' </summary>
    Friend Function ClassifyText(ByVal intId As Integer, ByVal strText As String) As String
        Dim strResult As String = String.Empty
        Try
            m_log.atw(3, StringResources.crv(264881971), intId, strText, Thread.CurrentThread.ManagedThreadId.ToString())
            strResult = m_Classifier.avi(intId, strText)
        Catch ex As Exception
            m_log.atw(1, StringResources.crv(264882010), ex.ToString())
        End Try
        Return strResult
    End Function

    Friend Sub FlushClassifier()
        Try
            m_Classifier.czf()
        Catch ex As Exception
            m_log.atw(1, StringResources.crv(264844537), ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Gives the completed share of all counted jobs. Completed jobs of any type are divided by
    ''' completed jobs plus queued jobs of the end-step and step-status types. For example, 30
    ''' completed, 5 end-step and 15 step-status queued give 30 / 50 * 100 = 60.
    ''' </summary>
    Friend Function ComputePercentComplete() As Integer
        Dim intComplete As Integer = QueryCount(ClassifyJob.JobStatus.Completed, String.Empty)
        Dim intEndSteps As Integer = QueryCount(ClassifyJob.JobStatus.Queued, StringResources.crv(264881926))
        Dim intSteps As Integer = QueryCount(ClassifyJob.JobStatus.Queued, StringResources.crv(264882058))
        Dim intTotal As Integer = intComplete + intEndSteps + intSteps
        Dim intPercent As Integer
        ' With nothing to count, the work is reported as finished (100) rather than dividing by
        ' zero.
        If intTotal = 0 Then
            m_log.atw(2, StringResources.crv(264882045))
            intPercent = 100
        Else
            ' VB's / is floating division, and Math.Round rounds halves to even, so 1 completed
            ' out of 8 gives 12.5, which becomes 12 rather than 13.
            intPercent = Convert.ToInt32(Math.Round(intComplete / intTotal * 100))
        End If
        Return intPercent
    End Function

    ''' <summary>
    ''' Makes the teardown call on both database connections and stops the classifier, but leaves
    ''' the objects assigned. The open methods therefore find them non-Nothing next time and compare
    ''' connection strings to decide whether to replace them.
    ''' </summary>
    Friend Sub StopWorkers()
        If m_ClassifierDatabase IsNot Nothing Then
            m_log.atw(3, StringResources.crv(264882330))
            m_ClassifierDatabase.__n86e004ebec288440345f1303()
        End If
        If m_DataStorageDatabase IsNot Nothing Then
            m_log.atw(3, StringResources.crv(264882368))
            m_DataStorageDatabase.__n86e004ebec288440345f1303()
        End If
        ' czc runs only when czd reports True, the same guard ProcessQueue uses in its Finally
        ' block.
        If m_Classifier IsNot Nothing Then
            If m_Classifier.czd() Then
                m_Classifier.czc()
            End If
            m_log.atw(3, StringResources.crv(264882403))
            m_Classifier.avo()
        End If
        ' Clearing this flag ends the inner loop of ProcessQueue at its next check. After that
        ' pass the queue thread skips the heartbeat, and it may shut the process down when
        ' AppEnvironment.dfx() returns 0.
        m_blnDatabasesOpen = False
    End Sub

    ''' <summary>
    ''' Body of the job type queued by FinishJob. It clears earlier rows for this job, prepares and
    ''' loads the classifier, reads up to 1000 record ids from the data-storage database, and for
    ''' each id queues an end-step job followed by the step-status jobs from ProcessRecord. It
    ''' reports its outcome only through the job's status, which RunJob reads back.
    ''' </summary>
    Private Sub RunClassification(ByVal objJob As ClassifyJob)
        Const MAX_RECORDS As Integer = 1000
        Try
            ' The status is set to Completed before any work. A normal run therefore returns
            ' Completed, and only a terminate request (Queued) or an exception (Failed) changes
            ' it.
            objJob.baj(ClassifyJob.JobStatus.Completed)
            Dim sbSql As New StringBuilder
            Dim lstIds As New List(Of Integer)
            m_log.atw(2, StringResources.crv(264844862))
            ClearJobResults(objJob.bal())
            PrepareClassifier()
            LoadClassifierData()
            ' Where the row limit goes depends on the database type. For SQLite the limit fragment
            ' is appended after all other clauses; for every other type it follows directly after
            ' the opening select fragment.
            Dim blnUseLimit As Boolean = m_DataStorageDatabase.__nbaa6c35d5776c31693a7c83a() = DatabaseConnection.DatabaseType.SQLite
            sbSql.Append(StringResources.crv(264839294))
            If Not blnUseLimit Then
                sbSql.Append(StringResources.crv(264882229) & MAX_RECORDS.ToString())
            End If
            sbSql.Append(StringResources.crv(264882232))
            sbSql.Append(StringResources.crv(264839570))
            sbSql.Append(StringResources.crv(264882254))
            sbSql.Append(StringResources.crv(264882281))
            sbSql.Append(StringResources.crv(264840721))
            sbSql.Append(StringResources.crv(264882591))
            sbSql.Append(StringResources.crv(264841023))
            sbSql.Append(StringResources.crv(264882608))
            sbSql.Append(StringResources.crv(264882632))
            sbSql.Append(StringResources.crv(264882663))
            sbSql.Append(StringResources.crv(264882674))
            sbSql.Append(StringResources.crv(264882447))
            sbSql.Append(StringResources.crv(264882465))
            sbSql.Append(StringResources.crv(264882472))
            sbSql.Append(StringResources.crv(264882503))
            sbSql.Append(StringResources.crv(264882519))
            If blnUseLimit Then
                sbSql.Append(StringResources.crv(264882536) & MAX_RECORDS.ToString())
            End If
            Dim objReader As IDataReader = m_DataStorageDatabase.__n1a59d1f4fe8ffe58c513c621(sbSql.ToString())
            ' The read loop also stops at MAX_RECORDS, so at most 1000 ids are collected even if
            ' the query returns more rows. It stops early as well when a terminate request arrives
            ' mid-read.
            While objReader IsNot Nothing AndAlso objReader.Read() AndAlso Not m_blnTerminateEventRequested AndAlso lstIds.Count < MAX_RECORDS
                lstIds.Add(Convert.ToInt32(objReader.GetValue(0)))
            End While
            If objReader IsNot Nothing Then
                objReader.Close()
            End If
            m_log.atw(2, StringResources.crv(264882559))
            ' The terminate flag is checked before each record. Records after that point are not
            ' queued, and the job goes back to Queued so the queue thread can claim it again
            ' later.
            For Each intId As Integer In lstIds
                If m_blnTerminateEventRequested Then
                    m_log.atw(2, StringResources.crv(264882841))
                    objJob.baj(ClassifyJob.JobStatus.Queued)
                    Exit For
                End If
                ' For each record, its end-step job is inserted before the step-status jobs that
                ' ProcessRecord inserts for it.
                ReportEndStep(intId)
                ProcessRecord(intId)
            Next
        Catch ex As Exception
            ' Any failure marks the whole job Failed, including failures after some records were
            ' already queued; the jobs already inserted stay in the queue.
            m_log.atw(1, StringResources.crv(264882866), ex.ToString())
            objJob.baj(ClassifyJob.JobStatus.Failed)
        End Try
    End Sub

    ''' <summary>
    ''' Reads one count from the job table, filtered by job status, by type when strType is not
    ''' empty, and by m_intDatabaseId on a local database. It returns 0 when the reader is Nothing,
    ''' returns no row, or any exception occurs. An empty strType counts jobs of every type.
    ''' </summary>
    Public Function QueryCount(ByVal enStatus As ClassifyJob.JobStatus, ByVal strType As String) As Integer
        Dim intCount As Integer = 0
        Dim sbSql As New StringBuilder
        Dim objDatabase As DatabaseConnection
        ' On a server database the count runs on a separate ServerDatabase built from the shared
        ' connection's string and released at the end; a local database uses the shared connection
        ' directly.
        If m_blnUseServerDatabase Then
            objDatabase = New ServerDatabase(m_ClassifierDatabase.bar())
        Else
            objDatabase = m_ClassifierDatabase
        End If
        Try
            sbSql.Append(StringResources.crv(264839294))
            sbSql.Append(StringResources.crv(264882900))
            sbSql.Append(StringResources.crv(264839570))
            sbSql.Append(StringResources.crv(264843050))
            sbSql.Append(StringResources.crv(264840721))
            If Not String.IsNullOrEmpty(strType) Then
                ' The type text is escaped by doubling single quotes, so a type such as O'Hara is
                ' written as O''Hara inside the quoted literal.
                sbSql.Append(StringResources.crv(264882913) & EscapeSql(strType) & StringResources.crv(264882934))
            End If
            sbSql.Append(StringResources.crv(264882693) & Convert.ToInt32(enStatus).ToString())
            If Not m_blnUseServerDatabase Then
                sbSql.Append(StringResources.crv(264882709))
                sbSql.Append(StringResources.crv(264882715) & m_intDatabaseId.ToString())
            End If
            Dim objReader As IDataReader = objDatabase.__n1a59d1f4fe8ffe58c513c621(sbSql.ToString())
            If objReader IsNot Nothing Then
                If objReader.Read() Then
                    intCount = Convert.ToInt32(objReader.GetValue(0))
                End If
                objReader.Close()
            End If
        Catch ex As Exception
            m_log.atw(1, StringResources.crv(264882740), ex.ToString())
        End Try
        ' The release runs outside the Try, so the temporary server connection is released even
        ' after a failed query.
        If m_blnUseServerDatabase Then
            objDatabase.__n86e004ebec288440345f1303()
        End If
        Return intCount
    End Function

    ''' <summary>
    ''' Reads one integer from the first column of the data-storage query and returns 0 on failure
    ''' or when no row comes back. RunJob compares the result with 100 to decide whether to ask for
    ''' confirmation.
    ''' </summary>
    Private Function CountPendingRecords() As Integer
        Dim sbSql As New StringBuilder
        Dim intCount As Integer = 0
        m_log.atw(2, StringResources.crv(264882762))
        Dim objReader As IDataReader
        Try
            sbSql.Append(StringResources.crv(264839294))
            sbSql.Append(StringResources.crv(264882787))
            sbSql.Append(StringResources.crv(264839570))
            sbSql.Append(StringResources.crv(264882812))
            sbSql.Append(StringResources.crv(264840721))
            sbSql.Append(StringResources.crv(264883086))
            sbSql.Append(StringResources.crv(264841023))
            sbSql.Append(StringResources.crv(264883111))
            objReader = m_DataStorageDatabase.__n1a59d1f4fe8ffe58c513c621(sbSql.ToString())
            If objReader IsNot Nothing Then
                If objReader.Read() Then
                    intCount = Convert.ToInt32(objReader.GetValue(0))
                End If
                objReader.Close()
            End If
        Catch ex As Exception
            m_log.atw(1, StringResources.crv(264883132), ex.ToString())
        End Try
        m_log.atw(2, StringResources.crv(264883166), intCount)
        Return intCount
    End Function

    ''' <summary>
    ''' Builds the objects every other method relies on: the logger, the document exporter, the pipe
    ''' server, the classifier client, the file logger and the tray icon with its menu. If anything
    ''' after the pipe server throws, the rest is skipped and only logged.
    ''' </summary>
    Public Sub SetupTray(ByVal objLog As Logger2)
        ' m_log is assigned first, since the exporter's logger and all later steps use it.
        m_log = objLog
        m_objBlobExporter = New BlobExporter(New Logger2(objLog.atx(), AppEnvironment.clm(), StringResources.crv(264843334)))
        m_namedPipeServer = New PipeServer
        m_log.atw(2, StringResources.crv(264883195), m_log.cyp(), AppInfo.atl())
        Try
            Dim strDirectory As String = Path.GetDirectoryName(Application.ExecutablePath)
            Dim strLogFile As String = StringUtil.cjs(strDirectory, StringResources.crv(264883005))

            'Instantiate classes
            m_Classifier = New ClassifierClient(m_log)
            m_objFileLogger = New FileLogger(strLogFile, m_log)

            m_objNotifyIcon = New NotifyIcon
            m_objNotifyIcon.Icon = IconProvider.czp()
            m_objMainMenu = New ContextMenu
            ' The processing toggle must stay at menu index 0, because RunJob rewrites
            ' MenuItems(0).Text when the user declines a large job. Its text also encodes the
            ' current state for ProcessingMenuItem_Click.
            m_objMainMenu.MenuItems.Add(Localizer.bav(100, StringResources.crv(264883021)), AddressOf ProcessingMenuItem_Click)
            m_objNotifyIcon.ContextMenu = m_objMainMenu
            m_objMainMenu.MenuItems.Add(New MenuItem(StringResources.crv(264881590)))
            m_objMainMenu.MenuItems.Add(Localizer.bav(101, StringResources.crv(264883040)), AddressOf ExitMenuItem_Click)
            m_objNotifyIcon.ContextMenu = m_objMainMenu
            ' This sets the length of each WaitCountdown pause. If an earlier line throws, it
            ' stays 0 and WaitCountdown returns at once, so the queue thread polls without
            ' pausing.
            m_intWaitSeconds = 5
        Catch ex As Exception
            m_log.atw(1, StringResources.crv(264883056), ex.ToString())
        End Try
    End Sub

    Private Sub ExitApplication()
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Creates each table that is missing, with the third table only on local databases, then calls
    ''' the classifier's avp. When czi reports False and no end-step jobs are queued, it queues a
    ''' FinishJob job so the queue thread begins a classification run.
    ''' </summary>
    Private Sub EnsureTables()
        m_log.atw(2, StringResources.crv(264883355))
        If Not m_ClassifierDatabase.__n1e03aeacab3e13f0c92f1261(StringResources.crv(264883383)) Then
            CreateJobTable()
        End If
        If Not m_ClassifierDatabase.__n1e03aeacab3e13f0c92f1261(StringResources.crv(264883398)) Then
            CreateControllerTable()
        End If
        ' m_intDatabaseId is read again right after this table is created, replacing the value
        ' OpenLocalDatabases set earlier in the same initialization.
        If Not m_blnUseServerDatabase AndAlso Not m_ClassifierDatabase.__n1e03aeacab3e13f0c92f1261(StringResources.crv(264883421)) Then
            CreateDatabaseTable()
            m_intDatabaseId = GetDatabaseId()
        End If
        m_Classifier.avp()
        m_log.atw(2, StringResources.crv(264883437))
        ' The count of queued end-step jobs keeps a second full run from being queued while one is
        ' still in progress.
        If Not m_Classifier.czi() AndAlso QueryCount(ClassifyJob.JobStatus.Queued, StringResources.crv(264881926)) = 0 Then
            m_log.atw(2, StringResources.crv(264883220))
            FinishJob()
        End If
        m_log.atw(2, StringResources.crv(264883305))
    End Sub

    ''' <summary>
    ''' On the server database this only logs at level 1 and returns; the job table is created here
    ''' only for local databases.
    ''' </summary>
    Private Sub CreateJobTable()
        Dim sbSql As New StringBuilder
        If m_blnUseServerDatabase Then
            m_log.atw(1, StringResources.crv(264883601))
            Exit Sub
        End If
        m_log.atw(2, StringResources.crv(264883663))
        sbSql.Append(StringResources.crv(264839981))
        sbSql.Append(StringResources.crv(264883695))
        sbSql.Append(StringResources.crv(264883461))
        sbSql.Append(StringResources.crv(264883492))
        sbSql.Append(StringResources.crv(264883541))
        sbSql.Append(StringResources.crv(264883582))
        sbSql.Append(StringResources.crv(264840253))
        m_ClassifierDatabase.__n56cba664a2680104f8330695(sbSql.ToString())
    End Sub

    ''' <summary>
    ''' Like CreateJobTable, this returns early on the server database. The statement has one
    ''' fragment chosen by database type (Oracle, SQLite, or any other) and one more fragment that
    ''' every type except Oracle receives.
    ''' </summary>
    Private Sub CreateControllerTable()
        Dim sbSql As New StringBuilder
        If m_blnUseServerDatabase Then
            m_log.atw(1, StringResources.crv(264883868))
            Exit Sub
        End If
        m_log.atw(2, StringResources.crv(264883940))
        sbSql.Append(StringResources.crv(264839981))
        sbSql.Append(StringResources.crv(264883712))
        If m_ClassifierDatabase.__nbaa6c35d5776c31693a7c83a() = DatabaseConnection.DatabaseType.Oracle Then
            sbSql.Append(StringResources.crv(264883738))
        ElseIf m_ClassifierDatabase.__nbaa6c35d5776c31693a7c83a() = DatabaseConnection.DatabaseType.SQLite Then
            sbSql.Append(StringResources.crv(264883814))
        Else
            sbSql.Append(StringResources.crv(264884126))
        End If
        sbSql.Append(StringResources.crv(264884171))
        If Not m_blnUseServerDatabase Then
            sbSql.Append(StringResources.crv(264884202))
        End If
        sbSql.Append(StringResources.crv(264883991))
        sbSql.Append(StringResources.crv(264884030))
        sbSql.Append(StringResources.crv(264884076))
        sbSql.Append(StringResources.crv(264884375))
        sbSql.Append(StringResources.crv(264884400))
        sbSql.Append(StringResources.crv(264884453))
        sbSql.Append(StringResources.crv(264884227))
        If m_ClassifierDatabase.__nbaa6c35d5776c31693a7c83a() <> DatabaseConnection.DatabaseType.Oracle Then
            sbSql.Append(StringResources.crv(264884270))
        End If
        sbSql.Append(StringResources.crv(264840253))
        m_ClassifierDatabase.__n56cba664a2680104f8330695(sbSql.ToString())
    End Sub

    ''' <summary>
    ''' Runs HideTray on the UI thread. The pipe exit command instead queues HideTray on a
    ''' thread-pool thread.
    ''' </summary>
    Private Sub ExitMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        m_log.atw(2, StringResources.crv(264884298))
        HideTray(Nothing)
    End Sub

    ''' <summary>
    ''' The menu item's text is the state. Text equal to localized string 100 means processing is
    ''' on, so a click switches the text to string 102 and turns processing off; any other text
    ''' switches it back to 100 and turns processing on.
    ''' </summary>
    Private Sub ProcessingMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim objMenuItem As MenuItem = CType(sender, MenuItem)
        Dim blnEnabled As Boolean = objMenuItem.Text.Equals(Localizer.bav(100, StringResources.crv(264883021)))
        If blnEnabled Then
            objMenuItem.Text = Localizer.bav(102, StringResources.crv(264884343))
        Else
            objMenuItem.Text = Localizer.bav(100, StringResources.crv(264883021))
        End If
        ' Turning processing off does not stop the queue thread. GetNextJob adds an extra filter
        ' while m_blnProcessingEnabled is False, so fewer jobs are claimed, and RunJob returns
        ' FinishJob jobs as Queued.
        m_blnProcessingEnabled = Not blnEnabled
        m_log.atw(2, StringResources.crv(264884629), m_blnProcessingEnabled)
    End Sub

    ''' <summary>
    ''' Brings the controller online in a fixed order: thread culture, tray icon, the running flag,
    ''' controller cleanup and registration, the pipe server, and then the queue loop. With
    ''' blnUseThread False, ProcessQueue runs on the caller's thread and this method does not return
    ''' until that loop ends.
    ''' </summary>
    Public Sub StartProcessing(ByVal blnUseThread As Boolean)
        Try
            SetCulture(m_strCulture)
            m_objNotifyIcon.Visible = True
            ' The flag must be True before the queue thread starts, because the outer loop of
            ' ProcessQueue runs only while it is set.
            m_blnIsRunning = True
            m_log.atw(2, StringResources.crv(264884674), blnUseThread.ToString())
            ' Stale controllers are removed before this one registers. GetNextControllerId derives
            ' the new id from the rows left in the controller table.
            RemoveStaleControllers()
            RegisterController()
            ' The pipe server receives the name from the string resource and is then started; from
            ' here on m_namedPipeServer_MessageReceived can run alongside the queue thread.
            m_namedPipeServer.ckm(StringResources.crv(264843559))
            m_namedPipeServer.dfr()
            If blnUseThread Then
                m_objQueueDatabaseThread = New Thread(New ParameterizedThreadStart(AddressOf ProcessQueue))
                m_objQueueDatabaseThread.Priority = ThreadPriority.BelowNormal
                m_objQueueDatabaseThread.Start()
            Else
                ProcessQueue(Nothing)
            End If
        Catch ex As Exception
            m_log.atw(1, StringResources.crv(264884713), ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Stops the controller. It clears the running flag, gives a busy job one WaitCountdown pause
    ''' with a balloon tip, aborts the queue thread, stores a long-running job as TimedOut, and ends
    ''' in ShutDown. The unused objState parameter lets ThreadPool.QueueUserWorkItem call it as a
    ''' WaitCallback.
    ''' </summary>
    Public Sub HideTray(ByVal objState As Object)
        Dim intCount As Integer
        Try
            intCount = 1
            ' Clearing the flag first stops ProcessQueue from claiming another job and makes the
            ' status it writes for the current job Queued.
            m_blnIsRunning = False
            m_log.atw(2, StringResources.crv(264884482))
            m_Classifier.avn()
            ' intCount starts at 1, so there is at most one pass. With m_intWaitSeconds at 5, a
            ' busy job gets up to about 5 seconds; the wait ends sooner once m_blnProcessingJob
            ' turns False, because m_blnIsRunning is already False.
            While intCount > 0 AndAlso m_blnProcessingJob
                m_objNotifyIcon.BalloonTipTitle = Localizer.bav(101, StringResources.crv(264883040))
                m_objNotifyIcon.BalloonTipText = Localizer.bav(116, StringResources.crv(264884504))
                m_objNotifyIcon.ShowBalloonTip(1000)
                m_log.atw(2, StringResources.crv(264884543), intCount.ToString())
                WaitCountdown(String.Empty)
                intCount -= 1
            End While
            m_objNotifyIcon.Visible = False
            ' The thread is aborted only if StartProcessing created one; when ProcessQueue ran on
            ' the caller's thread this field stays Nothing.
            If m_objQueueDatabaseThread IsNot Nothing Then
                m_log.atw(2, StringResources.crv(264884588))
                Try
                    m_objQueueDatabaseThread.Abort()
                    ' A job cut off after more than 300000 ms (five minutes) is stored as
                    ' TimedOut. A shorter or finished one stays as it is, and one still Processing
                    ' is put back to Queued by UnregisterController during ShutDown.
                    If m_objClockJobTime.ElapsedMilliseconds > 300000 Then
                        m_objCurrentJob.baj(ClassifyJob.JobStatus.TimedOut)
                        m_log.atw(2, StringResources.crv(264884867), m_objCurrentJob.bal(), m_objClockJobTime.ElapsedMilliseconds / 1000)
                        m_objCurrentJob.bak(0)
                        UpdateJob(m_objCurrentJob, Nothing)
                    End If
                Catch ex As Exception
                End Try
            End If
            ShutDown()
        Catch ex As Exception
            m_log.atw(1, StringResources.crv(264884906), ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Final teardown, reached from HideTray or directly from the queue thread. The controller is
    ''' unregistered while m_ClassifierDatabase is still usable, then the pipe and the connections
    ''' are stopped, and the process is ended.
    ''' </summary>
    Private Sub ShutDown()
        Try
            Try
                ' UnregisterController runs before StopWorkers, because requeuing this
                ' controller's jobs and deleting its row both run SQL on m_ClassifierDatabase.
                UnregisterController()
                m_namedPipeServer.ckn()
                m_log.atw(2, StringResources.crv(264884940))
                StopWorkers()
                m_blnProcessingJob = False
                m_objNotifyIcon.Visible = False
            Catch ex As Exception
                ' A failure during cleanup is logged, and the exit steps below still run.
                m_log.atw(1, StringResources.crv(264884957), ex)
            End Try
            m_log.atw(2, StringResources.crv(264884976))

            'Exit the application
            Application.Exit()
            ' Kill follows Application.Exit and DoEvents, so the process ends even if other
            ' threads, such as the aborted queue thread or a pipe thread, are still alive.
            Application.DoEvents()
            Process.GetCurrentProcess().Kill()
        Catch ex As Exception
            m_log.atw(1, StringResources.crv(264884737), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queue loop. The inner loop claims, runs and updates one job at a time until no job is found,
    ''' the databases close or a terminate request arrives. Each pass then updates the heartbeat,
    ''' may shut the process down, and waits before the next pass. The outer loop runs while the
    ''' controller is running and gives up after five failed passes in a row.
    ''' </summary>
    Private Sub ProcessQueue(ByVal objState As Object)
        Dim objJob As New ClassifyJob
        ' intRetries counts consecutive failed passes only: each failure adds one and each clean
        ' pass sets it back to 0. Five failures in a row end the thread without calling ShutDown.
        Dim intRetries As Integer = 0
        Dim intMaxRetries As Integer = 5
        SetCulture(m_strCulture)
        m_log.atw(2, StringResources.crv(264884755), m_ClassifierDatabase.__nfa3a2aadce11b9aebc916a06())
        m_log.atw(2, StringResources.crv(264884804), AppEnvironment.dfy())
        While m_blnIsRunning And intRetries < intMaxRetries
            Try
                While m_blnIsRunning AndAlso m_blnDatabasesOpen AndAlso Not m_blnTerminateEventRequested
                    ' The connection string is read again on every iteration. An empty value ends
                    ' the pass, which is why GetNextJob never receives an empty string from here.
                    Dim strConnection As String = AppEnvironment.clh(False, String.Empty)
                    m_log.atw(3, StringResources.crv(264884831), strConnection)
                    If String.IsNullOrEmpty(strConnection) Then
                        Exit While
                    End If
                    If Not GetNextJob(objJob, strConnection) Then
                        Exit While
                    End If
                    m_log.atw(2, StringResources.crv(264884863), objJob.bal().ToString(), objJob.baj().ToString())
                    ' m_blnProcessingJob stays True for the whole pass. HideTray and the pipe
                    ' terminate command wait on it, and it is cleared only after the inner loop
                    ' ends.
                    m_blnProcessingJob = True
                    UpdateHeartbeat()
                    m_objCurrentJob = objJob
                    ' RunJob's return value becomes the job's status. ExportAndRecognize can throw
                    ' through RunJob; the exception then lands in the Catch below, the job row is
                    ' not updated in this pass, and the retry counter goes up.
                    objJob.baj(RunJob(objJob))
                    ' A job that ends while the controller is stopping or under a terminate
                    ' request is put back to Queued, so it can be claimed again.
                    If Not (m_blnIsRunning And Not m_blnTerminateEventRequested) Then
                        objJob.baj(ClassifyJob.JobStatus.Queued)
                    End If
                    ' The final status is written only while the databases are open. Otherwise the
                    ' job is only logged, and the same job object carries over into the next
                    ' iteration.
                    If m_blnDatabasesOpen Then
                        objJob.bak(0)
                        UpdateJob(objJob, Nothing)
                        objJob = New ClassifyJob
                    Else
                        ' Logged at level 1 because the row was claimed as Processing and cannot
                        ' be updated now; it stays claimed by this controller until
                        ' UnregisterController, or cleanup by a later controller, requeues it.
                        m_log.atw(1, StringResources.crv(264885149), objJob.dai(), objJob.baj())
                    End If
                End While
                ' Three ways the inner loop can end: the databases closed, a terminate request, or
                ' no job returned. Only the third, with AppEnvironment.dfx() returning 0, shuts
                ' the process down here.
                If Not m_blnDatabasesOpen Then
                    m_log.atw(3, StringResources.crv(264885192))
                ElseIf m_blnTerminateEventRequested Then
                    m_log.atw(3, StringResources.crv(264885225))
                Else
                    m_log.atw(3, StringResources.crv(264884993))
                    ' When the queue drains and dfx() returns 0, the controller exits rather than
                    ' polling again.
                    If AppEnvironment.dfx() = 0 Then
                        ShutDown()
                        Exit While
                    End If
                End If
                m_blnProcessingJob = False
                ' The heartbeat needs m_ClassifierDatabase. With the databases closed it is
                ' skipped, and the same dfx() test can end the process instead.
                If m_blnDatabasesOpen Then
                    UpdateHeartbeat()
                ElseIf AppEnvironment.dfx() = 0 Then
                    ShutDown()
                    Exit While
                End If
                ' The flag is cleared before the pause, so a pipe message marking new jobs cuts
                ' the following WaitCountdown short.
                m_blnNewJobsAdded = False
                WaitCountdown(Localizer.bav(115, StringResources.crv(264885016)))
                intRetries = 0
            Catch ex As Exception
                m_log.atw(1, StringResources.crv(264885041), intRetries.ToString(), ex.ToString())
                intRetries += 1
            Finally
                ' Runs after every outer pass, including failed ones, and uses the same guard as
                ' StopWorkers before calling czc.
                If m_Classifier IsNot Nothing AndAlso m_Classifier.czd() Then
                    m_Classifier.czc()
                End If
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Has no effect beyond a level 2 log entry when avl reports False. It runs at startup and
    ''' after the pipe reopen command.
    ''' </summary>
    Private Sub CheckClassifier()
        If Not m_Classifier.avl() Then
            m_log.atw(2, StringResources.crv(264885067))
        End If
    End Sub

    ''' <summary>
    ''' Pauses for m_intWaitSeconds seconds in one-second steps, pumping messages with DoEvents
    ''' between sleeps. When strFormat is not empty, the tray shows the seconds left, formatted into
    ''' {0}; with 5 seconds the text shows 5, 4, 3, 2 and then 1.
    ''' </summary>
    Private Sub WaitCountdown(ByVal strFormat As String)
        Dim intSecond As Integer = 0
        While intSecond < m_intWaitSeconds
            If strFormat.Length > 0 Then
                SetTrayText(String.Format(strFormat, m_intWaitSeconds - intSecond), String.Empty)
            End If
            Application.DoEvents()
            Thread.Sleep(1000)
            intSecond += 1
            ' The pause ends early when new jobs are flagged, or when the controller is neither
            ' running nor busy with a job. The second case is how HideTray's wait ends once a job
            ' finishes.
            If m_blnNewJobsAdded Or Not (m_blnIsRunning OrElse m_blnProcessingJob) Then
                Exit While
            End If
        End While
    End Sub

    ''' <summary>
    ''' Claims one job. It builds a select whose fragments depend on the database type, runs it
    ''' inside a Serializable transaction, fills the job from columns 0, 1, 2 and 4 of the first
    ''' row, marks it Processing for this controller, and writes that update in the same transaction
    ''' before committing. It returns False when no row comes back, the reader is Nothing, or an
    ''' exception occurs.
    ''' </summary>
    Private Function GetNextJob(ByRef objJob As ClassifyJob, ByVal strConnection As String) As Boolean
        Dim blnReturn As Boolean
        Dim sbSql As New StringBuilder
        Dim strServerConnection As String
        ' Only a local database with an empty connection string takes this path. It retries with a
        ' freshly read string and returns True if that call claims a job; otherwise it carries on
        ' without the database-id filter.
        If Not m_blnUseServerDatabase AndAlso String.IsNullOrEmpty(strConnection) Then
            strServerConnection = AppEnvironment.clh(False, String.Empty)
            If Not String.IsNullOrEmpty(strServerConnection) AndAlso GetNextJob(objJob, strServerConnection) Then
                Return True
            End If
        End If
        sbSql.Append(StringResources.crv(264839294))
        ' Database types get different fragments: SQL Server and SQL Server CE get one after the
        ' opening select fragment; SQL Server alone gets another after the table fragment; the
        ' trailing fragments differ for SQL Server, Oracle and all other types.
        If m_ClassifierDatabase.__nbaa6c35d5776c31693a7c83a() = DatabaseConnection.DatabaseType.SqlServer Or m_ClassifierDatabase.__nbaa6c35d5776c31693a7c83a() = DatabaseConnection.DatabaseType.SqlServerCe Then
            sbSql.Append(StringResources.crv(264885110))
        End If
        sbSql.Append(StringResources.crv(264885380))
        sbSql.Append(StringResources.crv(264839570))
        sbSql.Append(StringResources.crv(264885422))
        If m_ClassifierDatabase.__nbaa6c35d5776c31693a7c83a() = DatabaseConnection.DatabaseType.SqlServer Then
            sbSql.Append(StringResources.crv(264885443))
        End If
        sbSql.Append(StringResources.crv(264840721))
        sbSql.Append(StringResources.crv(264885467) & Convert.ToInt32(ClassifyJob.JobStatus.Queued).ToString() & StringResources.crv(264851297))
        ' On a local database jobs are limited to those tagged with m_intDatabaseId. InsertJob,
        ' QueryCount and ClearJobResults keep the same tag, because the local classifier database
        ' is shared by every data store.
        If Not m_blnUseServerDatabase AndAlso Not String.IsNullOrEmpty(strConnection) Then
            sbSql.Append(StringResources.crv(264882709))
            sbSql.Append(StringResources.crv(264882715) & m_intDatabaseId.ToString() & StringResources.crv(264851297))
        End If
        ' An extra filter is added when AppEnvironment.dfy() is not 0 or the user has turned
        ' processing off, so those states narrow which jobs are claimed rather than stopping the
        ' loop.
        If AppEnvironment.dfy() <> 0 OrElse Not m_blnProcessingEnabled Then
            sbSql.Append(StringResources.crv(264882709))
            sbSql.Append(StringResources.crv(264885492))
        End If
        sbSql.Append(StringResources.crv(264882503))
        sbSql.Append(StringResources.crv(264885311))
        sbSql.Append(StringResources.crv(264885335))
        If m_ClassifierDatabase.__nbaa6c35d5776c31693a7c83a() <> DatabaseConnection.DatabaseType.SqlServer Then
            sbSql.Append(StringResources.crv(264885351))
            If m_ClassifierDatabase.__nbaa6c35d5776c31693a7c83a() <> DatabaseConnection.DatabaseType.Oracle Then
                sbSql.Append(StringResources.crv(264885367))
            End If
        End If
        Dim objCommand As IDbCommand = m_ClassifierDatabase.__nd262b824be8b7d67ef67512f(sbSql.ToString())
        ' The claiming select and the status update share this Serializable transaction, so the
        ' row read and the row marked Processing are committed together.
        Dim objTransaction As IDbTransaction = m_ClassifierDatabase.__n1e03aeacab3e13f0c92f1261().BeginTransaction(IsolationLevel.Serializable)
        objCommand.Transaction = objTransaction
        Try
            Dim objReader As IDataReader = objCommand.ExecuteReader()
            If objReader IsNot Nothing Then
                If objReader.Read() Then
                    objJob.baj(Convert.ToInt32(objReader.GetValue(0)))
                    objJob.baj(objReader.GetValue(1).ToString().Trim())
                    objJob.bak(objReader.GetValue(2).ToString().Trim())
                    objJob.baj(ClassifyJob.JobStatus.Processing)
                    objJob.bak(m_intControllerId)
                    objJob.bal(Convert.ToInt32(objReader.GetValue(4)))
                    objReader.Close()
                    ' UpdateJob runs only after the reader is closed and uses the same
                    ' transaction, so the job's new Processing status and controller are written
                    ' as part of the claim.
                    UpdateJob(objJob, objTransaction)
                    blnReturn = True
                Else
                    objReader.Close()
                End If
            Else
                blnReturn = False
            End If
        Catch ex As Exception
            blnReturn = False
        End Try
        objTransaction.Commit()
        Return blnReturn
    End Function

    ''' <summary>
    ''' Dispatches on the job type, compared with the resource strings the Insert helpers write:
    ''' step-status jobs go to the classifier with their first parameter, end-step jobs go to the
    ''' classifier alone, step-number jobs go to ExportAndRecognize, and FinishJob jobs go to
    ''' RunClassification. Any other type is logged and returns Failed. The clock it starts is what
    ''' HideTray compares with five minutes.
    ''' </summary>
    Private Function RunJob(ByVal objJob As ClassifyJob) As ClassifyJob.JobStatus
        Dim strDatabaseInfo As String = String.Empty
        Dim intStep As Integer = 0
        m_objClockJobTime.Reset()
        m_objClockJobTime.Start()
        m_log.atw(3, StringResources.crv(264885632), intStep, m_objClockJobTime.ElapsedMilliseconds)
        intStep += 1
        ' Splitting an empty parameter string gives one empty element, so strParameters(0) exists
        ' for every job. Parameters "42;x" give "42".
        Dim strParameters() As String = objJob.bak().Split(";"c)
        ' Only local databases add a second tray line naming the data-storage file, without its
        ' extension.
        If Not m_blnUseServerDatabase Then
            strDatabaseInfo = Environment.NewLine & String.Format(Localizer.bav(105, StringResources.crv(264885665)), Path.GetFileNameWithoutExtension(m_DataStorageDatabase.__nfa3a2aadce11b9aebc916a06()))
        End If
        Dim enReturn As ClassifyJob.JobStatus
        If objJob.dai() = StringResources.crv(264882058) Then
            m_log.atw(3, StringResources.crv(264885682), intStep, m_objClockJobTime.ElapsedMilliseconds)
            intStep += 1
            SetTrayText(String.Format(Localizer.bav(106, StringResources.crv(264885735)), ComputePercentComplete().ToString(), strDatabaseInfo), String.Empty)
            m_log.atw(2, StringResources.crv(264885758), objJob.bal().ToString(), objJob.baj().ToString(), strDatabaseInfo.Trim())
            Try
                m_Classifier.cyu()
                ' Every classifier branch calls czc in a Finally block, so czc runs on success, on
                ' failure and before RunJob returns.
                m_Classifier.avi(objJob.baj(), strParameters(0), False)
                enReturn = ClassifyJob.JobStatus.Completed
            Catch ex As Exception
                enReturn = ClassifyJob.JobStatus.Failed
                m_log.atw(1, StringResources.crv(264885540), ex)
            Finally
                m_Classifier.czc()
            End Try
            m_log.atw(3, StringResources.crv(264885682), intStep, m_objClockJobTime.ElapsedMilliseconds)
            intStep += 1
        ElseIf objJob.dai() = StringResources.crv(264881926) Then
            ' Each step-status and end-step job runs ComputePercentComplete's three count queries
            ' before the classifier is called, to refresh the tray percentage.
            SetTrayText(String.Format(Localizer.bav(106, StringResources.crv(264885735)), ComputePercentComplete().ToString(), strDatabaseInfo), String.Empty)
            m_log.atw(2, StringResources.crv(264885561), objJob.bal().ToString(), objJob.baj().ToString(), strDatabaseInfo.Trim())
            Try
                m_Classifier.cyu()
                m_Classifier.avi(objJob.baj(), False)
                ' A terminate request during the classifier call returns the job as Queued rather
                ' than Completed, so it will be claimed again.
                If m_blnTerminateEventRequested Then
                    enReturn = ClassifyJob.JobStatus.Queued
                Else
                    enReturn = ClassifyJob.JobStatus.Completed
                End If
            Catch ex As Exception
                enReturn = ClassifyJob.JobStatus.Failed
                m_log.atw(1, StringResources.crv(264885605), ex)
            Finally
                m_Classifier.czc()
            End Try
        ElseIf objJob.dai() = StringResources.crv(264882117) Then
            SetTrayText(String.Format(Localizer.bav(103, StringResources.crv(264885901)), GetRecordName(objJob.baj())), String.Empty)
            m_log.atw(2, StringResources.crv(264885933), objJob.baj().ToString())
            ' Unlike the other branches, this call is not wrapped in a Try here, so its exceptions
            ' reach ProcessQueue.
            enReturn = ExportAndRecognize(objJob)
        ElseIf objJob.dai() = StringResources.crv(264881757) Then
            SetTrayText(String.Format(Localizer.bav(104, StringResources.crv(264885966)), strDatabaseInfo), String.Empty)
            m_log.atw(2, StringResources.crv(264886006), strDatabaseInfo.Trim())
            Try
                ' And evaluates both sides, so CountPendingRecords queries the data-storage
                ' database even when this machine is not the database server. The prompt appears
                ' only for more than 100 pending records: 101 asks, 100 does not.
                If m_blnIsDatabaseServer And CountPendingRecords() > 100 Then
                    m_log.atw(2, StringResources.crv(264885777))
                    ' Declining turns processing off and sets menu item 0 to the same text
                    ' ProcessingMenuItem_Click uses for the off state, so the user can turn it
                    ' back on from the tray. The job then returns Queued and stays in the queue.
                    If Not ConfirmLargeJob(m_intParentWindow) Then
                        m_blnProcessingEnabled = False
                        m_objMainMenu.MenuItems(0).Text = Localizer.bav(102, StringResources.crv(264884343))
                        m_log.atw(2, StringResources.crv(264885800))
                    End If
                End If
                If m_blnProcessingEnabled Then
                    RunClassification(objJob)
                    ' RunClassification reports only through the job's status, which is Completed,
                    ' Queued after a terminate request, or Failed.
                    enReturn = objJob.daj()
                Else
                    enReturn = ClassifyJob.JobStatus.Queued
                End If
            Catch ex As Exception
                enReturn = ClassifyJob.JobStatus.Failed
                m_log.atw(1, StringResources.crv(264885839), ex)
            End Try
        Else
            m_log.atw(2, StringResources.crv(264885873), objJob.dai())
            enReturn = ClassifyJob.JobStatus.Failed
        End If
        m_log.atw(3, StringResources.crv(264885632), intStep, m_objClockJobTime.ElapsedMilliseconds)
        intStep += 1
        ' A finished job no longer runs, so its time ends here and no idle wait counts toward it.
        m_objClockJobTime.Reset()
        Return enReturn
    End Function

    ''' <summary>
    ''' Asks the user to confirm a large run. With no parent window it uses the modal
    ''' ShowClassifierMessage. Otherwise it centres a rectangle on the parent window, or uses the
    ''' form's own position, and polls a DialogWaiter until it finishes; only an OK result confirms.
    ''' </summary>
    Private Function ConfirmLargeJob(ByVal intParentWindow As Integer) As Boolean
        If intParentWindow = 0 Then
            m_log.atw(3, StringResources.crv(264886166))
            Return ShowClassifierMessage(intParentWindow)
        End If
        Dim frmMessage As New TelvoTra.frmClassifierMessage
        NativeWindow.cjy(frmMessage.Handle, -8, New IntPtr(intParentWindow))
        Dim udtRect As NativeWindow.NativeRect
        NativeWindow.cjy(New IntPtr(intParentWindow), udtRect)
        Dim rctBounds As Rectangle
        ' The centring needs a non-empty rectangle. With cks 100, cku 900, ckt 50, ckv 650 and a
        ' 400 by 300 form, the rectangle starts at x = 100 + (800 - 400) / 2 = 300 and y = 50 +
        ' (600 - 300) / 2 = 200.
        If udtRect.cku > udtRect.cks And udtRect.ckv > udtRect.ckt Then
            rctBounds = New Rectangle(Convert.ToInt32(udtRect.cks + (udtRect.cku - udtRect.cks - frmMessage.Width) / 2), Convert.ToInt32(udtRect.ckt + (udtRect.ckv - udtRect.ckt - frmMessage.Height) / 2), frmMessage.Width, frmMessage.Height)
        Else
            frmMessage.StartPosition = FormStartPosition.CenterScreen
            rctBounds = New Rectangle(frmMessage.Left, frmMessage.Top, frmMessage.Width, frmMessage.Height)
        End If
        ' Only the form's size, position and handle are used before it is disposed. The
        ' DialogWaiter receives the parent handle, the rectangle and this controller.
        Dim objWaiter As New DialogWaiter(New IntPtr(intParentWindow), rctBounds, Me)
        frmMessage.Dispose()
        ' The loop pumps messages every 50 ms while dag() reports True, so the calling thread
        ' stays in this method until the waiter is done.
        While objWaiter.dag()
            Application.DoEvents()
            Thread.Sleep(50)
        End While
        m_log.atw(2, StringResources.crv(264886215), objWaiter.baa())
        Return objWaiter.baa() = DialogResult.OK
    End Function

    ''' <summary>
    ''' Shows the message form as a top-most modal dialog. Only a Cancel result returns False; any
    ''' other way of closing it counts as confirmation.
    ''' </summary>
    Private Function ShowClassifierMessage(ByVal intParentWindow As Integer) As Boolean
        Dim blnResult As Boolean = True
        Dim frmMessage As New TelvoTra.frmClassifierMessage
        NativeWindow.cjy(frmMessage.Handle, -8, New IntPtr(intParentWindow))
        Dim udtRect As NativeWindow.NativeRect
        If intParentWindow <> 0 Then
            NativeWindow.cjy(New IntPtr(intParentWindow), udtRect)
            frmMessage.TopMost = False
            If udtRect.cku > udtRect.cks And udtRect.ckv > udtRect.ckt Then
                frmMessage.StartPosition = FormStartPosition.Manual
                frmMessage.Bounds = New Rectangle(Convert.ToInt32(udtRect.cks + (udtRect.cku - udtRect.cks - frmMessage.Width) / 2), Convert.ToInt32(udtRect.ckt + (udtRect.ckv - udtRect.ckt - frmMessage.Height) / 2), frmMessage.Width, frmMessage.Height)
            End If
        End If
        frmMessage.StartPosition = FormStartPosition.CenterScreen
        frmMessage.TopMost = True
        If frmMessage.ShowDialog() = DialogResult.Cancel Then
            blnResult = False
        End If
        frmMessage.Dispose()
        Return blnResult
    End Function

    ''' <summary>
    ''' Exports one stored document to a temporary file, passes that file to the shared
    ''' PdfOcrWorker, and deletes it afterwards. It returns Failed only when no reader could be
    ''' obtained; when a reader exists, the job counts as Completed even if no row or no exported
    ''' file came back.
    ''' </summary>
    Private Function ExportAndRecognize(ByVal objJob As ClassifyJob) As ClassifyJob.JobStatus
        Dim enReturn As ClassifyJob.JobStatus = ClassifyJob.JobStatus.Failed
        ' The temporary file lives in a fixed subdirectory of the directory AppEnvironment.clo()
        ' returns, the same base directory OpenLocalDatabases uses for the classifier database.
        Dim strTempDirectory As String = StringUtil.cjs(AppEnvironment.clo(), StringResources.crv(264886240))
        Dim objDatabase As DatabaseConnection = m_DataStorageDatabase
        ' On a local database the document is read from the storage database that
        ' OpenStorageDatabase picks for this job's id; the Finally block releases that connection.
        ' On a server database the shared m_DataStorageDatabase is used and kept open.
        If Not m_blnUseServerDatabase Then
            objDatabase = OpenStorageDatabase(objJob.baj())
        End If
        Dim objMd5 As MD5 = MD5.Create()
        Dim objEncoding As New ASCIIEncoding
        ' The file name starts with a string made from the MD5 hash of the main data-storage path,
        ' followed by the job id. The same store and id therefore always give the same name, and
        ' different stores give different names.
        Dim bytHash() As Byte = objMd5.ComputeHash(objEncoding.GetBytes(m_DataStorageDatabase.__nfa3a2aadce11b9aebc916a06()))
        Dim strHash As String = StringUtil.cjs(bytHash)
        Dim strFile As String = strHash & StringResources.crv(264881590) & objJob.baj().ToString() & StringResources.crv(264886261)
        strFile = StringUtil.cjs(strTempDirectory, strFile)
        Dim objReader As IDataReader = Nothing
        Try
            objReader = GetDocumentReader(objDatabase, objJob.baj())
            If objReader IsNot Nothing Then
                If objReader.Read() Then
                    m_log.atw(3, StringResources.crv(264886270), strFile)
                    ' Exports column 0 of the row to strFile; the existence check below is the
                    ' only sign of whether the export produced a file.
                    m_objBlobExporter.ckd(objReader, 0, strFile, 4048)
                    If File.Exists(strFile) Then
                        ' The worker is created on first use and kept in a Shared field, so later
                        ' jobs reuse it. The pipe terminate command also calls it through the same
                        ' field.
                        If m_objPdfOcrWorker Is Nothing Then
                            m_objPdfOcrWorker = New PdfOcrWorker(m_log)
                        End If
                        m_objPdfOcrWorker.pm(strFile)
                        m_log.atw(3, StringResources.crv(264886045), strFile)
                    Else
                        m_log.atw(1, StringResources.crv(264886070), strFile)
                    End If
                Else
                    m_log.atw(1, StringResources.crv(264886111), objJob.baj())
                End If
                objReader.Close()
                enReturn = ClassifyJob.JobStatus.Completed
            Else
                m_log.atw(1, StringResources.crv(264886406), objJob.baj())
            End If
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
            ' Deletion happens in Finally, so the temporary file is removed even when the OCR
            ' worker or the export throws.
            If File.Exists(strFile) Then
                File.Delete(strFile)
            End If
            If Not m_blnUseServerDatabase AndAlso objDatabase IsNot Nothing Then
                objDatabase.__n86e004ebec288440345f1303()
            End If
        End Try
        Return enReturn
    End Function

    ''' <summary>
    ''' Builds one of two selects for the document row, depending on whether the server database is
    ''' in use, and appends intId as a plain integer. The caller owns and closes the returned
    ''' reader.
    ''' </summary>
    Private Function GetDocumentReader(ByVal objDatabase As DatabaseConnection, ByVal intId As Integer) As IDataReader
        Dim sbSql As New StringBuilder
        Dim objReader As IDataReader
        If m_blnUseServerDatabase Then
            sbSql.Append(StringResources.crv(264839294))
            sbSql.Append(StringResources.crv(264886451))
            sbSql.Append(StringResources.crv(264886478))
            sbSql.Append(StringResources.crv(264886493))
            sbSql.Append(StringResources.crv(264886525))
            sbSql.Append(StringResources.crv(264840721))
            sbSql.Append(StringResources.crv(264886296) & intId.ToString())
            objReader = objDatabase.__n1a59d1f4fe8ffe58c513c621(sbSql.ToString())
        Else
            sbSql.Append(StringResources.crv(264839294))
            sbSql.Append(StringResources.crv(264886314))
            sbSql.Append(StringResources.crv(264886478))
            sbSql.Append(StringResources.crv(264886343))
            sbSql.Append(StringResources.crv(264840721))
            sbSql.Append(StringResources.crv(264886355) & intId.ToString())
            objReader = objDatabase.__n1a59d1f4fe8ffe58c513c621(sbSql.ToString())
        End If
        Return objReader
    End Function

    ''' <summary>
    ''' Works out which storage file holds this record. It takes the index from GetStorageIndex and
    ''' builds a file name next to the main storage file from its base name, a resource separator,
    ''' the index and a resource suffix. It then opens that file as a new FileDatabase, which the
    ''' caller must release.
    ''' </summary>
    Private Function OpenStorageDatabase(ByVal intId As Integer) As DatabaseConnection
        ' GetStorageIndex returns 0 when no row matches, so an unknown id still produces a file
        ' name, with index 0.
        Dim intIndex As Integer = GetStorageIndex(intId)
        Dim strPath As String = m_DataStorageDatabase.__nfa3a2aadce11b9aebc916a06()
        Dim strDirectory As String = Path.GetDirectoryName(strPath)
        Dim strFileName As String = Path.GetFileNameWithoutExtension(strPath)
        strFileName = strFileName & StringResources.crv(264886371) & intIndex.ToString() & StringResources.crv(264886379)
        strDirectory = StringUtil.cjs(strDirectory, strFileName)
        ' The connection string is formatted with the same resource string OpenLocalDatabases uses
        ' for the main storage file.
        Dim strConnection As String = Localizer.bav(strDirectory, StringResources.crv(264886396))
        Return New FileDatabase(m_log, strConnection)
    End Function

    ''' <summary>
    ''' Reads the first column of the matching row from the main data-storage database as the index,
    ''' logging at level 1 and returning 0 when nothing comes back. Exceptions are not caught here.
    ''' </summary>
    Private Function GetStorageIndex(ByVal intId As Integer) As Integer
        Dim intIndex As Integer = 0
        Dim sbSql As New StringBuilder
        sbSql.Append(StringResources.crv(264839294))
        sbSql.Append(StringResources.crv(264886665))
        sbSql.Append(StringResources.crv(264886478))
        sbSql.Append(StringResources.crv(264886695))
        sbSql.Append(StringResources.crv(264840721))
        sbSql.Append(StringResources.crv(264886355) & intId.ToString() & StringResources.crv(264851297))
        sbSql.Append(StringResources.crv(264841023))
        sbSql.Append(StringResources.crv(264883086))
        Dim objReader As IDataReader = m_DataStorageDatabase.__n1a59d1f4fe8ffe58c513c621(sbSql.ToString())
        If objReader IsNot Nothing AndAlso objReader.Read() Then
            intIndex = Convert.ToInt32(objReader.GetValue(0))
        Else
            m_log.atw(1, StringResources.crv(264886704), intId)
        End If
        If objReader IsNot Nothing Then
            objReader.Close()
        End If
        Return intIndex
    End Function

    ''' <summary>
    ''' Reads every id linked to the record and queues one step-status job for each, with the record
    ''' id as its parameter text. For record 42 with linked ids 7 and 8, two jobs are queued with
    ''' ids 7 and 8, and each reaches the classifier with "42" as its first parameter.
    ''' </summary>
    Private Sub ProcessRecord(ByVal intRecordId As Integer)
        Dim sbSql As New StringBuilder
        Dim lstIds As New List(Of Integer)
        m_log.atw(2, StringResources.crv(264886746), intRecordId.ToString())
        sbSql.Append(StringResources.crv(264839294))
        sbSql.Append(StringResources.crv(264886536))
        sbSql.Append(StringResources.crv(264839570))
        sbSql.Append(StringResources.crv(264882812))
        sbSql.Append(StringResources.crv(264840721))
        sbSql.Append(StringResources.crv(264886556))
        sbSql.Append(StringResources.crv(264841023))
        sbSql.Append(StringResources.crv(264886580))
        sbSql.Append(StringResources.crv(264841023))
        sbSql.Append(StringResources.crv(264886607) & intRecordId.ToString() & StringResources.crv(264851297))
        Dim objReader As IDataReader = m_DataStorageDatabase.__n1a59d1f4fe8ffe58c513c621(sbSql.ToString())
        lstIds = New List(Of Integer)
        ' All ids are read and the reader is closed before any insert runs, so the inserts never
        ' overlap the open reader.
        While objReader IsNot Nothing AndAlso objReader.Read()
            lstIds.Add(Convert.ToInt32(objReader.GetValue(0)))
        End While
        If objReader IsNot Nothing Then
            objReader.Close()
        End If
        m_log.atw(2, StringResources.crv(264886616), intRecordId)
        ' The inserts run one by one without a transaction; if one fails, ReportStepStatus logs it
        ' and the loop continues with the next id.
        For Each intId As Integer In lstIds
            ReportStepStatus(intId, intRecordId.ToString())
        Next
    End Sub

    ''' <summary>
    ''' Writes a job's status in one UPDATE. Queued and Processing each add their own fragment, with
    ''' Processing also stamping the current time; Queued and Processing share one further fragment,
    ''' and every other status stamps the time in its place. The controller fragment depends on the
    ''' job's dak() value. objTransaction is Nothing except when GetNextJob claims a job.
    ''' </summary>
    Private Sub UpdateJob(ByVal objJob As ClassifyJob, ByVal objTransaction As IDbTransaction)
        Dim sbSql As New StringBuilder
        m_log.atw(2, StringResources.crv(264886921), objJob.dai(), objJob.baj())
        sbSql.Append(StringResources.crv(264886946))
        sbSql.Append(StringResources.crv(264843050))
        sbSql.Append(StringResources.crv(264886960))
        ' The status is written as the enum's integer value, which is the same form QueryCount,
        ' GetNextJob and the reset methods use in their filters.
        sbSql.Append(StringResources.crv(264885467) & Convert.ToInt32(objJob.daj()).ToString() & StringResources.crv(264886981))
        If objJob.daj() = ClassifyJob.JobStatus.Queued Then
            sbSql.Append(StringResources.crv(264886988))
        ElseIf objJob.daj() = ClassifyJob.JobStatus.Processing Then
            ' All timestamps in this class use the same resource format string, so the values
            ' written here, in RegisterController and in UpdateHeartbeat match the form
            ' RemoveStaleControllers compares against.
            sbSql.Append(StringResources.crv(264887009) & Now.ToString(StringResources.crv(264887036)) & StringResources.crv(264886806))
        End If
        If objJob.daj() = ClassifyJob.JobStatus.Queued OrElse objJob.daj() = ClassifyJob.JobStatus.Processing Then
            sbSql.Append(StringResources.crv(264886808))
        Else
            sbSql.Append(StringResources.crv(264886845) & Now.ToString(StringResources.crv(264887036)) & StringResources.crv(264886806))
        End If
        ' When dak() is above 0, the fragment receives this controller's m_intControllerId rather
        ' than the job's own value; otherwise the fixed fragment is used, the same one
        ' ResetOrphanedJobs writes.
        If objJob.dak() > 0 Then
            sbSql.Append(StringResources.crv(264886859) & m_intControllerId.ToString() & StringResources.crv(264851297))
        Else
            sbSql.Append(StringResources.crv(264886881))
        End If
        sbSql.Append(StringResources.crv(264840721))
        sbSql.Append(StringResources.crv(264886906) & objJob.bal().ToString() & StringResources.crv(264851297))
        Dim objCommand As IDbCommand = m_ClassifierDatabase.__nd262b824be8b7d67ef67512f(sbSql.ToString())
        objCommand.Transaction = objTransaction
        objCommand.ExecuteNonQuery()
        m_log.atw(2, StringResources.crv(264887191))
    End Sub

    ''' <summary>
    ''' Returns the first column of the matching row, or an empty string when the reader is Nothing
    ''' or the row is missing; both cases log the id and the data-storage path.
    ''' </summary>
    Private Function GetRecordName(ByVal intId As Integer) As String
        Dim sbSql As New StringBuilder
        Dim strName As String = String.Empty
        sbSql.Append(StringResources.crv(264839294))
        sbSql.Append(StringResources.crv(264839564))
        sbSql.Append(StringResources.crv(264839570))
        sbSql.Append(StringResources.crv(264839590))
        sbSql.Append(StringResources.crv(264887209))
        sbSql.Append(StringResources.crv(264839620) & intId.ToString())
        Dim objReader As IDataReader = m_DataStorageDatabase.__n1a59d1f4fe8ffe58c513c621(sbSql.ToString())
        If objReader IsNot Nothing Then
            If objReader.Read() Then
                strName = objReader.GetValue(0).ToString()
            Else
                m_log.atw(1, StringResources.crv(264887229), intId, m_DataStorageDatabase.__nfa3a2aadce11b9aebc916a06())
            End If
            objReader.Close()
        Else
            m_log.atw(1, StringResources.crv(264887229), intId, m_DataStorageDatabase.__nfa3a2aadce11b9aebc916a06())
        End If
        Return strName
    End Function

    ''' <summary>
    ''' Inserts a Queued job with the given id, type, parameters and priority. Local databases add
    ''' the extra column and the m_intDatabaseId value, which keeps jobs separated per data store in
    ''' the shared local classifier database.
    ''' </summary>
    Private Sub InsertJob(ByVal intId As Integer, ByVal strType As String, ByVal strParameters As String, ByVal intPriority As Integer)
        Dim sbSql As New StringBuilder
        sbSql.Append(StringResources.crv(264843033))
        sbSql.Append(StringResources.crv(264843050))
        sbSql.Append(StringResources.crv(264887273))
        If Not m_blnUseServerDatabase Then
            sbSql.Append(StringResources.crv(264887295))
        End If
        sbSql.Append(StringResources.crv(264887043))
        sbSql.Append(StringResources.crv(264843415))
        sbSql.Append(StringResources.crv(264843429) & intId.ToString() & StringResources.crv(264886981))
        If Not m_blnUseServerDatabase Then
            sbSql.Append(m_intDatabaseId.ToString() & StringResources.crv(264886981))
        End If
        ' Type and parameters are escaped, so parameters "a'b" are stored as a''b inside the
        ' literal; the id and priority are integers and are written without quotes.
        sbSql.Append(StringResources.crv(264887116) & EscapeSql(strType) & StringResources.crv(264843443) & EscapeSql(strParameters) & StringResources.crv(264887124))
        sbSql.Append(Convert.ToInt32(ClassifyJob.JobStatus.Queued).ToString() & StringResources.crv(264887129) & intPriority.ToString() & StringResources.crv(264843480))
        Dim objCommand As IDbCommand = m_ClassifierDatabase.__nd262b824be8b7d67ef67512f(sbSql.ToString())
        objCommand.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Registers this controller with an id one above the current highest, the local host name from
    ''' Dns.GetHostName and the current time. UpdateHeartbeat refreshes that time and
    ''' RemoveStaleControllers checks it.
    ''' </summary>
    Private Sub RegisterController()
        Dim sbSql As New StringBuilder
        m_intControllerId = GetNextControllerId()
        Dim strHostName As String = Dns.GetHostName()
        m_log.atw(2, StringResources.crv(264887144), strHostName, m_intControllerId.ToString())
        sbSql.Append(StringResources.crv(264843033))
        sbSql.Append(StringResources.crv(264887435))
        sbSql.Append(StringResources.crv(264887462))
        sbSql.Append(StringResources.crv(264887495) & m_intControllerId.ToString() & StringResources.crv(264887511) & strHostName & StringResources.crv(264850572) & Now.ToString(StringResources.crv(264887036)) & StringResources.crv(264887518))
        Dim objCommand As IDbCommand = m_ClassifierDatabase.__nd262b824be8b7d67ef67512f(sbSql.ToString())
        objCommand.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Jobs are requeued before the controller row is deleted, the same order
    ''' RemoveStaleControllers uses for stale controllers.
    ''' </summary>
    Private Sub UnregisterController()
        ResetControllerJobs(m_intControllerId)
        DeleteController(m_intControllerId)
    End Sub

    ''' <summary>
    ''' Limits heartbeat writes to one per minute. The first call starts the stopwatch and writes;
    ''' later calls under 60000 ms return at once; a call at or past 60000 ms restarts the stopwatch
    ''' and writes. Calls at 0 s, 30 s and 65 s write at 0 s and 65 s only.
    ''' </summary>
    Private Sub UpdateHeartbeat()
        If m_objStopWatch.IsRunning Then
            If m_objStopWatch.ElapsedMilliseconds < 60000 Then
                Exit Sub
            End If
            m_objStopWatch.Reset()
        End If
        m_objStopWatch.Start()
        Dim sbSql As New StringBuilder
        sbSql.Append(StringResources.crv(264887521))
        sbSql.Append(StringResources.crv(264887435))
        sbSql.Append(StringResources.crv(264886960))
        sbSql.Append(StringResources.crv(264887540) & Now.ToString(StringResources.crv(264887036)) & StringResources.crv(264887299))
        sbSql.Append(StringResources.crv(264840721))
        sbSql.Append(StringResources.crv(264887306) & m_intControllerId.ToString())
        Dim objCommand As IDbCommand = m_ClassifierDatabase.__nd262b824be8b7d67ef67512f(sbSql.ToString())
        objCommand.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Cleans up before this controller registers. It collects controllers whose timestamps are
    ''' older than one hour, requeues their Processing jobs and deletes them, and then runs
    ''' ResetOrphanedJobs.
    ''' </summary>
    Private Sub RemoveStaleControllers()
        Dim sbSql As New StringBuilder
        Dim tsMaxAge As TimeSpan = TimeSpan.FromHours(1)
        Dim lstIds As New List(Of Integer)
        m_log.atw(2, StringResources.crv(264887321))
        sbSql.Append(StringResources.crv(264839294))
        sbSql.Append(StringResources.crv(264887366))
        sbSql.Append(StringResources.crv(264839570))
        sbSql.Append(StringResources.crv(264887435))
        sbSql.Append(StringResources.crv(264840721))
        ' The cutoff is one hour before now. At 14:30 the cutoff is 13:30 of the same day.
        sbSql.Append(StringResources.crv(264887389) & Now.Subtract(tsMaxAge).ToString(StringResources.crv(264887036)) & StringResources.crv(264887299))
        Dim objCommand As IDbCommand = m_ClassifierDatabase.__nd262b824be8b7d67ef67512f(sbSql.ToString())
        ' All stale ids are read and the reader is closed before any update or delete runs on the
        ' same connection.
        Dim objReader As IDataReader = objCommand.ExecuteReader()
        If objReader IsNot Nothing Then
            While objReader.Read()
                lstIds.Add(Convert.ToInt32(objReader.GetValue(0)))
            End While
            objReader.Close()
        End If
        If lstIds.Count > 0 Then
            For Each intId As Integer In lstIds
                ResetControllerJobs(intId)
                DeleteController(intId)
            Next
        End If
        ' Runs after the stale controllers are deleted, so its condition is checked against the
        ' controller table without them.
        ResetOrphanedJobs()
    End Sub

    ''' <summary>
    ''' Puts this controller's claimed work back: the UPDATE sets Queued for rows matching the
    ''' controller id that are still Processing. The nested conversions only produce each status's
    ''' integer as text.
    ''' </summary>
    Private Sub ResetControllerJobs(ByVal intControllerId As Integer)
        Dim sbSql As New StringBuilder
        m_log.atw(2, StringResources.crv(264887402), intControllerId.ToString())
        sbSql.Append(StringResources.crv(264887521))
        sbSql.Append(StringResources.crv(264843050))
        sbSql.Append(StringResources.crv(264886960))
        sbSql.Append(StringResources.crv(264887696) & Convert.ToInt32(Convert.ToInt32(ClassifyJob.JobStatus.Queued).ToString()).ToString() & StringResources.crv(264886981))
        sbSql.Append(StringResources.crv(264887714))
        sbSql.Append(StringResources.crv(264887749))
        sbSql.Append(StringResources.crv(264887775))
        sbSql.Append(StringResources.crv(264840721))
        sbSql.Append(StringResources.crv(264887793) & intControllerId.ToString() & StringResources.crv(264851297))
        sbSql.Append(StringResources.crv(264841023))
        sbSql.Append(StringResources.crv(264887696) & Convert.ToInt32(Convert.ToInt32(ClassifyJob.JobStatus.Processing).ToString()).ToString() & StringResources.crv(264851297))
        Dim objCommand As IDbCommand = m_ClassifierDatabase.__nd262b824be8b7d67ef67512f(sbSql.ToString())
        objCommand.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Puts Processing jobs back to Queued when they match the condition built from the fragments
    ''' below. It writes the same controller fragment UpdateJob uses when dak() is not above 0.
    ''' </summary>
    Private Sub ResetOrphanedJobs()
        Dim sbSql As New StringBuilder
        m_log.atw(2, StringResources.crv(264887564))
        sbSql.Append(StringResources.crv(264887521))
        sbSql.Append(StringResources.crv(264843050))
        sbSql.Append(StringResources.crv(264886960))
        sbSql.Append(StringResources.crv(264885467) & Convert.ToInt32(Convert.ToInt32(ClassifyJob.JobStatus.Queued).ToString()).ToString() & StringResources.crv(264886981))
        sbSql.Append(StringResources.crv(264887714))
        sbSql.Append(StringResources.crv(264887749))
        sbSql.Append(StringResources.crv(264886881))
        sbSql.Append(StringResources.crv(264840721))
        sbSql.Append(StringResources.crv(264887598))
        sbSql.Append(StringResources.crv(264887601))
        sbSql.Append(StringResources.crv(264887626))
        sbSql.Append(StringResources.crv(264882663))
        sbSql.Append(StringResources.crv(264882674))
        sbSql.Append(StringResources.crv(264887654))
        sbSql.Append(StringResources.crv(264840253))
        sbSql.Append(StringResources.crv(264887941))
        sbSql.Append(StringResources.crv(264887950))
        sbSql.Append(StringResources.crv(264882465))
        sbSql.Append(StringResources.crv(264841023))
        sbSql.Append(StringResources.crv(264887696) & Convert.ToInt32(Convert.ToInt32(ClassifyJob.JobStatus.Processing).ToString()).ToString() & StringResources.crv(264851297))
        m_ClassifierDatabase.__n56cba664a2680104f8330695(sbSql.ToString())
    End Sub

    ''' <summary>
    ''' Deletes one controller row by id; its jobs should already have been requeued by
    ''' ResetControllerJobs.
    ''' </summary>
    Private Sub DeleteController(ByVal intControllerId As Integer)
        Dim sbSql As New StringBuilder
        m_log.atw(2, StringResources.crv(264887971), intControllerId.ToString())
        sbSql.Append(StringResources.crv(264888005))
        sbSql.Append(StringResources.crv(264887435))
        sbSql.Append(StringResources.crv(264840721))
        sbSql.Append(StringResources.crv(264888022) & intControllerId.ToString() & StringResources.crv(264851297))
        m_ClassifierDatabase.__n56cba664a2680104f8330695(sbSql.ToString())
    End Sub

    ''' <summary>
    ''' Reads one value from the controller table and adds one. With no row or a DBNull value the
    ''' new id is 1; a value of 4 gives 5.
    ''' </summary>
    Private Function GetNextControllerId() As Integer
        Dim sbSql As New StringBuilder
        Dim intId As Integer = 0
        sbSql.Append(StringResources.crv(264839294))
        sbSql.Append(StringResources.crv(264888026))
        sbSql.Append(StringResources.crv(264839570))
        sbSql.Append(StringResources.crv(264887435))
        Dim objReader As IDataReader = m_ClassifierDatabase.__n1a59d1f4fe8ffe58c513c621(sbSql.ToString())
        If objReader IsNot Nothing Then
            If objReader.Read() AndAlso Not IsDBNull(objReader.GetValue(0)) Then
                intId = Convert.ToInt32(objReader.GetValue(0))
            End If
            objReader.Close()
        End If
        intId += 1
        Return intId
    End Function

    ''' <summary>
    ''' Keeps the tray tooltip within 63 characters. Text over 63 is cut to 63; text plus detail
    ''' within 63 is joined; otherwise the middle of the detail is replaced with a resource marker.
    ''' Every caller here passes an empty detail, so only the first two cases occur.
    ''' </summary>
    Private Sub SetTrayText(ByVal strText As String, ByVal strDetail As String)
        Dim intTextLength As Integer = strText.Length
        Dim strTrayText As String
        If intTextLength > 63 Then
            strTrayText = strText.Substring(0, 63)
        Else
            Dim intDetailLength As Integer = strDetail.Length
            ' With 50 characters of text and 30 of detail, 13 remain; 13 / 2 = 6.5 rounds to 6, so
            ' the first 4 and the last 4 detail characters are kept around the marker. A detail of
            ' 5 characters or fewer is dropped.
            If intTextLength + intDetailLength > 63 Then
                strTrayText = strText
                Dim intRemaining As Integer = 63 - intTextLength
                If intDetailLength > 5 Then
                    strTrayText = strTrayText & strDetail.Substring(0, Convert.ToInt32(intRemaining / 2) - 2) & StringResources.crv(264888053) & strDetail.Substring(intDetailLength - Convert.ToInt32(intRemaining / 2) + 2)
                End If
            Else
                strTrayText = strText & strDetail
            End If
        End If
        m_objNotifyIcon.Text = strTrayText
    End Sub

    ''' <summary>
    ''' RunClassification calls this after clearing the job's earlier rows and before
    ''' LoadClassifierData.
    ''' </summary>
    Private Sub PrepareClassifier()
        m_log.atw(2, StringResources.crv(264888063))
        m_Classifier.avr()
    End Sub

    Private Sub LoadClassifierData()
        m_log.atw(2, StringResources.crv(264887837))
        m_Classifier.avs()
    End Sub

    ''' <summary>
    ''' Deletes rows tied to this job id in one statement, limited on a local database to
    ''' m_intDatabaseId, and logs the number of affected rows.
    ''' </summary>
    Private Sub ClearJobResults(ByVal intJobId As Integer)
        Dim sbSql As New StringBuilder
        m_log.atw(2, StringResources.crv(264887857))
        sbSql.Append(StringResources.crv(264888005))
        sbSql.Append(StringResources.crv(264843050))
        sbSql.Append(StringResources.crv(264840721))
        sbSql.Append(StringResources.crv(264887598))
        sbSql.Append(StringResources.crv(264887883))
        sbSql.Append(StringResources.crv(264887912))
        sbSql.Append(StringResources.crv(264887922))
        sbSql.Append(StringResources.crv(264887912))
        sbSql.Append(StringResources.crv(264888210))
        sbSql.Append(StringResources.crv(264882465))
        If Not m_blnUseServerDatabase Then
            sbSql.Append(StringResources.crv(264882709))
            sbSql.Append(StringResources.crv(264882715) & m_intDatabaseId.ToString() & StringResources.crv(264851297))
        End If
        sbSql.Append(StringResources.crv(264882709))
        sbSql.Append(StringResources.crv(264888252) & intJobId.ToString() & StringResources.crv(264851297))
        Dim intRows As Integer = m_ClassifierDatabase.__n56cba664a2680104f8330695(sbSql.ToString())
        m_log.atw(2, StringResources.crv(264888266), intRows)
    End Sub

    ''' <summary>
    ''' The connection string is read before the server flag is set, and m_blnDatabasesOpen is set
    ''' only when OpenDatabases returns without throwing. The pipe reopen command calls this
    ''' directly, which lets the queue thread resume.
    ''' </summary>
    Private Sub InitializeDatabases()
        Dim strConnection As String = AppEnvironment.clh(False, String.Empty)
        m_blnUseServerDatabase = AppEnvironment.dfw()
        OpenDatabases(strConnection)
        m_blnDatabasesOpen = True
    End Sub

    Private Sub OpenDatabases(ByVal strConnection As String)
        m_log.atw(2, StringResources.crv(264888304))
        ' An empty or blank connection string is logged and thrown, and InitializeServices or the
        ' pipe reopen command catches the exception.
        If strConnection.Trim().Length = 0 Then
            m_log.atw(1, StringResources.crv(264888077))
            Throw New Exception(StringResources.crv(264888077))
        End If
        If m_blnUseServerDatabase Then
            OpenServerDatabases(strConnection)
        Else
            OpenLocalDatabases(strConnection)
        End If
    End Sub

    ''' <summary>
    ''' Both server connections use the same connection string. Each one is kept when its string is
    ''' unchanged and replaced otherwise, and the classifier receives the string through avi and
    ''' avj.
    ''' </summary>
    Private Sub OpenServerDatabases(ByVal strConnection As String)
        If m_ClassifierDatabase Is Nothing Then
            m_ClassifierDatabase = New ServerDatabase(strConnection)
            m_log.atw(2, StringResources.crv(264888108), m_ClassifierDatabase.__nfa3a2aadce11b9aebc916a06())
        ElseIf Not m_ClassifierDatabase.bar().Equals(strConnection) Then
            m_ClassifierDatabase.__n86e004ebec288440345f1303()
            m_ClassifierDatabase = New ServerDatabase(strConnection)
            m_log.atw(2, StringResources.crv(264888108), m_ClassifierDatabase.__nfa3a2aadce11b9aebc916a06())
        End If
        If m_DataStorageDatabase Is Nothing Then
            m_DataStorageDatabase = New ServerDatabase(strConnection)
            m_log.atw(2, StringResources.crv(264888139), m_DataStorageDatabase.__nfa3a2aadce11b9aebc916a06())
        ElseIf Not m_DataStorageDatabase.bar().Equals(strConnection) Then
            m_DataStorageDatabase.__n86e004ebec288440345f1303()
            m_DataStorageDatabase = New ServerDatabase(strConnection)
            m_log.atw(2, StringResources.crv(264888139), m_DataStorageDatabase.__nfa3a2aadce11b9aebc916a06())
        End If
        ' The database can only turn processing off here: IsProcessingDisabled is consulted only
        ' while processing is on, and a False answer keeps it on.
        If m_blnProcessingEnabled Then
            m_blnProcessingEnabled = Not IsProcessingDisabled()
        End If
        m_Classifier.avi(strConnection)
        m_Classifier.avj(strConnection)
    End Sub

    ''' <summary>
    ''' Opens the local connections. The data store is a FileDatabase built from the connection
    ''' string. The classifier database is a LocalDatabase at a fixed file in the
    ''' AppEnvironment.clo() directory, so every data store shares it, and m_intDatabaseId keeps
    ''' their rows apart.
    ''' </summary>
    Private Sub OpenLocalDatabases(ByVal strConnection As String)
        m_Classifier.avi(strConnection)
        If m_DataStorageDatabase Is Nothing Then
            m_DataStorageDatabase = New FileDatabase(m_log, Localizer.bav(strConnection, StringResources.crv(264886396)))
            m_log.atw(2, StringResources.crv(264888171), m_DataStorageDatabase.__nfa3a2aadce11b9aebc916a06())
        ElseIf Not m_DataStorageDatabase.__nfa3a2aadce11b9aebc916a06().Equals(strConnection) Then
            m_DataStorageDatabase.__n86e004ebec288440345f1303()
            m_DataStorageDatabase = New FileDatabase(m_log, Localizer.bav(strConnection, StringResources.crv(264886396)))
            m_log.atw(2, StringResources.crv(264888451), m_DataStorageDatabase.__nfa3a2aadce11b9aebc916a06())
        End If
        m_Classifier.avj(Localizer.bav(strConnection, StringResources.crv(264886396)))
        Dim strDirectory As String = AppEnvironment.clo()
        ' The classifier database's connection string is built from resource fragments around that
        ' fixed path; UpdateDatabasePath builds the same string when it has to open the database
        ' on its own.
        strConnection = StringResources.crv(264838937) & Path.Combine(strDirectory, StringResources.crv(264888487)) & StringResources.crv(264848054)
        If m_ClassifierDatabase Is Nothing Then
            m_ClassifierDatabase = New LocalDatabase(strConnection)
            m_log.atw(2, StringResources.crv(264888499), strConnection)
        ElseIf Not m_ClassifierDatabase.bar().Equals(strConnection) Then
            m_ClassifierDatabase.__n86e004ebec288440345f1303()
            m_ClassifierDatabase = New LocalDatabase(strConnection)
            m_log.atw(2, StringResources.crv(264888541), strConnection)
        End If
        ' Runs after both connections exist, because GetDatabaseId reads the data-storage path and
        ' looks it up in the classifier database.
        m_intDatabaseId = GetDatabaseId()
        m_Classifier.avk(strConnection)
    End Sub

    ''' <summary>
    ''' Rewrites a stored data-store path in the classifier database, on local databases only. If
    ''' the databases are closed, it opens its own classifier connection for the update and releases
    ''' it afterwards. The terminate flag is held True during that time and then restored.
    ''' </summary>
    Private Sub UpdateDatabasePath(ByVal strOldPath As String, ByVal strNewPath As String)
        ' The previous value is saved so the Finally block can restore it. While the flag is True,
        ' the queue thread's inner loop and RunClassification take no new work.
        Dim blnTerminateRequested As Boolean = m_blnTerminateEventRequested
        Dim sbSql As New StringBuilder
        m_log.atw(2, StringResources.crv(264888571), strOldPath, strNewPath)
        If m_blnUseServerDatabase Then
            m_log.atw(1, StringResources.crv(264888347))
            Exit Sub
        End If
        Dim strDirectory As String
        Dim strConnection As String
        Dim blnKeepOpen As Boolean = True
        Try
            If Not m_blnDatabasesOpen Or m_ClassifierDatabase Is Nothing Then
                m_blnTerminateEventRequested = True
                strDirectory = AppEnvironment.clo()
                strConnection = StringResources.crv(264838937) & Path.Combine(strDirectory, StringResources.crv(264888487)) & StringResources.crv(264848054)
                m_ClassifierDatabase = New LocalDatabase(strConnection)
                m_log.atw(2, StringResources.crv(264888499), strConnection)
                blnKeepOpen = False
            End If
            ' Both paths are lowercased, as GetDatabaseId does with the path it stores. For
            ' example, C:\Data\A.db becomes c:\data\a.db, so differences in case still match.
            strOldPath = strOldPath.ToLower()
            strNewPath = strNewPath.ToLower()
            sbSql.Append(StringResources.crv(264886946))
            sbSql.Append(StringResources.crv(264888392))
            sbSql.Append(StringResources.crv(264886960))
            sbSql.Append(StringResources.crv(264888420) & EscapeSql(strNewPath) & StringResources.crv(264887299))
            sbSql.Append(StringResources.crv(264840721))
            sbSql.Append(StringResources.crv(264888420) & EscapeSql(strOldPath) & StringResources.crv(264887299))
            m_ClassifierDatabase.__n56cba664a2680104f8330695(sbSql.ToString())
            If Not blnKeepOpen AndAlso m_ClassifierDatabase IsNot Nothing Then
                m_log.atw(2, StringResources.crv(264888438), m_ClassifierDatabase.bar())
                m_ClassifierDatabase.__n86e004ebec288440345f1303()
            End If
        Catch ex As Exception
            m_log.atw(1, StringResources.crv(264888722), ex)
        Finally
            m_blnTerminateEventRequested = blnTerminateRequested
        End Try
    End Sub

    ''' <summary>
    ''' Creates the third table only for local databases; on the server database it logs at level 1
    ''' and returns.
    ''' </summary>
    Private Sub CreateDatabaseTable()
        Dim sbSql As New StringBuilder
        If m_blnUseServerDatabase Then
            m_log.atw(1, StringResources.crv(264888755))
            Exit Sub
        End If
        m_log.atw(2, StringResources.crv(264888814))
        sbSql.Append(StringResources.crv(264839981))
        sbSql.Append(StringResources.crv(264888591))
        sbSql.Append(StringResources.crv(264888602))
        sbSql.Append(StringResources.crv(264888676))
        sbSql.Append(StringResources.crv(264840253))
        m_ClassifierDatabase.__n56cba664a2680104f8330695(sbSql.ToString())
    End Sub

    ''' <summary>
    ''' Returns the id stored for the current data-storage path, inserting the path first when it is
    ''' missing. It returns -1 on a server database, when the lookup fails, or when the insert does
    ''' not produce a row. The path is lowercased and escaped, so one store always maps to one id.
    ''' </summary>
    Private Function GetDatabaseId() As Integer
        If m_blnUseServerDatabase Then
            m_log.atw(1, StringResources.crv(264888974))
            Return -1
        End If
        Dim intDatabaseId As Integer = -1
        Dim sbSql As New StringBuilder
        Dim strPath As String = EscapeSql(m_DataStorageDatabase.__nfa3a2aadce11b9aebc916a06().ToLower())
        m_log.atw(3, StringResources.crv(264889023))
        Dim objReader As IDataReader
        Try
            sbSql.Append(StringResources.crv(264839294))
            sbSql.Append(StringResources.crv(264889034))
            sbSql.Append(StringResources.crv(264839570))
            sbSql.Append(StringResources.crv(264888392))
            sbSql.Append(StringResources.crv(264840721))
            sbSql.Append(StringResources.crv(264889051) & strPath & StringResources.crv(264887116))
            objReader = m_ClassifierDatabase.__n1a59d1f4fe8ffe58c513c621(sbSql.ToString())
            If objReader IsNot Nothing Then
                If objReader.Read() Then
                    intDatabaseId = Convert.ToInt32(objReader.GetValue(0))
                End If
                objReader.Close()
            End If
            ' When the first lookup finds nothing, the path is inserted and the same select runs
            ' again. On the first use of a store, this second read returns the newly created id.
            If intDatabaseId = -1 Then
                m_log.atw(3, StringResources.crv(264889079))
                m_ClassifierDatabase.__n56cba664a2680104f8330695(StringResources.crv(264888855) & strPath & StringResources.crv(264887518))
                objReader = m_ClassifierDatabase.__n1a59d1f4fe8ffe58c513c621(sbSql.ToString())
                If objReader IsNot Nothing Then
                    If objReader.Read() Then
                        intDatabaseId = Convert.ToInt32(objReader.GetValue(0))
                    End If
                    objReader.Close()
                End If
                m_log.atw(3, StringResources.crv(264888888), intDatabaseId)
            End If
        Catch ex As Exception
            m_log.atw(1, StringResources.crv(264882740), ex.ToString())
        End Try
        m_log.atw(3, StringResources.crv(264888919), intDatabaseId)
        Return intDatabaseId
    End Function

    ''' <summary>
    ''' Handles one text command from the pipe and sets strResponse as its reply. The message is
    ''' trimmed and lowercased before matching, so commands ignore case, and every parameter,
    ''' including text sent for classification, arrives in lower case. Parameters are separated by
    ''' ';' and each command expects an exact number of parts.
    ''' </summary>
    Private Sub m_namedPipeServer_MessageReceived(ByVal strMessage As String, ByRef strResponse As String) Handles m_namedPipeServer.MessageReceived
        m_log.atw(2, StringResources.crv(264888951), strMessage)
        strMessage = strMessage.Trim().ToLower()
        Dim blnValidCommand As Boolean = True
        ' Exit runs HideTray on a thread-pool thread, so the reply goes back at once instead of
        ' after shutdown; while the controller is not running, the command only replies.
        If strMessage.Equals(StringResources.crv(264844758)) Then
            If m_blnIsRunning Then
                ThreadPool.QueueUserWorkItem(AddressOf HideTray)
            End If
            strResponse = StringResources.crv(264838749)
        ElseIf strMessage.Equals(StringResources.crv(264889244)) Then
            ' Marking new jobs lets ProcessQueue's current WaitCountdown end early, so they are
            ' picked up without the full pause.
            m_blnNewJobsAdded = True
            strResponse = StringResources.crv(264838749)
        ElseIf strMessage.StartsWith(StringResources.crv(264889254)) Then
            m_log.atw(2, StringResources.crv(264889271), strMessage)
            ' Classification needs AppEnvironment.dfy() to be 0, avl to report True and exactly
            ' three parts; every other case replies with an empty string.
            If AppEnvironment.dfy() <> 0 Then
                m_log.atw(1, StringResources.crv(264889290))
                strResponse = String.Empty
            ElseIf m_Classifier.avl() Then
                Dim strParts() As String = strMessage.Split(";"c)
                If strParts.Length <> 3 Then
                    strResponse = String.Empty
                    m_log.atw(1, StringResources.crv(264889321), strMessage)
                Else
                    Dim intId As Integer = Convert.ToInt32(strParts(1))
                    Dim strText As String = strParts(2)
                    strResponse = ClassifyText(intId, strText)
                End If
            Else
                strResponse = String.Empty
                m_log.atw(1, StringResources.crv(264889108))
            End If
            m_log.atw(2, StringResources.crv(264889147), strResponse)
        ElseIf strMessage.StartsWith(StringResources.crv(264845529)) Then
            m_log.atw(3, StringResources.crv(264889183))
            If AppEnvironment.dfy() <> 0 Then
                m_log.atw(1, StringResources.crv(264889290))
                strResponse = StringResources.crv(264889211)
            ElseIf QueryCount(ClassifyJob.JobStatus.Queued, StringResources.crv(264881926)) > 0 Then
                ' While end-step jobs are queued, the status reply is a fixed resource value,
                ' whatever the classifier reports.
                m_log.atw(2, StringResources.crv(264889474))
                strResponse = StringResources.crv(264889507)
            ElseIf m_Classifier.avl() Then
                strResponse = StringResources.crv(264842206)
            Else
                strResponse = m_Classifier.cyv().ToString()
            End If
            m_log.atw(2, StringResources.crv(264889514), strResponse)
        ElseIf strMessage.StartsWith(StringResources.crv(264889558)) Then
            ' Expects exactly two parts, the command and an id, and replies with the text of the
            ' classifier's result for that id.
            Dim strParts() As String = strMessage.Split(";"c)
            If strParts.Length <> 2 Then
                strResponse = StringResources.crv(264889581)
                m_log.atw(1, StringResources.crv(264889589), strMessage)
            Else
                Dim intId As Integer = Convert.ToInt32(strParts(1))
                strResponse = m_Classifier.avi(intId).ToString()
            End If
        ElseIf strMessage.StartsWith(StringResources.crv(264889374)) Then
            Dim strParts() As String = strMessage.Split(";"c)
            If strParts.Length <> 3 Then
                strResponse = StringResources.crv(264845685)
                m_log.atw(1, StringResources.crv(264889396), strMessage)
            Else
                Dim intId As Integer = Convert.ToInt32(strParts(1))
                Dim blnFlag As Boolean = Convert.ToBoolean(strParts(2))
                strResponse = m_Classifier.cze(intId, blnFlag).ToString()
            End If
        ElseIf strMessage.Equals(StringResources.crv(264843569)) Then
            strResponse = StringResources.crv(264838749)
            Try
                ' Reopens the databases and tables on the pipe thread. Once InitializeDatabases
                ' sets m_blnDatabasesOpen, the queue thread starts claiming jobs again on its next
                ' pass.
                InitializeDatabases()
                EnsureTables()
                CheckClassifier()
            Catch ex As Exception
                m_log.atw(1, StringResources.crv(264889432), ex)
                strResponse = StringResources.crv(264845685)
            End Try
        ElseIf strMessage.Equals(StringResources.crv(264843913)) Then
            strResponse = StringResources.crv(264838749)
            Try
                ' While this flag is set, RunClassification stops queuing records, RunJob returns
                ' end-step jobs as Queued and ProcessQueue leaves its inner loop.
                m_blnTerminateEventRequested = True
                m_Classifier.avm()
                If m_objPdfOcrWorker IsNot Nothing Then
                    m_objPdfOcrWorker.pm()
                End If
                Dim intSeconds As Integer = 5
                ' Waits up to 5 seconds for a busy job, pumping messages each second, and then
                ' stops the workers whether or not the job has finished.
                While intSeconds > 0 AndAlso m_blnProcessingJob
                    m_log.atw(2, StringResources.crv(264889732), intSeconds.ToString())
                    Application.DoEvents()
                    Thread.Sleep(1000)
                    intSeconds -= 1
                End While
                If m_blnProcessingJob Then
                    m_log.atw(2, StringResources.crv(264889787))
                End If
                ' The databases stay closed afterwards. The queue thread skips its heartbeat and
                ' may shut the process down when dfx() returns 0, until the reopen command runs.
                StopWorkers()
            Catch ex As Exception
                m_log.atw(1, StringResources.crv(264889605), ex)
                strResponse = StringResources.crv(264845685)
            Finally
                ' The flag is cleared even after a failure, so later jobs are not returned as
                ' Queued because of this command.
                m_blnTerminateEventRequested = False
            End Try
        ElseIf strMessage.Equals(StringResources.crv(264844304)) Then
            strResponse = StringResources.crv(264838749)
            Try
                FlushClassifier()
            Catch ex As Exception
                m_log.atw(1, StringResources.crv(264889634), ex)
                strResponse = StringResources.crv(264845685)
            End Try
        ElseIf strMessage.StartsWith(StringResources.crv(264889683)) Then
            strResponse = StringResources.crv(264838749)
            Dim strParts() As String = strMessage.Split(";"c)
            If strParts.Length <> 3 Then
                m_log.atw(1, StringResources.crv(264889699), strMessage)
                strResponse = StringResources.crv(264845685)
            Else
                Dim intId As Integer = Convert.ToInt32(strParts(1))
                Dim strStatus As String = strParts(2)
                ' The step-status job receives the lowercased status text as its parameters, and
                ' RunJob passes the part before the first ';' to the classifier.
                ReportStepStatus(intId, strStatus)
            End If
        ElseIf strMessage.Equals(StringResources.crv(264844874)) Then
            strResponse = StringResources.crv(264838749)
            FinishJob()
        ElseIf strMessage.StartsWith(StringResources.crv(264889993)) Then
            strResponse = StringResources.crv(264838749)
            Dim strParts() As String = strMessage.Split(";"c)
            If strParts.Length <> 2 Then
                m_log.atw(1, StringResources.crv(264890022), strMessage)
                strResponse = StringResources.crv(264845685)
            Else
                Dim intStep As Integer = Convert.ToInt32(strParts(1))
                ReportStepNumber(intStep)
            End If
        ElseIf strMessage.Equals(StringResources.crv(264845146)) Then
            ' Replies with the same percentage RunJob shows in the tray, computed from three count
            ' queries.
            strResponse = ComputePercentComplete().ToString()
        ElseIf strMessage.StartsWith(StringResources.crv(264890071)) Then
            strResponse = StringResources.crv(264838749)
            Try
                Dim strParts() As String = strMessage.Split(";"c)
                If strParts.Length <> 3 Then
                    m_log.atw(1, StringResources.crv(264890084), strMessage)
                    strResponse = StringResources.crv(264845685)
                Else
                    Dim strOldPath As String = strParts(1)
                    Dim strNewPath As String = strParts(2)
                    ' Both paths arrive already lowercased by the trim and lowercasing at the top
                    ' of the handler.
                    UpdateDatabasePath(strOldPath, strNewPath)
                End If
            Catch ex As Exception
                m_log.atw(1, StringResources.crv(264889872), ex)
                strResponse = StringResources.crv(264845685)
            End Try
        ElseIf strMessage.Equals(StringResources.crv(264843710)) Then
            strResponse = StringResources.crv(264845930)
        Else
            ' Unknown commands are counted in a row; the eleventh in a row stops the controller
            ' through HideTray, and any recognised command sets the count back to 0.
            m_log.atw(1, StringResources.crv(264845951), strMessage)
            blnValidCommand = False
            m_intInvalidCommandCount += 1
            If m_intInvalidCommandCount > 10 Then
                m_log.atw(1, StringResources.crv(264889917), m_intInvalidCommandCount)
                If m_blnIsRunning Then
                    ThreadPool.QueueUserWorkItem(AddressOf HideTray)
                End If
            End If
        End If
        If blnValidCommand Then
            m_intInvalidCommandCount = 0
        End If
    End Sub

    ''' <summary>
    ''' Culture settings apply only to the calling thread, so StartProcessing and ProcessQueue each
    ''' call this on their own thread. An empty name is only logged, and an unknown name throws
    ''' inside the Try and is logged.
    ''' </summary>
    Private Sub SetCulture(ByVal strCulture As String)
        Try
            If Not String.IsNullOrEmpty(strCulture) Then
                Thread.CurrentThread.CurrentCulture = New CultureInfo(strCulture)
                Thread.CurrentThread.CurrentUICulture = New CultureInfo(strCulture)
            Else
                m_log.atw(2, StringResources.crv(264889969))
            End If
        Catch ex As Exception
            m_log.atw(1, StringResources.crv(264890277), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads one value from the data-storage database and reports processing as disabled only when
    ''' it equals 1. Any other value, no row, a Nothing reader or an exception leaves processing
    ''' enabled.
    ''' </summary>
    Private Function IsProcessingDisabled() As Boolean
        Dim sbSql As New StringBuilder
        Dim blnDisabled As Boolean = False
        sbSql.Append(StringResources.crv(264839294))
        sbSql.Append(StringResources.crv(264890300))
        sbSql.Append(StringResources.crv(264839570))
        sbSql.Append(StringResources.crv(264890317))
        sbSql.Append(StringResources.crv(264887209))
        sbSql.Append(StringResources.crv(264890334))
        Try
            Using objReader As IDataReader = m_DataStorageDatabase.__n1a59d1f4fe8ffe58c513c621(sbSql.ToString())
                If objReader IsNot Nothing Then
                    If objReader.Read() Then
                        blnDisabled = Convert.ToInt32(objReader.GetValue(0)) = 1
                        If blnDisabled Then
                            m_log.atw(2, StringResources.crv(264890117))
                        End If
                    Else
                        m_log.atw(3, StringResources.crv(264890187))
                    End If
                Else
                    m_log.atw(3, StringResources.crv(264890227))
                End If
            End Using
        Catch ex As Exception
            m_log.atw(1, StringResources.crv(264890506), ex)
        End Try
        Return blnDisabled
    End Function

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a quoted SQL literal, so it's becomes
    ''' it''s. Nothing is returned as Nothing.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal strValue As String) As String
        If strValue Is Nothing Then
            Return Nothing
        End If
        Return strValue.Replace("'", "''")
    End Function

End Class
