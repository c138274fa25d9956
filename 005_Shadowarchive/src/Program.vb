''' <summary>
''' The program's start: the main form through Main.Start.
''' </summary>
Friend Module Program

    <STAThread()> _
    Friend Sub Main()
        Shadowarchive.Main.Start()
    End Sub

End Module
