''' <summary>
''' Declares reporting an integer progress value and signalling completion.
''' </summary>
Public Interface IProgressReporter
    Sub Report(ByVal value As Integer)
    Sub ReportDone()
End Interface
