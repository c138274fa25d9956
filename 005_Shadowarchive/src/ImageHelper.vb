Imports System.Drawing.Imaging

''' <summary>
''' Graphic processing utils
''' </summary>
Friend NotInheritable Class ImageHelper

    ''' <summary>
    ''' Set compression parameter to Image depends on pixel format depth
    ''' </summary>
    Friend Shared Function GetCompressionParameter(ByVal pix As System.Drawing.Imaging.PixelFormat) As EncoderParameter
        Dim res As EncoderParameter
        If Image.GetPixelFormatSize(pix) = 1 Then
            'bi level pixel format
            res = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionCCITT4))
        Else
            'rgb or grayscale pixel format
            res = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionLZW))
        End If
        Return res
    End Function

    ''' <summary>
    ''' Writes one page of image to file based on file object Image and returns full path to new file.
    ''' Image format depands upon pixelformat
    ''' This function returns full file path for the given page which was created
    ''' </summary>
    ''' <param name="fPath">File to multipage image.</param>
    ''' <param name="destPath">Directory to save the created page image.</param>
    ''' <param name="page">Page number to extract.</param>
    ''' <returns>Return value is full path to new file.</returns>
    ''' <remarks>This function is useful when creating thumbnail images of one or more pages.</remarks>
    Friend Shared Function SavePageAsImage(ByVal fPath As String, _
                                           ByVal destPath As String, _
                                           ByVal page As Integer) As String
        Dim i As Image = Image.FromFile(fPath)
        Try
            Dim frames As Integer = i.GetFrameCount(FrameDimension.Page)
            If page > frames Then
                Throw New ArgumentException(String.Format(StringTable.GetString(1423624399), page, frames))
            ElseIf page > 0 Then
                'make new image with the specified page.
                i.SelectActiveFrame(FrameDimension.Page, page - 1)
            End If
            Dim fn As String
            Dim newFormat As System.Drawing.Imaging.ImageFormat
            If i.PixelFormat = System.Drawing.Imaging.PixelFormat.Format1bppIndexed Then
                fn = StringTable.GetString(1423653053)
                newFormat = System.Drawing.Imaging.ImageFormat.Png
            Else
                fn = StringTable.GetString(1423675565)
                newFormat = System.Drawing.Imaging.ImageFormat.Jpeg
            End If
            Dim dest As String = System.IO.Path.GetFileNameWithoutExtension(fPath) & fn
            dest = FilePathUtil.CombineRelativePath(destPath, dest)
            i.Save(dest, newFormat)
            Return dest
        Finally
            i.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns System.Drawing.Imaging.ImageCodecInfo object of Image
    ''' </summary>
    ''' <param name="mt">Mime type string</param>
    ''' <returns>Return ImageCodecInfo object</returns>
    Friend Shared Function FindCodecByMime(ByVal mt As String) As ImageCodecInfo
        Dim j As Integer
        Dim encoders As ImageCodecInfo()
        encoders = ImageCodecInfo.GetImageEncoders()
        For j = 0 To encoders.Length - 1
            If encoders(j).MimeType = mt Then
                Return encoders(j)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Saves Image object to file with different format depand upon image format and bpp. 
    ''' </summary>
    ''' <param name="img">Image object to save</param>
    ''' <param name="fileName">Path to saved file without extension</param>
    ''' <returns>Path to the saved file</returns>
    Friend Shared Function SaveImageAs(ByVal img As Image, ByVal fileName As String, ByVal imgFormat As ImageFormat) As String
        Dim ext As String = String.Empty
        Dim inf As ImageCodecInfo = Nothing
        Dim encPar As New EncoderParameters(1)
        Dim bpp As Integer = Image.GetPixelFormatSize(img.PixelFormat)
        If imgFormat.Equals(ImageFormat.Png) Then
            ext = StringTable.GetString(1423653053)
        ElseIf imgFormat.Equals(ImageFormat.Jpeg) And bpp > 1 Then
            ext = StringTable.GetString(1423675565)
        ElseIf imgFormat.Equals(ImageFormat.Tiff) And bpp = 1 Then
            ext = StringTable.GetString(1423653186)
            inf = FindCodecByMime(StringTable.GetString(1423653140))
            encPar.Param(0) = New EncoderParameter(Encoder.Compression, CLng(EncoderValue.CompressionCCITT4))
        Else
            ext = StringTable.GetString(1423653053)
            imgFormat = ImageFormat.Png
        End If
        Dim outFile As String = fileName & ext
        If inf Is Nothing Then
            img.Save(outFile, imgFormat)
        Else
            img.Save(outFile, inf, encPar)
        End If
        Return outFile
    End Function

    ''' <summary>
    ''' Converts a bitmap that is not bi-level with the native image library
    ''' </summary>
    Friend Shared Function ToTrueColor(ByVal bm As System.Drawing.Bitmap) As System.Drawing.Bitmap
        If Image.GetPixelFormatSize(bm.PixelFormat) > 1 Then
            Dim tmp As System.Drawing.Bitmap = ImageTools.NativeImageLib.ConvertToTrueColor(bm)
            If tmp IsNot Nothing Then
                bm = tmp
            End If
        End If
        Return bm
    End Function
End Class
