Namespace NClassifier
    ''' <summary>
    ''' The Porter stemming algorithm (or 'Porter stemmer') is 
    ''' a process for removing the commoner morphological and inflexional endings from words in English. 
    ''' </summary>
    Public Interface IPorterStemmer
        ''' <summary>
        ''' Stems the word and returns the stemmed result.
        ''' </summary>
        ''' <param name="sWord">Word to stem.</param>
        ''' <returns>Stemmed word.</returns>
        Function StemWord(ByVal sWord As String) As String
    End Interface
End Namespace
