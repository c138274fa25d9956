' Holds one page of recognized text plus a word list, each word carrying its text, a character
' offset and a bounding rectangle. A page is built from a packed binary coordinate table with its
' text, from a one-line-per-word string, or read back from the binary format WriteTo produces. The
' last two rebuild the page text by joining the words with trailing spaces. FindTextBounds maps a
' search string to rectangles, relying on WordInfoComparer to order the words by offset.
' SaveToFile and LoadFromFile wrap the same binary format, optionally through GZip.
Imports System.IO
Imports System.IO.Compression

Namespace TelvoTra.DrasaRel
<Serializable()> _
Friend NotInheritable Class OCRContent

#Region "WordInfo class"

    ''' <summary>
    ''' Plain holder for one word; its offset is only meaningful relative to the owning content's
    ''' text.
    ''' </summary>
    <Serializable()> Friend NotInheritable Class WordInfo
        Private _Text As String
        Private _Offset As Integer
        Private _Bounds As Rectangle

        Public Function GetText() As String
            Return _Text
        End Function

        Public Sub SetText(ByVal sText As String)
            _Text = sText
        End Sub

        Public Function GetOffset() As Integer
            Return _Offset
        End Function

        Public Sub SetOffset(ByVal iOffset As Integer)
            _Offset = iOffset
        End Sub

        Public Function GetBounds() As Rectangle
            Return _Bounds
        End Function

        Public Sub SetBounds(ByVal rectBounds As Rectangle)
            _Bounds = rectBounds
        End Sub

    End Class

#End Region

#Region "WordInfoComparer class"

    ''' <summary>
    ''' Mode and direction are fixed at construction unless changed through the setters; the
    ''' parameterless form sorts by coordinates, ascending.
    ''' </summary>
    <Serializable()> Friend NotInheritable Class WordInfoComparer
        Implements IComparer(Of WordInfo)

        Public Enum CompareModeEnum
            CompareText
            CompareCoordinates
            CompareOffsets
        End Enum


        Private _CompareMode As CompareModeEnum
        Private _Ascending As Boolean

        Public Sub New(ByVal compareMode As CompareModeEnum,
         ByVal ascending As Boolean)
            SetCompareMode(compareMode)
            SetAscending(ascending)
        End Sub

        Public Sub New(ByVal compareMode As CompareModeEnum)
            SetCompareMode(compareMode)
            SetAscending(True)
        End Sub

        Public Sub New()
            SetCompareMode(CompareModeEnum.CompareCoordinates)
            SetAscending(True)
        End Sub

        Public Function GetCompareMode() As CompareModeEnum

            Return _CompareMode
        End Function

        Public Sub SetCompareMode(ByVal cm As CompareModeEnum)

            _CompareMode = cm
        End Sub

        Public Function GetAscending() As Boolean

            Return _Ascending
        End Function

        Public Sub SetAscending(ByVal b As Boolean)

            _Ascending = b
        End Sub

        ''' <summary>
        ''' Offsets and coordinates compare by integer difference; text uses String.CompareTo, so it
        ''' follows the current culture.
        ''' </summary>
        Public Function Compare(ByVal x As WordInfo,
         ByVal y As WordInfo) As Integer Implements IComparer(Of WordInfo).Compare

            Dim xtoVal As Integer
            Select Case GetCompareMode()
                Case CompareModeEnum.CompareOffsets
                    xtoVal = x.GetOffset() - y.GetOffset()
                Case CompareModeEnum.CompareText
                    ' Compare the values.
                    xtoVal = x.GetText().CompareTo(y.GetText())

                Case CompareModeEnum.CompareCoordinates
                    ' Compare the values first by Y then by X
                    xtoVal = x.GetBounds().Location.Y - y.GetBounds().Location.Y
                    ' Words count as on the same line when their tops differ by less than a
                    ' quarter of the summed heights: heights 20 and 24 give 11, so tops 100 and
                    ' 108 (difference 8) are then ordered by X.
                    Dim yavgH As Integer = Convert.ToInt32((x.GetBounds().Size().Height + y.GetBounds().Size().Height) / 4)
                    If Math.Abs(xtoVal) < yavgH Then
                        xtoVal = x.GetBounds().Location.X - y.GetBounds().Location.X
                    End If
            End Select
            ' Negating the result reverses any mode.
            If Not Me.GetAscending() Then
                ' Invert value to reverse sort order.
                xtoVal = -xtoVal
            End If

            Return xtoVal
        End Function

    End Class

#End Region

    ''' <summary>
    ''' The same list is returned by GetWords and reordered in place by SortWords, so callers see
    ''' the order change.
    ''' </summary>
    Private m_words As List(Of WordInfo)
    ''' <summary>
    ''' Set only by the table constructor; it is empty after the line-string constructor and left
    ''' unset after stream deserialization.
    ''' </summary>
    Private m_btRawCoordinateInfo As Byte()
    Private m_sText As String

    Public Sub New(ByVal stream As Stream)
        Deserialize(stream)
    End Sub

    ''' <summary>
    ''' Each 12-byte record holds six Int16 values: a 1-based offset into the text, a length, then
    ''' left, top, width and height; 36 bytes yield 3 words.
    ''' </summary>
    Public Sub New(ByVal sText As String, ByVal btRawCoordinateInfo As Byte())
        m_btRawCoordinateInfo = btRawCoordinateInfo
        ' Swaps one table string out so the CR-to-LF step leaves it alone, then restores it; word
        ' texts are cut from this final text, so a bad offset or length throws from Substring.
        sText = sText.Replace(StringTable.GetString(1770448720), StringTable.GetString(1770453502))
        sText = sText.Replace(vbCr, vbLf)
        sText = sText.Replace(StringTable.GetString(1770453502), StringTable.GetString(1770448720))

        m_sText = sText

        m_words = New List(Of WordInfo)()

        Using ms As New MemoryStream(btRawCoordinateInfo)
            Dim nTotalWords As Integer = Convert.ToInt32(ms.Length / 12.0)
            Using br As New BinaryReader(ms)
                For i As Integer = 0 To nTotalWords - 1
                    Dim word As New WordInfo()
                    word.SetOffset(CType(br.ReadInt16(), Integer))
                    word.SetText(sText.Substring(word.GetOffset() - 1, CType(br.ReadInt16(), Integer)))
                    word.SetBounds(New Rectangle(CType(br.ReadInt16(), Integer), CType(br.ReadInt16(), Integer), CType(br.ReadInt16(), Integer), CType(br.ReadInt16(), Integer)))
                    m_words.Add(word)
                Next
                br.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Each non-empty line describes one word, and a line needs at least five fields.
    ''' </summary>
    Public Sub New(ByVal sRawInfo As String)
        m_words = New List(Of WordInfo)
        m_sText = String.Empty
        m_btRawCoordinateInfo = New Byte() {}

        Dim lines() As String = sRawInfo.Split(New String() {StringTable.GetString(1770448720)}, StringSplitOptions.RemoveEmptyEntries)

        For Each line As String In lines
            ' Fields 0 to 3 are left, top, width and height, and field 4 is the word text.
            Dim values As String() = GlobalMembersFuncs.StrUpdate(line).Split(New String() {StringTable.GetString(1770453446)}, 12, StringSplitOptions.None)

            Dim word As New WordInfo()
            ' Offsets here are 0-based positions in the rebuilt text: words "ab" and "cd" get
            ' offsets 0 and 3, and the text becomes "ab cd ".
            word.SetOffset(CType(m_sText.Length, Integer))
            word.SetText(values(4))
            m_sText = m_sText & word.GetText() & " "

            word.SetBounds(New Rectangle(Convert.ToInt32(GlobalMembersFuncs.StrValue(values(0))), Convert.ToInt32(GlobalMembersFuncs.StrValue(values(1))), Convert.ToInt32(GlobalMembersFuncs.StrValue(values(2))), Convert.ToInt32(GlobalMembersFuncs.StrValue(values(3)))))
            m_words.Add(word)
        Next
    End Sub

    Public Function GetText() As String
        Return m_sText
    End Function

    Public Function GetRawCoordinateInfo() As Byte()
        Return m_btRawCoordinateInfo
    End Function

    Public Function GetWords() As List(Of WordInfo)
        Return m_words
    End Function

    ''' <summary>
    ''' An empty pattern, or a pattern not found in the text, returns an empty list; the second case
    ''' still sorts the words by offset.
    ''' </summary>
    Public Function FindTextBounds(ByVal sPattern As String) As List(Of Rectangle)
        Dim lstResults As New List(Of Rectangle)()

        If sPattern.Length > 0 Then
            Dim index As Integer = m_sText.IndexOf(sPattern, 0, StringComparison.CurrentCultureIgnoreCase)
            ' For a single-word pattern found somewhere in the text, every word containing it
            ' (case-insensitive) contributes its own bounds, whatever the text match position.
            If index > -1 AndAlso Not sPattern.Contains(" ") Then
                For Each wi As WordInfo In m_words
                    If wi.GetText().IndexOf(sPattern, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        lstResults.Add(wi.GetBounds())
                    End If
                Next
            Else
                ' The word scan below stops at the first word past the match, so the list must be
                ' ordered by offset.
                SortWords(WordInfoComparer.CompareModeEnum.CompareOffsets, True)

                Do While index > -1
                    Dim i As Integer = 0
                    ' The span is 1-based to match word offsets, and its length covers the whole
                    ' pattern, spaces included.
                    Dim iStartOffset As Integer = index + 1
                    Dim iEndOffset As Integer = index + sPattern.Length
                    Dim rect As Rectangle = Rectangle.Empty
                    Do While i < m_words.Count AndAlso m_words(i).GetOffset() <= iEndOffset
                        ' Keeps words overlapping the match span: with words "hello"(1), "big"(7)
                        ' and "world"(11), the match "big world" at index 6 spans 7..15; "hello"
                        ' ends at 6 and is skipped, and the other two are merged.
                        If m_words(i).GetOffset() + m_words(i).GetText().Length >= iStartOffset Then
                            ' A zero X or Y marks the rectangle as not started. A word lying left
                            ' of and below the current rectangle closes it and starts a new one.
                            If rect.X = 0 Then
                                rect.X = m_words(i).GetBounds().X
                            ElseIf m_words(i).GetBounds().X < rect.X AndAlso m_words(i).GetBounds().Y > rect.Y Then
                                lstResults.Add(rect)
                                rect = Rectangle.Empty
                                rect.X = m_words(i).GetBounds().X
                            Else
                                rect.X = Math.Min(m_words(i).GetBounds().X, rect.X)
                            End If
                            If rect.Y = 0 Then
                                rect.Y = m_words(i).GetBounds().Y
                            Else
                                rect.Y = Math.Min(m_words(i).GetBounds().Y, rect.Y)
                            End If
                            If rect.Height > 0 Then
                                rect.Height = Math.Max(rect.Height, m_words(i).GetBounds().Height)
                            Else
                                rect.Height = m_words(i).GetBounds().Height
                            End If
                            ' Stretches the rectangle to the right edge of the latest word: X 100
                            ' and a word at 150 with width 40 give width 90.
                            rect.Width = m_words(i).GetBounds().Width + m_words(i).GetBounds().Left - rect.Left
                        End If
                        i += 1
                    Loop
                    If Not rect.IsEmpty Then
                        lstResults.Add(rect)
                    End If
                    ' The search resumes after the whole match, so overlapping matches are not
                    ' reported: "aa" in "aaa" matches once.
                    index = m_sText.IndexOf(sPattern, index + sPattern.Length, StringComparison.CurrentCultureIgnoreCase)
                Loop
            End If
        End If
        Return lstResults
    End Function

    Public Sub SortWords(ByVal cmpMode As WordInfoComparer.CompareModeEnum,
     ByVal bAscending As Boolean)

        m_words.Sort(New WordInfoComparer(cmpMode, bAscending))

    End Sub

    ''' <summary>
    ''' Format: an Int32 count, then per word a length-prefixed string and five Int32 values
    ''' (offset, left, top, width, height). The writer is flushed but not disposed, so the stream
    ''' stays open for more data.
    ''' </summary>
    Public Sub WriteTo(ByVal binWr As BinaryWriter)
        binWr.Write(m_words.Count)

        For i As Integer = 0 To m_words.Count - 1
            Dim w As WordInfo = m_words(i)
            binWr.Write(w.GetText())
            binWr.Write(w.GetOffset())
            binWr.Write(w.GetBounds().Left)
            binWr.Write(w.GetBounds().Top)
            binWr.Write(w.GetBounds().Width)
            binWr.Write(w.GetBounds().Height)
            w = Nothing
        Next
        binWr.Flush()
    End Sub

    ''' <summary>
    ''' Mirrors WriteTo, but the stored offset is replaced by the word's position in the rebuilt
    ''' space-joined text; the raw coordinate table is not restored.
    ''' </summary>
    Public Sub ReadFrom(ByVal binRd As BinaryReader)
        Dim nTotalWords As Integer = binRd.ReadInt32()

        m_words = New List(Of WordInfo)()
        m_sText = String.Empty

        For i As Integer = 0 To nTotalWords - 1
            Dim wi As New WordInfo()
            With wi
                .SetText(binRd.ReadString())
                .SetOffset(binRd.ReadInt32())
                .SetBounds(New Rectangle(binRd.ReadInt32(), binRd.ReadInt32(), binRd.ReadInt32(), binRd.ReadInt32()))
                .SetOffset(m_sText.Length)
                m_sText = m_sText & .GetText() & " "
            End With

            m_words.Add(wi)
        Next
    End Sub

    ''' <summary>
    ''' The writer is not disposed, so the caller's stream stays open.
    ''' </summary>
    Private Sub Serialize(ByVal stream As Stream)
        Dim binWr As New BinaryWriter(stream)
        WriteTo(binWr)
    End Sub

    ''' <summary>
    ''' The reader is not disposed, so the stream stays usable and positioned after this content.
    ''' </summary>
    Private Sub Deserialize(ByVal stream As Stream)
        Dim binRd As New BinaryReader(stream)
        ReadFrom(binRd)
    End Sub

    Public Sub SaveToStream(ByVal stream As Stream)
        Serialize(stream)
    End Sub

    Public Sub SaveToFile(ByVal sFileName As String, ByVal bZip As Boolean)
        ' CreateNew throws if the file already exists.
        Using fos As New FileStream(sFileName, FileMode.CreateNew)
            If bZip Then
                ' The GZip stream is closed before the file stream, so the compressed data is
                ' complete on disk.
                Using gz As GZipStream = New GZipStream(fos, CompressionMode.Compress)
                    SaveToStream(gz)
                    gz.Close()
                End Using
            Else
                SaveToStream(fos)
            End If
            fos.Close()
        End Using
    End Sub

    ''' <summary>
    ''' bZip must match how the file was saved; otherwise reading fails or yields garbage counts.
    ''' </summary>
    Public Shared Function LoadFromFile(ByVal sFileName As String, ByVal bZip As Boolean) As OCRContent
        Dim content As OCRContent = Nothing

        Using fs As New FileStream(sFileName, FileMode.Open, FileAccess.Read)
            If bZip Then
                Using gz As GZipStream = New GZipStream(fs, CompressionMode.Decompress)
                    content = New OCRContent(gz)
                End Using
            Else
                content = New OCRContent(fs)
            End If
            fs.Close()
        End Using

        Return content
    End Function

    ''' <summary>
    ''' Reads from the stream's current position in the WriteTo format.
    ''' </summary>
    Public Shared Function FromStream(ByVal stream As Stream) As OCRContent
        Dim content As OCRContent = Nothing

        content = New OCRContent(stream)

        Return content
    End Function

End Class
End Namespace
