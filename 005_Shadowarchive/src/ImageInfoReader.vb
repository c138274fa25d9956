''' <summary>
''' Wraps an AdapterSource and reports the image's width, height and bit depth. The constructor
''' calls ReadInfo once, which hands the three fields to GetImageInfo to be filled; any exception
''' there is discarded, so unset fields stay 0. GetInfoText and GetInfoString query the source again
''' on every call.
''' </summary>
Public NotInheritable Class ImageInfoReader
    Private source As AdapterSource
    Private width As Integer
    Private height As Integer
    Private bitDepth As Integer

    Public Sub New(ByVal adapter As AdapterSource)
        Me.source = adapter
        Try
            ReadInfo()
        Catch ex As Exception
        End Try
    End Sub

    Public Function GetInfoText() As String
        Return Me.source.GetImageSource().GetImageInfo().GetDescription()
    End Function

    Public Function GetWidth() As Integer
        Return Me.width
    End Function

    Public Function GetHeight() As Integer
        Return Me.height
    End Function

    Public Function GetBitDepth() As Integer
        Return Me.bitDepth
    End Function

    Public Function GetInfoString() As String
        Return Me.source.GetImageSource().GetImageInfo().ToString()
    End Function

    Public Sub ReadInfo()
        Me.source.GetImageSource().GetImageInfo(Me.width, Me.height, Me.bitDepth)
    End Sub
End Class
