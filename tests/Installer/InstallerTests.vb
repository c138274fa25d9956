Imports System.Diagnostics

''' <summary>The update installer (007_My), run as a user runs it: App.exe -s setup ...</summary>
Public Class InstallerTests
    Implements IDisposable

    Private ReadOnly m_dir As String = NewTempFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_dir, True)
    End Sub

    ''' <summary>Copies the installer and the archive stand-in into a folder of its own.</summary>
    Private Function InstallerCopy(ByVal name As String) As String
        Dim appDir As String = Path.Combine(m_dir, name)
        Directory.CreateDirectory(appDir)
        For Each f As String In Directory.GetFiles(PartOutput("007_My"))
            File.Copy(f, Path.Combine(appDir, Path.GetFileName(f)))
        Next
        Return appDir
    End Function

    ''' <summary>A setup program that records its arguments and its cfg file, then exits with the code.</summary>
    Private Function FakeSetup(ByVal appDir As String, ByVal exitCode As Integer) As String
        Dim setup As String = Path.Combine(appDir, "setup.sh")
        File.WriteAllText(setup, "#!/bin/sh" & vbLf &
            "echo ""$@"" > """ & appDir & "/setup.args""" & vbLf &
            "cat ""$(echo ""$2"" | sed 's/^\/m=//')"" > """ & appDir & "/setup.cfg.seen""" & vbLf &
            "exit " & exitCode & vbLf)
        Process.Start("chmod", "+x """ & setup & """").WaitForExit()
        Return setup
    End Function

    Private Function Run(ByVal appDir As String, ByVal args As String) As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(appDir, "App.exe") & """ " & args)
        info.UseShellExecute = False
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    Private Shared Function Relaunched(ByVal appDir As String) As String
        Dim f As String = Path.Combine(appDir, "TelvoTraArchive.args.txt")
        Return If(File.Exists(f), File.ReadAllText(f).Trim(), Nothing)
    End Function

    <Fact>
    Public Sub RunsSetupCleansUpAndRelaunchesTheArchive()
        Dim appDir As String = InstallerCopy("job")
        Dim setup As String = FakeSetup(appDir, 0)
        Dim log As String = Path.Combine(appDir, "install.log")
        Dim p As Process = Run(appDir, "-s """ & setup & """ -t full -w 1234 -logfile """ & log & """ -loglevel 3")
        Assert.True(p.WaitForExit(60000))
        Assert.Equal("/s /m=" & Path.Combine(appDir, "setup.cfg"), File.ReadAllText(Path.Combine(appDir, "setup.args")).Trim())
        Assert.Equal({"SILENT=1", "MAXWAIT=1234", "INSTALLTYPE=full", "LOGFILE=" & log},
                     File.ReadAllLines(Path.Combine(appDir, "setup.cfg.seen")))
        Assert.False(File.Exists(setup))
        Assert.False(File.Exists(Path.Combine(appDir, "setup.cfg")))
        Assert.Equal("-u 0", Relaunched(appDir))
        Assert.Contains("Installation has finished successfully", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub CommandLineRules()
        ' Without -s the installer exits at once and starts nothing.
        Dim noSetup As String = InstallerCopy("nosetup")
        Dim p As Process = Run(noSetup, "-t full")
        Assert.True(p.WaitForExit(30000))
        Assert.Null(Relaunched(noSetup))
        ' Without -w the setup is told the default wait, and without -logfile no log line is written.
        Dim defaults As String = InstallerCopy("defaults")
        Dim setup As String = FakeSetup(defaults, 0)
        p = Run(defaults, "-s """ & setup & """")
        Assert.True(p.WaitForExit(60000))
        Assert.Equal({"SILENT=1", "MAXWAIT=5000", "INSTALLTYPE="}, File.ReadAllLines(Path.Combine(defaults, "setup.cfg.seen")))
        Assert.Equal("-u 0", Relaunched(defaults))
    End Sub

    <Fact>
    Public Sub EachSetupExitCodeIsLoggedWithItsMeaningAndHandedOn()
        Dim meanings As New Dictionary(Of Integer, String) From {
            {1, "File was in use"}, {2, "File was not found"}, {3, "Incorrect file version"},
            {4, "Unregistered version"}, {6, "Could not execute file"}, {7, "Setup exit code: 7"}}
        Dim runs As New Dictionary(Of Integer, Process)
        For Each code As Integer In meanings.Keys
            Dim appDir As String = InstallerCopy("code" & code)
            runs(code) = Run(appDir, "-s """ & FakeSetup(appDir, code) & """ -logfile """ & Path.Combine(appDir, "install.log") & """ -loglevel 1")
        Next
        For Each code As Integer In meanings.Keys
            Dim appDir As String = Path.Combine(m_dir, "code" & code)
            Assert.True(runs(code).WaitForExit(60000))
            Assert.Contains(meanings(code), File.ReadAllText(Path.Combine(appDir, "install.log")))
            Assert.Equal("-u " & code, Relaunched(appDir))
        Next
    End Sub
End Class
