Imports System.IO

''' <summary>
''' The three GUIDs given to ComClass are the COM class, interface and event identifiers, so
''' changing any of them changes what COM clients bind to. The public members below are the surface
''' those clients call.
''' </summary>
<ComClass("bba79f70-e35c-419c-9780-1391bbbe6fc8", "be6ec6c6-97ec-4e40-aba5-1e0f32db80cf", "3698d494-31a9-47f7-a6cd-56b2de684248")> _
Public NotInheritable Class FileCopier

    ''' <summary>
    ''' WriteLog is called with level 1 on failure or unexpected paths and with level 2 for progress
    ''' notes throughout this class.
    ''' </summary>
    Private log As Logger = New Logger(StringResources.GetString(221365540), StringResources.GetString(221365546))
    Private statusText As String
    ''' <summary>
    ''' Working list of source paths. AddPath, AddDirectoryFiles, ReadFileList and SendFiles append
    ''' to it, the dialog result replaces it, CollectFiles clears and rebuilds it, and CopyFilesTo
    ''' reads it. Because it lives on the instance, entries pile up across calls until one of those
    ''' resets happens.
    ''' </summary>
    Private files As List(Of String) = New List(Of String)

    ''' <summary>
    ''' When True, CopyFilesTo names each copy after the selection's main file, keeping the source's
    ''' extension, instead of after the source itself.
    ''' </summary>
    Dim useMainFileName As Boolean = False
    ''' <summary>
    ''' Set by HandleCommand when the hidden window already existed and the command holds a given
    ''' token. In that mode, SendFiles then uses it as its skip-dialog flag.
    ''' </summary>
    Dim alreadyOpen As Boolean = False

    Private selection As FileSelection = New FileSelection()

    ''' <summary>
    ''' These fields are Shared, so ReportProgress and ApplyCancelRequest on any instance reach the
    ''' form built by the latest SendFiles. cancelRequested is set by ApplyCancelRequest, read by
    ''' SendFiles to disable the archive option, and reset at the end of SendFiles.
    ''' </summary>
    Private Shared sendForm As SelectionForm
    Private Shared workerThread As Threading.Thread = Nothing
    Private Shared debugWindow As DebugForm = Nothing
    Private Shared cancelRequested As Boolean = False

    Public Sub New()
        log.WriteLog(2, StringResources.GetString(221375645))
    End Sub

#Region "Classe Interface Publiche BB"

    ''' <summary>
    ''' Appends the path without any check for duplicates or existence, and always returns Nothing.
    ''' </summary>
    Public Function AddPath(ByVal filePath As String) As ArrayList
        files.Add(filePath)
        Return Nothing
    End Function

    Public Sub QueueMessage(ByVal flag1 As Boolean, ByVal text As String, ByVal flag2 As Boolean)
        ' Wraps the text between two resource strings and hands the result to HandleCommand
        ' synchronously, so the caller waits for the whole send flow, dialogs included.
        Dim command As String = StringResources.GetString(221375666) & text & StringResources.GetString(221375651)
        HandleCommand(command)
    End Sub

    ''' <summary>
    ''' Copies every entry of files into destination, one at a time. Each file's errors are caught
    ''' and logged so the loop goes on. The closing message reports success only when at least one
    ''' copy finished and none failed. An empty list leaves copied False and shows the failure
    ''' message. With two files where the second throws, copied and failed are both True, so the
    ''' failure message appears.
    ''' </summary>
    Public Sub CopyFilesTo(ByVal destination As String, Optional ByVal prefix As String = "")
        Dim copied As Boolean = False
        Dim failed As Boolean = False
        Dim keepCopy As Boolean = False
        For Each source As String In files
            Try
                Dim target As String = Path.GetFileName(source)
                If useMainFileName Then
                    ' Takes a unique name derived from the main file and keeps only its base name,
                    ' then appends the source's own extension. For a source "c.pdf" the result is
                    ' that base name plus ".pdf".
                    target = UniqueNameHelper.GetUniqueName(selection.GetMainFile(), StringResources.GetString(221366487))
                    target = System.IO.Path.GetFileNameWithoutExtension(target)
                    target = target & Path.GetExtension(source)
                End If
                ' The prefix is joined to the name by a resource separator, e.g. prefix "P" and
                ' "a.txt" give "P", the separator, then "a.txt".
                If prefix.Length > 0 Then
                    target = prefix & StringResources.GetString(221375656) & target
                End If
                target = Path.Combine(destination, target)

                Dim doCopy As Boolean = True
                If useMainFileName Then
                    target = UniqueNameHelper.GetUniqueName(target, False)
                End If

                ' The extension is lower-cased before the comparison, so ".PDF" and ".pdf" pick
                ' the same branch. keepCopy only changes the second argument passed to
                ' GetUniqueName below.
                Dim extension As String = Path.GetExtension(target)
                Dim lowerExtension As String = extension.ToLower
                keepCopy = False
                If lowerExtension = StringResources.GetString(221376337) Then
                    keepCopy = True
                ElseIf lowerExtension = StringResources.GetString(221376324) Then
                    keepCopy = True
                End If


                ' A unique name is requested only when the target already exists. The flag chosen
                ' from the extension decides which variant of GetUniqueName is used.
                If File.Exists(target) Then
                    If keepCopy Then
                        target = UniqueNameHelper.GetUniqueName(target, True)
                    Else
                        target = UniqueNameHelper.GetUniqueName(target, False)
                    End If
                End If

                If doCopy Then
                    ' Overwrite is True, so if the name chosen above still points at an existing
                    ' file, that file is replaced rather than raising an error.
                    File.Copy(source, target, True)
                End If

                copied = True
            Catch ex As Exception
                ' A single failure turns the summary into the failure message, even if every other
                ' file copied.
                failed = True
                log.WriteLog(1, StringResources.GetString(221376331), ex)
            End Try
        Next
        If copied AndAlso Not failed Then
            MessageBox.Show(Localizer.GetString(108, StringResources.GetString(221376287)), Localizer.GetString(105, StringResources.GetString(221371448)), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            log.WriteLog(1, StringResources.GetString(221376471))
            MessageBox.Show(Localizer.GetString(109, StringResources.GetString(221376471)), Localizer.GetString(105, StringResources.GetString(221371448)), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds files from the selection according to the form's checkboxes. With the archive
    ''' option, the archive files are used. With the rename option, each extracted file is moved in
    ''' place and the new path is added. With neither, files stays empty and an error is logged.
    ''' Nothing here catches exceptions from File.Move, so one failure leaves files partly filled
    ''' and propagates up through SendFiles.
    ''' </summary>
    Private Sub CollectFiles(form As SelectionForm)
        Dim allFiles As String() = selection.GetAllFiles()
        Dim archiveFiles As String() = selection.GetArchiveFiles()
        Dim extractedFiles As String() = selection.GetExtractedFiles()
        ' Clearing first drops whatever the dialog returned, so only the entries collected below
        ' reach CopyFilesTo.
        files.Clear()
        Select Case form.ArchiveOption.Checked
            Case True
                For Each n As String In archiveFiles
                    files.Add(n)
                Next
                log.WriteLog(2, StringResources.GetString(221376495), archiveFiles.Length)
            Case False
                If form.RenameOption.Checked = True Then
                    Dim newPath As String
                    Dim uniqueId As Guid
                    ' One GUID is shared by the whole batch, so every renamed file gets the same
                    ' suffix: base name, separator, GUID, separator, extension.
                    uniqueId = Guid.NewGuid
                    For Each t As String In extractedFiles
                        Dim folder As String, baseName As String, newName As String
                        folder = Path.GetDirectoryName(t)
                        baseName = Path.GetFileNameWithoutExtension(t)
                        newName = baseName & StringResources.GetString(221376392) & uniqueId.ToString & StringResources.GetString(221376433) & Path.GetExtension(t)
                        newPath = ArchiveManager.CombinePaths(folder, newName)
                        File.Move(t, newPath)
                        files.Add(newPath)
                    Next
                    log.WriteLog(2, StringResources.GetString(221376422), extractedFiles.Length)
                Else
                    log.WriteLog(1, StringResources.GetString(221376065))
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Measures each item's text with a Graphics taken from a 1×1 bitmap and returns the widest
    ''' width in pixels, with no padding added. Convert.ToInt32 rounds half to even, so widths 40.4
    ''' and 57.6 give 58. An empty combo returns 0.
    ''' </summary>
    Private Function GetDropDownWidth(combo As ComboBox) As Integer
        Dim maxWidth As Integer = 0
        Using image As Bitmap = New Bitmap(1, 1)
            Using graphics As Graphics = Graphics.FromImage(image)
                For index As Integer = 0 To combo.Items.Count - 1
                    Dim itemText As String = combo.Items(index).ToString
                    Dim textSize As SizeF = graphics.MeasureString(itemText, combo.Font)
                    Dim width As Integer = Convert.ToInt32(textSize.Width)
                    If width > maxWidth Then
                        maxWidth = width
                    End If
                Next
            End Using
        End Using
        Return maxWidth
    End Function

    ''' <summary>
    ''' Resolves a user name and password in three stages and returns True once a name is found. The
    ''' stages are the saved settings, then the tracker's stored user checked against the license
    ''' store, then the login dialog. Both ByRef outputs are cleared first, so a False result always
    ''' leaves them empty.
    ''' </summary>
    Private Function TryLogin(ByRef userName As String, ByRef password As String) As Boolean
        Dim savedUser As String = Localizer.GetString(StringResources.GetString(221376019), StringResources.GetString(221376012))
        Dim tracker As TrialTracker = New TrialTracker()
        Dim store As LicenseStore = New LicenseStore()
        password = String.Empty
        userName = String.Empty
        tracker.Load()
        Dim currentTime As DateTime = DateTime.Now
        ' True when the tracker's last check is less than 24 hours old. It only decides whether
        ' the notice near the end is shown.
        Dim recentlyChecked As Boolean = currentTime.Subtract(tracker.GetLastCheck()) < TimeSpan.FromDays(1)
        If Not String.IsNullOrEmpty(savedUser) AndAlso Not savedUser.Equals(StringResources.GetString(221372017)) Then
            ' A saved name equal, ignoring case, to one resource value is stored lower-cased with
            ' a fixed password. Any other saved name has its password read from settings, and a
            ' placeholder value there counts as no password.
            If savedUser.ToLower.Equals(StringResources.GetString(221370033)) Then
                userName = savedUser.ToLower
                password = StringResources.GetString(221365511)
            Else
                userName = savedUser
                System.Threading.Thread.Sleep(251)
                password = Localizer.GetString(StringResources.GetString(221376019), StringResources.GetString(221376063))
                If String.IsNullOrEmpty(password) OrElse password.Equals(StringResources.GetString(221372017)) Then
                    password = String.Empty
                End If
            End If
        End If
        ' Reached with an empty name only when no usable saved user exists, so password is still
        ' empty when CheckCredentials runs below.
        If userName.Length = 0 Then
            log.WriteLog(2, StringResources.GetString(221376046))
            If tracker.IsValid() = True Then
                log.WriteLog(2, StringResources.GetString(221376205), tracker.GetUser(), tracker.GetLastCheck())
                If store.Open() Then
                    If store.CheckCredentials(tracker.GetUser(), password) Then
                        Dim sessionApp As String = String.Empty
                        Dim sessionHost As String = String.Empty
                        Dim sessionInfo As String = String.Empty
                        ' If the user already has an active session elsewhere, a warning naming
                        ' the host and application is shown and userName stays empty, which sends
                        ' the flow on to the login dialog.
                        If store.GetActiveSession(tracker.GetUser(), sessionApp, sessionHost, sessionInfo) Then
                            MessageBox.Show(String.Format(Localizer.GetString(136, StringResources.GetString(221376147)), tracker.GetUser(), Environment.NewLine, sessionHost, sessionApp, Environment.NewLine & Environment.NewLine), Localizer.GetString(137, StringResources.GetString(221371140)), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Else
                            userName = tracker.GetUser()
                        End If
                    End If
                    store.Close()
                End If
            End If
        End If
        If userName.Length = 0 Then
            Using login As LoginForm = New LoginForm()
                ' Whether a name is returned depends on ShowLogin. The credentials it yields are
                ' used as returned.
                If login.ShowLogin(store, log) Then
                    userName = login.GetUsername()
                    password = login.GetPassword()
                    store.CheckCredentials(userName, password)
                End If
            End Using
        End If
        ' The store may have been left open by the login form or the branch above, so it is closed
        ' here if still open.
        If store.IsOpen() = True Then store.Close()
        If userName.Length > 0 Then
            ' The special user still succeeds; it only gets an informational notice when the last
            ' check is older than a day.
            If Not recentlyChecked AndAlso userName.Equals(StringResources.GetString(221370033)) Then
                MessageBox.Show(String.Format(Localizer.GetString(143, StringResources.GetString(221374731)), Environment.NewLine), Localizer.GetString(137, StringResources.GetString(221374530)), MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Entry point for every command. The object must be a String, otherwise DirectCast throws
    ''' before anything runs. It ensures a hidden window exists, registers and extracts the main
    ''' file when present, stops if the selection is locked, authorizes by trial login or
    ''' registration code, and then runs SendFiles.
    ''' </summary>
    Public Sub HandleCommand(ByVal command As Object)
        Dim userName As String = String.Empty
        Dim password As String = String.Empty
        Dim authorized As Boolean = False
        Dim createdWindow As Boolean = False
        Dim registrationCode As String = String.Empty
        Dim text As String = DirectCast(command, String)


        log.WriteLog(2, StringResources.GetString(221374566), text)
        ' The window is created fully invisible: hidden, minimized, zero opacity and off the
        ' taskbar. It is disposed at the end only if this call created it.
        If Not IsWindowOpen() Then
            debugWindow = New DebugForm(Me)
            debugWindow.Visible = False
            debugWindow.ShowInTaskbar = False
            debugWindow.WindowState = FormWindowState.Minimized
            debugWindow.Opacity = 0
            debugWindow.Show()
            createdWindow = True
        Else
            If text.Contains(StringResources.GetString(221374480)) Then
                alreadyOpen = True
            End If
        End If
        If text.Contains(StringResources.GetString(221374467)) Or text.Contains(StringResources.GetString(221365341)) Then
            ' Both tokens and the marker are stripped, and what remains is taken as the main file
            ' path.
            Dim mainFile As String = text.Replace(StringResources.GetString(221374467), String.Empty).Trim
            mainFile = mainFile.Replace(StringResources.GetString(221365341), String.Empty).Trim
            mainFile = mainFile.Replace(StringResources.GetString(221374513), String.Empty).Trim
            selection.SetMainFile(mainFile)
            selection.Extract()
        End If

        Dim locked As Boolean = False
        ' A failure while checking the lock is treated the same as not locked.
        Try
            locked = selection.IsLocked()
        Catch ex As Exception

        End Try

        If locked Then
            log.WriteLog(2, StringResources.GetString(221374521))
        Else
            If RegistryHelper.IsTrialEdition() Then
                log.WriteLog(2, StringResources.GetString(221374707))
                If TryLogin(userName, password) Then
                    ' A registration code is built for trial users too, but it is not checked for
                    ' emptiness on this path.
                    registrationCode = RegistryHelper.BuildRegistrationCode(False, String.Empty)
                    authorized = True
                End If
            Else
                log.WriteLog(2, StringResources.GetString(221374610))

                Dim licenseKey As String = RegistryHelper.BuildRegistrationCode(False, String.Empty)
                registrationCode = FormatRegistrationCode(licenseKey, StringResources.GetString(221374646))
                ' An empty formatted code stops the send with an error message, and authorized
                ' stays False.
                If String.IsNullOrEmpty(registrationCode) Then
                    log.WriteLog(1, StringResources.GetString(221374629))
                    MessageBox.Show(Localizer.GetString(131, StringResources.GetString(221375298)), Localizer.GetString(124, StringResources.GetString(221375270)), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    userName = StringResources.GetString(221370033)
                    authorized = True
                End If
            End If

            If authorized Then
                Dim tracker As TrialTracker = New TrialTracker
                tracker.SetUser(userName)
                SendFiles(text, registrationCode, userName, password)
            Else
                ' The password is never written to the log; a fixed mask is logged in its place.
                log.WriteLog(1, StringResources.GetString(221375424), userName, "****")
                MessageBox.Show(Localizer.GetString(132, StringResources.GetString(221375481)), Localizer.GetString(124, StringResources.GetString(221375270)), MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
        ' SendFiles may already have disposed debugWindow, hence the IsDisposed check before
        ' disposing again.
        If createdWindow AndAlso Not debugWindow.IsDisposed Then debugWindow.Dispose()
    End Sub

#End Region

#Region "RsActivator"

    ''' <summary>
    ''' Fills the key into a template. A suffix that is empty or only whitespace selects the
    ''' template without a suffix placeholder. Replace substitutes every occurrence of each
    ''' placeholder.
    ''' </summary>
    Private Function FormatRegistrationCode(key As String, suffix As String) As String
        If suffix.Trim.Length = 0 Then
            Return StringResources.GetString(221371950).Replace(StringResources.GetString(221372131), key)
        Else
            Return StringResources.GetString(221372050).Replace(StringResources.GetString(221370740), suffix).Replace(StringResources.GetString(221372131), key)
        End If
    End Function

#End Region

#Region "Finestra SelezionaFiles"

    Private Sub AddDirectoryFiles(folder As String)
        Dim original As String = folder
        Dim marker As String = StringResources.GetString(221374513)
        ' Removes the marker before listing. Directory.GetFiles returns only top-level files, and
        ' a missing folder throws to the caller.
        folder = Replace(original, marker, String.Empty)
        Dim fileNames As String() = Directory.GetFiles(folder)
        For Each fileName In fileNames
            Dim info As FileInfo = New FileInfo(fileName)
            files.Add(info.FullName)
        Next
    End Sub

    ''' <summary>
    ''' Reads one path per line, skipping blank lines and paths that don't exist, then deletes the
    ''' list file. A failed delete is ignored; any other error is logged and shown to the user.
    ''' </summary>
    Private Sub ReadFileList(listPath As String)
        Try
            If System.IO.File.Exists(listPath) Then
                Dim line As String = String.Empty

                Using reader As StreamReader = New StreamReader(listPath)
                    While reader.Peek <> -1
                        line = reader.ReadLine
                        If line.Length > 0 Then
                            If System.IO.File.Exists(line) Then
                                files.Add(line)
                            End If
                        End If
                    End While
                    reader.Close()
                End Using

                Try
                    System.IO.File.Delete(listPath)
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception
            log.WriteLog(1, StringResources.GetString(221375364), ex)
            MessageBox.Show(ex.Message)
        End Try
    End Sub

#End Region

#Region "RsInvio"

    ''' <summary>
    ''' Parses the command into a mode, fills and shows the selection form, and on OK re-checks the
    ''' tracker, records the use, optionally rebuilds files, and copies them. The mode checks run in
    ''' a fixed order and the first match wins. The skip token is stripped before them, so it can
    ''' combine with any mode.
    ''' </summary>
    Private Sub SendFiles(command As String, registrationCode As String, userName As String, password As String)
        Dim cleanup As Boolean = True
        sendForm = New SelectionForm

        Dim mode As String = String.Empty
        Dim folder As String = String.Empty
        Dim listFile As String = String.Empty

        Dim skipDialog As Boolean = False
        Dim tracker As TrialTracker = New TrialTracker()

        If command.Contains(StringResources.GetString(221375403)) Then
            command = command.Replace(StringResources.GetString(221375403), String.Empty).Trim
            skipDialog = True
        End If

        If command.Contains(StringResources.GetString(221375064)) Then
            folder = command.Replace(StringResources.GetString(221375064), String.Empty).Trim
            ' mode holds the token itself, and later branches compare against it.
            mode = StringResources.GetString(221375064)
            If Not skipDialog Then
                AddDirectoryFiles(folder)
            End If
        ElseIf command.Contains(StringResources.GetString(221375052)) Then
            listFile = command.Replace(StringResources.GetString(221375052), String.Empty).Trim
            listFile = listFile.Replace(StringResources.GetString(221374513), String.Empty)
            mode = StringResources.GetString(221375052)
            If Not skipDialog Then
                ReadFileList(listFile)
            End If
        ElseIf command.Contains(StringResources.GetString(221365341)) Then
            listFile = command.Replace(StringResources.GetString(221365341), String.Empty).Trim
            listFile = listFile.Replace(StringResources.GetString(221374513), String.Empty)
            mode = StringResources.GetString(221365341)
            ' A missing file returns early, which skips the cleanup and the final disposal at the
            ' end of this method.
            If Not File.Exists(listFile) Then
                log.WriteLog(1, StringResources.GetString(221375102), listFile)
                MessageBox.Show(StringResources.GetString(221375000))
                sendForm.Dispose()
                Return
            End If
            If Not skipDialog Then
                files.Add(selection.GetMainFile())
            End If
        ElseIf command.Contains(StringResources.GetString(221374480)) Then
            folder = command.Replace(StringResources.GetString(221374480), String.Empty).Trim
            folder = folder.Replace(StringResources.GetString(221374513), String.Empty)
            mode = StringResources.GetString(221374480)
            ' In this mode, skipDialog comes only from alreadyOpen, overriding any value set by
            ' the skip token above.
            skipDialog = alreadyOpen
        ElseIf command.Contains(StringResources.GetString(221374467)) Then
            files.Add(selection.GetMainFile())
            mode = StringResources.GetString(221374467)
        End If

        sendForm.SetUser(userName)
        sendForm.SetPassword(password)
        sendForm.SetFiles(files)

        If cancelRequested = True Then log.WriteLog(2, StringResources.GetString(221375032))

        ' The archive option is offered only in this mode and only when no cancel arrived. The
        ' rename option is offered in the two modes that have a main file.
        sendForm.SetArchiveOptionEnabled(mode = StringResources.GetString(221374467) And Not cancelRequested)
        sendForm.SetRenameOptionEnabled(mode.Equals(StringResources.GetString(221365341)) Or mode.Equals(StringResources.GetString(221374467)))

        sendForm.SetRegistrationCode(registrationCode)

        ' When the dialog is skipped, the trial message is shown instead, and cleanup still runs
        ' afterwards.
        If Not skipDialog Then
            Dim result As DialogResult
            result = sendForm.ShowDialog

            If result = DialogResult.OK Then
                files = sendForm.GetFiles()
                tracker.Load()
                ' The tracker is reloaded after the dialog. If it is not valid, nothing is copied,
                ' but cleanup still runs.
                If Not tracker.IsValid() Then
                    MessageBox.Show(Localizer.GetString(139, StringResources.GetString(221375203)), Localizer.GetString(124, StringResources.GetString(221375270)), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    tracker.RegisterUse()

                    For Each f As String In files
                        log.WriteLog(2, StringResources.GetString(221375108), f)
                    Next

                    ' In the two main-file modes, extraction runs again and CollectFiles replaces
                    ' the list the dialog returned.
                    If mode.Equals(StringResources.GetString(221365341)) Or mode.Equals(StringResources.GetString(221374467)) Then
                        selection.Extract()
                        CollectFiles(sendForm)
                    End If

                    Dim destination As String = sendForm.GetDestination()

                    If sendForm.HasPrefix() Then
                        Me.CopyFilesTo(destination, sendForm.GetPrefix().ToString)
                    Else
                        Me.CopyFilesTo(destination, String.Empty)
                    End If
                End If
            Else
                log.WriteLog(2, StringResources.GetString(221375142))
                ' On cancel, the extracted data and folder are kept and the main file is restored.
                ' Errors from the restore are ignored.
                cleanup = False
                Try
                    selection.RestoreMainFile(True)
                Catch ex As Exception

                End Try
            End If
        Else
            MessageBox.Show(Localizer.GetString(145, StringResources.GetString(221377886)), Localizer.GetString(124, StringResources.GetString(221375270)), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        If cleanup Then
            selection.Cleanup()

            If Not String.IsNullOrEmpty(folder) Then
                Try
                    ' Deletes the folder recursively. folder is only set in the two folder modes.
                    Directory.Delete(folder.ToString, True)
                Catch ex As Exception
                    log.WriteLog(1, StringResources.GetString(221377912), folder)
                    log.WriteLog(1, ex.ToString)
                End Try
            End If
        End If

        Try
            sendForm.Dispose()
            If debugWindow IsNot Nothing Then debugWindow.Dispose()
            ' Resetting the flag limits a cancel request to the run it arrived during, or to the
            ' next run if no form existed at the time.
            cancelRequested = False
        Catch ex As Exception
            log.WriteLog(1, StringResources.GetString(221377794), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks for a top-level window by title only, since the class name is Nothing. Any nonzero
    ''' handle means found.
    ''' </summary>
    Private Function IsWindowOpen() As Boolean
        Dim found As Boolean = True
        Dim handle As IntPtr = NativeMethods.FindWindow(Nothing, StringResources.GetString(221365414))
        If handle.Equals(IntPtr.Zero) Then found = False
        Return found
    End Function

    ''' <summary>
    ''' Expects a message of the form tag;current;total;path. Splitting into at most four parts
    ''' keeps semicolons inside the path, e.g. "X;3;10;C:\a;b.txt" gives current 3, total 10 and
    ''' path "C:\a;b.txt". A wrong tag or part count is ignored silently. Unparsable numbers become
    ''' 0.
    ''' </summary>
    Public Sub ReportProgress(value As Object)
        Try
            Dim message As String = DirectCast(value, String)
            If selection Is Nothing Then
                log.WriteLog(1, StringResources.GetString(221377831))
            Else
                Dim parts() As String = message.Split(New Char() {";"c}, 4)
                If parts.Length = 4 AndAlso parts(0) = StringResources.GetString(221378039) Then
                    Dim current As Integer = 0
                    Integer.TryParse(parts(1), current)
                    Dim total As Integer = 0
                    Integer.TryParse(parts(2), total)
                    Dim filePath As String = parts(3)
                    ' A total of 0 is logged and skipped. Progress reaches the form only when the
                    ' path equals the selection's source file exactly, with case-sensitive Equals.
                    If total > 0 Then
                        If filePath.Equals(selection.GetSourceFile()) Then
                            If Not (sendForm Is Nothing) Then
                                sendForm.SetProgress(current, total)
                            Else
                                log.WriteLog(1, StringResources.GetString(221378022))
                            End If
                        Else
                            log.WriteLog(2, StringResources.GetString(221377974), filePath, selection.GetSourceFile())
                        End If
                    Else
                        log.WriteLog(1, StringResources.GetString(221377615))
                    End If
                End If
            End If
        Catch ex As Exception
            log.WriteLog(1, StringResources.GetString(221377642), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only on messages containing the token. The path is extracted the same way as in
    ''' SendFiles and must exist. If it matches the current source file, the form's send is
    ''' cancelled. The flag is set even without a form, so the next SendFiles disables its archive
    ''' option.
    ''' </summary>
    Public Sub ApplyCancelRequest(value As Object)
        Try
            Dim message As String = DirectCast(value, String)
            log.WriteLog(2, StringResources.GetString(221377544), message)
            If selection Is Nothing Then
                log.WriteLog(1, StringResources.GetString(221377831))
            Else
                If Not message.Contains(StringResources.GetString(221365341)) Then
                    log.WriteLog(1, StringResources.GetString(221377579) & message)
                Else
                    Dim filePath As String
                    filePath = message.Replace(StringResources.GetString(221365341), String.Empty).Trim
                    filePath = filePath.Replace(StringResources.GetString(221374513), String.Empty).Trim
                    If Not File.Exists(filePath) Then
                        log.WriteLog(1, StringResources.GetString(221377729), filePath)
                        MessageBox.Show(StringResources.GetString(221377775))
                    Else
                        If filePath.Equals(selection.GetSourceFile()) Then
                            If Not (sendForm Is Nothing) Then
                                sendForm.CancelSend()
                                cancelRequested = True
                            Else
                                cancelRequested = True
                                log.WriteLog(2, StringResources.GetString(221377669))
                            End If
                        Else
                            log.WriteLog(2, StringResources.GetString(221378389), filePath, selection.GetSourceFile())
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            log.WriteLog(1, StringResources.GetString(221378410), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the same message that SendFiles displays when the dialog is skipped.
    ''' </summary>
    Public Sub ShowTrialMessage()
        MessageBox.Show(Localizer.GetString(145, StringResources.GetString(221377886)), Localizer.GetString(124, StringResources.GetString(221375270)), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

#End Region

End Class
