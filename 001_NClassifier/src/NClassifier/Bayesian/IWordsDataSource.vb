Namespace NClassifier.Bayesian
    ''' <summary>
    ''' IWordsDataSource is implemented by classes responsible for storing words
    ''' and their match and non-match counts.
    ''' </summary>
    Public Interface IWordsDataSource
        ''' <summary>
        ''' Retrieves the count of the word specified that was
        ''' added as a match.
        ''' </summary>
        ''' <param name="word">Word to get match count.</param>
        ''' <returns>The word probability, which includes its match and non-match count.</returns>
        Function GetWordProbability(ByVal word As String) As WordProbability

        ''' <summary>
        ''' Adds the word to the data source and increments its match
        ''' count by one.
        ''' </summary>
        ''' <param name="word">Word that matches.</param>
        Sub AddMatch(ByVal word As String)

        ''' <summary>
        ''' Adds the word to the data source and increments its non-match
        ''' count by one.
        ''' </summary>
        ''' <param name="word">Word that does not match.</param>
        Sub AddNonMatch(ByVal word As String)

        ''' <summary>
        ''' Begins an atomic transaction on the data source.
        ''' </summary>
        Sub BeginTransaction()

        ''' <summary>
        ''' Commits the current atomic transaction.
        ''' </summary>
        Sub CommitTransaction()

        ''' <summary>
        ''' Rolls-back the current atomic transaction.
        ''' </summary>
        Sub RollbackTransaction()

        ''' <summary>
        ''' Closes the connection to the datasource.
        ''' </summary>
        Sub CloseConnection()

        ''' <summary>
        ''' Returns a connection string to the datasource for
        ''' informational purposes.
        ''' </summary>
        Function GetConnectionString() As String

        ''' <summary>
        ''' Gets the classifiable state of the given folder.
        ''' </summary>
        ''' <param name="folderId">Folder identifier.</param>
        Function IsClassifiable(ByVal folderId As Integer) As Integer

        ''' <summary>
        ''' Sets the classifiable state of the given folder.
        ''' </summary>
        ''' <param name="folderId">Folder identifier.</param>
        ''' <param name="classifiable">New classifiable state.</param>
        Function SetClassifiable(ByVal folderId As Integer, ByVal classifiable As Boolean) As Boolean
    End Interface
End Namespace
