Imports System.Drawing
Imports TelvoTra
Imports TelvoTra.FTR
Imports Pig = UglyToad.PdfPig

Namespace Part002
    ''' <summary>PDFs made, rendered, read and highlighted through the library's PDF classes.</summary>
    Public Class PdfTests
        Implements IDisposable

        Private ReadOnly m_dir As String = NewTempFolder()
        Private ReadOnly m_archive As New Archive(New Archive.ArchiveSettings(), m_dir, Path.Combine(m_dir, "temp"))

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(m_dir, True)
        End Sub

        ''' <summary>A 96 dpi PNG page, 200 x 100 pixels (a page of 50 x 30 mm), with a bar where its word stands.</summary>
        Private Shared Function PageImage(ByVal color As Color) As Image
            Dim bmp As New Bitmap(200, 100)
            bmp.SetResolution(96, 96)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.FillRectangle(New SolidBrush(color), 20, 40, 60, 20)
            End Using
            Dim png As New MemoryStream
            bmp.Save(png, Imaging.ImageFormat.Png)
            Return Image.FromStream(png)
        End Function

        ''' <summary>One OCR line as the recogniser writes it: x, y, width, height and the word, tab separated.</summary>
        Friend Shared Function OcrLine(ByVal word As String) As String
            Return String.Join(vbTab, "20", "40", "60", "20", word)
        End Function

        ''' <summary>Two image pages, "Invoice" and "Total", a memo on the first; highlighted when terms are given.</summary>
        Private Function MakePdf(ByVal name As String, ByVal terms As List(Of String)) As String
            Dim creator As New PDF.PDFCreator(m_archive)
            Assert.True(creator.BeginPage(False))
            Assert.True(creator.AddImageWithOcr(PageImage(Color.Navy), New OCRContent(OcrLine("Invoice"))))
            Assert.True(creator.AddImageWithOcr(PageImage(Color.DarkRed), New OCRContent(OcrLine("Total"))))
            Assert.True(creator.AddMemoWithDefaultColor(1, "Checked", New Memo With {.X = 170, .Y = 102.3, .Width = 20, .Height = 10, .Memotext = "paid"}))
            If terms IsNot Nothing Then creator.SetFileList(terms)
            Dim file As String = Path.Combine(m_dir, name)
            Assert.True(creator.SaveToFile(file))
            Return file
        End Function

        ''' <summary>The yellow boxes on each page, in points.</summary>
        Private Shared Function Highlights(ByVal file As String) As List(Of List(Of Pig.Core.PdfRectangle))
            Using doc As Pig.PdfDocument = Pig.PdfDocument.Open(file)
                Return doc.GetPages().Select(Function(p) p.Paths.Where(Function(path) path.IsFilled AndAlso path.FillColor.ToRGBValues().Equals((1.0, 1.0, 0.0))).Select(Function(path) path.GetBoundingRectangle().Value).ToList()).ToList()
            End Using
        End Function

        Private Shared Function Content(ParamArray words() As String) As PDFContent
            Dim c As New PDFContent()
            For Each w As String In words
                c.AddPage(OcrLine(w))
            Next
            Return c
        End Function

        <Fact>
        Public Sub Creator_MakesAPageOfEachImageWithItsMemoAndHighlightsTheTerms()
            Dim file As String = MakePdf("made.pdf", New List(Of String) From {"voice"})
            Using doc As Pig.PdfDocument = Pig.PdfDocument.Open(file)
                Assert.Equal(2, doc.NumberOfPages)
                Assert.Equal(50 / 25.4 * 72, doc.GetPage(1).Width, 1)
                Assert.Equal(30 / 25.4 * 72, doc.GetPage(2).Height, 1)
                Assert.Equal(1, doc.GetPage(2).NumberOfImages)
                Assert.Equal("paid", doc.GetPage(1).GetAnnotations().Single().Content)
                Assert.Empty(doc.GetPage(2).GetAnnotations())
            End Using
            ' The word's pixels (20, 40, 60 x 20) scaled to the page: 5 mm from the left, 15 mm wide.
            Dim boxes = Highlights(file)
            Assert.Equal(5 / 25.4 * 72, boxes(0).Single().Left, 1)
            Assert.Equal(15 / 25.4 * 72, boxes(0).Single().Width, 1)
            Assert.Empty(boxes(1))
            Assert.False(New PDF.PDFCreator(m_archive).SaveToFile(file))
        End Sub

        <Fact>
        Public Sub Creator_GivesTheDocumentAsBytes()
            Dim creator As New PDF.PDFCreator(m_archive)
            creator.BeginPage(False)
            Assert.False(creator.BeginPage(False))
            creator.AddImage(PageImage(Color.Green))
            creator.GetImageExtensions().Add(".png")
            Assert.False(creator.AddFile(Path.Combine(m_dir, "missing.png")))
            Dim bytes As Byte() = creator.ToBytes()
            Using doc As Pig.PdfDocument = Pig.PdfDocument.Open(bytes)
                Assert.Equal(1, doc.NumberOfPages)
                Assert.Equal(1, doc.GetPage(1).NumberOfImages)
            End Using
        End Sub

        <Fact>
        Public Sub Creator_JoinsPdfFilesAndRefusesAMissingOrUnknownFile()
            Dim file As String = MakePdf("part.pdf", Nothing)
            Dim creator As New PDF.PDFCreator(m_archive)
            creator.BeginPage(False)
            Assert.True(creator.AddFile(file))
            Assert.True(creator.AddImage(PageImage(Color.Green)))
            Assert.True(creator.AddFile(file))
            Assert.False(creator.AddFile(Path.Combine(m_dir, "missing.pdf")))
            Assert.False(creator.AddFile(Path.Combine(m_dir, "notes.txt")))
            Dim joined As String = Path.Combine(m_dir, "joined.pdf")
            Assert.True(creator.SaveToFile(joined))
            Using doc As Pig.PdfDocument = Pig.PdfDocument.Open(joined)
                Assert.Equal(5, doc.NumberOfPages)
                Assert.Equal("paid", doc.GetPage(4).GetAnnotations().Single().Content)
            End Using
        End Sub

        <Fact>
        Public Sub Processor_RendersThePagesAndExtractsTheirImages()
            Dim file As String = MakePdf("scan.pdf", Nothing)
            Dim processor As New DocumentProcessor(m_archive)
            Dim pages As List(Of Image) = processor.RenderAllPages(file, New Size(100, 100))
            Assert.Equal(2, pages.Count)
            Assert.Equal(New Size(100, 60), pages(1).Size)
            Using first As New Bitmap(processor.RenderFirstPage(file, New Size(400, 400)))
                Assert.Equal(Color.White.ToArgb(), first.GetPixel(10, 10).ToArgb())
                Assert.True(first.GetPixel(60, 120).GetBrightness() < 0.4)
            End Using
            Dim result As String = Nothing
            Dim count As Integer
            Assert.Equal(2, processor.ExtractText(file, result, count))
            Assert.Equal({"scan1.jpg", "scan2.jpg"}, result.Split({vbCrLf}, StringSplitOptions.None))
            Using img As Image = Image.FromFile(Path.Combine(m_archive.TempDirectory, "scan2.jpg"))
                Assert.Equal(New Size(200, 100), img.Size)
            End Using
        End Sub

        <Fact>
        Public Sub Processor_KeepsNoImagesOfAPageWithoutThemAndFailsOnAMissingOrBrokenFile()
            Dim creator As New PDF.PDFCreator(m_archive)
            creator.BeginPage(False)
            Dim blank As String = Path.Combine(m_dir, "blank.pdf")
            creator.SaveToFile(blank)
            Dim broken As String = Path.Combine(m_dir, "broken.pdf")
            File.WriteAllText(broken, "%PDF-1.4 not really")
            Dim processor As New DocumentProcessor(m_archive)
            Dim result As String = Nothing
            Dim count As Integer
            Assert.Equal(1, processor.ExtractText(blank, result, count))
            Assert.Equal(String.Empty, result)
            Assert.Equal(0, processor.ExtractText(Path.Combine(m_dir, "missing.pdf"), result, count))
            Assert.Equal(0, processor.ExtractText(broken, result, count))
            Assert.Empty(Directory.GetFiles(m_archive.TempDirectory))
        End Sub

        <Fact>
        Public Sub Highlighter_MarksTheTermsOnTheirPages()
            Dim file As String = MakePdf("find.pdf", Nothing)
            Dim highlighter As New PdfHighlighter(m_archive)
            Assert.Equal(0, highlighter.HighlightTerms(file, "tot ""no such""", Content("Invoice", "Total")))
            Dim boxes = Highlights(file)
            Assert.Empty(boxes(0))
            Assert.Single(boxes(1))
            Using ms As New MemoryStream
                Content("Invoice", "Total").WriteTo(ms, True)
                Assert.Equal(0, highlighter.HighlightTermBytes(file, "INVOICE", ms.ToArray()))
                Assert.Single(Highlights(file)(0))
                Dim text As String = highlighter.ExtractTextFromBytes(ms.ToArray())
                Assert.True(text.IndexOf("Invoice") < text.IndexOf("Total"))
            End Using
        End Sub

        <Fact>
        Public Sub Highlighter_RefusesAMissingFileBrokenContentOrAnotherPageCount()
            Dim file As String = MakePdf("pages.pdf", Nothing)
            Dim highlighter As New PdfHighlighter(m_archive)
            Dim words As New List(Of String) From {"Total"}
            Assert.Equal(-2, highlighter.HighlightToFile(Path.Combine(m_dir, "missing.pdf"), words, Content("Total")))
            Assert.Equal(-2, highlighter.HighlightToFile(file, words, Content("Total")))
            Assert.Equal(-2, highlighter.HighlightPdfBytes(file, words, New Byte() {1, 2, 3}))
            Assert.True(Highlights(file).All(Function(page) page.Count = 0))
        End Sub
    End Class
End Namespace
