' Builds a short extract of a text by choosing sentences that contain its most frequent words.
' Format counts words with WordIndex and ranks them with TopKeys. It matches the ranked words
' against lower-cased sentences and takes each hit from the original-case sentences. It then
' restores document order with PositionComparer before joining the result.
Imports System.Text

Public NotInheritable Class PorterSuggester
    Implements IStringFormatter

    Public Sub New()
    End Sub

    Private Function Smallest(ByVal values As ArrayList) As Integer
        values.Sort()
        Return DirectCast(values(0), Integer)
    End Function

    Private Function KeysWithCount(ByVal counts As Hashtable, ByVal count As Integer) As String()
        ' Returns every key whose count equals count, in Hashtable order. The result is empty for
        ' a missing table or a count of 0.
        If counts Is Nothing OrElse count = 0 Then
            Return New String() {}
        End If
        Dim keys As New ArrayList()
        For Each key As String In counts.Keys
            If count = DirectCast(counts(key), Integer) Then
                keys.Add(key)
            End If
        Next
        Return DirectCast(keys.ToArray(GetType(String)), String())
    End Function

    ''' <summary>
    ''' Collects keys level by level from the highest count down. It stops once at least count keys
    ''' are held or the level reaches 0, so a whole tie level is added at once and the result can
    ''' exceed count. Example: {a:3, b:3, c:1} with count 1 returns a and b.
    ''' </summary>
    Protected Function TopKeys(ByVal count As Integer, ByVal counts As Hashtable) As ArrayList
        Dim result As New ArrayList()
        Dim highest As Integer = 0
        For Each entry As DictionaryEntry In counts
            If DirectCast(entry.Value, Integer) > highest Then
                highest = DirectCast(entry.Value, Integer)
            End If
        Next
        Do While result.Count < count AndAlso highest > 0
            Dim keys() As String = KeysWithCount(counts, highest)
            For Each key As String In keys
                result.Add(key)
            Next
            highest -= 1
        Loop
        Return result
    End Function

    Public Function Format(ByVal text As String, ByVal maxSentences As Integer) As String Implements IStringFormatter.Format
        Dim counts As Hashtable = WordIndex.CountWords(text)
        Dim topWords As ArrayList = TopKeys(100, counts)
        ' The two splits are paired by index, so SplitSentences must split the lower-cased text
        ' exactly as it splits the original.
        Dim lowerSentences() As String = WordIndex.SplitSentences(text.ToLower())
        Dim sentences() As String = WordIndex.SplitSentences(text)
        Dim selected As New ArrayList()

        For Each word As String In topWords
            ' Matching uses IndexOf, so a word also counts when it appears inside a longer word.
            For i As Integer = 0 To lowerSentences.Length - 1
                ' Only the first matching sentence per word is taken; a sentence already picked
                ' for an earlier word is not added again.
                If lowerSentences(i).IndexOf(word) >= 0 Then
                    If Not selected.Contains(sentences(i)) Then
                        selected.Add(sentences(i))
                    End If
                    Exit For
                End If
                ' With maxSentences of 0 or less, this ends the scan at the first non-matching
                ' sentence. A sentence that matched before the check can still have been added.
                If selected.Count >= maxSentences Then
                    Exit For
                End If
            Next
            If selected.Count >= maxSentences Then
                Exit For
            End If
        Next

        ' Selection order follows word rank, so the chosen sentences are resorted by where they
        ' appear in text.
        Dim ordered As ArrayList = SortByPosition(selected, text)
        Dim builder As New StringBuilder()
        For Each sentence As String In ordered
            If builder.Length > 0 Then
                ' A resource separator goes between sentences and a resource terminator follows
                ' each one.
                builder.Append(StringResources.crv(264851297))
            End If
            builder.Append(sentence)
            builder.Append(StringResources.crv(264851036))
        Next
        Return builder.ToString()
    End Function

    Private Function SortByPosition(ByVal items As ArrayList, ByVal text As String) As ArrayList
        Dim sorted As New ArrayList(items)
        sorted.Sort(New PositionComparer(text))
        Return sorted
    End Function

End Class
