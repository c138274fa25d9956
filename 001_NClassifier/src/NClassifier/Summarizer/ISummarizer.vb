Namespace NClassifier.Summarizer
    ''' <summary>
    ''' ISummarizer is implemented by classes with the ability to boil down
    ''' a large input text into a more consumable summary text.
    ''' </summary>
    Public Interface ISummarizer
        ''' <summary>
        ''' Provides a summary of the input text that fits a specific 
        ''' number of sentences.
        ''' </summary>
        ''' <param name="input">Input text to summarize.</param>
        ''' <param name="numberOfSentences">Number of sentences the result must fit into.</param>
        Function Summarize(ByVal input As String, ByVal numberOfSentences As Integer) As String
    End Interface
End Namespace
