' Drives the progress window of an archive run. On load the form checks settings and command-line
' switches, then starts an ArchiveJob that gets the form itself for its callbacks. It then shows
' the reported counts, status and queue figures, either in its controls or, while hidden, in a
' tray icon tooltip. The progress, total and status callbacks cache their values in fields. When
' called off the UI thread they re-enter the same public entry point through Invoke, so hiding or
' showing the window can redraw from the cache. m_bTerminated blocks these updates once
' CompleteAndClose starts closing. A finish without cancel and without CompressBackups starts a
' thread-pool countdown that then calls CheckForNextRun.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports TelvoTra.Utils

''' <summary>
''' Hauptformular - Zeigt Fortschritt auf dem Bildschirm an
''' </summary>
Partial Public NotInheritable Class PrintProgressForm
#Region "Public Klassentypen"

    ''' <summary>
    ''' Chooses how SetStatusLine renders a message. StatusTypeProgress shows a compacted path in
    ''' lblCurrentFolderValue. StatusTypePrintingItem and StatusTypePrintQueue clear lblStatus, and
    ''' every other value writes the message to lblStatus.
    ''' </summary>
    Public Enum StatusType
        StatusTypeError
        StatusTypeCanceling
        StatusTypePrintQueue
        StatusTypeNextCheck
        StatusTypePrintingItem
        StatusTypeStarting
        StatusTypeProgress
        StatusTypeFinished
    End Enum

    ''' <summary>
    ''' These delegate signatures exist so Control.Invoke can re-run a method on the UI thread with
    ''' the same arguments boxed in an Object array.
    ''' </summary>
    Private Delegate Sub StatusUpdateHandler(ByVal enmStatus As StatusType, ByVal msg As String)
    Private Delegate Sub TextUpdateHandler(ByVal text As String)
    Private Delegate Sub ErrorReportHandler(ByVal total As Integer, ByVal processed As Integer, ByVal pages As Integer, ByVal pagesOK As Integer, ByVal pagesError As Integer, ByVal pagesSkipped As Integer, ByVal publishError As Integer)
    Private Delegate Sub ValueUpdateHandler(ByVal value As Integer)
    Private Delegate Sub FinishHandler()
    Private Delegate Sub ActionHandler()
    Private Delegate Sub RangeUpdateHandler(ByVal value As Integer, ByVal maximum As Integer)

#End Region

#Region "Private Member"

    ''' <summary>
    ''' Set in OnFormLoad and cleared in CompleteAndClose after OnIdle. CancelPrinting checks it for
    ''' Nothing because a cancel can arrive before the job exists or after it was released.
    ''' </summary>
    Private WithEvents m_objShadowArchive As ArchiveJob
    Private WithEvents m_objNotifyIcon As NotifyIcon
    Private WithEvents m_objMainMenu As ContextMenuStrip
    Private WithEvents m_mnuDisplayForm As ToolStripMenuItem
    Private WithEvents m_mnuSep1 As ToolStripSeparator
    Private WithEvents m_mnuExit As ToolStripMenuItem

    ''' <summary>
    ''' Last status, total and processed count reported by the job. They let ShowStatusLabel and
    ''' UpdateNotifyText redraw either display without asking the job again.
    ''' </summary>
    Private m_strStatusMessage As String
    Private m_statusType As StatusType
    Private m_intItemsTotal As Integer
    Private m_intItemsProcess As Integer
    Private m_blnMinimize As Boolean = False
    ''' <summary>
    ''' Countdown length in seconds that RunScanary waits before calling CheckForNextRun.
    ''' </summary>
    Private m_intNextScanTime As Integer
    Private m_cmdArgs As KeyValueParser
    Private m_objParams As AppSettings

    ''' <summary>
    ''' Once True, status, progress, total and part-progress updates do nothing, and the RunScanary
    ''' loop stops at its next check. Only CompleteAndClose sets it, and OnFormLoad resets it to
    ''' False.
    ''' </summary>
    Private m_bTerminated As Boolean = False
    Private m_bRunning As Boolean
    ''' <summary>
    ''' Shared, so every instance writes to the logger the latest constructor took from
    ''' Shadowarchive.Main.
    ''' </summary>
    Private Shared m_log As Log
    Private m_objThread As Thread

#End Region

#Region "Ctor"

    ''' <summary>
    ''' Builds the tray icon and its three-entry context menu but does not show it; ProcessAutoExit
    ''' decides visibility. Any exception is only logged, so a failure here leaves later fields such
    ''' as m_objNotifyIcon unset.
    ''' </summary>
    Public Sub New(ByVal objParams As AppSettings)
        Try
            m_log = Shadowarchive.Main.m_log
            m_bTerminated = False
            InitializeComponent()

            m_objParams = objParams
            ' Text setzen
            SetText()
            m_objNotifyIcon = New NotifyIcon
            ' The Icon property sets the icon that will appear
            ' in the systray for this application.
            m_objNotifyIcon.Icon = Icon
            m_objMainMenu = New ContextMenuStrip
            ' Text 124 labels the entry that brings the window back, and text 122 labels the entry
            ' that cancels the run; both use an empty default.
            m_mnuDisplayForm = New ToolStripMenuItem(DatabasePaths.GetText(124, ""))
            m_mnuSep1 = New ToolStripSeparator
            m_mnuExit = New ToolStripMenuItem(DatabasePaths.GetText(122, ""))
            m_objMainMenu.Items.AddRange(New ToolStripItem() {m_mnuDisplayForm, m_mnuSep1, m_mnuExit})
            m_objNotifyIcon.ContextMenuStrip = m_objMainMenu
            ' Aufruf alle 60 Sekunden
            m_intNextScanTime = 60
        Catch ex As Exception
            m_log.LogMessage(1, "Fehler: PrintProgressForm(): {0}", ex.ToString())
        End Try
    End Sub

#End Region

#Region "Private Methoden"

    Private Sub SetText()
        btnCancel.Text = DatabasePaths.GetText(102, "Schließen")

        lblStatus.Text = String.Empty
        btnHide.Text = DatabasePaths.GetText(103, "Ausblenden")
        Me.Text = DatabasePaths.GetText(107, "ZDA Exportprogramm")
    End Sub

#End Region

#Region "Get / Set"

    Public Function GetProcessedCount() As Integer
        Return m_intItemsProcess
    End Function

    Public Function GetLogLevel() As Integer
        Return m_log.LogLevel
    End Function

    Public Sub SetLogLevel(ByVal value As Integer)
        m_log.LogLevel = value
    End Sub

    Public Function GetLogFile() As String
        Return m_log.LogFile
    End Function

    Public Sub SetLogFile(ByVal value As String)
        m_log.LogFile = value
    End Sub

    Public Function IsRunning() As Boolean
        Return m_bRunning
    End Function

#End Region

#Region " Interne Methoden "

    ''' <summary>
    ''' On a worker thread this stores the count, and SetProgressValue marshals back into this
    ''' method. The UI-thread pass then stores it again and sets the bar, or updates the tooltip if
    ''' the window was hidden meanwhile.
    ''' </summary>
    Friend Sub UpdateProgress(ByVal itemValue As Integer)
        ' Nur einstellen wenn noch cancel aktive ist
        If Not m_bTerminated Then
            m_intItemsProcess = itemValue
            If (m_blnMinimize) Then
                UpdateNotifyText()
            Else
                SetProgressValue(itemValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same round trip as UpdateProgress, through SetStatusLine. After termination the message is
    ''' only logged, so late status from the worker is not lost entirely.
    ''' </summary>
    Friend Sub ShowStatus(ByVal enmStatus As StatusType, ByVal strStatusMessage As String)
        ' Nur einstellen wenn noch cancel aktive ist
        If Not m_bTerminated Then
            m_strStatusMessage = strStatusMessage
            m_statusType = enmStatus
            If (m_blnMinimize) Then
                UpdateNotifyText()
            Else
                SetStatusLine(enmStatus, strStatusMessage)
            End If
        Else
            m_log.LogMessage(1, "UpdateStatusLine: m_bTerminated: {0}", strStatusMessage)
        End If
    End Sub

    ''' <summary>
    ''' Shows the final summary dialog. Text 401 is formatted with seven values including
    ''' publishError, and text 403 with the first six. Each format string may reference only as many
    ''' placeholders as it receives, or String.Format throws and the exception is logged.
    ''' </summary>
    Friend Sub ShowErrorMessage(ByVal total As Integer, ByVal processed As Integer, ByVal pages As Integer, ByVal pagesOK As Integer, ByVal pagesError As Integer, ByVal pagesSkipped As Integer, ByVal publishError As Integer)
        Try
            If (Me.InvokeRequired) Then
                Dim d As New ErrorReportHandler(AddressOf ShowErrorMessage)
                Me.Invoke(d, New Object() {total, processed, pages, pagesOK, pagesError, pagesSkipped, publishError})
                Return
            Else
                If (publishError > 0) Then
                    Dim strFormat As String = DatabasePaths.GetText(401, "")
                    Dim strMessage As String = String.Format(strFormat, New Object() {total, processed, pages, pagesOK, pagesError, pagesSkipped, publishError})
                    If (MessageBox.Show(strMessage, DatabasePaths.GetText(402, ""), MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes) Then
                        ' On Yes, the "Fehler" subfolder under the user path is opened through the
                        ' shell. Process.Start with a folder path opens it in the file browser.
                        Dim strPath As String = RegistryHelper.ReadUserPathOrFallback()
                        strPath = FileArchiver.CombineRelativePath(strPath, "\Fehler\")
                        strPath = FileArchiver.CombineRelativePath(strPath, "")
                        System.Diagnostics.Process.Start(strPath)
                    End If
                Else
                    Dim strFormat As String = DatabasePaths.GetText(403, "")
                    Dim strMessage As String = String.Format(strFormat, New Object() {total, processed, pages, pagesOK, pagesError, pagesSkipped})
                    MessageBox.Show(strMessage, DatabasePaths.GetText(402, ""), MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
        Catch ex As Exception
            m_log.LogMessage(1, "ExportFinish: {0}", ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Decides between waiting for another run and shutting down. Example: CompressBackups False
    ''' and cancelled False start the countdown thread and keep the form open. After CancelPrinting
    ''' has set CompressBackups True, the same call closes the form.
    ''' </summary>
    Friend Sub CompleteAndClose(ByVal cancelled As Boolean)
        Try
            m_log.LogMessage(1, "HandlePrintQueueFinished")
            If Not m_objParams.CompressBackups And Not cancelled Then
                StartScanThread()
                Return
            End If
            ' Invoke re-enters with the same cancelled flag. The first check repeats harmlessly
            ' there, since it already failed on this thread.
            If Me.InvokeRequired Then
                Dim d As New FinishHandler(Sub() CompleteAndClose(cancelled))
                Me.Invoke(d)
            Else
                ' This is set before closing, so every later status, progress and count update
                ' from the worker becomes a no-op instead of touching a closed form.
                m_bTerminated = True
                m_objNotifyIcon.Visible = False
                m_objNotifyIcon.Dispose()
                If m_objShadowArchive IsNot Nothing Then
                    ' OnIdle is called before the reference is dropped, so the job can release its
                    ' work while the form still holds it.
                    m_objShadowArchive.OnIdle()
                    m_objShadowArchive = Nothing
                End If
                m_bRunning = False
                m_log.LogMessage(1, "m_blnMinimize = False")
                Me.Close()
            End If
        Catch ex As Exception
            m_log.LogMessage(1, "HandlePrintQueueFinished() Fehler: {0}", ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' item must be a decimal integer string; Integer.Parse throws otherwise, and nothing here
    ''' catches it. SetProgressMaximum marshals back into this method, so the total is cached on
    ''' both threads.
    ''' </summary>
    Friend Sub SetTotalCount(ByVal item As String)
        ' Nur einstellen wenn noch cancel aktive ist
        If Not m_bTerminated Then
            m_intItemsTotal = Integer.Parse(item)
            If (m_blnMinimize) Then
                UpdateNotifyText()
            Else
                SetProgressMaximum(item)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marks CompressBackups True before cancelling, so any later CompleteAndClose(False) closes
    ''' instead of starting another countdown. The form is closed here only when the job exists and
    ''' is already idle; otherwise this method does not close it.
    ''' </summary>
    Friend Sub CancelPrinting()
        Try
            m_log.LogMessage(1, "RequestCancel")
            ShowStatus(StatusType.StatusTypeCanceling, DatabasePaths.GetText(106, ""))
            m_objParams.CompressBackups = True
            If Not m_objShadowArchive Is Nothing Then
                m_objShadowArchive.Cancel()
            End If
            If Not m_objShadowArchive Is Nothing AndAlso Not m_objShadowArchive.IsRunning Then
                CompleteAndClose(False)
            End If
        Catch ex As Exception
            m_log.LogMessage(1, "CancelPrinting(): {0}", ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' queueOrg must lie between the bar's Minimum and queue, or setting Value throws. Maximum is
    ''' assigned first so Value is checked against the new range rather than the old one.
    ''' </summary>
    Friend Sub UpdatePrintingProgress(ByVal queueOrg As Integer, ByVal queue As Integer)
        If (printingProgress.InvokeRequired) Then
            Dim d As New RangeUpdateHandler(AddressOf UpdatePrintingProgress)
            Me.Invoke(d, New Object() {queueOrg, queue})
        Else
            printingProgress.Maximum = queue
            printingProgress.Value = queueOrg
            printingProgress.Refresh()
        End If
    End Sub

    Friend Sub UpdatePrintingItem(ByVal item As Integer)
        SetQueueLabel(item)
    End Sub

    ''' <summary>
    ''' InvokeRequired is asked of lblStatus although ctlProgressPart is updated. Both belong to
    ''' this form and its UI thread. progressValue must fit the part bar's range.
    ''' </summary>
    Friend Sub UpdatePartProgress(ByVal progressValue As Integer)
        ' Nur einstellen wenn noch cancel aktive ist
        If Not m_bTerminated Then
            If (lblStatus.InvokeRequired) Then
                Dim d As New ValueUpdateHandler(AddressOf UpdatePartProgress)
                Me.Invoke(d, New Object() {progressValue})
            Else
                ctlProgressPart.Value = progressValue
            End If
        End If
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Marshals to UpdateProgress rather than to itself, so the UI-thread pass also refreshes
    ''' m_intItemsProcess and rechecks the minimized state.
    ''' </summary>
    Private Sub SetProgressValue(ByVal item As Integer)
        If Not m_bTerminated Then
            If ctlProgress.InvokeRequired Then
                Dim d As New ValueUpdateHandler(AddressOf UpdateProgress)
                Me.Invoke(d, New Object() {item})
            Else
                ' Wenn newvalue > maximum dann erhöhen
                If item > ctlProgress.Maximum Then
                    ' Grows the maximum instead of throwing when more items arrive than announced.
                    ' Example: total 50 and item 52 raise Maximum to 52, so the bar shows full.
                    ctlProgress.Maximum = item
                End If
                ctlProgress.Value = item
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reapplies the cached total, count and status to the controls. It is used when the window
    ''' becomes visible after updates went only to the tooltip.
    ''' </summary>
    Private Sub ShowStatusLabel()
        If Not m_bTerminated Then
            SetProgressMaximum(m_intItemsTotal.ToString())
            SetProgressValue(m_intItemsProcess)
            SetStatusLine(m_statusType, m_strStatusMessage)
        End If
    End Sub

    ''' <summary>
    ''' Off the UI thread this marshals to ShowStatus, not itself, so the message and type are
    ''' cached again on the UI thread.
    ''' </summary>
    Private Sub SetStatusLine(ByVal enmStatus As StatusType, ByVal msg As String)
        If Not m_bTerminated Then
            If (lblStatus.InvokeRequired) Then
                Dim d As New StatusUpdateHandler(AddressOf ShowStatus)
                Me.Invoke(d, New Object() {enmStatus, msg})
            Else
                Select Case enmStatus
                    Case StatusType.StatusTypeCanceling
                        lblStatus.Text = msg

                    Case StatusType.StatusTypeError
                        lblStatus.Text = msg

                    Case StatusType.StatusTypeFinished
                        lblStatus.Text = msg

                    Case StatusType.StatusTypeNextCheck
                        lblStatus.Text = msg

                    Case StatusType.StatusTypePrintingItem
                        lblStatus.Text = String.Empty

                    Case StatusType.StatusTypePrintQueue
                        lblStatus.Text = String.Empty

                    Case StatusType.StatusTypeProgress
                        lblStatus.Text = String.Empty
                        ' PathCompactPath shortens the path in this buffer to fit lblStatus.Width
                        ' in pixels using the label's device context. If the call throws, the full
                        ' path is shown unchanged.
                        Dim sb As New StringBuilder(msg)
                        Try
                            NativeWindow.PathCompactPath(NativeWindow.GetWindowDC(lblStatus.Handle.ToInt32()), sb, lblStatus.Width)
                        Catch ex As Exception
                            m_log.LogMessage(1, "SetStatusLine: {0}", ex)
                        End Try
                        Me.lblCurrentFolderValue.Text = sb.ToString()

                    Case StatusType.StatusTypeStarting
                        lblStatus.Text = msg

                    Case Else
                        lblStatus.Text = msg

                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only a close requested from the window's own close control triggers a cancel; other close
    ''' reasons pass without action.
    ''' </summary>
    Public Overloads Sub OnFormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        If e.CloseReason = CloseReason.UserClosing Then
            CancelPrinting()
        End If
    End Sub

    ''' <summary>
    ''' Startup order matters. The single-instance check comes first, then settings are loaded and
    ''' command-line switches override them, and the folder is validated before the display mode is
    ''' set. The job is started last, so every exit path before it closes the form without having
    ''' started work.
    ''' </summary>
    Public Sub OnFormLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblPrintQueue.Text = String.Format(DatabasePaths.GetText(140, "Anzahl in Queue"), 0)
        lblCurrentFolder.Text = DatabasePaths.GetText(143, "Aktuelle ZDA:")
        lblDocProgress.Text = DatabasePaths.GetText(141, "Analysieren Dok.: ")
        lblTotalProgress.Text = DatabasePaths.GetText(142, "Drucken Dok.:")
        Try
            ' InstanceFound returns False when another process with the same module name is
            ' running. The second copy then warns and closes.
            If Not InstanceFound() Then
                m_log.LogMessage(1, "InstanceFound: False")
                Dim strInfo As String = DatabasePaths.GetText(125, "")
                MessageBox.Show(strInfo, DatabasePaths.GetText(107, ""), _
                           MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.Close()
                Return
            End If

            m_bTerminated = False
            m_objParams.LoadSettings()
            Dim args As String() = Environment.GetCommandLineArgs()
            LoadCMD(args)
            ' LocalFolder may have been replaced by the /autoexit switch. An empty or blank value
            ' stops startup, and a nonexistent directory stops it with a different message.
            If m_objParams.LocalFolder.Trim().Length = 0 Then
                ' Warnung wenn kein Pfad übergeben
                m_log.LogMessage(1, "btnCancel.Click: Kein Pfad gesetzt!")
                Dim info As String = DatabasePaths.GetText(126, "")
                MessageBox.Show(info, DatabasePaths.GetText(107, "ZDA Exportprogramm"), _
                           MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Close()
                Return
            Else
                If Not Directory.Exists(m_objParams.LocalFolder) Then
                    m_log.LogMessage(1, "btnCancel.Click: Pfad {0} existiert nicht!", m_objParams.LocalFolder)
                    Dim warninfo As String = DatabasePaths.GetText(127, "")
                    MessageBox.Show(warninfo, DatabasePaths.GetText(107, "ZDA Exportprogramm"), _
                            MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    Me.Close()
                    Return
                End If
            End If

            ' ShowNotifications True starts hidden in the tray. This value comes from settings or
            ' the /hide switch.
            If m_objParams.ShowNotifications Then
                Me.ProcessAutoExit(True)
            Else
                Me.ProcessAutoExit(False)
            End If

            Me.ShowStatus(StatusType.StatusTypeStarting, DatabasePaths.GetText(128, ""))

            m_objShadowArchive = New ArchiveJob(m_objParams)
            ' If Start returns False, CancelPrinting runs with the job already assigned and not
            ' running. That call closes the form immediately.
            If m_objShadowArchive.Start(m_objParams, Me) Then
                CheckForNextRun()
                Return
            End If
            CancelPrinting()
        Catch ex As Exception
            m_log.LogMessage(1, "HandleCancelButtonClick: {0}", ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' args(0) is the executable path, so a length of 1 means no switches were given. Each switch
    ''' found writes straight into m_objParams, overriding the loaded settings.
    ''' </summary>
    Private Sub LoadCMD(ByVal args() As String)
        If args.Length = 1 Then
            Return
        End If
        m_cmdArgs = New KeyValueParser(args)
        m_log.LogMessage(2, "CMDLine: {0}", m_cmdArgs.ToString())
        ' kopieren
        If m_cmdArgs.ContainsKey("/autoexit") Then
            m_objParams.LocalFolder = m_cmdArgs.GetValue("/autoexit")
        End If
        If m_cmdArgs.ContainsKey("/waittime") Then
            Dim id As String = m_cmdArgs.GetValue("/waittime")
            Dim i As Integer = m_objParams.RetryCount
            ' Integer.TryParse sets its output to 0 when parsing fails. A non-numeric /waittime
            ' therefore stores 0, not the previous RetryCount.
            Integer.TryParse(id, i)
            m_objParams.RetryCount = i
        End If
        If m_cmdArgs.ContainsKey("/hide") Then
            Dim istrHide As Integer = 0
            Integer.TryParse(m_cmdArgs.GetValue("/hide"), istrHide)
            ' Any nonzero number becomes True, and 0 or non-numeric text becomes False. Example:
            ' "/hide 1" makes ShowNotifications True. /terminate and /pagesRotate below follow the
            ' same rule.
            m_objParams.ShowNotifications = Convert.ToBoolean(istrHide)
        End If
        If m_cmdArgs.ContainsKey("/terminate") Then
            Dim terminate As Integer
            Integer.TryParse(m_cmdArgs.GetValue("/terminate"), terminate)
            m_objParams.CompressBackups = Convert.ToBoolean(terminate)
        End If
        If m_cmdArgs.ContainsKey("/pagesRotate") Then
            Dim pagesRotate As Integer
            Integer.TryParse(m_cmdArgs.GetValue("/pagesRotate"), pagesRotate)
            m_objParams.ConfirmDelete = Convert.ToBoolean(pagesRotate)
        End If
    End Sub

    ''' <summary>
    ''' Runs RunScanary on a thread-pool thread, so the countdown's Sleep calls never block the UI
    ''' thread.
    ''' </summary>
    Private Sub StartScanThread()
        Dim fp As System.Threading.WaitCallback = AddressOf RunScanary
        System.Threading.ThreadPool.QueueUserWorkItem(fp)
    End Sub

    ''' <summary>
    ''' Refreshes whichever display is active: the tray tooltip when hidden, otherwise the controls
    ''' from the cached values.
    ''' </summary>
    Private Sub AktiviereFenster()
        If m_blnMinimize Then
            UpdateNotifyText()
        Else
            ShowStatusLabel()
        End If
    End Sub

    ''' <summary>
    ''' Switches between tray mode and window mode. In tray mode the form is invisible, fully
    ''' transparent and minimized while the icon shows. The final refresh fills the newly active
    ''' display from cached values.
    ''' </summary>
    Private Sub ProcessAutoExit(ByVal blnHide As Boolean)
        Try
            Me.Visible = Not blnHide
            m_blnMinimize = blnHide
            m_objNotifyIcon.Visible = blnHide
            m_log.LogMessage(1, "ProcessAutoExit: {0}", blnHide.ToString())
            If (blnHide) Then
                Me.Opacity = 0
                Me.WindowState = FormWindowState.Minimized
            Else
                Me.Opacity = 100
                Me.WindowState = FormWindowState.Normal
            End If
            AktiviereFenster()
        Catch ex As Exception
            m_log.LogMessage(1, "ProcessAutoExit: {0}", ex.ToString())
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        CancelPrinting()
    End Sub

    ''' <summary>
    ''' Marshals to SetTotalCount, so m_intItemsTotal is also set on the UI thread before the bar's
    ''' Maximum changes.
    ''' </summary>
    Private Sub SetProgressMaximum(ByVal item As String)
        If Not m_bTerminated Then
            If ctlProgress.InvokeRequired Then
                Dim d As New TextUpdateHandler(AddressOf SetTotalCount)
                Me.Invoke(d, New Object() {item})
            Else
                ctlProgress.Maximum = Integer.Parse(item)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the tooltip from the last status and, once items are processed, a rounded percentage.
    ''' The VB "/" operator divides as Double. Example: 25 of 200 gives 12.5, which Math.Round
    ''' rounds to even, 12.
    ''' </summary>
    Private Sub UpdateNotifyText()
        Dim strText As String
        If m_intItemsProcess = 0 Then
            strText = m_strStatusMessage
        Else
            strText = m_strStatusMessage & "" & Math.Round(m_intItemsProcess / m_intItemsTotal * 100).ToString() & ""
        End If
        If strText IsNot Nothing Then
            ' Texts of 64 or more characters are cut to their first 30 and last 30 characters, 60
            ' in all. The NotifyIcon tooltip rejects texts longer than 63 characters.
            If strText.Length >= 64 Then
                Dim strShort As String = strText.Substring(0, 30) & ""
                strShort &= strText.Substring(strText.Length - 30)
                strText = strShort
            End If
            m_objNotifyIcon.Text = strText
        End If
    End Sub

    Private Sub m_mnuDisplayForm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_mnuDisplayForm.Click
        Me.ProcessAutoExit(False)
    End Sub

    Private Sub m_mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_mnuExit.Click
        CancelPrinting()
    End Sub

    Private Sub m_objNotifyIcon_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_objNotifyIcon.DoubleClick
        Me.ProcessAutoExit(False)
    End Sub

    Private Sub btnHide_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHide.Click
        Me.ProcessAutoExit(True)
    End Sub

    ''' <summary>
    ''' Used from the countdown thread, so it marshals itself to the UI thread before changing the
    ''' button caption.
    ''' </summary>
    Private Sub SetCancelButtonText(ByVal text As String)
        If btnCancel.InvokeRequired Then
            Dim d As New TextUpdateHandler(AddressOf SetCancelButtonText)
            Me.Invoke(d, New Object() {text})
        Else
            btnCancel.Text = text
        End If
    End Sub

    ''' <summary>
    ''' Text 140 needs a {0} placeholder for the queue count. Each update is also logged at level 2.
    ''' </summary>
    Private Sub SetQueueLabel(ByVal queue As Integer)
        If (lblPrintQueue.InvokeRequired) Then
            Dim d As New ValueUpdateHandler(AddressOf SetQueueLabel)
            Me.Invoke(d, New Object() {queue})
        Else
            Dim msg As String = String.Format(DatabasePaths.GetText(140, "Anzahl in Queue"), queue)
            lblPrintQueue.Text = msg
            m_log.LogMessage(2, msg)
        End If
    End Sub

#End Region

#Region "Scanary"

    ''' <summary>
    ''' Relabels the cancel button with text 122, then counts down one second per pass. Each pass
    ''' shows the remaining TimeSpan through text 123 and refreshes the active display. Example: 60
    ''' seconds shows 00:01:00 down to 00:00:01 over 60 passes, then calls CheckForNextRun.
    ''' </summary>
    Private Sub RunScanary(ByVal state As Object)
        m_log.LogMessage(1, "RunScanary: {0}", m_intNextScanTime)
        SetCancelButtonText(DatabasePaths.GetText(122, ""))

        Dim waitTime As TimeSpan = TimeSpan.FromSeconds(m_intNextScanTime)
        Dim s As Integer = 1000
        Dim interval As TimeSpan = TimeSpan.FromMilliseconds(s)

        ' The m_bTerminated check ends the wait within about one second after CompleteAndClose.
        ' Exceptions inside a pass are logged, and the loop continues with the next second.
        While (waitTime.TotalSeconds > 0 AndAlso Not m_bTerminated)
            Try
                ' Aktuelle Laufzeit schreiben
                ShowStatus(StatusType.StatusTypeNextCheck, String.Format(DatabasePaths.GetText(123, ""), waitTime))
                ' Sekundenzähler dekrementieren
                waitTime = waitTime.Subtract(interval)
                AktiviereFenster()

                Thread.Sleep(s)
            Catch ex As Exception
                m_log.LogMessage(1, "HandleScanaryElapsed: {0}", ex.ToString())
            End Try
        End While

        ' Skips the next run if the form was terminated during the last sleep.
        If Not m_bTerminated Then
            CheckForNextRun()
        End If
    End Sub

    ''' <summary>
    ''' GetProcessesByName includes the current process. One match means this is the only instance,
    ''' and any count above one returns False.
    ''' </summary>
    Private Function InstanceFound() As Boolean
        InstanceFound = True
        Dim ThisProcess As Process = Process.GetCurrentProcess()
        Dim mainModule As ProcessModule = ThisProcess.MainModule
        Dim processName As String = System.IO.Path.GetFileNameWithoutExtension(mainModule.ModuleName)
        Dim runningProcesses() As Process = Process.GetProcessesByName(processName)
        If runningProcesses.Length > 1 Then
            InstanceFound = False
        End If
        Return InstanceFound
    End Function

#End Region

End Class
