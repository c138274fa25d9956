Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace Part003
    ''' <summary>
    ''' FileCopier's send job in this process. HandleCommand stops at the trial's sign-in, which the
    ''' licence stand-in refuses, or for a saved user at the trial check behind the dialog; the modes
    ''' of SendFiles and what lies behind that check are called directly.
    ''' </summary>
    Public Class SendTests
        Implements IDisposable

        Private ReadOnly folder As String = NewTempFolder()
        Private ReadOnly cacheExisted As Boolean = Directory.Exists(AppDirectory.CachePath)
        Private ReadOnly shown As New List(Of String)

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(folder, True)
            If Not cacheExisted AndAlso Directory.Exists(AppDirectory.CachePath) Then Directory.Delete(AppDirectory.CachePath, True)
        End Sub

        Private Function MakeFile(ByVal name As String, Optional ByVal text As String = "data") As String
            Dim filePath As String = Path.Combine(folder, name)
            Directory.CreateDirectory(Path.GetDirectoryName(filePath))
            File.WriteAllText(filePath, text)
            Return filePath
        End Function

        Private Function MakePackage() As String
            Dim package As String = Path.Combine(folder, "doc.pkg")
            Assert.True(New FilePackager().CreateArchive(package, {MakeFile("parts/page.tif"), MakeFile("parts/doc.storage")}))
            Return package
        End Function

        ''' <summary>What HandleCommand does with a main file before the sign-in.</summary>
        Private Function TakeMainFile(ByVal copier As FileCopier, ByVal package As String) As FileSelection
            Dim selection As FileSelection = DirectCast(GetField(GetType(FileCopier), copier, "selection"), FileSelection)
            selection.SetMainFile(package)
            selection.Extract()
            Return selection
        End Function

        ''' <summary>Notes and closes a message box; anything else goes to the test's own answer.</summary>
        Private Function Answer(ByVal other As Action(Of Form)) As Action(Of Form)
            Return Sub(form)
                       If MessageText(form) IsNot Nothing Then
                           shown.Add(MessageText(form))
                           form.Close()
                       ElseIf other IsNot Nothing Then
                           other(form)
                       End If
                   End Sub
        End Function

        Private Sub Send(ByVal copier As FileCopier, ByVal command As String, ByVal dialog As Action(Of SelectionForm))
            RunWithDialogs(Sub() CallPrivate(copier, "SendFiles", command, "code", "user", "pwd"),
                           Answer(Sub(form)
                                      If TypeOf form Is SelectionForm Then dialog(DirectCast(form, SelectionForm))
                                  End Sub))
        End Sub

        <Fact>
        Public Sub TheSignInIsRefusedAndNothingIsSent()
            Dim copier As New FileCopier()
            Dim clicks As Integer = 0
            RunWithDialogs(Sub()
                               copier.QueueMessage(False, folder, False)
                               DirectCast(GetField(GetType(FileCopier), Nothing, "debugWindow"), Form).Dispose()
                           End Sub,
                           Answer(Sub(form)
                                      Dim login As LoginForm = TryCast(form, LoginForm)
                                      If login Is Nothing OrElse clicks > shown.Count OrElse OwnForms().Any(Function(f) MessageText(f) IsNot Nothing) Then Return
                                      clicks += 1
                                      ' Clicked from the message loop: OK opens a message box of its own.
                                      Dim button As Button = If(clicks = 1, login.OkButton, login.CancelBtn)
                                      login.BeginInvoke(New Action(AddressOf button.PerformClick))
                                  End Sub))

            ' The stand-in refuses the user's credentials (133); cancelled, the sign-in fails (132).
            Assert.Equal({"s221371379", "s221375481"}, shown)
            Assert.True(Directory.Exists(folder))
        End Sub

        <Fact>
        Public Sub ASavedUserSignsInButTheTrialStopsTheSend()
            Dim source As String = Path.GetDirectoryName(MakeFile("in/a.txt"))
            MakeFile("in/b.txt")
            Dim destination As String = Directory.CreateDirectory(Path.Combine(folder, "to")).FullName
            Directory.CreateDirectory(AppDirectory.LogFolder)
            File.WriteAllLines(AppDirectory.SettingsFile, {"[s221376019]", "s221376012=bob"})
            Try
                RunWithDialogs(Sub() Call New FileCopier().HandleCommand("s221375064 " & source),
                               Answer(Sub(form)
                                          Dim dialog As SelectionForm = TryCast(form, SelectionForm)
                                          If dialog Is Nothing Then Return
                                          dialog.DestinationBox.Text = destination
                                          dialog.OkButton.PerformClick()
                                      End Sub))
            Finally
                File.Delete(AppDirectory.SettingsFile)
            End Try

            ' No sign-in form: the saved user is taken; the trial refuses (139) and nothing is copied.
            Assert.Equal({"s221375203"}, shown)
            Assert.Empty(Directory.GetFiles(destination))
        End Sub

        <Fact>
        Public Sub ALockedMainFileIsLeftAlone()
            Dim package As String = MakePackage()
            Dim copier As New FileCopier()
            Using holder As New FileStream(package, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                RunWithDialogs(Sub()
                                   copier.HandleCommand("s221374467 " & package)
                                   DirectCast(GetField(GetType(FileCopier), Nothing, "debugWindow"), Form).Dispose()
                               End Sub, Answer(Sub(form)
                                                   If TypeOf form Is LoginForm Then form.Close()
                                               End Sub))
            End Using
            Assert.Empty(shown)
        End Sub

        <Fact>
        Public Sub AllFilesOfAFolderAreOffered()
            Dim files() As String = {MakeFile("in/a.txt"), MakeFile("in/b.txt")}
            Dim offered As List(Of String) = Nothing
            Send(New FileCopier(), "s221375064 " & Path.Combine(folder, "in"),
                 Sub(form)
                     offered = form.GetFiles()
                     Assert.False(form.ArchiveOption.Enabled)
                     Assert.False(form.RenameOption.Enabled)
                     form.CancelBtn.PerformClick()
                 End Sub)

            Assert.Equal(files, offered.OrderBy(Function(f) f))
            Assert.True(Directory.Exists(Path.Combine(folder, "in")))
        End Sub

        <Fact>
        Public Sub AListFileOffersItsExistingFilesAndIsDeleted()
            Dim listed As String = MakeFile("a.txt")
            Dim list As String = MakeFile("list.txt", listed & vbLf & Path.Combine(folder, "missing.txt") & vbLf)
            Dim offered As List(Of String) = Nothing
            Send(New FileCopier(), "s221375052 " & list, Sub(form)
                                                             offered = form.GetFiles()
                                                             form.CancelBtn.PerformClick()
                                                         End Sub)

            Assert.Equal({listed}, offered)
            Assert.False(File.Exists(list))
        End Sub

        <Fact>
        Public Sub AMissingMainFileIsReported()
            Send(New FileCopier(), "s221365341 " & Path.Combine(folder, "missing.pkg"), Sub(form) Throw New Exception("no dialog expected"))
            Assert.Equal({"s221375000"}, shown)
        End Sub

        <Fact>
        Public Sub TheSkipFlagShowsNoDialog()
            MakeFile("in/a.txt")
            Send(New FileCopier(), "s221375403 s221375064 " & Path.Combine(folder, "in"), Sub(form) Throw New Exception("no dialog expected"))
            Assert.Equal({"s221377886"}, shown)
        End Sub

        <Fact>
        Public Sub TheTrialCheckStopsTheCopyOfATemporaryFolder()
            Dim temporary As String = Path.GetDirectoryName(MakeFile("tmp/a.txt"))
            Dim destination As String = Directory.CreateDirectory(Path.Combine(folder, "to")).FullName
            Dim copier As New FileCopier()
            copier.AddPath(Path.Combine(temporary, "a.txt"))
            Dim offered As List(Of String) = Nothing
            Send(copier, "s221374480 " & temporary, Sub(form)
                                                        offered = form.GetFiles()
                                                        form.DestinationBox.Text = destination
                                                        form.OkButton.PerformClick()
                                                    End Sub)

            Assert.Equal({Path.Combine(temporary, "a.txt")}, offered)
            Assert.Equal({"s221375203"}, shown)
            Assert.Empty(Directory.GetFiles(destination))
            Assert.False(Directory.Exists(temporary))
        End Sub

        <Fact>
        Public Sub TheMainFileShowsProgressAndIsCancelledByAnotherInstance()
            Dim package As String = MakePackage()
            Dim copier As New FileCopier()
            Dim selection As FileSelection = TakeMainFile(copier, package)
            Dim receiver As DebugForm = Nothing
            Dim progress As Integer = -1
            Send(copier, "s221374467 " & package,
                 Sub(form)
                     If receiver Is Nothing Then
                         Assert.Equal({selection.GetMainFile()}, form.GetFiles())
                         Assert.True(form.ArchiveOption.Enabled)
                         receiver = New DebugForm(copier)
                         receiver.Show()
                         Assert.True(Post(32770, "s221378039;3;4;" & package))
                     ElseIf form.SendProgress.Value = 3 AndAlso progress = -1 Then
                         progress = form.SendProgress.Maximum
                         ' Counted with its terminating null, as a C sender counts it.
                         Assert.True(Post(32769, "s221365341 " & package & ChrW(0)))
                     End If
                 End Sub)
            receiver.Dispose()

            Assert.Equal(4, progress)
            Assert.Empty(shown)
            Assert.True(File.Exists(package))
        End Sub

        ''' <summary>What another instance does: WM_COPYDATA to the window titled s221365414.</summary>
        Private Function Post(ByVal code As Integer, ByVal text As String) As Boolean
            Dim data As New NativeMethods.COPYDATASTRUCT
            data.dwData = New IntPtr(code)
            data.cbData = text.Length * Marshal.SystemDefaultCharSize
            data.lpData = Marshal.StringToHGlobalAuto(text)
            Try
                Return NativeMethods.SendMessage(NativeMethods.FindWindow(Nothing, "s221365414"), NativeMethods.WM_COPYDATA, IntPtr.Zero, data)
            Finally
                Marshal.FreeHGlobal(data.lpData)
            End Try
        End Function

        <Fact>
        Public Sub TheFilesOfAMainFileAreRenamedApartOrSentAsTheArchive()
            Dim package As String = MakePackage()
            Dim copier As New FileCopier()
            Dim selection As FileSelection = TakeMainFile(copier, package)
            Using form As New SelectionForm()
                CallPrivate(copier, "CollectFiles", form)
                Dim renamed As List(Of String) = DirectCast(GetField(GetType(FileCopier), copier, "files"), List(Of String))
                Assert.Equal({"doc.storage", "page.tif"}, selection.GetExtractedFiles().Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
                Assert.Equal(2, renamed.Count)
                Assert.All(renamed, Sub(f)
                                        Assert.Matches("^(doc|page)s221376392[0-9a-f-]{36}s221376433\.(storage|tif)$", Path.GetFileName(f))
                                        Assert.True(File.Exists(f))
                                    End Sub)

                form.ArchiveOption.Checked = True
                CallPrivate(copier, "CollectFiles", form)
                Assert.Equal({package}, DirectCast(GetField(GetType(FileCopier), copier, "files"), List(Of String)))
            End Using
            selection.Cleanup()
        End Sub

        <Fact>
        Public Sub CopiesGetFreeNamesAndTheirPrefix()
            Dim destination As String = Directory.CreateDirectory(Path.Combine(folder, "to")).FullName
            File.WriteAllText(Path.Combine(destination, "a.txt"), "old")
            Dim copier As New FileCopier()
            copier.AddPath(MakeFile("a.txt", "new"))
            copier.AddPath(MakeFile("b.txt"))
            RunWithDialogs(Sub()
                               copier.CopyFilesTo(destination)
                               copier.CopyFilesTo(destination, "P")
                           End Sub, Answer(Nothing))

            Assert.Equal("old", File.ReadAllText(Path.Combine(destination, "a.txt")))
            Assert.Equal("new", File.ReadAllText(Path.Combine(destination, "a 1.txt")))
            Assert.True(File.Exists(Path.Combine(destination, "b.txt")))
            Assert.True(File.Exists(Path.Combine(destination, "Ps221375656a.txt")))
            Assert.True(File.Exists(Path.Combine(destination, "Ps221375656b.txt")))
            Assert.Equal({"s221376287", "s221376287"}, shown)
        End Sub

        <Fact>
        Public Sub AFailedCopyIsReported()
            Dim copier As New FileCopier()
            copier.AddPath(Path.Combine(folder, "missing.txt"))
            RunWithDialogs(Sub() copier.CopyFilesTo(folder), Answer(Nothing))
            Assert.Equal({"s221376471"}, shown)
        End Sub
    End Class
End Namespace
