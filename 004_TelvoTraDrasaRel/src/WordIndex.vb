Imports System.Text.RegularExpressions

''' <summary>
''' Splits a text for PorterSuggester: CountWords counts its words, SplitSentences cuts it into sentences.
''' </summary>
Friend NotInheritable Class WordIndex

    ''' <summary>
    ''' Each word of the text, lower-cased, with the number of times it occurs (Integer values).
    ''' A word is a run of letters and digits.
    ''' </summary>
    Public Shared Function CountWords(ByVal text As String) As Hashtable
        Dim counts As New Hashtable()
        For Each found As Match In Regex.Matches(text.ToLower(), "[\p{L}\p{Nd}]+")
            If counts.ContainsKey(found.Value) Then
                counts(found.Value) = DirectCast(counts(found.Value), Integer) + 1
            Else
                counts(found.Value) = 1
            End If
        Next
        Return counts
    End Function

    ''' <summary>
    ''' The sentences of the text in their order, cut after '.', '!' and '?', without the mark and
    ''' trimmed; blank pieces are left out. The cut looks at those marks only, so a text and its
    ''' lower-cased form give the same sentences.
    ''' </summary>
    Public Shared Function SplitSentences(ByVal text As String) As String()
        Dim sentences As New List(Of String)
        For Each piece As String In text.Split(New Char() {"."c, "!"c, "?"c})
            If piece.Trim().Length > 0 Then
                sentences.Add(piece.Trim())
            End If
        Next
        Return sentences.ToArray()
    End Function

End Class
