''' <summary>
''' Declares a single method that returns a scale as a Double.
''' </summary>
Public Interface IScaleProvider
    Function GetScale() As Double
End Interface
