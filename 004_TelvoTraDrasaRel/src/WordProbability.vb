Namespace Global.NClassifier.Bayesian

    ''' <summary>
    ''' A word with the number of times it was counted as a match and as a non-match, as the word
    ''' stores keep it.
    ''' </summary>
    Public NotInheritable Class WordProbability

        Private _word As String
        Private _matchCount As Long
        Private _nonMatchCount As Long

        Public Sub New(ByVal word As String, ByVal matchCount As Long, ByVal nonMatchCount As Long)
            _word = word
            _matchCount = matchCount
            _nonMatchCount = nonMatchCount
        End Sub

        Public Function GetWord() As String
            Return _word
        End Function

        Public Function GetMatchingCount() As Long
            Return _matchCount
        End Function

        Public Sub SetMatchingCount(ByVal matchCount As Long)
            _matchCount = matchCount
        End Sub

        Public Function GetNonMatchingCount() As Long
            Return _nonMatchCount
        End Function

        Public Sub SetNonMatchingCount(ByVal nonMatchCount As Long)
            _nonMatchCount = nonMatchCount
        End Sub

    End Class

End Namespace
