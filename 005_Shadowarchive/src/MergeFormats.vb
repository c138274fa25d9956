Imports System.Runtime.Serialization

''' <summary>
''' Resolves serialized types by assembly and type name
''' </summary>
Friend NotInheritable Class AssemblyTypeBinder
    Inherits SerializationBinder

    ''' <summary>
    ''' Type.GetType returns Nothing instead of throwing when the combined name cannot be resolved,
    ''' so this binder can hand back Nothing.
    ''' </summary>
    Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
        Dim typeToDeserialize As Type = Nothing
        typeToDeserialize = Type.GetType(String.Format(StringTable.GetString(1423603480), typeName, assemblyName))
        Return typeToDeserialize
    End Function
End Class

''' <summary>
''' Turns comma separated OCR line records into merged word positions. CancelRequested can be set
''' from outside to stop ParseText between records.
''' </summary>
Friend NotInheritable Class TextLineParser
    Dim mCancelRequested As Boolean
    Sub New()
        CancelRequested(False)
    End Sub
    Public Function CancelRequested() As Boolean
        Return mCancelRequested
    End Function
    Public Sub CancelRequested(value As Boolean)
        mCancelRequested = value
    End Sub
    ''' <summary>
    ''' Masks commas inside double quotes so the field split does not break a quoted value, e.g.
    ''' "a,b",1 becomes "a(CMA)b",1. Each quote toggles the state, so after an unbalanced quote
    ''' every later comma is masked.
    ''' </summary>
    Private Function RemoveCommasFromFormat(rStr As String) As String
        Dim rVal As String = String.Empty
        Dim QMatch As Boolean = False
        For Index = 0 To rStr.Length - 1
            Dim Testchar = rStr(Index)
            If Testchar = Chr(34) Then QMatch = Not QMatch
            If QMatch AndAlso Testchar.Equals(","c) Then       ' Found a comma inside quotes
                rVal &= "(CMA)"
            Else
                rVal &= rStr(Index)
            End If
        Next
        Return rVal
    End Function
    Private Function PutBackCommas(str As String) As String
        Return str.Replace("(CMA)", ",")
    End Function
    Public Function ParseText(rFormat As String, ByVal rDocument As PdfEngine) As String
        ' Extracts fields from the rFormat and returns the merged word positions
        Dim calcPos As Double = 0
        Dim Fields As New List(Of TextSegment)
        Dim FieldDelimiter() As Char = New Char(0) {","c}
        Dim Params() As Char = FieldDelimiter
        Dim LastPageId As String = String.Empty
        Dim CurrentLineTop As Double = 0
        Dim pgNum As Integer = 0
        Dim PageCount As Integer = rDocument.fkn()
        Dim topPg As Integer = 0
        Dim pgList As New List(Of Integer)
        AppContext.Log.LogMessage(2, "PageCount = {0}", PageCount.ToString)
        Try
            Dim tokens As String() = rFormat.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            For Each Token As String In tokens
                AppContext.Log.LogMessage(3, "Token = {0}", Token)

                ' Cancelling returns an empty string and discards the words gathered so far.
                If CancelRequested() Then Return String.Empty
                Token = RemoveCommasFromFormat(Token)

                ' Splits into at most 12 parts, so any further commas stay inside the last part,
                ' the word text. Records with fewer parts are skipped without a log entry.
                Dim Temp() As String = Token.Split(Params, 12)
                If Temp.GetLength(0) = 12 Then
                    Dim pId As String = TextSystemHelpers.TrimQuotes(PutBackCommas(Temp(0)))
                    Dim lId As Double = TextSystemHelpers.ParseDecimal(Temp(2))

                    ' A changed page id restarts the line tracking and searches the document's
                    ' pages. topPg stays 0 when no page matches.
                    If Not pId.Equals(LastPageId) Then
                        CurrentLineTop = 0
                        topPg = 0
                        For Page = 1 To PageCount
                            topPg = rDocument.flc(Page)
                            rDocument.fnn(topPg)
                            If pId.Equals(rDocument.kbs()) Then
                                LastPageId = pId
                                Exit For
                            Else
                                topPg = 0
                            End If
                        Next
                    End If
                    ' A page found neither in the document nor among those added earlier in this
                    ' call is appended with fjs and kept in pgList, so later records with the same
                    ' id reuse it.
                    If topPg = 0 Then                    ' The line does not belong to the current page, look for a matching page
                        For i As Integer = 0 To pgList.Count - 1
                            topPg = pgList(i)
                            If rDocument.fnn(topPg) = 0 Then
                                AppContext.Log.LogMessage(1, "FTR Index was not set to the page index")
                            Else
                                AppContext.Log.LogMessage(3, "FullPageIndex = {0}", topPg.ToString)
                            End If
                            If pId.Equals(rDocument.kbs()) Then
                                LastPageId = pId
                                Exit For
                            Else
                                topPg = 0
                            End If
                        Next
                        If topPg = 0 Then               ' Add this page to the FTR
                            AppContext.Log.LogMessage(1, "Could not find page {1}, line id {0}", pId, LastPageId)
                            topPg = rDocument.fjs(pId, 0)                 ' New page was added to the end of the FTR
                            If topPg > 0 Then
                                AppContext.Log.LogMessage(2, "New page {0} was added to FTR", pId)
                                pgList.Add(topPg)
                                rDocument.fnn(topPg)
                                LastPageId = pId
                            Else
                                AppContext.Log.LogMessage(1, "Page {0} was not found in FTR, line was not added to format", pId)
                            End If
                        End If
                    End If

                    ' fjy runs only when the line id changes. Right after a page change, a line id
                    ' of 0 equals the reset value and does not trigger it.
                    If lId <> CurrentLineTop Then          ' New line id
                        pgNum = rDocument.fjy(lId)
                        If pgNum = 0 Then
                            AppContext.Log.LogMessage(1, "Error, Could not set line number")
                        End If
                        CurrentLineTop = lId                      ' Keep this line id
                    End If

                    ' This is the gap tolerance between pieces of one word. Example: a value of
                    ' 10.6 floors to 10 and gives about 7. 0.7F is a Single, so the product is
                    ' slightly below 7.
                    calcPos = Math.Floor(rDocument.kbn(" ")) * 0.7F

                    AppContext.Log.LogMessage(3, "calcPos = {0}", calcPos.ToString)
                    Dim mPos As TextSegment

                    mPos.Left = TextSystemHelpers.ParseDecimal(Temp(3))
                    ' Width is field 5 minus field 3 and height is field 10 minus field 4.
                    mPos.Top = TextSystemHelpers.ParseDecimal(Temp(8))
                    mPos.Width = TextSystemHelpers.ParseDecimal(Temp(5)) - TextSystemHelpers.ParseDecimal(Temp(3))
                    mPos.Height = TextSystemHelpers.ParseDecimal(Temp(10)) - TextSystemHelpers.ParseDecimal(Temp(4))
                    mPos.Text = TextSystemHelpers.TrimQuotes(PutBackCommas(Temp(11).ToString()))
                    ' Empty text is dropped here, which also keeps the division and Substring
                    ' below from failing.
                    If mPos.Text.Length > 0 Then
                        If mPos.Height = 0 Then
                            ' Example: a width of 30 over 5 characters gives 12, which is stored
                            ' as -12.
                            Dim tmpH As Double = mPos.Width / mPos.Text.Length * 2
                            mPos.Height = -TextSystemHelpers.ParseDecimal(tmpH.ToString)
                        End If
                        Dim IsNewPosition As Boolean = False
                        If Fields.Count = 0 Then
                            IsNewPosition = True
                        Else
                            Dim tVal As Double = calcPos * 2
                            ' A record starts a new word if it begins with a space, the previous
                            ' word ends with one, the top differs, or its left edge falls outside
                            ' the window. Example with a previous right edge of 120 and calcPos 7:
                            ' left 125 joins, left 130 starts a new word, and left 105 starts one
                            ' because 120 > 105 + 14.
                            Dim NewWord As Boolean = (mPos.Text.Substring(0, 1).Equals(" ")) Or _
                                (Fields(Fields.Count - 1).Text.EndsWith(" ")) Or _
                                Fields(Fields.Count - 1).Left + Fields(Fields.Count - 1).Width + calcPos < mPos.Left Or _
                                Fields(Fields.Count - 1).Left + Fields(Fields.Count - 1).Width > mPos.Left + tVal Or _
                                 (Fields(Fields.Count - 1).Top <> mPos.Top)

                            IsNewPosition = NewWord
                        End If

                        If IsNewPosition Then
                            Fields.Add(mPos)
                        Else
                            ' TextSegment is a Structure, so this is a copy and must be written
                            ' back to the list below.
                            Dim lastPos As TextSegment = Fields(Fields.Count - 1)
                            lastPos.Width = mPos.Left + mPos.Width - lastPos.Left     'the same line - add word to existing word position
                            lastPos.Height = Math.Max(mPos.Height, lastPos.Height)
                            ' The text is appended without a separator, so spacing comes only from
                            ' the text itself.
                            lastPos.Text &= mPos.Text
                            Fields(Fields.Count - 1) = lastPos
                        End If
                    End If
                End If
            Next
            ' The output is one "Left,Top,Width,Height,Text" line per word, with numbers formatted
            ' in the current culture and the text unquoted.
            rFormat = String.Empty
            For Each itm As TextSegment In Fields
                rFormat &= String.Format("{0},{1},{2},{3},{4}{5}", itm.Left, itm.Top, itm.Width, itm.Height, itm.Text, vbCrLf)
            Next
        Catch ex As Exception
            AppContext.Log.LogMessage(1, "FormatSearchMetadata threw {0}", ex.ToString)
            rFormat = String.Empty
        End Try
        ' After a failure, an empty string is returned, as after a cancel.
        Return rFormat
    End Function


    Private Structure TextSegment
        Public Left As Double
        Public Top As Double
        Public Width As Double
        Public Height As Double
        Public Text As String
    End Structure

End Class
