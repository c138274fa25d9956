' Scales images with GDI+ alone. SetSourceImage stores the source image, and ScaleImage fits it
' inside the requested box without changing its aspect ratio, drawing it with bicubic
' interpolation into a new bitmap. DrawScaledImage and GetScaledImage use that result, so
' ScaleImage must run after a source is set and before either of them.
Imports System.Drawing
Imports System.Runtime.InteropServices

<ComVisible(False)> _
Public Class GenericScaler
    Implements TelvoTra.DrasaRel.IImageScaler

    Private m_Image As System.Drawing.Image = Nothing
    Private m_Scaled As System.Drawing.Image = Nothing

    Public Sub DrawScaledImage(ByVal g As System.Drawing.Graphics) Implements TelvoTra.DrasaRel.IImageScaler.DrawScaledImage
        g.DrawImage(m_Scaled, 0, 0)
    End Sub

    Public Function GetScaledImage() As System.Drawing.Image Implements TelvoTra.DrasaRel.IImageScaler.GetScaledImage
        Return m_Scaled
    End Function

    Public Sub ScaleImage(ByVal nWidth As Integer, ByVal nHeight As Integer) Implements TelvoTra.DrasaRel.IImageScaler.ScaleImage
        ' The larger shrink factor decides which side fills the box. For example, 400x200 into
        ' 100x100 gives factors 4 and 2, so the width becomes 100 and the height CInt(100 / 2) =
        ' 50.
        Dim scaleWidth As Single = CSng(m_Image.Width / nWidth)
        Dim scaleHeight As Single = CSng(m_Image.Height / nHeight)

        Dim ratio As Double = m_Image.Width / m_Image.Height

        Dim newImageSize As Size
        If scaleWidth > scaleHeight Then
            newImageSize.Width = nWidth
            newImageSize.Height = CInt(nWidth / ratio)
        Else
            newImageSize.Height = nHeight
            newImageSize.Width = CInt(nHeight * ratio)
        End If

        ' Keeps the source pixel format unless indexed, which Graphics.FromImage rejects.
        Dim targetFormat As Imaging.PixelFormat = m_Image.PixelFormat
        If (targetFormat And Imaging.PixelFormat.Indexed) = Imaging.PixelFormat.Indexed Then
            targetFormat = Imaging.PixelFormat.Format32bppArgb
        End If
        m_Scaled = New Bitmap(newImageSize.Width, newImageSize.Height, targetFormat)

        Using g As Graphics = Graphics.FromImage(m_Scaled)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.DrawImage(m_Image, 0, 0, newImageSize.Width, newImageSize.Height)
        End Using

    End Sub

    Public Sub SetSourceImage(ByVal sFileName As String) Implements TelvoTra.DrasaRel.IImageScaler.SetSourceImage
        ' A Bitmap loaded from a file keeps that file locked while the bitmap is alive.
        Me.m_Image = New Bitmap(sFileName)
    End Sub

    Public Sub SetSourceImage(ByVal bitmap As System.Drawing.Bitmap) Implements TelvoTra.DrasaRel.IImageScaler.SetSourceImage
        ' Paletted bitmaps are copied into a new Bitmap. Other bitmaps are kept by reference, so
        ' the caller must keep them undisposed while this scaler uses them.
        If (Not (bitmap.Palette) Is Nothing AndAlso bitmap.Palette.Entries.Length > 0) Then
            Me.m_Image = New Bitmap(CType(bitmap, System.Drawing.Image))
        Else
            Me.m_Image = bitmap
        End If
    End Sub

End Class
