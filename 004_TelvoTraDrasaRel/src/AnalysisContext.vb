Partial Friend NotInheritable Class AnalysisContext

    Private m_blnInitialized As Boolean
    ''' <summary>
    ''' Shared, so one logger is built at type initialization and serves every instance.
    ''' </summary>
    Private Shared m_objLogger As Logger2 = New Logger2(Logger.GetDefaultLogPath(StringResources.GetString(264851198)), AppEnvironment.GetEnvironment(), StringResources.GetString(264850961))

    Public Sub New()
        Initialize(False)
    End Sub

    Private Structure CoordinateBox
        Public Left As Double
        Public Top As Double
        Public Right As Double
        Public Bottom As Double
        Public Text As String
    End Structure

End Class
