Namespace NClassifier.Bayesian
    ''' <summary>
    ''' ICategorizedWordsDataSource identifies the minimum set of methods required for the Bayesian
    ''' classifier to learn matches and non-matches per category (sometimes called a "bin" in 
    ''' some machine learning manuals).
    ''' </summary>
    Public Interface ICategorizedWordsDataSource
        Inherits IWordsDataSource
        ''' <summary>
        ''' Gets the word probability, including the number of matches and non-matches
        ''' for the word specified for the given category.
        ''' </summary>
        ''' <param name="category">Category to scope retrieval.</param>
        ''' <param name="word">Word to retrieve probability.</param>
        ''' <returns>Probability information about the word.</returns>
        Function GetWordProbability(ByVal category As String, ByVal word As String) As WordProbability

        ''' <summary>
        ''' Increments the number of matches the words has appeared within
        ''' the given caterogy.
        ''' </summary>
        ''' <param name="category">Category to scope match.</param>
        ''' <param name="word">Word that matches.</param>
        Sub AddMatch(ByVal category As String, ByVal word As String)

        ''' <summary>
        ''' Increments the number of non-matches the words has appeared within
        ''' the given category.
        ''' </summary>
        ''' <param name="category">Category to scope non-match.</param>
        ''' <param name="word">Word that does not appear.</param>
        Sub AddNonMatch(ByVal category As String, ByVal word As String)
    End Interface
End Namespace
