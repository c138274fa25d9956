Imports TelvoTra.DrasaRel

Namespace NClassifier.Bayesian
    ''' <summary>
    ''' Classifies a text by the words taught before in a category. A word counts with the share of
    ''' its teachings in the category that were matches, held between 0.01 and 0.99; a word never
    ''' taught there counts 0.5. The words combine as p1·…·pn / (p1·…·pn + (1−p1)·…·(1−pn)),
    ''' worked out with logarithms so that long texts do not run out of range; a text without words
    ''' gives 0.5. Stop words are left out, and each word is stemmed before it is counted or looked
    ''' up. A text matches at MatchCutoff (0.9) or above.
    ''' </summary>
    Public Class BayesianClassifier
        Implements ICategorizedClassifier, ITrainable

        Friend Const LowerBound As Double = 0.01
        Friend Const UpperBound As Double = 0.99
        Friend Const Neutral As Double = 0.5

        Private _dataSource As ICategorizedWordsDataSource
        Private _tokenizer As ITokenizer
        Private _stopWords As IFileChecker
        Private _stemmer As ITextNormalizer
        Private _matchCutoff As Double = 0.9

        ''' <summary>
        ''' stopWords may be Nothing: then no word is left out.
        ''' </summary>
        Public Sub New(ByVal dataSource As ICategorizedWordsDataSource, ByVal tokenizer As ITokenizer, ByVal stopWords As IFileChecker, ByVal stemmer As ITextNormalizer)
            _dataSource = dataSource
            _tokenizer = tokenizer
            _stopWords = stopWords
            _stemmer = stemmer
        End Sub

        Public Property MatchCutoff() As Double Implements IClassifier.MatchCutoff
            Get
                Return _matchCutoff
            End Get
            Set(ByVal value As Double)
                _matchCutoff = value
            End Set
        End Property

        ''' <summary>
        ''' The probability of a word from its counts.
        ''' </summary>
        Friend Shared Function GetProbability(ByVal word As WordProbability) As Double
            Dim lngTotal As Long = word.GetMatchingCount() + word.GetNonMatchingCount()
            If lngTotal = 0 Then
                Return Neutral
            End If
            Return Math.Min(UpperBound, Math.Max(LowerBound, word.GetMatchingCount() / lngTotal))
        End Function

        Public Function Classify(ByVal input As String) As Double Implements IClassifier.Classify
            Return Classify(Categories.cmm, input)
        End Function

        Public Function Classify(ByVal category As String, ByVal input As String) As Double Implements ICategorizedClassifier.Classify
            Return 1 / (1 + Math.Exp(GetLogRatio(category, input)))
        End Function

        ''' <summary>
        ''' ln((1-p1)...(1-pn) / (p1...pn)): the lower, the better the text fits the category. Unlike
        ''' the probability, it does not round to 1.0 for a long text.
        ''' </summary>
        Friend Function GetLogRatio(ByVal category As String, ByVal input As String) As Double
            Dim dblLogRatio As Double = 0
            For Each strWord As String In GetWords(input)
                Dim dblProbability As Double = GetProbability(_dataSource.GetWordProbability(category, strWord))
                dblLogRatio += Math.Log(1 - dblProbability) - Math.Log(dblProbability)
            Next
            Return dblLogRatio
        End Function

        Public Function IsMatch(ByVal input As String) As Boolean Implements IClassifier.IsMatch
            Return IsMatch(Classify(input))
        End Function

        Public Function IsMatch(ByVal category As String, ByVal input As String) As Boolean Implements ICategorizedClassifier.IsMatch
            Return IsMatch(Classify(category, input))
        End Function

        Public Function IsMatch(ByVal matchProbability As Double) As Boolean Implements IClassifier.IsMatch
            Return matchProbability >= _matchCutoff
        End Function

        Public Sub TeachMatch(ByVal input As String) Implements ITrainable.TeachMatch
            TeachMatch(Categories.cmm, input)
        End Sub

        Public Sub TeachMatch(ByVal category As String, ByVal input As String) Implements ITrainable.TeachMatch
            For Each strWord As String In GetWords(input)
                _dataSource.AddMatch(category, strWord)
            Next
        End Sub

        Public Sub TeachNonMatch(ByVal input As String) Implements ITrainable.TeachNonMatch
            TeachNonMatch(Categories.cmm, input)
        End Sub

        Public Sub TeachNonMatch(ByVal category As String, ByVal input As String) Implements ITrainable.TeachNonMatch
            For Each strWord As String In GetWords(input)
                _dataSource.AddNonMatch(category, strWord)
            Next
        End Sub

        Private Function GetWords(ByVal input As String) As List(Of String)
            Dim lstWords As New List(Of String)
            For Each strToken As String In _tokenizer.Tokenize(input)
                If _stopWords Is Nothing OrElse Not _stopWords.IsStopWord(strToken) Then
                    lstWords.Add(_stemmer.Normalize(strToken))
                End If
            Next
            Return lstWords
        End Function
    End Class
End Namespace
