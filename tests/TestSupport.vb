' The tests show forms and message boxes, start the suite's programs and open named pipes: they run one
' at a time, so that one test's windows, processes and pipes are not taken for another's.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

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

    ''' <summary>A new empty folder under the system's temp folder.</summary>
    Public Function NewTempFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "suite-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function
End Module
