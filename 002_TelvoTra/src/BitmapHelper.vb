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
