''' <summary>
''' Extracts one page of a multi-page image file into a standalone image in the temporary root
''' directory and returns that image's path. One-bit images are saved as PNG and all other images as
''' JPEG. A separate helper finds an installed GDI+ encoder by its MIME type.
''' </summary>
Friend NotInheritable Class ImageFrameSaver
    'Convert page# (starting from 1) from multi-page tiff to jpg or png
    '
    Friend Shared Function SaveFrameToFile(ByVal sourceFile As String, ByVal pageNumber As Integer) As String
        'View source TIFF file
        Dim image As System.Drawing.Image = System.Drawing.Image.FromFile(sourceFile)
        Dim frameCount As Integer = image.GetFrameCount(System.Drawing.Imaging.FrameDimension.Page)
        ' This check runs before the Try, so the image must be disposed explicitly here. For a
        ' three-page file, page 4 throws and page 3 passes.
        If pageNumber > frameCount Then
            image.Dispose()
            Throw New ArgumentException(String.Format(StringTable.dvx(1770398663), pageNumber, frameCount))
        End If
        Try
            ' Page numbers are 1-based, so page 3 selects frame index 2. Zero or a negative number
            ' keeps the first frame active.
            If pageNumber > 0 Then
                image.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Page, pageNumber - 1)
            End If
            Dim tempDir As String = TelvoTra.Utils.CFileHelper.GetTempRootDirectory()
            Dim extension As String
            Dim format As System.Drawing.Imaging.ImageFormat
            ' One-bit images are kept as lossless PNG. Everything else is written as lossy JPEG.
            If image.PixelFormat = System.Drawing.Imaging.PixelFormat.Format1bppIndexed Then
                extension = StringTable.dvx(1770450613)
                format = System.Drawing.Imaging.ImageFormat.Png
            Else
                extension = StringTable.dvx(1770450622)
                format = System.Drawing.Imaging.ImageFormat.Jpeg
            End If
            Dim fileName As String = System.IO.Path.GetFileNameWithoutExtension(sourceFile) & extension
            fileName = TelvoTra.Utils.CFileHelper.CombineRelativePath(tempDir, fileName)
            image.Save(fileName, format)
            Return fileName
        Finally
            image.Dispose()
        End Try
    End Function
    Friend Shared Function FindEncoderByMime(ByVal mimeType As String) As System.Drawing.Imaging.ImageCodecInfo
        ' Returns the first encoder whose MIME type matches exactly, comparing case-sensitively.
        ' Returns Nothing when no encoder matches.
        Dim encoders As System.Drawing.Imaging.ImageCodecInfo() = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
        Dim i As Integer
        For i = 0 To encoders.Length - 1
            If encoders(i).MimeType = mimeType Then
                Return encoders(i)
            End If
        Next i
        Return Nothing
    End Function
End Class
