Namespace NClassifier
    ''' <summary>
    ''' ICategorizedClassifier supports classifying input according
    ''' to categories.
    ''' </summary>
    Public Interface ICategorizedClassifier
        Inherits IClassifier
        ''' <summary>
        ''' Calculates the probability that the input belongs
        ''' to the named category.
        ''' </summary>
        ''' <param name="category">Classifier category.</param>
        ''' <param name="input">Input to classify.</param>
        ''' <returns>Probability from 0.0 to 1.0 that the input belongs to the category.</returns>
        Function Classify(ByVal category As String, ByVal input As String) As Double
        ''' <summary>
        ''' Determines whether the input text belongs to the category specified
        ''' by the match probability.  The match probabiliety cut-off defines the value
        ''' above which text is considered a match.
        ''' </summary>
        ''' <param name="category">Category</param>
        ''' <param name="input">Input to classify.</param>
        ''' <returns>true if the input belongs to the category, false otherwise.</returns>
        Function IsMatch(ByVal category As String, ByVal input As String) As Boolean
    End Interface
End Namespace
