''' <summary>
''' A search over the archive, as IDatabase.RequestSearchInstance hands it out: ArchiveSearcher for
''' MySQL, ArchiveSearch for SQL Server.
''' </summary>
Public Interface ISearchPanel
    Delegate Sub SearchResultHandler(ByVal result As Archive.SearchResult)
    Event SearchResult As SearchResultHandler
    Property MaxItemCount() As Integer
    ReadOnly Property GetRecentSearches() As List(Of String)
    Property GetShowHidden() As Boolean
    Property IncludeWildcards() As Boolean
    ReadOnly Property StopSearch() As Boolean
    ReadOnly Property SearchError() As Boolean
    Function SearchArchive(ByVal Word As String, ByVal ItemId As Integer, ByVal DaysLast As Integer) As List(Of Archive.SearchResult)
    Function AdvancedSearch(ByVal Title As String, ByVal Field1 As String, ByVal Field2 As String,
                            ByVal Field3 As String, ByVal Field4 As String, ByVal Field5 As String,
                            ByVal Subject As String, ByVal Words As String, ByVal Keyword As String,
                            ByVal Category As String, ByVal ExactMatch As Boolean, ByVal FixedFilter As Boolean,
                            ByVal DateFrom As String, ByVal DateTo As String,
                            ByVal ExpirationTag As TelvoTra.Data.ExpirationTagsEnum, ByVal ExpirationDate As String,
                            ByVal ItemId As Integer) As List(Of Archive.SearchResult)
End Interface
