''' <summary>
''' Friend module containing nothing but an empty shared constructor.
''' </summary>
Friend Module StandardHelpers
    Sub New()
    End Sub
End Module
