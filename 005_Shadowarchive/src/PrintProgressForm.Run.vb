Imports System.Threading

Partial Public NotInheritable Class PrintProgressForm

    ''' <summary>
    ''' Runs the export job on a thread of its own; the form counts as running until the job
    ''' completes it.
    ''' </summary>
    Private Sub CheckForNextRun()
        m_bRunning = True
        m_objThread = New Thread(AddressOf m_objShadowArchive.RunJob)
        m_objThread.Start()
    End Sub

End Class
