' Stores OCR word text with per-word rectangles and maps text matches to word bounds on the page.
' PDFContent holds one OCRContent per page and serializes them as an Int32 page count followed by
' each page's own binary record, optionally wrapped in GZip. An OCRContent is built from
' tab-separated OCR lines, from text plus 12-byte coordinate records, or from that binary record.
' Each path fills the word list and the text that the word offsets index into. FindBounds relies
' on those offsets and reorders the word list when it sorts by offset.
Imports System.Drawing
Imports System.IO
Imports System.IO.Compression
Imports System.Drawing.Bitmap
Imports System.Drawing.Imaging

''' <summary>
''' Pages are written and read in list order, so page order survives a save and load.
''' </summary>
<Serializable()> _
Friend NotInheritable Class PDFContent

    ''' <summary>
    ''' Set by the parameterless constructor or replaced by ReadFromStream; GetPageContent returns
    ''' this same list, so a caller's changes alter what is saved.
    ''' </summary>
    Private m_pageContent As List(Of OCRContent)

    ''' <summary>
    ''' With compressed True the stream is read through a GZipStream whose disposal also closes
    ''' inStream; the flag must match how the data was written, as nothing checks it.
    ''' </summary>
    Public Sub New(ByVal inStream As Stream, ByVal compressed As Boolean)
        If compressed Then
            Using Zipped = New GZipStream(inStream, CompressionMode.Decompress)
                ReadFromStream(Zipped)
            End Using
        Else
            ReadFromStream(inStream)
        End If

    End Sub

    Public Sub New()
        m_pageContent = New List(Of OCRContent)
    End Sub

    Public Function GetPageContent() As List(Of OCRContent)
        Return m_pageContent
    End Function

    ''' <summary>
    ''' ocrText must be in the tab-separated line format parsed by OCRContent's string constructor.
    ''' </summary>
    Public Sub AddPage(ByVal ocrText As String)
        m_pageContent.Add(New OCRContent(ocrText))
    End Sub

    ''' <summary>
    ''' The Int32 page count comes first so ReadFromStream knows how many page records follow.
    ''' </summary>
    Private Sub WriteToStream(ByVal outStream As Stream)
        Dim bw As New BinaryWriter(outStream)
        bw.Write(m_pageContent.Count)
        For i As Integer = 0 To m_pageContent.Count - 1
            m_pageContent(i).SaveToStream(outStream)
        Next
    End Sub

    ''' <summary>
    ''' Every page reads from the same inStream in turn, so each OCRContent must consume exactly its
    ''' own record for the next page to start in the right place.
    ''' </summary>
    Private Sub ReadFromStream(ByVal inStream As Stream)
        Dim br As New BinaryReader(inStream)
        Dim iNumPages As Integer = br.ReadInt32
        m_pageContent = New List(Of OCRContent)

        For pagenbr As Integer = 0 To iNumPages - 1
            m_pageContent.Add(New OCRContent(inStream))
        Next
    End Sub

    ''' <summary>
    ''' Disposing the GZipStream finishes the compressed data and also closes outStream, so with
    ''' compressed True the caller cannot write to that stream afterwards.
    ''' </summary>
    Friend Sub WriteCompressed(ByVal outStream As Stream, ByVal compressed As Boolean)
        If compressed Then
            Using zipped = New GZipStream(outStream, CompressionMode.Compress)
                WriteToStream(zipped)
                zipped.Close()
            End Using
        Else
            WriteToStream(outStream)
        End If
    End Sub

    ''' <summary>
    ''' FileMode.Create overwrites an existing file, unlike OCRContent.SaveToFile, which uses
    ''' CreateNew.
    ''' </summary>
    Friend Sub SaveToFile(ByVal fileName As String, ByVal compressed As Boolean)
        Using fso As New FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.None)
            WriteCompressed(fso, compressed)
            fso.Close()
        End Using
    End Sub

    ''' <summary>
    ''' FileMode.Open throws if the file does not exist; compressed must match the flag used when
    ''' saving.
    ''' </summary>
    Friend Shared Function LoadFromFile(ByVal fileName As String, ByVal compressed As Boolean) As PDFContent
        Dim pdf As PDFContent = Nothing

        Using fso As New FileStream(fileName, FileMode.Open, FileAccess.Read)
            pdf = New PDFContent(fso, compressed)
            fso.Close()
        End Using

        Return pdf
    End Function

    Friend Shared Function FromStream(ByVal inStream As Stream, ByVal compressed As Boolean) As PDFContent
        Return New PDFContent(inStream, compressed)
    End Function

End Class

<Serializable()> _
Friend NotInheritable Class OCRContent

    ''' <summary>
    ''' One recognised word: its text, its character offset into the owning OCRContent's text, and
    ''' its rectangle on the page.
    ''' </summary>
    <Serializable()> _
    Friend NotInheritable Class WordInfo
        Private _Text As String
        Private _Offset As Integer
        Private _Bounds As Rectangle

        Public Sub New()
        End Sub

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

    <Serializable()> _
    Friend NotInheritable Class WordInfoComparer
        Implements IComparer(Of WordInfo)

        Public Enum CompareModeEnum As Integer
            CompareText = 0
            CompareCoordinates = 1
            CompareOffsets = 2
        End Enum

        ''' <summary>
        ''' Set by the constructors; the parameterless one compares coordinates in ascending order.
        ''' </summary>
        Private _CompareMode As CompareModeEnum
        Private _Ascending As Boolean

        Public Sub New(ByVal mode As CompareModeEnum, ByVal ascending As Boolean)
            SetCompareMode(mode)
            SetAscending(ascending)
        End Sub

        Public Sub New(ByVal mode As CompareModeEnum)
            SetCompareMode(mode)
            SetAscending(True)
        End Sub

        Public Sub New()
            SetCompareMode(CompareModeEnum.CompareCoordinates)
            SetAscending(True)
        End Sub

        Public Function GetCompareMode() As CompareModeEnum
            Return _CompareMode
        End Function

        Public Sub SetCompareMode(ByVal mode As CompareModeEnum)
            _CompareMode = mode
        End Sub

        Public Function IsAscending() As Boolean
            Return _Ascending
        End Function

        Public Sub SetAscending(ByVal ascending As Boolean)
            _Ascending = ascending
        End Sub

        ''' <summary>
        ''' A negative result means x sorts first; the descending setting negates the result at the
        ''' end, so every mode flips the same way.
        ''' </summary>
        Public Function Compare(ByVal x As WordInfo, ByVal y As WordInfo) As Integer Implements System.Collections.Generic.IComparer(Of WordInfo).Compare
            Dim iRet As Integer
            Select Case Me.GetCompareMode()
                Case CompareModeEnum.CompareOffsets
                    ' A difference of offsets, so the word earlier in the text sorts first.
                    iRet = x.GetOffset() - y.GetOffset()
                Case CompareModeEnum.CompareText
                    iRet = x.GetText().CompareTo(y.GetText())
                Case CompareModeEnum.CompareCoordinates

                    ' Two words count as being on the same line when their tops differ by less
                    ' than a quarter of their summed heights. Example: heights 20 and 24 give 11;
                    ' tops 100 and 108 differ by 8, so X decides; tops 100 and 112 give -12, so
                    ' the upper word sorts first.
                    Dim toplef As Integer = x.GetBounds().Location.Y - y.GetBounds().Location.Y
                    ' Convert.ToInt32 rounds halves to even, so heights 20 and 22 give 10.5, which
                    ' becomes 10.
                    Dim iMedHeight As Integer = Convert.ToInt32(((x.GetBounds().Size.Height + y.GetBounds().Size.Height) / 4))  'Change this value to suit the random-ness of your coordinates

                    If Math.Abs(toplef) < iMedHeight Then
                        iRet = x.GetBounds().Location.X - y.GetBounds().Location.X
                    Else
                        iRet = toplef
                    End If

            End Select

            If Not Me.IsAscending() Then
                iRet = -iRet
            End If
            Return iRet
        End Function
    End Class

    Public Sub New(ByVal inStream As Stream)
        ReadFromStream(inStream)
    End Sub

    ''' <summary>
    ''' Builds words from 12-byte records of six Int16 values: a 1-based offset, a length, then
    ''' left, top, width and height.
    ''' </summary>
    Public Sub New(ByVal sText As String, ByVal coordinateInfo As Byte())
        m_btRawCoordinateInfo = coordinateInfo
        ' The three replacements turn every CRLF, lone CR and lone LF into CRLF, so "a" CR "b"
        ' CRLF "c" ends with CRLF after "a" and after "b"; record offsets therefore count against
        ' this normalised text.
        sText = sText.Replace(vbCrLf, ControlChars.Lf)
        sText = sText.Replace(ControlChars.Cr, ControlChars.Lf)
        sText = sText.Replace(ControlChars.Lf, vbCrLf)

        m_sText = sText
        m_words = New List(Of WordInfo)
        Using ms = New MemoryStream(coordinateInfo)
            ' The record count is the byte length divided by 12, so 24 bytes give two words.
            Dim ii As Integer = Convert.ToInt32((ms.Length / 12))
            Using br = New BinaryReader(ms)
                For i As Integer = 0 To ii - 1
                    Dim wi As New WordInfo
                    ' The offset stays 1-based, and Substring subtracts one, so offset 1 with
                    ' length 3 takes the first three characters; an offset or length past the end
                    ' of the text throws ArgumentOutOfRangeException.
                    wi.SetOffset(br.ReadInt16)
                    wi.SetText(sText.Substring(wi.GetOffset() - 1, br.ReadInt16))
                    ' VB evaluates the arguments left to right, which matches the left, top,
                    ' width, height order of the record.
                    wi.SetBounds(New Rectangle(br.ReadInt16, br.ReadInt16, br.ReadInt16, br.ReadInt16))
                    m_words.Add(wi)
                Next
                br.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' One word per CRLF-separated line, with blank lines skipped; fields 0 to 3 are left, top,
    ''' width and height, and field 4 is the word text.
    ''' </summary>
    Public Sub New(ByVal ocrText As String)
        m_btRawCoordinateInfo = New Byte() {}
        m_sText = String.Empty
        m_words = New List(Of WordInfo)
        Dim arrWords = ocrText.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        For Each line In arrWords
            line = TextHelper.TrimQuotes(line)
            ' At most 12 fields are split off, and any further tabs stay in the last field; a line
            ' with fewer than five fields throws IndexOutOfRangeException at field 4.
            Dim arrFields = line.Split(New String() {ControlChars.Tab}, 12, StringSplitOptions.None)
            Dim word As New WordInfo
            ' Offsets here are 0-based positions in m_sText, which ends each word with an LF;
            ' words "Hi" and "there" get offsets 0 and 3.
            word.SetOffset(m_sText.Length)
            word.SetText(arrFields(4))
            m_sText &= word.GetText() & ControlChars.Lf
            word.SetBounds(New Rectangle(Convert.ToInt32(TextHelper.ParseDecimal(arrFields(0))), Convert.ToInt32(TextHelper.ParseDecimal(arrFields(1))), Convert.ToInt32(TextHelper.ParseDecimal(arrFields(2))), Convert.ToInt32(TextHelper.ParseDecimal(arrFields(3)))))
            m_words.Add(word)
        Next
    End Sub

    Public Function GetText() As String
        Return m_sText
    End Function

    Public Function GetRawCoordinateInfo() As Byte()
        Return m_btRawCoordinateInfo
    End Function

    ''' <summary>
    ''' SortWords and FindBounds reorder this list in place, so the order seen through GetWords can
    ''' change after a search.
    ''' </summary>
    Private m_words As List(Of WordInfo)
    Public Function GetWords() As List(Of WordInfo)
        Return m_words
    End Function
    ''' <summary>
    ''' Holds the bytes given to the byte constructor, or an empty array after OCR-line parsing;
    ''' ReadFrom never sets it, so it is Nothing for content loaded from a stream.
    ''' </summary>
    Private m_btRawCoordinateInfo As Byte()

    ''' <summary>
    ''' The text that word offsets index into; ReadFrom and the OCR-line constructor rebuild it as
    ''' the words, each followed by LF.
    ''' </summary>
    Private m_sText As String

    ''' <summary>
    ''' Matching is case-insensitive under the current culture; an empty searchText returns an empty
    ''' list.
    ''' </summary>
    Public Function FindBounds(ByVal searchText As String) As List(Of Rectangle)
        Dim lst As New List(Of Rectangle)

        If searchText.Length > 0 Then
            Dim startindex As Integer = m_sText.IndexOf(searchText, 0, StringComparison.CurrentCultureIgnoreCase)
            ' When the text is found and contains no LF, the result gets one rectangle for each
            ' word whose own text contains the whole search string.
            If startindex > -1 AndAlso Not searchText.Contains(ControlChars.Lf) Then
                For Each word As WordInfo In m_words
                    If word.GetText().IndexOf(searchText, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        lst.Add(word.GetBounds())
                    End If
                Next
            Else
                ' Sorting by offset lets the scan below stop at the first word that starts past
                ' the match; it also runs when nothing was found, leaving m_words sorted by
                ' offset.
                Me.SortWords(WordInfoComparer.CompareModeEnum.CompareOffsets, True)

                While startindex > -1
                    Dim iStartWord As Integer = 0
                    ' The match's first and last characters are counted from 1: a match at index
                    ' 10 with length 5 covers 11 to 15, and a word at offset 8 with length 4
                    ' overlaps it because 8 + 4 >= 11.
                    Dim ioStartChar As Integer = startindex + 1
                    Dim ioEndChar As Integer = startindex + searchText.Length
                    ' Values of 0 for X, Y, Width and Height are read below as not yet set, so a
                    ' word at X or Y 0 is treated as if nothing had been merged.
                    Dim bndRever As Rectangle = Rectangle.Empty
                    While iStartWord < m_words.Count AndAlso m_words(iStartWord).GetOffset() <= ioEndChar
                        If m_words(iStartWord).GetOffset() + m_words(iStartWord).GetText().Length >= ioStartChar Then
                            ' The right and bottom edges are captured before X and Y move, so
                            ' growing the rectangle up or left keeps its earlier far edges.
                            ' Example: Y 100 with height 20, merged with a word at Y 95 of height
                            ' 30, gives Y 95 and height max(120, 125) - 95 = 30.
                            Dim iRight As Integer = bndRever.Right
                            Dim iBottom As Integer = bndRever.Bottom
                            If bndRever.X = 0 Then
                                bndRever.X = m_words(iStartWord).GetBounds().X
                            Else
                                If m_words(iStartWord).GetBounds().X < bndRever.X Then
                                    ' A word further left and lower down starts a new
                                    ' rectangle. The one built so far is stored.
                                    If m_words(iStartWord).GetBounds().Y > bndRever.Y Then
                                        lst.Add(bndRever)
                                        bndRever = Rectangle.Empty
                                        bndRever.X = m_words(iStartWord).GetBounds().X
                                    Else
                                        bndRever.X = Math.Min(m_words(iStartWord).GetBounds().X, bndRever.X)
                                    End If
                                End If
                            End If

                            If bndRever.Y = 0 Then
                                bndRever.Y = m_words(iStartWord).GetBounds().Y
                            Else
                                bndRever.Y = Math.Min(m_words(iStartWord).GetBounds().Y, bndRever.Y)
                            End If

                            If bndRever.Height > 0 Then
                                bndRever.Height = Math.Max(iBottom, m_words(iStartWord).GetBounds().Bottom) - bndRever.Y
                            Else
                                bndRever.Height = m_words(iStartWord).GetBounds().Height
                            End If

                            ' The width stretches from the rectangle's left edge to the furthest
                            ' right edge of the words merged so far.
                            If bndRever.Width > 0 Then
                                bndRever.Width = Math.Max(iRight, m_words(iStartWord).GetBounds().Right) - bndRever.Left
                            Else
                                bndRever.Width = m_words(iStartWord).GetBounds().Width + m_words(iStartWord).GetBounds().Left - bndRever.Left
                            End If
                        End If

                        iStartWord += 1
                    End While

                    ' IsEmpty is true only when all four values are 0, so an occurrence that
                    ' overlaps no word adds nothing.
                    If Not bndRever.IsEmpty Then
                        lst.Add(bndRever)
                    End If

                    ' The search resumes after the end of the current match, so overlapping
                    ' occurrences are skipped: "aa" in "aaa" is found only at index 0.
                    startindex = m_sText.IndexOf(searchText, startindex + searchText.Length, StringComparison.CurrentCultureIgnoreCase)
                End While
            End If
        End If

        Return lst
    End Function

    ''' <summary>
    ''' List.Sort is not stable, so words that compare equal may swap places.
    ''' </summary>
    Public Sub SortWords(ByVal mode As WordInfoComparer.CompareModeEnum, ByVal ascending As Boolean)
        m_words.Sort(New WordInfoComparer(mode, ascending))
    End Sub

    ''' <summary>
    ''' Writes an Int32 word count, then for each word a length-prefixed string and five Int32
    ''' values (offset, left, top, width, height), in the order ReadFrom reads them.
    ''' </summary>
    Public Sub WriteTo(ByVal writer As BinaryWriter)
        writer.Write(m_words.Count)
        For i As Integer = 0 To m_words.Count - 1
            With m_words(i)
                writer.Write(.GetText())
                writer.Write(.GetOffset())
                writer.Write(.GetBounds().Left)
                writer.Write(.GetBounds().Top)
                writer.Write(.GetBounds().Width)
                writer.Write(.GetBounds().Height)
            End With
        Next
        writer.Flush()
    End Sub

    Public Sub ReadFrom(ByVal reader As BinaryReader)
        Dim ii As Integer = reader.ReadInt32()
        m_words = New List(Of WordInfo)
        m_sText = String.Empty
        For i As Integer = 0 To ii - 1
            Dim wi As New WordInfo
            With wi
                .SetText(reader.ReadString)
                .SetOffset(reader.ReadInt32)
                .SetBounds(New Rectangle(reader.ReadInt32, reader.ReadInt32, reader.ReadInt32, reader.ReadInt32))
                ' The offset just read is replaced by the word's position in the rebuilt text;
                ' reading it still keeps the stream aligned with the next field.
                .SetOffset(m_sText.Length)
                m_sText &= .GetText() & ControlChars.Lf
            End With
            m_words.Add(wi)
        Next

    End Sub

    Private Sub WriteToStream(ByVal outStream As Stream)
        Dim bw As New BinaryWriter(outStream)
        WriteTo(bw)
    End Sub

    ''' <summary>
    ''' The reader is left undisposed, so inStream stays open for PDFContent to read the next page
    ''' record.
    ''' </summary>
    Private Sub ReadFromStream(ByVal inStream As Stream)
        Dim br As New BinaryReader(inStream)
        ReadFrom(br)
    End Sub

    Public Sub SaveToStream(ByVal outStream As Stream)
        WriteToStream(outStream)
    End Sub

    ''' <summary>
    ''' FileMode.CreateNew throws an IOException if the file already exists; with compressed True
    ''' the file holds one GZip stream over the record.
    ''' </summary>
    Public Sub SaveToFile(ByVal fileName As String, ByVal compressed As Boolean)
        Using off = New FileStream(fileName, FileMode.CreateNew)
            If compressed Then
                Using zipped = New GZipStream(off, CompressionMode.Compress)
                    SaveToStream(zipped)
                    zipped.Close()
                End Using
            Else
                SaveToStream(off)
            End If
            off.Close()
        End Using
    End Sub

    ''' <summary>
    ''' compressed must match how the file was written, since the data is not checked for it.
    ''' </summary>
    Public Shared Function LoadFromFile(ByVal fileName As String, ByVal compressed As Boolean) As OCRContent
        Dim off As OCRContent = Nothing

        Using offfs = New FileStream(fileName, FileMode.Open, FileAccess.Read)
            If compressed Then
                Using Zipped As New GZipStream(offfs, CompressionMode.Decompress)
                    off = New OCRContent(Zipped)
                End Using
            Else
                off = New OCRContent(offfs)
            End If
            offfs.Close()
        End Using

        Return off
    End Function

    Public Shared Function LoadFromStream(ByVal inStream As Stream) As OCRContent
        Return New OCRContent(inStream)
    End Function


End Class
