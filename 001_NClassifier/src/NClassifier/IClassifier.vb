Namespace NClassifier
    ''' <summary>
    ''' IClassifier classifies input and decides whether the input matches.
    ''' </summary>
    Public Interface IClassifier
        ''' <summary>
        ''' Determines whether the input matches a given classification based on
        ''' the match probability.
        ''' </summary>
        ''' <param name="input">Input to classify.</param>
        ''' <returns>Probability that the input matches from 0.0 to 1.0.</returns>
        Function Classify(ByVal input As String) As Double

        ''' <summary>
        ''' Determines whether the input matches a given classification based on
        ''' the matchProbability and the match probabiliety cut-off;  returns
        ''' true if the matchProbability is greater than the match cut-off.
        ''' </summary>
        ''' <param name="input">Input to classify.</param>
        ''' <returns>True if the input matches based on this classification.</returns>
        Function IsMatch(ByVal input As String) As Boolean

        ''' <summary>
        ''' Determines whether the input matches a given classification based on
        ''' the matchProbability and the match probabiliety cut-off; true is
        ''' returned if the matchProbability is greater than the match cut-off.
        ''' </summary>
        ''' <param name="matchProbability">Classifier's probability output.</param>
        ''' <returns>True if the input matches based on this classification.</returns>
        Function IsMatch(ByVal matchProbability As Double) As Boolean

        ''' <summary>
        ''' Gets or sets probability cut-off of a match.  Should be a value from
        ''' 0.0 (same as a non-match) to 1.0 (match only if the probability
        ''' is 100 percent).  The typical value is somewhere in the low
        ''' .60 to .70 range.
        ''' </summary>
        Property MatchCutoff() As Double
    End Interface
End Namespace
