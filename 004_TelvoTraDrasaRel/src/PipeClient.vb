' Acts as a COM-visible client that passes scheduling commands from its caller to a companion
' process over a named pipe, and also hosts its own pipe server to receive replies. The
' constructor probes the pipe and starts a PipeServer only when no other instance answers. Most
' public members then send one text message through the shared PipeServer.ReadMessage and read the
' reply, where "CallerSubmited" means accepted. RequestScheduleNewEvent blocks on a shared monitor
' until CleanNewSchJob marks the job finished or the MessageReceived handler stores returned text
' in sDebug; each of these pulses the monitor. In service mode some calls go to an in-process
' ClassifierClient instead of the pipe.
Imports System.Globalization
Imports System.Windows.Forms
Imports System.IO
Imports System.Threading

''' <summary>
''' The three GUIDs give the class, its COM interface and its event interface fixed identities, so
''' changing any of them breaks clients already registered against this class.
''' </summary>
<Microsoft.VisualBasic.ComClass("696EDC4F-879A-45F5-88E2-D83DA47E631D", "2B21DBBC-7C8A-43DD-BF9C-CBB8D7D00123", "5D1E90A3-C6E9-4E51-8E1B-60A898DC2B7A")> _
Public NotInheritable Class PipeClient
    ''' <summary>
    ''' Holds text handed back by the pipe handler for a pending schedule request. It is Shared, so
    ''' every instance sees the same value. RequestScheduleNewEvent clears it before each request
    ''' and treats a non-empty value as the end of its wait.
    ''' </summary>
    Private Shared sDebug As String = String.Empty
    ''' <summary>
    ''' Shared monitor that RequestScheduleNewEvent waits on and that CleanNewSchJob and the pipe
    ''' handler pulse to wake it early.
    ''' </summary>
    Private Shared gMonitorLock As New Object
    ''' <summary>
    ''' Counts unrecognized pipe messages in a row across all instances; any recognized message
    ''' resets it, and the eleventh unrecognized one in a row shuts the pipe server down.
    ''' </summary>
    Private Shared gTimeoutCount As Integer = 0

    Public Delegate Sub TextHandler(ByVal message As String)
    Public Delegate Sub CodeHandler(ByVal code As Integer)

    Public Event NotifyText As TextHandler
    ''' <summary>
    ''' Raised from the pipe handler with the integer carried by a code message.
    ''' </summary>
    Public Event NotifyCode As CodeHandler

    ''' <summary>
    ''' Handle to the program started by LaunchProcess; Nothing means no launch is being tracked.
    ''' </summary>
    Private parentProcess As System.Diagnostics.Process
    ''' <summary>
    ''' Created as a field initializer, so it exists before the constructor body runs and can log
    ''' the first line.
    ''' </summary>
    Private appLogger As New Logger2(Logger.GetDefaultLogPath(StringResources.GetString(264851198)), AppEnvironment.GetUserDataPath(), StringResources.GetString(264843359))
    Private panelServer As ClassifierClient
    ''' <summary>
    ''' True in service mode, where requests go to panelServer instead of the pipe; IsServer can
    ''' also overwrite it.
    ''' </summary>
    Private isInprocessMode As Boolean = False
    ''' <summary>
    ''' Replaced by the Locale setter with a culture name.
    ''' </summary>
    Private nodeID As String = StringResources.GetString(264843361)
    ''' <summary>
    ''' CleanNewSchJob sets this to end the wait in RequestScheduleNewEvent with an empty result;
    ''' each request resets it to False.
    ''' </summary>
    Private bProgramExitedNormaly As Boolean = False
    ''' <summary>
    ''' WithEvents wires MessageReceived to the handler at the end of this class. It is Nothing when
    ''' another instance already owns the pipe, or after too many unknown messages.
    ''' </summary>
    Private WithEvents m_namedPipeServer As PipeServer

    Public Sub New()
        Dim strPathProfile As String
        Dim strValue As String

        ' Every failure is logged and swallowed, so construction never throws, but the object may
        ' be left with no panelServer or no pipe server.
        Try
            appLogger.LogMessage(2, StringResources.GetString(264843381), appLogger.LogLevel, AssemblyInfo.GetVersionString())
            ' check if this is a service mode invoked by other application.
            isInprocessMode = False
            If AppEnvironment.getAppExecutionMode().Equals("Service") Then
                isInprocessMode = True
                strPathProfile = AppEnvironment.getAppCommonAppdata(False, String.Empty)
                ' Throwing here jumps to the Catch and also skips the pipe server setup below, so
                ' a service-mode instance without a profile folder never listens on the pipe.
                If String.IsNullOrEmpty(strPathProfile) Then
                    Throw New Exception("Program run under service mode need to specific the profile folder path to the registry")
                End If
                ' set log.file path to registry.
                panelServer = New ClassifierClient(appLogger)
                ' All three calls get the same profile folder, so the in-process client takes its
                ' settings path and log file path and size from it.
                panelServer.getRsSettingPath(strPathProfile)
                panelServer.setLogFilePath(strPathProfile)
                panelServer.setLogFileSize(strPathProfile)
            End If

            ' Sends the same text that the handler's equality branch answers, so a non-empty reply
            ' means another instance already serves this pipe. Only an empty or whitespace reply
            ' lets this instance start its own server.
            strValue = PipeServer.ReadMessage("CallerProcessId", StringResources.GetString(264843710))
            If strValue.Trim.Length = 0 Then
                m_namedPipeServer = New PipeServer
                m_namedPipeServer.SaveByPipe("CallerProcessId")
                m_namedPipeServer.startNamedPipeServer()
            Else
                appLogger.LogMessage(1, "More than 2 instance running")
            End If
        Catch lException As System.Exception
            appLogger.LogMessage(1, "Error while ""New Parameters"" {0}", lException)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the reply is exactly "CallerSubmited"; any other reply, including an
    ''' empty one, gives False.
    ''' </summary>
    Function mantainHtokenAlive() As Boolean
        appLogger.LogMessage(2, "Run MantainHpriToken.")
        Dim result As String = PipeServer.ReadMessage(StringResources.GetString(264843559), "AccessToken")
        appLogger.LogMessage(2, "Reading AccessToken is {0}.", result)

        Return result.Equals("CallerSubmited")

    End Function

    Sub CleanHighPriToken()
        appLogger.LogMessage(2, "Run CleanHighPriToken.")
        If Not (m_namedPipeServer Is Nothing) Then
            ' Disposing the server stops this instance answering pipe messages; the field keeps
            ' its reference.
            m_namedPipeServer.Dispose()
        End If

    End Sub

    Sub CleanUp()
        appLogger.LogMessage(2, StringResources.GetString(264843633))
        ' panelServer exists only when the constructor found service mode with a profile folder.
        ' Without that folder, or with IsServer set to True by hand, it is Nothing and there is
        ' nothing in process to clean up.
        If isInprocessMode AndAlso panelServer IsNot Nothing Then
            panelServer.cleanup()
        End If
        ' After any in-process cleanup, the companion side is still told over the pipe, and its
        ' reply is only logged.
        Dim tResult As String = PipeServer.ReadMessage(StringResources.GetString(264843559), StringResources.GetString(264843913))
        appLogger.LogMessage(2, StringResources.GetString(264843930), tResult)

    End Sub

    Public Function SendCommand(ByVal command As String, ByVal value As String) As Boolean
        appLogger.LogMessage(2, StringResources.GetString(264843966), command, value)
        ' The message is a prefix, the command, the separator resource shared with the other
        ' commands, and the value; the result is True only when the reply equals "CallerSubmited".
        Dim result As String = PipeServer.ReadMessage(StringResources.GetString(264843559), StringResources.GetString(264844005) & command & StringResources.GetString(264848054) & value)
        appLogger.LogMessage(2, StringResources.GetString(264844021), result)
        Return result.Equals("CallerSubmited")
    End Function

    ''' <summary>
    ''' Reads and writes the logger's LogFile value.
    ''' </summary>
    Public Property Disconnect() As String
        Get
            Return appLogger.LogFile
        End Get
        Set(ByVal value As String)
            appLogger.LogFile = value
        End Set
    End Property

    Public Property Locale() As String
        Get
            Return appLogger.LogFile
        End Get
        Set(ByVal value As String)
            ' Takes the first four characters as a hexadecimal LCID, so "0409" gives 1033 and
            ' nodeID becomes "en-US". Fewer than four characters or non-hex text throws to the
            ' caller, because nothing here catches it.
            Dim lcid As Integer = Integer.Parse(value.Substring(0, 4), NumberStyles.HexNumber)
            Dim culture As CultureInfo = CultureInfo.GetCultureInfo(lcid)
            nodeID = culture.Name
        End Set
    End Property

    Public Property LogLevel() As Integer
        Get
            Return appLogger.LogLevel
        End Get
        Set(ByVal value As Integer)
            appLogger.LogLevel = value
        End Set
    End Property

    ''' <summary>
    ''' Writing this flag switches later calls between the pipe and panelServer without creating
    ''' panelServer.
    ''' </summary>
    Public Property IsServer() As Boolean
        Get
            Return isInprocessMode
        End Get
        Set(ByVal value As Boolean)
            isInprocessMode = value
        End Set
    End Property

    Public Sub LaunchProcess(ByVal sch_event As Boolean, ByVal sch_event_detail As Integer)

        Try
            appLogger.LogMessage(2, StringResources.GetString(264843785))
            ' An earlier launch is kept only while more than one process with the scheduler name
            ' is running; otherwise its handle is released so that a new launch can start.
            If Not parentProcess Is Nothing Then
                'previous process still alive
                If System.Diagnostics.Process.GetProcessesByName(StringResources.GetString(264843823)).Length > 1 Then
                    appLogger.LogMessage(2, "URTsScheduler is still working(more than 1)")
                Else
                    appLogger.LogMessage(2, "URTsScheduler is still alive but work completely")
                    Try
                        ' Dispose releases the Process handle only; it does not end the program.
                        parentProcess.Dispose()
                    Catch exc As Exception
                        appLogger.LogMessage(1, StringResources.GetString(264844266), exc.ToString)
                    Finally
                        parentProcess = Nothing
                    End Try
                End If

            End If

            ' This is also reached right after the handle is cleared above, so a finished run is
            ' relaunched in the same call.
            If parentProcess Is Nothing Then
                appLogger.LogMessage(2, "Setting Current variables : sch_event -{0} sch_event_detail - {1}", sch_event, sch_event_detail)

                Dim tFile As String
                Dim tPath As String
                tPath = AppEnvironment.getComCommonAppDataFilePath()
                tFile = System.IO.Path.Combine(tPath, StringResources.GetString(264843823))

                If System.IO.File.Exists(tFile) Then
                    ' The arguments are the event flag as "True" or "False", the separator
                    ' resource and the detail number; True and 5 give "True", the separator, then
                    ' "5".
                    Dim tParam As String = sch_event.ToString & StringResources.GetString(264851297) & sch_event_detail.ToString
                    appLogger.LogMessage(2, "File {0} exists", tFile)
                    parentProcess = System.Diagnostics.Process.Start(tFile, tParam)
                Else
                    appLogger.LogMessage(1, "File {0} not exist", tFile)
                    ' Thrown into the Catch below, so a missing executable is only logged and
                    ' parentProcess stays Nothing.
                    Throw New Exception("Error in exe file does not exist" & tFile)
                End If
            End If
        Catch exec As Exception
            appLogger.LogMessage(1, "Error in start RSScheduler process{0}", exec.ToString)
        End Try

    End Sub

    Public Function getSchedulerStatus() As Boolean
        Dim result As Boolean = False
        Try
            ' Counts processes by the same resource name that LaunchProcess uses for the
            ' executable, so a single running copy still reports False.
            If System.Diagnostics.Process.GetProcessesByName(StringResources.GetString(264843823)).Length > 1 Then
                result = True
            End If
            appLogger.LogMessage(2, "SchedulerStatus {0}", result)
        Catch exec As Exception
            appLogger.LogMessage(1, "Error in start RSScheduler process{0}", exec.ToString)
        End Try
        Return result

    End Function

    Public Sub CleanNewSchJob()
        Dim tResult As String = String.Empty
        Try
            appLogger.LogMessage(2, "Clean jobs - ThreadID {0}", Thread.CurrentThread.ManagedThreadId)

            ' In-process mode hands completion to panelServer and leaves the waiting flag alone.
            If isInprocessMode Then
                panelServer.CompleteSchJob()
            Else
                ' The pulse wakes a waiting RequestScheduleNewEvent, which may still see the flag
                ' as False; its 250 ms poll then picks up the flag set on the next line.
                SyncLock gMonitorLock
                    System.Threading.Monitor.Pulse(gMonitorLock)
                End SyncLock

                bProgramExitedNormaly = True
                tResult = PipeServer.ReadMessage(StringResources.GetString(264843559), "EndWorking")
                appLogger.LogMessage(2, "Clean jobs - JobErrorStripMRec {0}", tResult)
            End If
        Catch ex As System.Exception
            appLogger.LogMessage(1, "Error while ReadMessage EndWorking {0}", ex.ToString)
        End Try

    End Sub

    Public Sub StopProcess()
        Try
            appLogger.LogMessage(2, StringResources.GetString(264844407))
            ' A missing handle is only logged, and the stop message is still sent over the pipe
            ' below; Dispose releases the handle and does not end the program.
            If parentProcess Is Nothing Then
                appLogger.LogMessage(1, StringResources.GetString(264844682))
            Else
                parentProcess.Dispose()
                parentProcess = Nothing
            End If
            PipeServer.ReadMessage(StringResources.GetString(264843559), StringResources.GetString(264844758))
        Catch ex As System.Exception
            appLogger.LogMessage(1, StringResources.GetString(264844763), ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Sends the event number and detail as one pipe message and only logs the reply; the caller
    ''' gets no result.
    ''' </summary>
    Public Sub LogMessage(ByVal sch_event As Integer, ByVal sch_event_detail As String)
        Try
            appLogger.LogMessage(2, StringResources.GetString(264844564), sch_event, sch_event_detail, Thread.CurrentThread.ManagedThreadId)
            Dim tResult As String = PipeServer.ReadMessage(StringResources.GetString(264843559), StringResources.GetString(264844584) & sch_event.ToString & StringResources.GetString(264848054) & sch_event_detail)
            appLogger.LogMessage(2, StringResources.GetString(264844603), tResult)
        Catch ex As System.Exception
            appLogger.LogMessage(1, StringResources.GetString(264844638), ex.ToString)
        End Try

    End Sub

    Public Function RequestScheduleNewEvent(ByVal sch_event As Integer, ByVal sch_event_detail As String) As String
        Dim wait_result As String = String.Empty

        Try
            ' The whole request runs under the shared lock, so concurrent requests queue up.
            ' Monitor.Wait below releases the lock while it waits, which lets CleanNewSchJob and
            ' the pipe handler take it to pulse.
            SyncLock gMonitorLock
                appLogger.LogMessage(2, StringResources.GetString(264844670), sch_event, sch_event_detail, Thread.CurrentThread.ManagedThreadId)
                System.Threading.Monitor.Pulse(gMonitorLock)
                ' Both flags are cleared here so that leftovers from a previous request cannot end
                ' this wait at once.
                bProgramExitedNormaly = False
                sDebug = String.Empty

                If Not isInprocessMode Then
                    Dim tMessage As String = StringResources.GetString(264844967) & sch_event.ToString & StringResources.GetString(264848054) & sch_event_detail
                    wait_result = PipeServer.ReadMessage(StringResources.GetString(264843559), tMessage)
                    appLogger.LogMessage(3, StringResources.GetString(264844983), wait_result)
                Else
                    wait_result = panelServer.RequestScheduleNewEvent(sch_event, sch_event_detail)
                End If

                'for wait result
                If wait_result.Equals("CallerSubmited") Then
                    While Not bProgramExitedNormaly AndAlso sDebug.Length = 0
                        ' DoEvents keeps Windows messages on the blocked calling thread processed,
                        ' and each pass waits up to 250 ms for a pulse.
                        Application.DoEvents()
                        System.Threading.Monitor.Wait(gMonitorLock, 250)
                    End While
                End If

                ' Normal completion takes precedence over delivered text, so a request that both
                ' got text and was marked finished returns empty.
                If bProgramExitedNormaly Then
                    wait_result = String.Empty
                    appLogger.LogMessage(3, StringResources.GetString(264845044))
                Else
                    wait_result = sDebug.Trim()
                End If

                appLogger.LogMessage(2, "Result of request scheduling {0}", wait_result)
            End SyncLock
        Catch ex As System.Exception
            ' On an exception, whatever wait_result held at that point is returned, which is empty
            ' if no reply had arrived.
            appLogger.LogMessage(1, "Error while ReadMessage EndWorking {0}", ex.ToString)
        End Try

        Return wait_result

    End Function

    Public Sub Reset()
        Dim tResult As String
        Try
            appLogger.LogMessage(2, StringResources.GetString(264844862))
            tResult = PipeServer.ReadMessage(StringResources.GetString(264843559), StringResources.GetString(264844874))
            appLogger.LogMessage(2, StringResources.GetString(264844902), tResult)
        Catch ex As System.Exception
            appLogger.LogMessage(1, StringResources.GetString(264845191), ex.ToString)
        End Try

    End Sub

    Public Sub Report(ByVal report_no As Integer)
        Try
            appLogger.LogMessage(2, StringResources.GetString(264845219), report_no)
            Dim tResult As String = PipeServer.ReadMessage(StringResources.GetString(264843559), StringResources.GetString(264845256) & report_no.ToString)
            appLogger.LogMessage(2, StringResources.GetString(264845280), tResult)
        Catch ex As System.Exception
            appLogger.LogMessage(1, StringResources.GetString(264845078), ex.ToString)
        End Try

    End Sub

    Public ReadOnly Property getNextScheduleEvent() As Integer
        Get
            ' A failed parse and an exception both give 0, because Integer.TryParse writes 0 on
            ' failure.
            Dim result As Integer = 0
            Dim tValue As String
            Try
                appLogger.LogMessage(2, StringResources.GetString(264845123))
                tValue = PipeServer.ReadMessage(StringResources.GetString(264843559), StringResources.GetString(264845146))
                Integer.TryParse(tValue, result)
                appLogger.LogMessage(2, StringResources.GetString(264845169), result)
            Catch exec As Exception
                appLogger.LogMessage(1, StringResources.GetString(264845458), exec.ToString)
            End Try

            Return result
        End Get
    End Property

    Public ReadOnly Property getSchJobAction() As Integer
        Get
            ' -1 marks an exception and -2 an empty reply. A non-empty reply that is not a number
            ' gives 0, because Integer.TryParse overwrites the default on failure.
            Dim result As Integer = -1
            Try
                appLogger.LogMessage(2, "Run getSchJobAction - ThreadID - {0}", Thread.CurrentThread.ManagedThreadId.ToString)
                Dim sValue As String = PipeServer.ReadMessage(StringResources.GetString(264843559), StringResources.GetString(264845529))

                If sValue.Length > 0 Then
                    Integer.TryParse(sValue, result)
                Else
                    result = -2
                End If

                appLogger.LogMessage(2, "Result is {0} - ThreadID {1}", sValue, result)
            Catch exec As Exception
                appLogger.LogMessage(1, "Error in readMessage {0}", exec)
            End Try

            Return result
        End Get
    End Property

    Public Function GetSetting(ByVal setting_no As Integer) As Integer
        ' 2 is returned on an empty reply or an exception, but a non-numeric reply gives 0, since
        ' TryParse overwrites the default.
        Dim result As Integer = 2
        Try
            appLogger.LogMessage(2, StringResources.GetString(264845370), setting_no)
            Dim tKey As String = StringResources.GetString(264845415) & setting_no.ToString
            Dim tValue As String = PipeServer.ReadMessage(StringResources.GetString(264843559), tKey)

            If tValue.Length > 0 Then
                Integer.TryParse(tValue, result)
            End If
        Catch exec As Exception
            appLogger.LogMessage(1, "Error in readMessage {0}", exec)
        End Try

        appLogger.LogMessage(2, StringResources.GetString(264845437), result)
        Return result
    End Function

    Public Function CheckFlag(ByVal flag_no As Integer, ByVal flag_value As Boolean) As Boolean
        Dim result As Boolean = False
        Try
            appLogger.LogMessage(2, StringResources.GetString(264845724), flag_no, flag_value)
            Dim tMessage As String = StringResources.GetString(264845746) & flag_no.ToString & StringResources.GetString(264848054) & flag_value.ToString
            Dim tValue As String = PipeServer.ReadMessage(StringResources.GetString(264843559), tMessage)

            If tValue.Length > 0 Then
                ' Boolean.TryParse accepts "True" or "false" in any case; any other text yields
                ' False.
                Boolean.TryParse(tValue, result)
            End If
        Catch exec As Exception
            appLogger.LogMessage(1, StringResources.GetString(264839261), exec)
        End Try

        appLogger.LogMessage(2, StringResources.GetString(264845771), result)
        Return result
    End Function

    ''' <summary>
    ''' Whatever is left in response becomes the reply to the sender. The text is trimmed and
    ''' lowercased before matching, so the prefixes compare in lowercase and any text passed on to
    ''' sDebug arrives lowercased.
    ''' </summary>
    Private Sub m_namedPipeServer_MessageReceived(ByVal message As String, ByRef response As String) Handles m_namedPipeServer.MessageReceived
        appLogger.LogMessage(3, StringResources.GetString(264845819), message)
        message = message.Trim().ToLower()
        Dim isValid As Boolean = True

        If message.StartsWith(StringResources.GetString(264845606)) Then
            response = "CallerSubmited"
            Try
                ' The limit of 2 splits only at the first semicolon, so "prefix;a;b" yields "a;b"
                ' as the text.
                Dim parts As String() = message.Split(New Char() {";"c}, 2)
                If parts.Length <> 2 Then
                    appLogger.LogMessage(3, StringResources.GetString(264845624), message)
                    response = StringResources.GetString(264845685)
                    sDebug = StringResources.GetString(264851297)
                Else
                    Dim text As String = parts(1)
                    appLogger.LogMessage(3, StringResources.GetString(264845689), text)
                    ' This becomes the result of the pending RequestScheduleNewEvent, which trims
                    ' it.
                    sDebug = text & StringResources.GetString(264851297)
                End If
            Catch ex As Exception
                appLogger.LogMessage(1, StringResources.GetString(264845984), ex)
                response = StringResources.GetString(264845685)
                sDebug = StringResources.GetString(264851297)
            Finally
                ' The pulse in Finally runs on success and failure alike, so a waiting request
                ' wakes at once instead of at its next 250 ms poll.
                SyncLock gMonitorLock
                    System.Threading.Monitor.Pulse(gMonitorLock)
                End SyncLock
            End Try
        ElseIf message.StartsWith(StringResources.GetString(264846027)) Then
            response = "CallerSubmited"
            Try
                ' Unlike the branch above, this split has no limit, so "prefix;5" is accepted but
                ' "prefix;5;6" has three parts and is refused.
                Dim parts As String() = message.Split(";"c)
                If parts.Length <> 2 Then
                    appLogger.LogMessage(3, StringResources.GetString(264846050), message)
                    response = StringResources.GetString(264845685)
                Else
                    ' Non-numeric text throws, and the Catch below turns that into the error
                    ' reply.
                    Dim code As Integer = Convert.ToInt32(parts(1))
                    appLogger.LogMessage(3, StringResources.GetString(264845854))
                    RaiseEvent NotifyCode(code)
                    appLogger.LogMessage(3, StringResources.GetString(264845876))
                End If
            Catch ex As Exception
                appLogger.LogMessage(1, StringResources.GetString(264845888), ex)
                response = StringResources.GetString(264845685)
            End Try
        ElseIf message.Equals(StringResources.GetString(264843710)) Then
            response = StringResources.GetString(264845930)
        Else
            appLogger.LogMessage(1, StringResources.GetString(264845951), message)
            isValid = False
            ' Only unknown messages in a row are counted; the reset at the end of the handler
            ' clears the count on any recognized message.
            gTimeoutCount += 1
            ' The eleventh unknown message in a row disposes the server, after which this instance
            ' stops receiving pipe messages.
            If gTimeoutCount > 10 Then
                appLogger.LogMessage(1, StringResources.GetString(264846227), gTimeoutCount)
                If m_namedPipeServer IsNot Nothing Then
                    m_namedPipeServer.Dispose()
                    m_namedPipeServer = Nothing
                End If
            End If
        End If

        If isValid Then
            gTimeoutCount = 0
        End If
    End Sub

End Class
