Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' The image helpers the PDF pages need: an encoder by MIME type, and bitmaps that are not bi-level
''' redrawn as 24-bit colour.
''' </summary>
Friend NotInheritable Class BitmapHelper

    ''' <summary>
    ''' Nothing when no encoder has the MIME type.
    ''' </summary>
    Friend Shared Function FindCodecByMime(ByVal mimeType As String) As ImageCodecInfo
        For Each encoder As ImageCodecInfo In ImageCodecInfo.GetImageEncoders()
            If encoder.MimeType = mimeType Then Return encoder
        Next
        Return Nothing
    End Function

    Friend Shared Function ToTrueColor(ByVal bm As Bitmap) As Bitmap
        If Image.GetPixelFormatSize(bm.PixelFormat) <= 1 OrElse bm.PixelFormat = PixelFormat.Format24bppRgb Then Return bm
        Dim result As New Bitmap(bm.Width, bm.Height, PixelFormat.Format24bppRgb)
        result.SetResolution(bm.HorizontalResolution, bm.VerticalResolution)
        Using g As Graphics = Graphics.FromImage(result)
            g.DrawImage(bm, 0, 0, bm.Width, bm.Height)
        End Using
        Return result
    End Function
End Class

''' <summary>
''' Scales an image to fit a box, its ratio kept (006's scaler does the same for its thumbnails).
''' </summary>
Friend NotInheritable Class GenericScaler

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
