''' <summary>
''' Declares ReportStep, which takes an integer multiplier and has an empty body.
''' </summary>
Friend Module ImportHelpers
    Friend Sub ReportStep(ByVal aMultiplicator As Integer)
    End Sub

End Module
