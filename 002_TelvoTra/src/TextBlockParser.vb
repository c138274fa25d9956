''' <summary>
''' Turns a layout text of comma-separated records into merged text blocks. ParseTextBlocks splits
''' the layout into lines and shields commas inside quotes with ProtectQuotedCommas, so each line
''' splits cleanly into twelve fields; RestoreQuotedCommas then restores the commas in the fields
''' that are kept. For each record it looks up or creates a page on the DocumentHandle by the
''' record's first field and calls duz when the third field changes. It then either appends a new
''' TextBlock or extends the previous one. The collected blocks are written back as one formatted
''' string, and a flag set through SetCancelled stops the work between lines.
''' </summary>
Friend NotInheritable Class TextBlockParser
    ''' <summary>
    ''' Read once at the start of each layout line in ParseTextBlocks; when it is true, the parse
    ''' returns an empty string.
    ''' </summary>
    Private _cancelled As Boolean

    Public Sub New()
        SetCancelled(False)
    End Sub

    Public Function IsCancelled() As Boolean
        Return _cancelled
    End Function

    Public Sub SetCancelled(ByVal value As Boolean)
        _cancelled = value
    End Sub

    ''' <summary>
    ''' Walks the line one character at a time and flips the in-quotes state at every quote mark. A
    ''' comma between quotes is replaced by a decoded marker string, and every other character,
    ''' quotes included, is copied unchanged. An unbalanced quote causes every later comma on the
    ''' line to be replaced.
    ''' </summary>
    Private Function ProtectQuotedCommas(ByVal LayoutLine As String) As String
        Dim NewLayoutString As String = String.Empty
        Dim IsInsideQuotes As Boolean = False
        For j As Integer = 0 To LayoutLine.Length - 1
            Dim CurrentChar As Char = LayoutLine(j)
            If CurrentChar = ControlChars.Quote Then
                IsInsideQuotes = Not IsInsideQuotes
            End If

            If IsInsideQuotes AndAlso CurrentChar.Equals(","c) Then
                NewLayoutString += StringResources.DecodeString(1342517683)
            Else
                NewLayoutString += LayoutLine.Chars(j)
            End If
        Next
        Return NewLayoutString
    End Function

    ''' <summary>
    ''' Reverses ProtectQuotedCommas by replacing every marker with the second decoded string; it is
    ''' applied only after the split, to the fields that are kept.
    ''' </summary>
    Private Function RestoreQuotedCommas(ByVal NewLayoutString As String) As String
        Return NewLayoutString.Replace(StringResources.DecodeString(1342517683), StringResources.DecodeString(1342564168))
    End Function

    Public Function ParseTextBlocks(ByVal TemplateLayout As String, ByVal Template As DocumentHandle) As String
        Dim FontConverter As System.ComponentModel.TypeConverter = System.ComponentModel.TypeDescriptor.GetConverter(GetType(System.Drawing.Font))
        Dim ClipBoard As System.Drawing.Font = Nothing
        Dim KeyWordFont As System.Drawing.Font = Nothing
        Dim svgCode As String = String.Empty
        Dim StartX As Integer = 0
        Dim AddNextBuff As Boolean = False
        Dim HorIncrement As Double = 0
        Dim PrintableObjects As New List(Of TextBlock)
        Dim MySplitChar() As Char = {","c}
        Dim LayoutLine As String = String.Empty
        Dim LastFontName As String = String.Empty
        Dim StartY As Double = 0
        Dim LastWidth As Double = 0
        Dim PagePos As Integer = 0
        ' Upper bound of the page scan below, which addresses pages from 1 to this count.
        Dim TotalPage As Integer = Template.dvv()
        Dim idPage As Integer = 0
        Dim frmPageIds As New List(Of Integer)
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342517665), TotalPage.ToString)
        Try
            ' Empty lines are dropped, and the same decoded separator is appended after each block
            ' in the output.
            Dim xlinii() As String = TemplateLayout.Split(New String() {StringResources.DecodeString(1342540069)}, StringSplitOptions.RemoveEmptyEntries)

            For Each Line As String In xlinii
                AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342517653), Line)
                If IsCancelled() Then
                    Return String.Empty
                End If

                Line = ProtectQuotedCommas(Line) 'pt virgula nu mai aparea in continutul liniei layout
                ' A limit of 12 keeps any further commas inside the last field, which holds the
                ' text; lines yielding fewer than 12 fields are skipped entirely.
                Dim bufArray() As String = Line.Split(MySplitChar, 12)
                If bufArray.GetLength(0) = 12 Then
                    LayoutLine = TextHelper.TrimQuotes(RestoreQuotedCommas(bufArray(0)))
                    StartY = TextHelper.ParseDouble(bufArray(2))
                    ' idPage and LastFontName persist across lines, so consecutive records with
                    ' the same first field reuse the page already selected without scanning again.
                    If LayoutLine.Equals(LastFontName) = False Then
                        LastWidth = 0
                        idPage = 0
                        For PagePos = 1 To TotalPage
                            idPage = Template.dwp(PagePos)
                            Template.dzz(idPage)
                            If LayoutLine.Equals(Template.dwa()) Then
                                LastFontName = LayoutLine
                                Exit For
                            End If
                            idPage = 0
                        Next
                    End If
                    ' When the page scan finds no match, the ids created earlier in this call by
                    ' dut are tried next. Only if none of them matches is a new one created and
                    ' remembered in frmPageIds.
                    If idPage = 0 Then
                        For PagePos = 0 To frmPageIds.Count - 1
                            idPage = frmPageIds(PagePos)
                            If Template.dzz(idPage) = 0 Then
                                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342517645))
                            Else
                                AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342517866), idPage.ToString)
                            End If

                            If LayoutLine.Equals(Template.dwa()) Then
                                LastFontName = LayoutLine
                                Exit For
                            End If
                            idPage = 0
                        Next
                        If idPage = 0 Then
                            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342517830), LayoutLine, LastFontName)
                            idPage = Template.dut(LayoutLine, 0)
                            If idPage > 0 Then
                                AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342517762), LayoutLine)
                                frmPageIds.Add(idPage)
                                Template.dzz(idPage)
                                LastFontName = LayoutLine
                            Else
                                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342518013), LayoutLine)
                            End If
                        End If
                    End If
                    Dim drname As Integer
                    ' LastWidth holds the last value passed to duz, so duz is called only when the
                    ' third field changes. It is reset to 0 on a name change, which forces a new
                    ' call unless the value is 0.
                    If StartY <> LastWidth Then
                        drname = Template.duz(StartY)
                        If drname = 0 Then
                            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342517981))
                        End If
                        LastWidth = StartY
                    End If

                    ' Example: if dxy returns 10.6, it floors to 10, giving an increment of about
                    ' 7 that serves as the merge tolerance below.
                    HorIncrement = Math.Floor(Template.dxy(StringResources.DecodeString(1342540520))) * 0.7F

                    AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342517949), HorIncrement.ToString)

                    Dim buff As TextBlock

                    ' Width and height are differences of field pairs; for example, fields 3 and 5
                    ' at 100 and 160 give a width of 60.
                    buff.Left = TextHelper.ParseDouble(bufArray(3))
                    buff.Top = TextHelper.ParseDouble(bufArray(8))
                    buff.Width = TextHelper.ParseDouble(bufArray(5)) - TextHelper.ParseDouble(bufArray(3))
                    buff.Height = TextHelper.ParseDouble(bufArray(10)) - TextHelper.ParseDouble(bufArray(4))
                    buff.Text = TextHelper.TrimQuotes(RestoreQuotedCommas(bufArray(11).ToString))

                    ' Records with empty text add nothing to the output.
                    If buff.Text.Length > 0 Then
                        ' A zero height is replaced by a negative estimate of twice the average
                        ' character width; for example, width 60 with 5 characters gives -24.
                        If buff.Height = 0 Then
                            Dim HeightRow As Double = (buff.Width / buff.Text.Length * 2)
                            buff.Height = -TextHelper.ParseDouble(HeightRow.ToString)
                        End If

                        AddNextBuff = False

                        ' StartX counts the blocks in PrintableObjects, so StartX - 1 indexes the
                        ' last one, and the first record always starts a block.
                        If StartX = 0 Then
                            AddNextBuff = True
                        Else
                            ' A new block starts when either text touches the decoded marker at
                            ' the joint, when the top differs, or when the gap after the previous
                            ' right edge exceeds HorIncrement. It also starts when that edge lies
                            ' past the new left by more than twice HorIncrement. With a previous
                            ' Left of 100, Width of 60 and HorIncrement of 7, a record at Left 165
                            ' is merged, while one at Left 170 starts a new block.
                            Dim txAvgWidth As Double = HorIncrement * 2

                            'Coord inceput necontinut diferit sau Stil diferit
                            AddNextBuff = buff.Text.Substring(0, 1).Equals(StringResources.DecodeString(1342540520)) Or PrintableObjects(StartX - 1).Text.EndsWith(StringResources.DecodeString(1342540520)) Or PrintableObjects(StartX - 1).Left + PrintableObjects(StartX - 1).Width + HorIncrement < buff.Left Or PrintableObjects(StartX - 1).Left + PrintableObjects(StartX - 1).Width > buff.Left + txAvgWidth Or Not (PrintableObjects(StartX - 1).Top = buff.Top)
                        End If

                        If AddNextBuff Then
                            StartX += 1
                            PrintableObjects.Add(buff)
                        Else
                            ' TextBlock is a structure, so the item read from the list is a copy
                            ' and must be stored back for the merge to take effect.
                            Dim SearchData As TextBlock = PrintableObjects(StartX - 1)
                            ' The merged block keeps its left edge and stretches to the right edge
                            ' of the new record. Its height takes the larger of the two values,
                            ' and the texts are joined with no separator.
                            SearchData.Width = buff.Left + buff.Width - SearchData.Left
                            SearchData.Height = Math.Max(buff.Height, SearchData.Height)
                            SearchData.Text = SearchData.Text & buff.Text
                            PrintableObjects(StartX - 1) = SearchData
                        End If
                    End If
                End If
            Next

            ' Reuses the parameter to build the result, with one formatted record per block in
            ' list order.
            TemplateLayout = String.Empty
            For Each item As TextBlock In PrintableObjects
                TemplateLayout += String.Format(StringResources.DecodeString(1342517906), item.Left, item.Top, item.Width, item.Height, item.Text, StringResources.DecodeString(1342540069))
            Next

        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342518137), ex.ToString)
            ' After a failure, an empty string is returned.
            TemplateLayout = String.Empty
        End Try

        ' If the parse was cancelled partway, an empty string has already been returned above
        ' instead.
        Return TemplateLayout
    End Function

    ''' <summary>
    ''' Holds one output record; because it is a value type, list entries are replaced rather than
    ''' edited in place.
    ''' </summary>
    Private Structure TextBlock
        Public Left As Double
        Public Top As Double
        Public Width As Double
        Public Height As Double
        Public Text As String
    End Structure
End Class
