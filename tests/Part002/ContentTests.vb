Imports System.Drawing
Imports TelvoTra
Imports TelvoTra.FTR

Namespace Part002
    ''' <summary>OCR and PDF content: word boxes, search rectangles, files; text layout blocks.</summary>
    Public Class ContentTests
        Implements IDisposable

        Private ReadOnly m_dir As String = NewTempFolder()

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(m_dir, True)
        End Sub

        ''' <summary>Packed word records: one-based offset, length, x, y, width, height (Int16 each).</summary>
        Private Shared Function Coordinates(ParamArray words()() As Short) As Byte()
            Using ms As New MemoryStream, bw As New BinaryWriter(ms)
                For Each w As Short() In words
                    For Each v As Short In w
                        bw.Write(v)
                    Next
                Next
                Return ms.ToArray()
            End Using
        End Function

        <Fact>
        Public Sub Ocr_BoxesEachWordThatHoldsTheTermAndJoinsAPhrase()
            Dim oc As New OCRContent("Net total" & vbCr & "Total due", Coordinates({1, 3, 10, 10, 30, 10}, {5, 5, 50, 10, 50, 10}, {12, 5, 10, 30, 50, 12}, {18, 3, 70, 31, 30, 12}))
            Assert.Equal("Net total" & vbCrLf & "Total due", oc.GetText())
            Assert.Equal({"Net", "total", "Total", "due"}, oc.GetWords().Select(Function(w) w.GetText()).ToArray())
            Assert.Equal({New Rectangle(50, 10, 50, 10), New Rectangle(10, 30, 50, 12)}, oc.FindRectangles("TOTAL").ToArray())
            Assert.Empty(oc.FindRectangles(String.Empty))
            ' Text read from OCR lines joins the words with tabs, so a phrase is searched with tabs.
            Dim lines As New OCRContent(String.Join(vbCrLf, "10" & vbTab & "10" & vbTab & "30" & vbTab & "10" & vbTab & "Net", "50" & vbTab & "10" & vbTab & "50" & vbTab & "10" & vbTab & "total",
                                                    "10" & vbTab & "30" & vbTab & "50" & vbTab & "12" & vbTab & "Total", "70" & vbTab & "31" & vbTab & "30" & vbTab & "12" & vbTab & "due"))
            Assert.Equal({New Rectangle(10, 30, 90, 13)}, lines.FindRectangles("Total" & vbTab & "due").ToArray())
            Assert.Empty(lines.FindRectangles("due" & vbTab & "Net"))
        End Sub

        <Fact>
        Public Sub Ocr_APhraseBoxesAllItsWordsAndNoMore()
            Dim line As New OCRContent(String.Join(vbCrLf, "10" & vbTab & "10" & vbTab & "30" & vbTab & "10" & vbTab & "Net",
                "50" & vbTab & "10" & vbTab & "20" & vbTab & "10" & vbTab & "total", "80" & vbTab & "10" & vbTab & "20" & vbTab & "10" & vbTab & "is",
                "110" & vbTab & "10" & vbTab & "10" & vbTab & "10" & vbTab & "X"))
            Assert.Equal({New Rectangle(10, 10, 110, 10)}, line.FindRectangles("Net" & vbTab & "total" & vbTab & "is" & vbTab & "X").ToArray())
            Assert.Equal({New Rectangle(10, 10, 60, 10)}, line.FindRectangles("Net" & vbTab & "total").ToArray())
        End Sub

        <Fact>
        Public Sub Ocr_SavesAndLoadsItsWordsPlainOrZipped()
            Dim oc As New OCRContent(PdfTests.OcrLine("Invoice") & vbCrLf & String.Join(vbTab, "1.6", "2", "3", "4", "No"))
            For Each zipped As Boolean In {False, True}
                Dim file As String = Path.Combine(m_dir, "page" & zipped.ToString() & ".ocr")
                oc.SaveFile(file, zipped)
                Assert.Throws(Of IOException)(Sub() oc.SaveFile(file, zipped))
                Dim back As OCRContent = OCRContent.LoadFile(file, zipped)
                Assert.Equal("Invoice" & vbTab & "No" & vbTab, back.GetText())
                Assert.Equal({New Rectangle(20, 40, 60, 20), New Rectangle(2, 2, 3, 4)}, back.GetWords().Select(Function(w) w.GetBounds()).ToArray())
                Assert.Equal({0, 8}, back.GetWords().Select(Function(w) w.GetOffset()).ToArray())
            Next
        End Sub

        <Fact>
        Public Sub Pdf_SavesAndLoadsItsPagesAndRefusesABrokenFile()
            Dim pc As New PDFContent()
            pc.AddPage(PdfTests.OcrLine("One"))
            pc.AddPage(PdfTests.OcrLine("Two"))
            Dim target As String = Path.Combine(m_dir, "doc.content")
            File.WriteAllText(target, "old")
            pc.SaveFile(target, True)
            Dim back As PDFContent = PDFContent.LoadFile(target, True)
            Assert.Equal({"One" & vbTab, "Two" & vbTab}, back.GetPageContent().Select(Function(p) p.GetText()).ToArray())
            Assert.Equal(New Rectangle(20, 40, 60, 20), back.GetPageContent()(1).GetWords().Single().GetBounds())
            File.WriteAllBytes(target, {1, 2, 3})
            Assert.ThrowsAny(Of Exception)(Function() PDFContent.LoadFile(target, True))
            Assert.Throws(Of FileNotFoundException)(Function() PDFContent.LoadFile(Path.Combine(m_dir, "none"), True))
        End Sub

        ''' <summary>A layout line: font, -, size, left, top, right, -, -, -, -, bottom, "text" (12 comma fields).</summary>
        Private Shared Function LayoutLine(ByVal left As Integer, ByVal right As Integer, ByVal top As Integer, ByVal text As String) As String
            Return String.Join(",", "'Sans'", "0", "10", left, "90", right, "0", "0", top, "0", "100", "'" & text & "'")
        End Function

        <Fact>
        Public Sub TextBlocks_JoinTheWordsOfALineAndRegisterEachFontOnce()
            Dim lineBreak As String = StringResources.DecodeString(1342540069)
            Dim block As String = StringResources.DecodeString(1342517906)
            Dim handle As New hk.DocumentHandle("PDFAccess.dll")
            Dim parser As New TextBlockParser()
            Dim layout As String = String.Join(lineBreak, LayoutLine(10, 40, 90, "Total"), LayoutLine(41, 60, 90, "due"), LayoutLine(200, 240, 90, "5"), LayoutLine(10, 40, 120, "Net"), "short,line")
            Dim blocks As String = parser.ParseTextBlocks(layout, handle)
            Assert.Equal(String.Concat(Enumerable.Repeat(block, 3)), blocks)
            Assert.Equal(1, handle.dvv())
            parser.SetCancelled(True)
            Assert.Equal(String.Empty, parser.ParseTextBlocks(layout, handle))
        End Sub
    End Class
End Namespace
