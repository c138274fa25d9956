''' <summary>
''' Sealed class holding no state, with only an empty public constructor.
''' </summary>
Public NotInheritable Class ReservedStub
    Public Sub New()
    End Sub
End Class
