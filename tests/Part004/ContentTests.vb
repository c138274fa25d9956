Imports System.Drawing
Imports System.Text
Imports TelvoTra.DrasaRel

Namespace Part004
    ''' <summary>A document's text for the classifier: OCR content, its files, the import of a PDF, and page images.</summary>
    Public Class ContentTests
        Implements IDisposable

        Private ReadOnly folder As String = NewTempFolder()

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(folder, True)
        End Sub

        ''' <summary>A PDF of A4 pages, each with one line of text in Helvetica.</summary>
        Private Sub WritePdf(ByVal file As String, ByVal ParamArray lines() As String)
            Dim objects As New List(Of String) From {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Count " & lines.Length & " /Kids [" & String.Join(" ", lines.Select(Function(l, i) (4 + 2 * i) & " 0 R")) & "] >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
            For i As Integer = 0 To lines.Length - 1
                Dim stream As String = "BT /F1 12 Tf 50 700 Td (" & lines(i) & ") Tj ET"
                objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + 2 * i) & " 0 R >>")
                objects.Add("<< /Length " & stream.Length & " >>" & vbLf & "stream" & vbLf & stream & vbLf & "endstream")
            Next
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i As Integer = 0 To objects.Count - 1
                offsets.Add(pdf.Length)
                pdf.Append(i + 1 & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref As Integer = pdf.Length
            pdf.Append("xref" & vbLf & "0 " & objects.Count + 1 & vbLf & "0000000000 65535 f " & vbLf)
            offsets.ForEach(Sub(o) pdf.Append(o.ToString("D10") & " 00000 n " & vbLf))
            pdf.Append("trailer << /Size " & objects.Count + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
            IO.File.WriteAllText(file, pdf.ToString(), Encoding.ASCII)
        End Sub

        <Fact>
        Public Sub PdfContentRoundTripsThroughACompressedFile()
            Dim content As New PDFContent()
            content.AddPage("'10" & vbTab & "20" & vbTab & "30,6" & vbTab & "8" & vbTab & "Invoice'" & vbCrLf & vbCrLf & "50" & vbTab & "20" & vbTab & "40" & vbTab & "8" & vbTab & "paid")
            content.AddPage(String.Empty)
            Dim file As String = Path.Combine(folder, "content.ftr")
            content.SaveToFile(file, True)

            Dim pages As List(Of OCRContent) = PDFContent.LoadFromFile(file, True).GetPageContent()
            Assert.Equal(2, pages.Count)
            Assert.Equal("Invoice" & vbLf & "paid" & vbLf, pages(0).GetText())
            Assert.Equal(New Rectangle(10, 20, 31, 8), pages(0).GetWords()(0).GetBounds())
            Assert.Equal({New Rectangle(50, 20, 40, 8)}, pages(0).FindBounds("PAID").ToArray())
            Assert.Empty(pages(1).GetWords())
            Assert.Throws(Of IOException)(Sub() pages(0).SaveToFile(file, False))
        End Sub

        <Fact>
        Public Sub APhraseBoxTakesInAllItsWords()
            Dim page As New OCRContent(String.Join(vbCrLf, "10" & vbTab & "20" & vbTab & "30" & vbTab & "8" & vbTab & "Net", "50" & vbTab & "20" & vbTab & "20" & vbTab & "8" & vbTab & "total",
                "80" & vbTab & "20" & vbTab & "10" & vbTab & "8" & vbTab & "is", "100" & vbTab & "20" & vbTab & "10" & vbTab & "8" & vbTab & "X", "120" & vbTab & "40" & vbTab & "20" & vbTab & "8" & vbTab & "paid"))
            Assert.Equal({New Rectangle(10, 20, 100, 8)}, page.FindBounds("Net" & vbLf & "total" & vbLf & "is" & vbLf & "X").ToArray())
            ' A phrase that goes on to the next line, further right, is boxed down to that line.
            Assert.Equal({New Rectangle(100, 20, 40, 28)}, page.FindBounds("X" & vbLf & "paid").ToArray())
        End Sub

        <Fact>
        Public Sub ImportReadsThePagesOfAPdfIntoContentBesideIt()
            Dim pdf As String = Path.Combine(folder, "doc.pdf")
            WritePdf(pdf, "first page words", "second page")

            ' The worker's licence check refuses (its stand-in holds no licence); the import runs behind it.
            Dim worker As New PdfOcrWorker(New TelvoTra.Utils.Log())
            worker.Import(pdf)

            Dim pages As List(Of OCRContent) = PDFContent.LoadFromFile(Path.Combine(folder, "doc.ftr"), True).GetPageContent()
            Assert.Equal({"first" & vbLf & "page" & vbLf & "words" & vbLf, "second" & vbLf & "page" & vbLf}, pages.Select(Function(p) p.GetText()).ToArray())
            Assert.Equal(New Rectangle(0, 0, 595, 842), pages(1).GetWords()(0).GetBounds())

            worker.Import(Path.Combine(folder, "missing.pdf"))
            Assert.False(IO.File.Exists(Path.Combine(folder, "missing.ftr")))
        End Sub

        <Fact>
        Public Sub ScaledImageFitsTheBoxKeepingItsShape()
            Dim image As IPageImage = New ScaledImage()
            image.SetBitmap(New Bitmap(800, 400))
            image.Resize(200, 200)
            Assert.Equal(New Size(200, 100), image.GetImage().Size)
            image.SetBitmap(New Bitmap(300, 600))
            image.Resize(200, 200)
            Assert.Equal(New Size(100, 200), image.GetImage().Size)
        End Sub

    End Class
End Namespace
