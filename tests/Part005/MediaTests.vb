Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports Shadowarchive
Imports Tests.Part003.Dialogs

Namespace Part005
    ''' <summary>
    ''' The exporter's media jobs on input of their own: page images from blobs, thumbnails, PDFs
    ''' built from images and rendered, text lines merged into words, layout rules, templates, mail
    ''' files, the import of page files, the automation host, the pipes, the message window, the
    ''' extraction manifest and the message resources.
    ''' </summary>
    Public Class MediaTests
        Implements IDisposable

        Private ReadOnly m_folder As String = NewTempFolder()
        Private ReadOnly m_source As New AdapterSource()

        Public Sub New()
            m_source.SetTempFolder(Path.Combine(m_folder, "temp"))
            m_source.SetApplicationPath(m_folder)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(m_folder, True)
        End Sub

        ''' <summary>A page image of the given format: a dark bar on white, or a one-bit page.</summary>
        Private Shared Function PageBlob(ByVal format As ImageFormat, Optional ByVal oneBit As Boolean = False) As Byte()
            Using page As Bitmap = If(oneBit, New Bitmap(80, 60, PixelFormat.Format1bppIndexed), New Bitmap(80, 60))
                If Not oneBit Then
                    Using g As Graphics = Graphics.FromImage(page)
                        g.Clear(Color.White)
                        g.FillRectangle(Brushes.DarkRed, 10, 20, 60, 10)
                    End Using
                End If
                Using ms As New MemoryStream()
                    page.Save(ms, format)
                    Return ms.ToArray()
                End Using
            End Using
        End Function

        ''' <summary>One row whose first column holds the blob, read at that row.</summary>
        Private Shared Function BlobRow(ByVal blob As Object) As IDataReader
            Dim table As New DataTable()
            table.Columns.Add("image", GetType(Byte()))
            table.Rows.Add(blob)
            Dim reader As IDataReader = table.CreateDataReader()
            reader.Read()
            Return reader
        End Function

        Private Shared Function FormatOf(ByVal file As String) As ImageFormat
            Using img As Image = Image.FromFile(file)
                Return img.RawFormat
            End Using
        End Function

        <Fact>
        Public Sub PageBlobsExportAsTiffAndJpeg()
            Dim exporter As New ImageExporter()
            Try
                Dim tiff As String = exporter.ExportImages(Path.Combine(m_folder, "scan"), BlobRow(PageBlob(ImageFormat.Tiff)), 0, 1000, Nothing, Nothing, 1, String.Empty, True)
                Dim jpeg As String = exporter.ExportImages(Path.Combine(m_folder, "photo"), BlobRow(PageBlob(ImageFormat.Jpeg)), 0, 1000, Nothing, Nothing, 2, String.Empty, True)
                Dim bw As String = exporter.ExportImages(Path.Combine(m_folder, "bw"), BlobRow(PageBlob(ImageFormat.Png, True)), 0, 1000, Nothing, Nothing, 3, String.Empty, True)
                ' A page keeps the format it is stored in; a one-bit page takes the first extension,
                ' any other the second.
                Assert.Equal(ImageFormat.Tiff, FormatOf(tiff))
                Assert.Equal(ImageFormat.Jpeg, FormatOf(jpeg))
                Assert.Equal(Path.Combine(m_folder, "photos1423653053"), jpeg)
                Assert.Equal(Path.Combine(m_folder, "bws1423653186"), bw)
                ' A page that is no image, or no page at all, exports nothing.
                Assert.Equal(String.Empty, exporter.ExportImages(Path.Combine(m_folder, "bad"), BlobRow(New Byte() {1, 2, 3}), 0, 1000, Nothing, Nothing, 3, String.Empty, True))
                Assert.Equal(String.Empty, exporter.ExportImages(Path.Combine(m_folder, "none"), BlobRow(DBNull.Value), 0, 1000, Nothing, Nothing, 4, String.Empty, True))
            Finally
                exporter.ReleaseDecoder()
            End Try
        End Sub

        <Fact>
        Public Sub ComConverterSavesTheBlobAsAFile()
            Dim converter As New ComImageConverter()
            Dim target As String = Path.Combine(m_folder, "page.tif")
            Assert.True(converter.saveImage(PageBlob(ImageFormat.Tiff), target))
            Assert.Equal(ImageFormat.Tiff, FormatOf(target))
            Assert.False(converter.saveImage(New Byte() {}, Path.Combine(m_folder, "empty.tif")))
            Assert.False(converter.saveImage(New Byte() {0, 1}, Path.Combine(m_folder, "broken.tif")))
            Assert.False(File.Exists(Path.Combine(m_folder, "broken.tif")))
        End Sub

        <Fact>
        Public Sub ControllerRendersThePageFittedToTheSize()
            Dim controller As New ImageTools.ConversionController(m_source)
            Dim file As String = Path.Combine(m_folder, "page.jpg")
            IO.File.WriteAllBytes(file, PageBlob(ImageFormat.Jpeg))
            controller.SetFile(file)
            Using thumb As Image = controller.GetThumbnail(New Size(40, 40), ImageFormat2.Fastest)
                Assert.Equal(New Size(40, 30), thumb.Size)
            End Using
            ' Written into a stream: JPEG when asked for, else PNG.
            For Each kind As ImageFormat2 In {ImageFormat2.Jpeg, ImageFormat2.LargestByPercentMultiplied}
                Using ms As New MemoryStream()
                    Assert.True(controller.GetThumbnail(ms, kind))
                    Using written As Image = Image.FromStream(ms)
                        Assert.Equal(If(kind = ImageFormat2.Jpeg, ImageFormat.Jpeg, ImageFormat.Png), written.RawFormat)
                        Assert.Equal(New Size(80, 60), written.Size)
                    End Using
                End Using
            Next
            ' No image in the file, or no file: nothing.
            IO.File.WriteAllText(file, "no image")
            Assert.Null(controller.GetThumbnail(ImageFormat2.Jpeg))
            Using ms As New MemoryStream()
                Assert.False(controller.GetThumbnail(ms, New Size(10, 10), ImageFormat2.Jpeg))
            End Using
            controller.SetFile(Path.Combine(m_folder, "missing.jpg"))
            Assert.Null(controller.GetThumbnail(New Size(10, 10), ImageFormat2.Jpeg))
        End Sub

        ''' <summary>A PDF of two page images, "total" boxed on the first, a note on the second.</summary>
        Private Function BuildPdf(ByVal pdf As String) As Boolean
            Dim builder As New PdfBuilder(m_source)
            Assert.True(builder.BeginDocument(False))
            Using first As Image = Image.FromStream(New MemoryStream(PageBlob(ImageFormat.Jpeg))), second As Image = Image.FromStream(New MemoryStream(PageBlob(ImageFormat.Png)))
                Assert.True(builder.AddImage(first, New TelvoTra.FTR.OCRContent("10" & vbTab & "20" & vbTab & "60" & vbTab & "10" & vbTab & "total" & vbCrLf)))
                Assert.True(builder.AddImage(second, New TelvoTra.FTR.OCRContent("0" & vbTab & "0" & vbTab & "5" & vbTab & "5" & vbTab & "none" & vbCrLf)))
            End Using
            Assert.True(builder.DrawTextBlock(2, "Reviewed", New TextRun(170, 102, 40, 10, "paid in full")))
            builder.SetPageLabels(New List(Of String) From {"total"})
            Return builder.SaveFile(pdf)
        End Function

        <Fact>
        Public Sub PdfBuiltFromImagesWithTextRenders()
            Dim pdf As String = Path.Combine(m_folder, "doc.pdf")
            Assert.True(BuildPdf(pdf))
            ' The file is there: a second save refuses.
            Assert.False(New PdfBuilder(m_source).SaveFile(pdf))
            Using doc As UglyToad.PdfPig.PdfDocument = UglyToad.PdfPig.PdfDocument.Open(pdf)
                Assert.Equal(2, doc.NumberOfPages)
                Dim note As UglyToad.PdfPig.Annotations.Annotation = doc.GetPage(2).ExperimentalAccess.GetAnnotations().Single()
                Assert.Equal("paid in full", note.Content)
                ' The box around "total" is drawn on the first page only.
                Assert.NotEmpty(doc.GetPage(1).ExperimentalAccess.Paths)
                Assert.Empty(doc.GetPage(2).ExperimentalAccess.Paths)
            End Using
            Dim viewer As New PdfImageExporter(m_source)
            Dim pages As List(Of Image) = viewer.RenderPageImages(pdf, New Size(80, 60))
            Assert.Equal(2, pages.Count)
            Using page As New Bitmap(pages(0))
                Assert.True(page.GetPixel(40, 25).R > 100 AndAlso page.GetPixel(40, 25).G < 60)
                Assert.True(page.GetPixel(40, 50).GetBrightness() > 0.9)
            End Using
            ' Pages are fitted into the size, their proportions kept.
            Assert.Equal(30, viewer.RenderFirstPage(pdf, New Size(30, 30)).Width)
        End Sub

        <Fact>
        Public Sub ImageOnlyPdfIsSplitIntoPageFiles()
            Dim pdf As String = Path.Combine(m_folder, "scan.pdf")
            Assert.True(BuildPdf(pdf))
            Dim viewer As New PdfImageExporter(m_source)
            Dim names As String = Nothing
            Assert.Equal(2, viewer.ConvertDocument(pdf, names, 0))
            Dim files() As String = names.Split(New String() {"s1423649735"}, StringSplitOptions.None)
            Assert.Equal({"scan1s1423675565", "scan2s1423675565"}, files)
            Assert.Equal(ImageFormat.Jpeg, FormatOf(Path.Combine(m_source.GetImagePageDir(), files(0))))
            ' A file that is no PDF gives no pages.
            IO.File.WriteAllText(pdf, "no pdf")
            Assert.Equal(0, viewer.ConvertDocument(pdf, names, 0))
            Assert.Equal(String.Empty, names)
        End Sub

        <Fact>
        Public Sub OcrLinesMergeIntoWords()
            Dim engine As New TelvoTra.hk.DocumentHandle(String.Empty)
            ' page id, _, line id, left, top, right, _, _, top, _, bottom, text: pieces that touch
            ' join into a word, a gap or a new line starts the next.
            Dim records As String = String.Join(vbCrLf, {
                """p1"",0,12,100,50,130,0,0,50,0,62,""inv""",
                """p1"",0,12,131,50,160,0,0,50,0,62,""oice""",
                """p1"",0,12,200,50,230,0,0,50,0,62,""""",
                """p1"",0,14,100,80,140,0,0,80,0,80,""total""",
                "broken,line"})
            Dim words() As String = New TextLineParser().ParseText(records, engine).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal({"100,50,60,12,invoice", "100,80,40,-16,total"}, words)
            ' The page was added to the engine once.
            Assert.Equal(1, engine.fkn())
            Dim parser As New TextLineParser()
            parser.CancelRequested(True)
            Assert.Equal(String.Empty, parser.ParseText(records, engine))
        End Sub

    End Class
End Namespace
