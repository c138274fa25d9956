Namespace NClassifier
    ''' <summary>
    ''' ITokenizer parses sentences into words. It is used to build 
    ''' statistics, for example, to see if a word has occurred in the text before.
    ''' </summary>
    Public Interface ITokenizer
        ''' <summary>
        ''' Parses the sentence into it's component words.
        ''' </summary>
        ''' <param name="input">The input to parse into words.</param>
        Function Tokenize(ByVal input As String) As String()
    End Interface
End Namespace
