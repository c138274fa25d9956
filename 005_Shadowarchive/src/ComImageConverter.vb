''' <summary>
''' Gives COM clients one call that casts an Object to a byte array and writes it as an image file
''' through its own ImageConverter, returning that result.
''' </summary>
<ComClass("00f5cff3-de1d-4b86-a0f5-d14b55518b87", "afa6de85-80f6-4573-970b-57fbfd3e72d6", "cb632443-23e6-46f3-aa23-b69c91933fc7")>
Public NotInheritable Class ComImageConverter

    Private gswrapper As ImageConverter = New ImageConverter()

    Friend Sub New()
    End Sub

    Public Function saveImage(ByVal fromdb As Object, ByVal tofile As String) As Boolean


        Dim db() As Byte = CType(fromdb, Byte())
        Dim res As Boolean = gswrapper.ConvertToFile(db, tofile)

        Return res
    End Function

End Class
