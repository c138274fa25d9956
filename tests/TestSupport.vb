' The tests show forms and message boxes, start the suite's programs and open named pipes: they run one
' at a time, so that one test's windows, processes and pipes are not taken for another's.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: TestSupport.OwnSettingsFolder>

''' <summary>Paths of the suite's built programs and temporary folders for the tests.</summary>
Public Module TestSupport
    ''' <summary>The repository's root folder, found above the test assembly.</summary>
    Public Function RepoRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
        Do Until Directory.Exists(Path.Combine(dir, "007_My"))
            dir = Path.GetDirectoryName(dir)
        Loop
        Return dir
    End Function

    ''' <summary>The output folder of a part, in the configuration the tests were built in.</summary>
    Public Function PartOutput(ByVal part As String) As String
        Dim config As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)).Parent.Name
        Return Path.Combine(RepoRoot(), part, "src", "bin", config, "net48")
    End Function

    ''' <summary>
    ''' Gives the run a settings folder of its own (XDG_CONFIG_HOME: where the programs keep their
    ''' settings and logs under Mono, also for the programs the tests start), deleted at the end.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Assembly)>
    Public NotInheritable Class OwnSettingsFolderAttribute
        Inherits Xunit.Sdk.BeforeAfterTestAttribute

        Private Shared ReadOnly Folder As String = MakeFolder()

        Private Shared Function MakeFolder() As String
            Dim dir As String = NewTempFolder()
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", dir)
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() Directory.Delete(dir, True)
            Return dir
        End Function

        Public Overrides Sub Before(ByVal methodUnderTest As Reflection.MethodInfo)
            Debug.Assert(Folder IsNot Nothing)
        End Sub
    End Class

    ''' <summary>A new empty folder under the system's temp folder.</summary>
    Public Function NewTempFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "suite-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function
End Module
