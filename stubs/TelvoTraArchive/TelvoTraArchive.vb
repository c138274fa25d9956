' Stand-in for the main archive program TelvoTraArchive.exe, which is not in the repository.
' The update installer (007_My) starts it when setup has finished. It only records the
' arguments it got, one line a start, in TelvoTraArchive.args.txt beside itself, and exits.
Module TelvoTraArchive
    Sub Main(ByVal args() As String)
        Dim sFolder As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        IO.File.AppendAllText(IO.Path.Combine(sFolder, "TelvoTraArchive.args.txt"), String.Join(" ", args) & Environment.NewLine)
    End Sub
End Module
