' Holds the OCR result for one page as text plus a list of words, each with a character offset
' into that text and a bounding rectangle, and finds the rectangles that cover a searched string.
' Words come from three sources: a packed buffer of 12 bytes per word laid over the page text,
' tab-separated formatted lines, or a binary stream written by WriteWords. The nested comparer
' orders words by text, offset or reading position, and SortWords applies it in place to the
' shared word list. FindRectangles re-sorts that list by offset before merging, so any earlier
' ordering is lost. SaveFile and LoadFile wrap the same binary layout, optionally gzip-compressed.
Imports TelvoTra.Utils
Imports System.IO
Imports System.Drawing
Imports System.Collections.Generic

Namespace FTR

<Serializable()> _
Friend NotInheritable Class OCRContent

    ''' <summary>
    ''' Text is the word as it appears in the page text, Offset its zero-based start position in
    ''' that text, and Bounds its rectangle in page coordinates.
    ''' </summary>
    <Serializable()> _
    Friend NotInheritable Class WordInfo
        Private _Text As String
        Private _Offset As Integer
        Private _Bounds As Rectangle

        Public Function GetText() As String
            Return _Text
        End Function

        Public Sub SetText(ByVal value As String)
            _Text = value
        End Sub

        Public Function GetOffset() As Integer
            Return _Offset
        End Function

        Public Sub SetOffset(ByVal value As Integer)
            _Offset = value
        End Sub

        Public Function GetBounds() As Rectangle
            Return _Bounds
        End Function

        Public Sub SetBounds(ByVal value As Rectangle)
            _Bounds = value
        End Sub

    End Class

    ''' <summary>
    ''' Orders words by the key chosen by the compare mode. Descending order comes from negating the
    ''' ascending result, so one Compare serves both directions. The parameterless constructor picks
    ''' ascending reading order.
    ''' </summary>
    <Serializable()> _
    Friend NotInheritable Class WordInfoComparer
        Implements IComparer(Of WordInfo)

        Public Enum CompareModeEnum
            CompareText
            CompareCoordinates
            CompareOffsets
        End Enum

        Private _CompareMode As CompareModeEnum
        Private _Ascending As Boolean

        Public Sub New(ByVal mode As CompareModeEnum, ByVal asc As Boolean)
            Me.SetCompareMode(mode)
            Me.SetAscending(asc)
        End Sub

        Public Sub New(ByVal mode As CompareModeEnum)
            Me.SetCompareMode(mode)
            Me.SetAscending(True)
        End Sub

        Public Sub New()
            Me.SetCompareMode(CompareModeEnum.CompareCoordinates)
            Me.SetAscending(True)
        End Sub

        Public Function GetCompareMode() As CompareModeEnum
            Return _CompareMode
        End Function

        Public Sub SetCompareMode(ByVal value As CompareModeEnum)
            _CompareMode = value
        End Sub

        Public Function GetAscending() As Boolean
            Return _Ascending
        End Function

        Public Sub SetAscending(ByVal value As Boolean)
            _Ascending = value
        End Sub

        Public Function Compare(ByVal x As WordInfo, ByVal y As WordInfo) As Integer Implements System.Collections.Generic.IComparer(Of Global.TelvoTra.FTR.OCRContent.WordInfo).Compare
            Dim nResult As Integer
            Select Case Me.GetCompareMode()
                Case CompareModeEnum.CompareOffsets
                    ' The offset difference is the key itself: offsets 40 and 12 give 28, so the
                    ' word at 40 sorts after.
                    nResult = x.GetOffset() - y.GetOffset()
                Case CompareModeEnum.CompareText
                    ' String.CompareTo compares using the current culture.
                    nResult = x.GetText().CompareTo(y.GetText())
                Case CompareModeEnum.CompareCoordinates
                    ' Two words count as on one line when their tops differ by less than a quarter
                    ' of their summed heights, which is half their average height; then X decides,
                    ' otherwise the vertical difference does. Heights 20 and 22 give 42/4 = 10.5,
                    ' which Convert.ToInt32 rounds to even as 10, so tops 100 and 108 (difference
                    ' 8) are ordered by X, while tops 100 and 112 are ordered by Y.
                    Dim vert As Integer = x.GetBounds().Location.Y - y.GetBounds().Location.Y
                    Dim nCharacterHEight As Integer = Convert.ToInt32((x.GetBounds().Size.Height + y.GetBounds().Size.Height) / 4)

                    If Math.Abs(vert) < nCharacterHEight Then
                        nResult = x.GetBounds().Location.X - y.GetBounds().Location.X
                    Else
                        nResult = vert
                    End If
            End Select

            ' Negating flips every sign and reverses the order, while zero stays zero, so equal
            ' words stay equal.
            If Not Me.GetAscending() Then
                nResult = -1 * nResult
            End If
            Return nResult
        End Function
    End Class

    ''' <summary>
    ''' m_sText is the text that word offsets index into; m_btRawCoordinateInfo keeps the buffer
    ''' passed in, is an empty array for formatted input, and stays Nothing after loading from a
    ''' stream.
    ''' </summary>
    Private m_words As List(Of WordInfo)
    Private m_btRawCoordinateInfo As Byte()
    Private m_sText As String


    ''' <summary>
    ''' Reads the WriteWords layout from the stream's current position.
    ''' </summary>
    Public Sub New(ByVal s As Stream)
        Me.ReadWords(s)
    End Sub

    ''' <summary>
    ''' Builds words from page text plus a buffer of six little-endian Int16 values per word:
    ''' one-based start offset, length, left, top, width and height.
    ''' </summary>
    Public Sub New(ByVal sText As String, ByVal btRawCoordinateInfo As Byte())
        m_btRawCoordinateInfo = btRawCoordinateInfo
        ' All line endings become CRLF (CRLF and lone CR first collapse to LF, then each LF
        ' expands), and the buffer's offsets and lengths are applied to this normalized text, not
        ' to the text passed in.
        Dim sFormattedText As String = sText.Replace(vbCrLf, vbLf)
        sFormattedText = sFormattedText.Replace(ControlChars.Cr, ControlChars.Lf)
        sFormattedText = sFormattedText.Replace(vbLf, vbCrLf)
        m_sText = sFormattedText

        m_words = New List(Of WordInfo)
        Using msr As MemoryStream = New MemoryStream(btRawCoordinateInfo)
            ' The record count is byte length / 12 rounded by Convert.ToInt32: 30 bytes give 2
            ' records and the last 6 bytes are ignored, while 42 bytes round to 4, and the fourth
            ' read throws and ends the loop through the catch below.
            Dim bufferLen As Integer = Convert.ToInt32(msr.Length / 12)
            Dim wi As WordInfo
            Dim i As Integer = 0

            Using br As BinaryReader = New BinaryReader(msr)
                Try

                    For i = 0 To bufferLen - 1
                        wi = New WordInfo()
                        ' Stored offsets are one-based; subtracting 1 makes them zero-based for
                        ' Substring.
                        Dim nOffset As Integer = Convert.ToInt32(br.ReadInt16()) - 1
                        Dim nLen As Integer = Convert.ToInt32(br.ReadInt16())
                        wi.SetBounds(New Rectangle(br.ReadInt16(), br.ReadInt16(), br.ReadInt16(), br.ReadInt16()))
                        wi.SetOffset(nOffset)
                        wi.SetText(sFormattedText.Substring(nOffset, nLen))
                        m_words.Add(wi)
                    Next i
                Catch exc As Exception
                    ' Any read or Substring failure, such as the end of the buffer or an offset or
                    ' length outside the text, logs the record index and its byte position i*12
                    ' and returns. The words already added and the text stay set.
                    AppLogger.Logger.LogMessage(1, "Error reading coordinate information at position {0}/{1}: {2}", i, i * 12, exc)
                    Return
                End Try
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Parses CRLF-separated lines, dropping empty ones; each line is quote-trimmed and split on
    ''' tabs into at most 12 fields. Fields 0 to 3 are left, top, width and height, parsed as
    ''' numbers and rounded to integers, and field 4 is the word. The page text is rebuilt as every
    ''' word followed by a tab, and each offset is the text length before that word is appended:
    ''' words Total and 12 give Total&lt;tab&gt;12&lt;tab&gt; with offsets 0 and 6.
    ''' </summary>
    Public Sub New(ByVal sFormattedText As String)
        m_words = New List(Of WordInfo)
        m_sText = String.Empty
        m_btRawCoordinateInfo = New Byte() {}

        For Each s As String In sFormattedText.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim data As String() = TextHelper.TrimQuotes(s).Split(New String() {vbTab}, 12, StringSplitOptions.None)
            Dim wi As WordInfo = New WordInfo()
            wi.SetOffset(m_sText.Length)
            wi.SetText(data(4))
            m_sText &= wi.GetText() & vbTab
            wi.SetBounds(New Rectangle(Convert.ToInt32(TextHelper.ParseDouble(data(0))), Convert.ToInt32(TextHelper.ParseDouble(data(1))), Convert.ToInt32(TextHelper.ParseDouble(data(2))), Convert.ToInt32(TextHelper.ParseDouble(data(3)))))
            m_words.Add(wi)
        Next
    End Sub

    Public Function GetText() As String
        Return m_sText
    End Function

    ''' <summary>
    ''' Returns the stored array reference itself.
    ''' </summary>
    Public Function GetRawCoordinateInfo() As Byte()
        Return m_btRawCoordinateInfo
    End Function

    ''' <summary>
    ''' Returns the live list, so sorting or editing it changes this object.
    ''' </summary>
    Public Function GetWords() As List(Of WordInfo)
        Return m_words
    End Function


    ''' <summary>
    ''' Returns rectangles for each case-insensitive occurrence of data in the page text; an empty
    ''' search or no match gives an empty list. Without a tab, every word whose own text contains
    ''' data adds its bounds, so a match that crosses word boundaries gives no rectangles. With a
    ''' tab, the words overlapping each occurrence are merged into rectangles.
    ''' </summary>
    Public Function FindRectangles(ByVal data As String) As List(Of Rectangle)
        Dim rects As List(Of Rectangle) = New List(Of Rectangle)
        If data.Length > 0 Then
            Dim nIndex As Integer = m_sText.IndexOf(data, 0, StringComparison.CurrentCultureIgnoreCase)
            If nIndex > -1 AndAlso Not data.Contains(vbTab) Then
                'checked for a single word
                For Each wi As WordInfo In m_words
                    If wi.GetText().IndexOf(data, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        rects.Add(wi.GetBounds())
                    End If
                Next
            Else
                ' The overlap scan below needs words in offset order so it can stop at the first
                ' word past the match; this order stays in m_words after the call.
                SortWords(WordInfoComparer.CompareModeEnum.CompareOffsets, True)

                While nIndex > -1
                    'skip the words whose offset is smaller then offset of text we are looking for 
                    Dim i As Integer = 0
                    ' A word is merged when it starts at or before the match end and ends at or
                    ' after one past the match start. Searching Total<tab>12 in Total<tab>12<tab>
                    ' gives nIndex 0, minOff 1 and maxOff 8: Total (0 to 5) and 12 (6 to 8) both
                    ' qualify.
                    Dim minOff As Integer = nIndex + 1
                    Dim maxOff = nIndex + data.Length
                    Dim currentRectangle As Rectangle = Rectangle.Empty
                    While i < m_words.Count AndAlso m_words(i).GetOffset() <= maxOff
                        If m_words(i).GetOffset() + m_words(i).GetText().Length >= minOff Then
                            ' Right and bottom are captured before X and Y change, so the new
                            ' width and height extend from the edges already reached.
                            Dim iRight As Integer = currentRectangle.Right
                            Dim iBottom As Integer = currentRectangle.Bottom

                            ' A zero X, Y, height or width counts as not yet set, so the first
                            ' merged word supplies that value.
                            If currentRectangle.X = 0 Then
                                currentRectangle.X = m_words(i).GetBounds().X
                            Else
                                If m_words(i).GetBounds().X < currentRectangle.X Then
                                    ' A word that lies both further left and lower than the
                                    ' rectangle stores the finished rectangle and starts a new
                                    ' one.
                                    If m_words(i).GetBounds().Y > currentRectangle.Y Then
                                        rects.Add(currentRectangle)
                                        currentRectangle = Rectangle.Empty
                                        currentRectangle.X = m_words(i).GetBounds().X
                                    Else
                                        currentRectangle.X = Math.Min(m_words(i).GetBounds().X, currentRectangle.X)
                                    End If
                                Else
                                    currentRectangle.X = Math.Min(m_words(i).GetBounds().X, currentRectangle.X)
                                End If
                            End If

                            If currentRectangle.Y = 0 Then
                                currentRectangle.Y = m_words(i).GetBounds().Y
                            Else
                                currentRectangle.Y = Math.Min(m_words(i).GetBounds().Y, currentRectangle.Y)
                            End If

                            ' Height runs from the smallest top to the lowest bottom seen so far.
                            If currentRectangle.Height > 0 Then
                                currentRectangle.Height = Math.Max(iBottom, m_words(i).GetBounds().Bottom) - currentRectangle.Y
                            Else
                                currentRectangle.Height = m_words(i).GetBounds().Height
                            End If

                            ' Width reaches to the furthest right edge of the words merged so far.
                            ' Rectangle X 100 with a word at Left 180 and Width 40 gives width 120.
                            If currentRectangle.Width > 0 Then
                                currentRectangle.Width = Math.Max(iRight, m_words(i).GetBounds().Right) - currentRectangle.Left
                            Else
                                ' The first width is the word's right edge minus the rectangle's
                                ' left, which equals the word's width when X came from this word.
                                currentRectangle.Width = m_words(i).GetBounds().Width + m_words(i).GetBounds().Left - currentRectangle.Left
                            End If
                        End If
                        i = i + 1
                    End While
                    ' Adds the last or only rectangle of this occurrence; rectangles closed inside
                    ' the loop were added when a new line began.
                    If Not currentRectangle.IsEmpty Then
                        rects.Add(currentRectangle)
                    End If
                    ' The next search starts right after this match, so overlapping occurrences
                    ' are skipped: a match at 0 of length 8 resumes at 8.
                    nIndex = m_sText.IndexOf(data, nIndex + data.Length, StringComparison.CurrentCultureIgnoreCase)

                End While

            End If

        End If

        Return rects
    End Function

    ''' <summary>
    ''' List.Sort is not stable, so words that compare equal may change their relative order.
    ''' </summary>
    Public Sub SortWords(ByVal mode As WordInfoComparer.CompareModeEnum, ByVal bAscending As Boolean)
        m_words.Sort(New WordInfoComparer(mode, bAscending))
    End Sub

    ''' <summary>
    ''' The writer is not disposed, so the stream stays open for further writes by the caller.
    ''' </summary>
    Private Sub WriteWords(ByVal s As Stream)
        Dim bw As BinaryWriter = New BinaryWriter(s)
        WriteWords(bw)
    End Sub

    ''' <summary>
    ''' Layout is an Int32 word count, then for each word a length-prefixed string, an Int32 offset
    ''' and Int32 left, top, width and height; ReadWords reads the same order. Flush pushes the
    ''' bytes to the stream before callers close or compress it.
    ''' </summary>
    Public Sub WriteWords(ByVal bw As BinaryWriter)
        bw.Write(m_words.Count)
        For i As Integer = 0 To m_words.Count - 1
            Dim wi = m_words(i)
            bw.Write(wi.GetText())
            bw.Write(wi.GetOffset())
            bw.Write(wi.GetBounds().Left)
            bw.Write(wi.GetBounds().Top)
            bw.Write(wi.GetBounds().Width)
            bw.Write(wi.GetBounds().Height)
        Next
        bw.Flush()
    End Sub


    ''' <summary>
    ''' Reads the WriteWords layout. The stored offset is read to advance the stream, then replaced
    ''' by the word's position in a text rebuilt as each word plus a tab, as in the formatted-text
    ''' constructor.
    ''' </summary>
    Public Sub ReadWords(ByVal bw As BinaryReader)
        Dim cnt As Integer = bw.ReadInt32()
        m_words = New List(Of WordInfo)
        m_sText = String.Empty
        For i As Integer = 0 To cnt - 1
            Dim wi As New WordInfo()
            With wi
                .SetText(bw.ReadString())
                .SetOffset(bw.ReadInt32())
                .SetBounds(New Rectangle(bw.ReadInt32(), bw.ReadInt32(), bw.ReadInt32(), bw.ReadInt32()))

                .SetOffset(m_sText.Length)
                m_sText &= .GetText() & vbTab
            End With

            m_words.Add(wi)
        Next
    End Sub


    ''' <summary>
    ''' The reader is not disposed, so the stream stays open, which lets PDFContent read several
    ''' pages in a row from one stream.
    ''' </summary>
    Private Sub ReadWords(ByVal s As Stream)
        Dim bw As BinaryReader = New BinaryReader(s)
        ReadWords(bw)
    End Sub


    Public Sub SaveTo(ByVal s As Stream)
        WriteWords(s)
    End Sub


    ''' <summary>
    ''' FileMode.CreateNew makes this throw if the file already exists. With compression, closing
    ''' the gzip stream before the file writes the remaining compressed data and the gzip footer.
    ''' </summary>
    Public Sub SaveFile(ByVal sPath As String, ByVal bZipped As Boolean)
        Using fs As FileStream = New FileStream(sPath, FileMode.CreateNew)
            If bZipped Then
                Using gzos As Compression.GZipStream = New Compression.GZipStream(fs, Compression.CompressionMode.Compress)
                    SaveTo(gzos)
                    gzos.Close()
                End Using
            Else
                SaveTo(fs)
            End If

            fs.Close()
        End Using
    End Sub


    ''' <summary>
    ''' bZipped must match how the file was written; any read failure propagates to the caller.
    ''' </summary>
    Public Shared Function LoadFile(ByVal sPath As String, ByVal bZipped As Boolean) As OCRContent
        Dim oc As OCRContent = Nothing
        Using fs As FileStream = New FileStream(sPath, FileMode.Open, FileAccess.Read)
            If bZipped Then
                Using gzis As Compression.GZipStream = New Compression.GZipStream(fs, Compression.CompressionMode.Decompress)
                    oc = New OCRContent(gzis)
                End Using
            Else
                oc = New OCRContent(fs)
            End If

            fs.Close()
        End Using
        Return oc
    End Function


    ''' <summary>
    ''' Reads from the stream's current position and leaves the stream open.
    ''' </summary>
    Public Shared Function FromStream(ByVal s As Stream) As OCRContent
        Return New OCRContent(s)
    End Function

End Class
End Namespace
