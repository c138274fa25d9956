Imports System.Drawing.Imaging

''' <summary>
''' Exports a single frame of a multi-page image to a temporary file.
''' </summary>
Friend NotInheritable Class FrameImageExporter

    Friend Shared Function SaveFrameImage(ByVal fPath As String, ByVal page As Integer) As String

        Using i As Image = Image.FromFile(fPath)
            Dim frames As Integer = i.GetFrameCount(FrameDimension.Page)
            ' Pages are 1-based: page 3 of a 5-page image selects frame index 2. A page of 0 or
            ' below keeps the frame already active after loading.
            If page > frames Then
                Throw New ArgumentException(String.Format(StringTable.GetString(1423697109), page, frames))
            ElseIf page > 0 Then
                'make new image with the specified page.
                i.SelectActiveFrame(FrameDimension.Page, page - 1)
            End If

            ' temporary folder for the exported file
            Dim temp As String = FileArchiver.GetTempRootDirectory()
            Dim fn As String
            Dim newFormat As System.Drawing.Imaging.ImageFormat
            ' Bilevel 1 bpp images are saved as PNG and all others as JPEG, each with its own
            ' file-name suffix from the string table.
            If i.PixelFormat = System.Drawing.Imaging.PixelFormat.Format1bppIndexed Then
                fn = StringTable.GetString(1423697050)
                newFormat = System.Drawing.Imaging.ImageFormat.Png
            Else
                fn = StringTable.GetString(1423653145)
                newFormat = System.Drawing.Imaging.ImageFormat.Jpeg
            End If
            ' The name comes only from the source file name, so exporting two pages of one file,
            ' or two files with the same name, targets the same temp path.
            Dim dest As String = System.IO.Path.GetFileNameWithoutExtension(fPath) & fn
            dest = FileArchiver.CombineRelativePath(temp, dest)
            i.Save(dest, newFormat)
            Return dest
        End Using
    End Function

    ''' <summary>
    ''' Returns the first installed encoder whose MIME type equals mt, or Nothing when none matches.
    ''' </summary>
    Friend Shared Function FindImageEncoder(ByVal mt As String) As ImageCodecInfo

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
End Class
