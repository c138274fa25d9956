''' <summary>
''' The program's start: the classifier tray.
''' </summary>
Friend Module Program

    <STAThread()>
    Friend Sub Main()
        ClassifierTrayApp.StartApplication()
    End Sub

End Module
