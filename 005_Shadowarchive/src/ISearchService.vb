''' <summary>
''' Declares a page search whose options (result limit, case sensitivity, archived pages) are set
''' through setters, separately from the search calls. SearchPages and SearchPagesAdvanced return
''' lists of CacheRow. Callers may register or remove SearchResultCallback delegates, each taking a
''' single row, and can check HasResults and HasError.
''' </summary>
Friend Interface ISearchService
    Sub SetMaxResults(ByVal maxResults As Integer)
    Sub SetCaseSensitive(ByVal caseSensitive As Boolean)
    Function GetIncludeArchived() As Boolean
    Sub SetIncludeArchived(ByVal includeArchived As Boolean)
    Function HasResults() As Boolean
    Function HasError() As Boolean
    Sub AddResultCallback(ByVal callback As SearchResultCallback)
    Sub RemoveResultCallback(ByVal callback As SearchResultCallback)
    Function SearchPages(ByVal searchText As String, ByVal startIndex As Integer, ByVal count As Integer) As List(Of AdapterSource.CacheRow)
    ''' <summary>
    ''' The ten texts and two flags are matched only by position. Dates are passed as strings, and
    ''' expiration chooses how expirationDate is compared.
    ''' </summary>
    Function SearchPagesAdvanced(ByVal text1 As String, ByVal text2 As String, ByVal text3 As String, ByVal text4 As String, ByVal text5 As String, ByVal text6 As String, ByVal text7 As String, ByVal text8 As String, ByVal text9 As String, ByVal text10 As String, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal dateFrom As String, ByVal dateTo As String, ByVal expiration As ExpirationMode, ByVal expirationDate As String, ByVal maxResults As Integer) As List(Of AdapterSource.CacheRow)

    Delegate Sub SearchResultCallback(ByVal row As AdapterSource.CacheRow)
End Interface
