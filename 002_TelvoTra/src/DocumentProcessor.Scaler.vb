Imports System.Drawing.Drawing2D

Partial Friend NotInheritable Class DocumentProcessor

    ''' <summary>
    ''' Scales a page preview to fit a box, its ratio kept. 006's GenericScaler scales the
    ''' thumbnails the same way; this one is private, so the two do not meet.
    ''' </summary>
    Private NotInheritable Class GenericScaler

        Friend Shared Function ScaleImage(ByVal source As Image, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal mode As InterpolationMode) As Image
            Dim scale As Double = Math.Min(nWidth / source.Width, nHeight / source.Height)
            Dim result As New Bitmap(Math.Max(1, CInt(source.Width * scale)), Math.Max(1, CInt(source.Height * scale)))
            Using g As Graphics = Graphics.FromImage(result)
                g.InterpolationMode = mode
                g.DrawImage(source, 0, 0, result.Width, result.Height)
            End Using
            Return result
        End Function
    End Class
End Class
