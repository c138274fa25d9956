Namespace NClassifier
    ''' <summary>
    ''' IStopWordProvider is used to identify words that should not be 
    ''' counted in a classifier, summarizer, or any other component 
    ''' that needs to ignore common but uninteresting words.
    ''' </summary>
    Public Interface IStopWordProvider
        ''' <summary>
        ''' Determines whether the specified word is a stop word.
        ''' </summary>
        ''' <param name="word">Word to check if stop word.</param>
        ''' <returns>True if the specified word is a stop word, false otherwise.</returns>
        Function IsStopWord(ByVal word As String) As Boolean
    End Interface
End Namespace
