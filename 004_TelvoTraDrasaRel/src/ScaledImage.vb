''' <summary>
''' Keeps an original image and a copy scaled to fit a target box with its aspect ratio kept. SaveTo
''' loads the original from a file and SetBitmap takes it from a bitmap; Resize must run after that
''' and before DrawTo or GetImage, which use the scaled copy.
''' </summary>
Friend NotInheritable Class ScaledImage
    Implements IPageImage

    Private OIMG As Image
    Private RIMG As Image

    Public Sub New()
        OIMG = Nothing
        RIMG = Nothing
    End Sub

    Public Sub DrawTo(g As Graphics) Implements IPageImage.DrawTo
        g.DrawImage(RIMG, 0, 0)
    End Sub

    Public Function GetImage() As Image Implements IPageImage.GetImage
        Return RIMG
    End Function

    Public Sub Resize(ResizeW As Integer, ResizeH As Integer) Implements IPageImage.Resize

        Dim rW As Double = CDbl(OIMG.Width) / CDbl(ResizeW)
        Dim rH As Double = CDbl(OIMG.Height) / CDbl(ResizeH)
        Dim iC As Double = CDbl(OIMG.Width) / CDbl(OIMG.Height)

        Dim sN As New Size()

        ' The axis that must shrink more sets the size: 400x200 into 100x100 gives rW 4 and rH 2,
        ' so 100x50.
        If rW > rH Then
            sN.Width = ResizeW
            sN.Height = Convert.ToInt32(ResizeW / iC)

        Else
            sN.Height = ResizeH
            sN.Width = Convert.ToInt32((ResizeH * iC))
        End If


        RIMG = New Bitmap(sN.Width, sN.Height, OIMG.PixelFormat)
        Using g As Graphics = Graphics.FromImage(RIMG)
            g.DrawImage(OIMG, 0, 0, sN.Width, sN.Height)
        End Using

    End Sub

    Public Sub SaveTo(path As String) Implements IPageImage.SaveTo
        ' The original is copied before the loaded bitmap is disposed, so no file handle is kept.
        Using src As New Bitmap(path)
            OIMG = New Bitmap(src)
        End Using
    End Sub

    Public Sub SetBitmap(path As Bitmap) Implements IPageImage.SetBitmap
        ' Bitmaps with palette entries are copied into a new bitmap, and others are kept by
        ' reference.
        If path.Palette Is Nothing OrElse path.Palette.Entries.Length = 0 Then
            OIMG = path
        Else
            OIMG = New Bitmap(CType(path, Image))
        End If
    End Sub

End Class
