' Builds database queries from search text and options, runs them through the archive service, and
' turns each returned row into a TelvoTra.Archive.SearchResult. Both RunSearch overloads follow
' the same path. They reset per-search state and check for a direct id option with getOptionValue.
' Otherwise they split the text with splitCriteria and append clause fragments from
' StringResources. They then read rows until the end, the row cap or cancellation, and finish with
' updateResult to refresh paths. rawItemList, the error and cancel flags and the flag counters are
' instance state that both overloads reset at their start, so searches on one instance share them.
Imports System.Runtime.CompilerServices

Friend NotInheritable Class ArchiveSearch
    Implements ISearchPanel

    Private Structure PagePosition
        Dim Offset, Size As Integer
        Dim Pages() As Integer
    End Structure

#Region "Local variables"
    ''' <summary>
    ''' Row cap used twice: as the query's Limit clause and as the stop condition of the reader
    ''' loop. Zero or a negative value drops both.
    ''' </summary>
    Private maxRows As Integer
    ''' <summary>
    ''' Terms of the latest search, cleared at the start of each RunSearch overload and filled while
    ''' the query is built. Negative terms are never added.
    ''' </summary>
    Private rawItemList As List(Of String)
    ''' <summary>
    ''' Chooses between two clause templates for every term (the first of each If useContent pair).
    ''' It starts as True and is exposed through GetShowHidden.
    ''' </summary>
    Private useContent As Boolean
    ''' <summary>
    ''' Per-search tallies of rows whose column 5 is nonzero or zero, reset to 0 by both overloads.
    ''' </summary>
    Private flaggedCount, unflaggedCount As Integer
    Private searchActive As Boolean

    ''' <summary>
    ''' owner is handed to every SearchResult created, and service is read from owner.InternalAccess
    ''' once in the constructor, so all later queries go through that one service.
    ''' </summary>
    Private owner As TelvoTra.Archive
    Private service As IArchiveService
    ''' <summary>
    ''' searchCanceled is cleared at the start of each search and checked before every row is
    ''' processed. searchError is set only by the Catch around the query.
    ''' </summary>
    Private searchCanceled As Boolean
    Private searchError As Boolean
    ''' <summary>
    ''' Multicast delegate that backs the custom SearchResult event.
    ''' </summary>
    Private progressHandler As ISearchPanel.SearchResultHandler

#End Region

#Region "class methods and events"
    ''' <summary>
    ''' Defaults until changed through the properties: content templates on and a cap of 200 rows.
    ''' </summary>
    Public Sub New(archive As TelvoTra.Archive)
        owner = archive
        service = owner.InternalAccess
        rawItemList = New List(Of String)
        useContent = True
        maxRows = 200
    End Sub

    ''' <summary>
    ''' Synchronized AddHandler and RemoveHandler lock the instance, so concurrent subscribers
    ''' combine into or drop from progressHandler one at a time. RaiseEvent calls the combined
    ''' delegate only when at least one handler is attached.
    ''' </summary>
    Public Custom Event SearchResult As ISearchPanel.SearchResultHandler Implements ISearchPanel.SearchResult
        <MethodImpl(MethodImplOptions.Synchronized)>
        AddHandler(handler As ISearchPanel.SearchResultHandler)
            progressHandler = DirectCast([Delegate].Combine(progressHandler, handler), ISearchPanel.SearchResultHandler)
        End AddHandler

        <MethodImpl(MethodImplOptions.Synchronized)>
        RemoveHandler(handler As ISearchPanel.SearchResultHandler)
            progressHandler = DirectCast([Delegate].Remove(progressHandler, handler), ISearchPanel.SearchResultHandler)
        End RemoveHandler

        RaiseEvent(result As TelvoTra.Archive.SearchResult)
            If progressHandler IsNot Nothing Then progressHandler(result)
        End RaiseEvent
    End Event
#End Region

#Region "class properties"
#Region "properties for search queries"
    ''' <summary>
    ''' A change takes effect on the next search, for both the Limit text and the reader cap.
    ''' </summary>
    Public Property MaxItemCount() As Integer Implements ISearchPanel.MaxItemCount
        Get
            Return maxRows
        End Get
        Set(value As Integer)
            maxRows = value
        End Set
    End Property

    ''' <summary>
    ''' Hands out the internal list itself, so its contents change whenever a new search clears and
    ''' refills it.
    ''' </summary>
    Public ReadOnly Property GetRecentSearches() As List(Of String) Implements ISearchPanel.GetRecentSearches
        Get
            Return rawItemList
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes useContent, which picks the template variant for every clause.
    ''' </summary>
    Public Property GetShowHidden() As Boolean Implements ISearchPanel.GetShowHidden
        Get
            Return useContent
        End Get
        Set(value As Boolean)
            useContent = value
        End Set
    End Property

    ''' <summary>
    ''' Always reports False, and the setter discards its value.
    ''' </summary>
    Public Property IncludeWildcards() As Boolean Implements ISearchPanel.IncludeWildcards
        Get
            Return False
        End Get
        Set(value As Boolean)

        End Set
    End Property
#End Region
#Region "outcome properties "
    ''' <summary>
    ''' Exposes searchCanceled, cleared at each search start and polled in the row loop.
    ''' </summary>
    Public ReadOnly Property GetSearchCanceled() As Boolean Implements ISearchPanel.StopSearch
        Get
            Return searchCanceled
        End Get
    End Property

    ''' <summary>
    ''' True after a search whose query or row reading threw. Rows read before the failure are still
    ''' returned.
    ''' </summary>
    Public ReadOnly Property GetSearchError() As Boolean Implements ISearchPanel.SearchError
        Get
            Return searchError
        End Get
    End Property

#End Region
#End Region

#Region "class methods"
    ''' <summary>
    ''' Simple search over one criteria string. totalSearch limits the scope to an item and its
    ''' children, and maxAge (in days) limits by date. Both are ignored when zero or less.
    ''' </summary>
    Public Function RunSearch(searchCriteria As String, totalSearch As Integer, maxAge As Integer) As List(Of TelvoTra.Archive.SearchResult) Implements ISearchPanel.SearchArchive
        Dim sParts(-1) As String
        Dim ePars(-1) As String
        Dim typeIDs(-1) As Integer
        ' Collects every token clause so they can be appended after the scope and age clauses.
        Dim cmds As String = String.Empty
        Dim qWary As String = String.Empty
        Dim qString As String = String.Empty
        Dim qCmd As String = String.Empty
        ' connTimer spans the whole search, including query building and opening the reader.
        ' queryTime is restarted once the reader is open.
        Dim connTimer As Stopwatch = Stopwatch.StartNew
        Dim queryTime As Stopwatch = Stopwatch.StartNew
        Dim res As New List(Of TelvoTra.Archive.SearchResult)
        ' Shared state is reset before anything else so the outcome properties and rawItemList
        ' describe only this run.
        rawItemList.Clear()
        searchCanceled = False
        searchError = False
        flaggedCount = 0
        unflaggedCount = 0
        AppLogger.Logger.LogMessage(2, "Start search")
        AppLogger.Logger.LogMessage(2, "Use content = {0}", useContent)
        AppLogger.Logger.LogMessage(2, "Search criteria = {0}", searchCriteria)
        AppLogger.Logger.LogMessage(2, "Max Age = {0}", maxAge)
        AppLogger.Logger.LogMessage(2, "Total = {0}", totalSearch)
        Dim typeId As Integer
        ' A positive integer option value replaces all criteria parsing with a single id query.
        ' When the option is missing or not numeric, TryParse leaves 0 and parsing proceeds.
        Integer.TryParse(getOptionValue(searchCriteria, StringResources.DecodeString(1342564064)), typeId)
        If typeId > 0 Then
            qCmd = String.Format(StringResources.DecodeString(1342564073), typeId)
        Else
            ' Let's parse search criteria and construct our query
            If Not splitCriteria(searchCriteria, sParts, ePars) Then
                AppLogger.Logger.LogMessage(2, "Failed to splt with quotes")
                splitCriteria(searchCriteria.Replace(ChrW(34), " "c), sParts, ePars)
            End If

            qWary = StringResources.DecodeString(1342564179)

            ' Scope list example: totalSearch 12 with child ids 30 and 31 gives "12", the
            ' separator, "30", the separator, "31", which is placed between the two fixed
            ' fragments.
            If totalSearch > 0 Then
                qString = totalSearch.ToString
                ' typeIDs starts empty and is read afterwards as the list of child ids. When it
                ' stays empty, only totalSearch itself is in scope.
                service.GetChildrenItems(totalSearch, typeIDs, True, False)
                If typeIDs.Length > 0 Then
                    qString = qString & StringResources.DecodeString(1342564168) & String.Join(StringResources.DecodeString(1342564168), Array.ConvertAll(Of Integer, String)(typeIDs, AddressOf Convert.ToString))
                End If

                qWary = qWary & StringResources.DecodeString(1342564144) & qString & StringResources.DecodeString(1342564135)
            End If

            ' The cutoff is maxAge whole days before the current local time, written as
            ' year/month/day. For example, maxAge 7 gives the date seven days ago.
            If maxAge > 0 Then
                qWary = qWary & String.Format(StringResources.DecodeString(1342564112), Now.Subtract(New TimeSpan(maxAge, 0, 0, 0)).ToString("yyyy/MM/dd"))
            End If

            Dim comp As String
            Dim sq As String
            ' A token ending in a double quote is trimmed and gets empty sq and comp fragments.
            ' Any other token gets both decoded fragments.
            For Each s As String In sParts
                ' check for spaces and apply filters
                If s.EndsWith(ChrW(34)) Then
                    s = TextHelper.TrimQuotes(s)
                    sq = String.Empty
                    comp = String.Empty
                Else
                    sq = StringResources.DecodeString(1342564320)
                    comp = StringResources.DecodeString(1342546768)
                End If

                rawItemList.Add(s)
                If useContent Then
                    ' Single quotes are doubled before the value is formatted into the query text,
                    ' so a term such as O'Neil becomes O''Neil.
                    cmds = cmds & String.Format(StringResources.DecodeString(1342564328), s.Replace("'", "''"), sq, comp)
                Else
                    cmds = cmds & String.Format(StringResources.DecodeString(1342568550), s.Replace("'", "''"), comp)
                End If
            Next s

            ' Let's construct parameters list
            For Each p As String In ePars
                If p.EndsWith(ChrW(34)) Then
                    p = TextHelper.TrimQuotes(p)
                    sq = String.Empty
                    comp = String.Empty
                Else
                    sq = StringResources.DecodeString(1342564320)
                    comp = StringResources.DecodeString(1342546768)
                End If
                If useContent Then
                    cmds = cmds & String.Format(StringResources.DecodeString(1342568632), p.Replace("'", "''"), sq, comp)
                Else
                    cmds = cmds & String.Format(StringResources.DecodeString(1342568762), p.Replace("'", "''"), comp)
                End If
            Next p
            qWary = qWary & cmds
            ' If num of retrieved rows is limited let's add the limit
            If maxRows > 0 Then
                qString = "Limit " & maxRows.ToString
            Else
                qString = String.Empty
            End If
            ' The embedded template takes the limit and the clauses. The server template also
            ' takes the database name and port as arguments 2 and 3.
            If service.GetConnectionInfo().IsEmbedded() Then
                qCmd = StringResources.DecodeString(1342569083)
                qCmd = String.Format(qCmd, qString, qWary)
            Else
                qCmd = StringResources.DecodeString(1342569105)
                qCmd = String.Format(qCmd, qString, qWary, service.GetConnectionInfo().GetDatabaseName(), service.GetConnectionInfo().GetServerPort())
            End If
        End If

        Dim breakq As Boolean = False
        Dim tStr As String = String.Empty
        Try
            Using rdr As IDataReader = service.GetDatabase().RunQuery(qCmd)
                ' load connection

                AppLogger.Logger.LogMessage(2, "Connection loaded in {0} ms", connTimer.ElapsedMilliseconds.ToString)
                queryTime = Stopwatch.StartNew
                ' rdr.Read is evaluated first on every pass, so the cap and cancel flags are
                ' tested after the reader has already advanced.
                Do While (rdr.Read AndAlso Not breakq) And Not searchCanceled
                    ' Columns by ordinal: 0 is the item id, 4 the state text resolved through
                    ' TryGetFile, 5 the flag, and 1, 2, 3 and 6 go straight to the SearchResult
                    ' constructor.
                    Dim stateText As String = DataReaderHelper.RdrGetString(4, rdr)
                    Dim itemId As Integer = DataReaderHelper.RdrGetInteger(0, rdr)
                    Dim parentId As Integer = itemId
                    Dim evStateT As ContentKind

                    service.TryGetFile(stateText, evStateT, tStr)
                    ' For a cover page whose state text has the decoded prefix, the parent id is
                    ' parsed from the text after its first two characters, so "xx57" gives 57. A
                    ' failed parse sets parentId to 0, not to itemId.
                    If evStateT = ContentKind.CoverPage And stateText.StartsWith(StringResources.DecodeString(1342562005)) Then
                        Integer.TryParse(stateText.Substring(2), parentId)
                    End If
                    ' Any nonzero value in column 5 counts as flagged.
                    Dim isFlagged As Boolean = CBool(DataReaderHelper.RdrGetInteger(5, rdr))
                    res.Add(New TelvoTra.Archive.SearchResult(owner, itemId, DataReaderHelper.RdrGetInteger(3, rdr), parentId, isFlagged, DataReaderHelper.RdrGetString(1, rdr), DataReaderHelper.RdrGetString(2, rdr), DataReaderHelper.RdrGetInteger(6, rdr), tStr))
                    If isFlagged Then
                        flaggedCount += 1
                    Else
                        unflaggedCount += 1
                    End If
                    ' res.Count is tested after the add, so with maxRows 200 the loop stops once
                    ' the 201st row has been added.
                    If maxRows > 0 Then
                        breakq = res.Count > maxRows
                    End If
                Loop
                AppLogger.Logger.LogMessage(2, "Query complete, {0} rows retrieved {1} ms", res.Count, queryTime.ElapsedMilliseconds)
            End Using

        Catch ex As Exception
            AppLogger.Logger.LogMessage(2, "Query crashed {1}:{0} ", ex.ToString, connTimer.ElapsedMilliseconds)
            searchError = True
        End Try
        ' Runs after errors and cancellation too. Exceptions inside updateResult are not caught
        ' here and leave RunSearch.
        updateResult(res)
        If searchCanceled Then
            AppLogger.Logger.LogMessage(1, "Search canceled, {0} rows retrieved {1} ms", res.Count, connTimer.ElapsedMilliseconds)
        Else
            AppLogger.Logger.LogMessage(1, "End Search, {0} rows retrieved {1} ms", res.Count, connTimer.ElapsedMilliseconds)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Advanced search from form fields. searchString carries the direct id option,
    ''' stringSearchCriteria is tokenized, and searchAll skips most filters. Empty strings add no
    ''' clause, but a Nothing argument would throw on its .Length or .Replace call.
    ''' </summary>
    Public Function RunSearch(searchString As String, expression As String, expression1 As String, expression2 As String, expression3 As String, expression4 As String, object1 As String, stringSearchCriteria As String, object2 As String, rawItems As String, simpleSearch As Boolean, searchAll As Boolean, dateStart As String, dateEnd As String, expTimeType As TelvoTra.Data.ExpirationTagsEnum, expirationDate As String, totalSearch As Integer) As List(Of TelvoTra.Archive.SearchResult) Implements ISearchPanel.AdvancedSearch
        ' Init variables
        Dim sParts(-1) As String
        Dim ePars(-1) As String
        Dim typeIDs(-1) As Integer
        ' The five expression fields are gathered so one loop can add a clause for each non-empty
        ' field.
        Dim rawList(4) As String
        rawList(0) = expression
        rawList(1) = expression1
        rawList(2) = expression2
        rawList(3) = expression3
        rawList(4) = expression4
        Dim qWary As String = String.Empty
        Dim qString As String = String.Empty
        Dim qCmd As String = String.Empty
        Dim conTimer As Stopwatch = Stopwatch.StartNew ' To measure connection time
        Dim queryTimer As Stopwatch = Stopwatch.StartNew ' to measure query time
        Dim res As New List(Of TelvoTra.Archive.SearchResult) ' to hold  results
        rawItemList.Clear()
        searchCanceled = False
        searchError = False
        flaggedCount = 0
        unflaggedCount = 0
        AppLogger.Logger.LogMessage(2, "Start search")
        AppLogger.Logger.LogMessage(2, "Use content = {0}", useContent)
        AppLogger.Logger.LogMessage(2, "Use Content for collections = {0}", simpleSearch)
        AppLogger.Logger.LogMessage(2, "Ignore Content = {0}", searchAll)
        AppLogger.Logger.LogMessage(2, "Total = {0}", totalSearch)
        AppLogger.Logger.LogMessage(2, "Start date = {0}, End date = {1}", dateStart, dateEnd)
        ' ChrW(11) is replaced by ChrW(10) only in this log line. The query uses the criteria text
        ' unchanged.
        AppLogger.Logger.LogMessage(2, "Search strings = {0}, {1}, {2}, {3}, {4}, {5}, {6}, {7}, {8}", searchString, expression, expression1, expression2, expression3, expression4, object1, stringSearchCriteria.Replace(ChrW(11), ChrW(10)), rawItems)
        AppLogger.Logger.LogMessage(2, "Expiration = {0} value {1}", expirationDate, expTimeType)
        Dim typeId As Integer
        Integer.TryParse(getOptionValue(searchString, StringResources.DecodeString(1342564064)), typeId)
        If typeId > 0 Then
            qCmd = String.Format(StringResources.DecodeString(1342564073), typeId)
        Else
            ' Let's parse search criteria and construct our query
            If Not splitCriteria(stringSearchCriteria, sParts, ePars) Then
                AppLogger.Logger.LogMessage(2, "Failed to splt with quotes")
                splitCriteria(stringSearchCriteria.Replace(ChrW(34), " "c), sParts, ePars)
            End If

            ' simpleSearch empties both fragments for the clauses built before the token loops.
            ' Those loops reassign scs and ssq per token, so the rawItems clause after them sees
            ' what the last token left, or these values when both lists are empty.
            Dim ssq As String = StringResources.DecodeString(1342546768)
            Dim scs As String = StringResources.DecodeString(1342564320)
            If simpleSearch Then
                ssq = String.Empty
                scs = String.Empty
            End If

            qWary = StringResources.DecodeString(1342564179)

            If totalSearch > 0 Then
                qString = totalSearch.ToString
                service.GetChildrenItems(totalSearch, typeIDs, True, False)
                If typeIDs.Length > 0 Then
                    qString = qString & StringResources.DecodeString(1342564168) & String.Join(StringResources.DecodeString(1342564168), Array.ConvertAll(Of Integer, String)(typeIDs, AddressOf Convert.ToString))
                End If

                qWary = qWary & StringResources.DecodeString(1342564144) & qString & StringResources.DecodeString(1342564135)
            End If

            ' searchString is added as its own clause even when it also held the id option that
            ' was tested above.
            If searchString.Length > 0 Then
                If useContent Then
                    qWary = qWary & String.Format(StringResources.DecodeString(1342569997), searchString.Replace("'", "''"), scs)
                Else
                    qWary = qWary & String.Format(StringResources.DecodeString(1342570197), searchString.Replace("'", "''"), ssq)
                End If
            End If

            ' searchAll appends one fixed fragment and skips the date, expiration, expression,
            ' object and token clauses. The rawItems clause below still applies.
            If searchAll Then
                qWary = qWary & StringResources.DecodeString(1342570146)
            Else
                ' If date range to be used
                If ValueChecker.HasValue(dateStart) AndAlso ValueChecker.HasValue(dateEnd) Then
                    qWary = qWary & String.Format(StringResources.DecodeString(1342570140), dateStart.Replace("'", "''"), dateEnd.Replace("'", "''"))
                End If

                If ValueChecker.HasValue(expirationDate) Then
                    ' The enum value picks the opening fragment, and all three cases share the
                    ' closing fragment. Any other value adds no expiration clause.
                    Select Case expTimeType
                        Case TelvoTra.Data.ExpirationTagsEnum.ExpiredAfter
                            qWary = qWary & StringResources.DecodeString(1342570309) & expirationDate.Replace("'", "''") & StringResources.DecodeString(1342570303)

                        Case TelvoTra.Data.ExpirationTagsEnum.ExpiredAt
                            qWary = qWary & StringResources.DecodeString(1342570281) & expirationDate.Replace("'", "''") & StringResources.DecodeString(1342570303)
                        Case TelvoTra.Data.ExpirationTagsEnum.ExpiredBefore
                            qWary = qWary & StringResources.DecodeString(1342570243) & expirationDate.Replace("'", "''") & StringResources.DecodeString(1342570303)
                    End Select
                End If
                Dim i As Integer
                ' Runs over indices 0 to 4 of rawList, so all five expression fields are visited.
                For i = 0 To rawList.GetUpperBound(0)
                    ' check for spaces and apply filters
                    If rawList(i).Length > 0 Then
                        If useContent Then
                            qWary = qWary & String.Format(StringResources.DecodeString(1342570493), rawList(i).Replace("'", "''"), scs)
                        Else
                            qWary = qWary & String.Format(StringResources.DecodeString(1342566515), searchString.Replace("'", "''"), ssq)
                        End If
                    End If
                Next i

                If object1.Length > 0 Then
                    If useContent Then
                        qWary = qWary & String.Format(StringResources.DecodeString(1342566411), object1.Replace("'", "''"), scs)
                    Else
                        qWary = qWary & String.Format(StringResources.DecodeString(1342566613), object1.Replace("'", "''"), ssq)
                    End If
                End If

                ' object2 is recorded in rawItemList, and its clause is formatted with object1's
                ' text.
                If object2.Length > 0 Then
                    rawItemList.Add(object2)
                    qWary = qWary & String.Format(StringResources.DecodeString(1342566564), object1.Replace("'", "''"), ssq)
                End If

                ' Same token handling as the simple search, but each clause is appended to qWary
                ' directly instead of through a separate buffer.
                For Each s As String In sParts
                    ' check for spaces and apply filters
                    If s.EndsWith(ChrW(34)) Then
                        s = TextHelper.TrimQuotes(s)
                        scs = String.Empty
                        ssq = String.Empty
                    Else
                        scs = StringResources.DecodeString(1342564320)
                        ssq = StringResources.DecodeString(1342546768)
                    End If

                    rawItemList.Add(s)
                    If useContent Then
                        qWary = qWary & String.Format(StringResources.DecodeString(1342566779), s.Replace("'", "''"), scs)
                    Else
                        qWary = qWary & String.Format(StringResources.DecodeString(1342566726), s.Replace("'", "''"), ssq)
                    End If
                Next s

                ' Let's construct parameters list
                For Each p As String In ePars
                    If p.EndsWith(ChrW(34)) Then
                        p = TextHelper.TrimQuotes(p)
                        scs = String.Empty
                        ssq = String.Empty
                    Else
                        scs = StringResources.DecodeString(1342564320)
                        ssq = StringResources.DecodeString(1342546768)
                    End If
                    If useContent Then
                        qWary = qWary & String.Format(StringResources.DecodeString(1342566678), p.Replace("'", "''"), scs)
                    Else
                        qWary = qWary & String.Format(StringResources.DecodeString(1342566885), p.Replace("'", "''"), ssq)
                    End If
                Next p
            End If

            ' This clause sits outside the searchAll branch, so rawItems filters the results in
            ' every mode.
            If rawItems.Length > 0 Then
                If useContent Then
                    qWary = qWary & String.Format(StringResources.DecodeString(1342566837), rawItems.Replace("'", "''"), scs, ssq)
                Else
                    qWary = qWary & String.Format(StringResources.DecodeString(1342567007), rawItems.Replace("'", "''"), ssq)
                End If
            End If

            ' If num of retrieved rows is limited let's add the limit
            If maxRows > 0 Then
                qString = "Limit " & maxRows.ToString
            Else
                qString = String.Empty
            End If

            ' The embedded template is the same one the simple search uses. The server template is
            ' a different resource, but it is filled with the same four arguments.
            If service.GetConnectionInfo().IsEmbedded() Then
                qCmd = StringResources.DecodeString(1342569083)
                qCmd = String.Format(qCmd, qString, qWary)
            Else
                qCmd = StringResources.DecodeString(1342567146)
                qCmd = String.Format(qCmd, qString, qWary, service.GetConnectionInfo().GetDatabaseName(), service.GetConnectionInfo().GetServerPort())
            End If
        End If
        ' Logs the full query text at level 3, including any user terms.
        AppLogger.Logger.LogMessage(3, "Search query:{0}", qCmd)
        Dim breakq As Boolean = False
        Dim tStr As String = String.Empty
        Try
            Using rdr As IDataReader = service.GetDatabase().RunQuery(qCmd)
                AppLogger.Logger.LogMessage(2, "Connection loaded in {0} ms", conTimer.ElapsedMilliseconds.ToString)
                queryTimer = Stopwatch.StartNew
                Do While (rdr.Read AndAlso Not breakq) And Not searchCanceled
                    Dim stateText As String = DataReaderHelper.RdrGetString(4, rdr)
                    Dim itemId As Integer = DataReaderHelper.RdrGetInteger(0, rdr)
                    Dim parentId As Integer = itemId
                    Dim evStateT As ContentKind

                    service.TryGetFile(stateText, evStateT, tStr)
                    If evStateT = ContentKind.CoverPage And stateText.StartsWith(StringResources.DecodeString(1342562005)) Then
                        Integer.TryParse(stateText.Substring(2), parentId)
                    End If
                    Dim isFlagged As Boolean = CBool(DataReaderHelper.RdrGetInteger(5, rdr))
                    res.Add(New TelvoTra.Archive.SearchResult(owner, itemId, DataReaderHelper.RdrGetInteger(3, rdr), parentId, isFlagged, DataReaderHelper.RdrGetString(1, rdr), DataReaderHelper.RdrGetString(2, rdr), DataReaderHelper.RdrGetInteger(6, rdr), tStr))
                    If isFlagged Then
                        flaggedCount += 1
                    Else
                        unflaggedCount += 1
                    End If
                    If maxRows > 0 Then
                        breakq = res.Count > maxRows
                    End If
                Loop
                AppLogger.Logger.LogMessage(2, " All items retrieved {1}:{0}", res.Count, queryTimer.ElapsedMilliseconds)
            End Using
        Catch ex As Exception
            AppLogger.Logger.LogMessage(2, "Query crashed {1}:{0} ", ex.ToString, conTimer.ElapsedMilliseconds)
            searchError = True
        End Try
        updateResult(res)
        ' The message template comes from StringResources, and its only argument is the query
        ' timer.
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342567647), queryTimer.ElapsedMilliseconds.ToString)
        If searchCanceled Then
            AppLogger.Logger.LogMessage(1, "Search canceled {1}:{0}", res.Count, conTimer.ElapsedMilliseconds)
        Else
            AppLogger.Logger.LogMessage(1, "Search Complete {1}:{0}", res.Count, conTimer.ElapsedMilliseconds)
        End If
        Return res
    End Function

    ''' <summary>
    ''' For every result with PageNr above 1 and a positive ItemId, runs one extra query by item id.
    ''' It passes column 0 of the first row to FromRelationString, so N such results cost N round
    ''' trips. Other results keep the path they were built with.
    ''' </summary>
    Private Sub updateResult(res As List(Of TelvoTra.Archive.SearchResult))
        Dim connTimer As Stopwatch = Stopwatch.StartNew
        Dim adds As Integer = 0

        AppLogger.Logger.LogMessage(2, "Update Path")
        For Each res1 As TelvoTra.Archive.SearchResult In res
            If res1.PageNr > 1 And res1.ItemId > 0 Then
                ' Need to update search result path
                Using rdr As IDataReader = service.GetDatabase().RunQuery(String.Format(StringResources.DecodeString(1342567699), res1.ItemId))
                    If rdr.Read Then
                        res1.FromRelationString(DataReaderHelper.RdrGetString(0, rdr))
                    End If
                End Using
            End If
        Next res1
        AppLogger.Logger.LogMessage(2, "PathUpdated,cycles={0}:{1}", adds, connTimer.ElapsedMilliseconds)
    End Sub

    ''' <summary>
    ''' Strips only space characters (ChrW(32)) from both ends, so tabs and line breaks stay. For
    ''' example, "  ab " gives "ab". A Nothing value throws inside the Try and is returned as
    ''' Nothing.
    ''' </summary>
    Private Function getSearchOption(value As String) As String
        Dim res As String = value
        Try
            Do While res.StartsWith(ChrW(32))
                res = res.Substring(1)
            Loop
            Do While res.EndsWith(ChrW(32))
                res = res.Substring(0, res.Length - 1)
            Loop
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "searchOptions stripBlanks failed:{0}", ex.ToString)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Finds element in  string  stating from requested position
    ''' </summary>
    ''' <param name="pos">Starting position</param>
    ''' <param name="s">String to search</param>
    ''' <returns>Position of value start in string</returns>
    ''' <remarks></remarks>
    Private Function findPosString(pos As Integer, s As String) As Integer
        Try
            Dim l As Integer
            l = s.Length
            If pos < 0 Then
                pos = 0
            End If
            Dim i As Integer = pos
            Do While i < l
                If s(i) = StringResources.DecodeString(1342540520) Then
                    i += 1
                Else
                    Exit Do
                End If
            Loop
            Return i
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "seachResult FindPosString failed:{0}", ex.ToString)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Returns the value of a $option, or an empty string when the option is absent, has no '=', or
    ''' parsing throws. A quoted value runs up to the next double quote and an unquoted value up to
    ''' the next space, so $x="a b" c gives a b.
    ''' </summary>
    Private Function getOptionValue(s As String, optionName As String) As String

        Dim res As String = String.Empty
        Dim l As Integer = s.Length
        ' The first "$" followed by the option name, in any case, is used. The characters
        ' after '$' are skipped by optionName.Length + 1. Example: "$abcd=12" with the
        ' name "abcd" gives pos 5, the '=', and the value "12".
        Dim pos As Integer = s.IndexOf("$" & optionName, 0, StringComparison.OrdinalIgnoreCase)
        Dim next1 As Boolean
        Try
            If pos >= 0 Then
                pos = pos + optionName.Length + 1
                ' When the option name ends the string, nothing follows and the result stays
                ' empty.
                next1 = pos < l
                If next1 Then
                    ' check for presence of ooption value separator
                    Dim i As Integer = findPosString(pos, s)
                    ' When only skipped characters follow the name, i equals the length and this
                    ' lookup throws. The Catch then leaves the result empty, as when no '=' is
                    ' found.
                    If s(i) = "="c Then
                        ' Found presence of option value separator
                        pos = findPosString(i + 1, s)
                        next1 = pos < l
                        Dim inString As Boolean
                        If next1 Then
                            ' Left with last option
                            inString = s(pos) = ChrW(34)
                            ' Let's check is string option is  delimited
                            If inString Then
                                ' Option is quot delimited'
                                pos = pos + 1
                            End If
                        End If
                        ' Without a closing quote or a space, the value runs to the end of the
                        ' string.
                        Do While next1 And pos < l
                            Dim c As Char = s(pos)
                            If (c = " "c And Not inString) Or (c = ChrW(34) And inString) Then
                                next1 = False
                            Else
                                res = res & c
                                pos += 1
                            End If
                        Loop
                    End If
                End If
            End If
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "seachResult GetOptionValue failed:{0}", ex.ToString)
        End Try
        ' Only non-empty values are logged, so an absent option leaves no trace at level 3.
        If res.Length > 0 Then
            AppLogger.Logger.LogMessage(3, "Param{0}={1}", optionName, res)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Splits search text into positive tokens (objectNames) and minus-signed tokens
    ''' (ExpressionList), resetting both arrays first. The dump at the last character always clears
    ''' the quote flag, so a non-empty string returns False only when the Catch runs. An empty
    ''' string returns True with both arrays empty.
    ''' </summary>
    Private Function splitCriteria(criteria As String, ByRef objectNames() As String, ByRef ExpressionList() As String) As Boolean
        Dim act As String = String.Empty
        Dim flagisQuotIn As Boolean
        Dim negative As Boolean
        Dim os, es As Integer
        ReDim objectNames(-1)
        ReDim ExpressionList(-1)
        Dim le As Integer = criteria.Length
        If le > 0 Then
            ' Let's go through input string
            Dim i As Integer = 0
            os = 0
            es = 0
            Try
                Dim ca() As Char = criteria.ToCharArray()
                Do While i < le
                    Dim ch As Char = ca(i)
                    Dim isSeparator As Boolean = False
                    ' '-' and '+' act as signs only outside quotes and before the first character
                    ' of a token; elsewhere they are text. Example: a-b -"c d" +e puts a-b and e
                    ' into objectNames, and the phrase c d, passed through TextHelper.FromFts3Syntax, into
                    ' ExpressionList.
                    If ch = "-"c And Not flagisQuotIn And act.Length = 0 Then
                        ' set expression type negative
                        negative = True
                    ElseIf ch = "+"c And Not flagisQuotIn And act.Length = 0 Then
                        ' set expression type positive
                        negative = False
                    ElseIf (ch = ChrW(34) And flagisQuotIn) Or (Not flagisQuotIn And (ch = " "c Or ch = ChrW(13) Or ch = ChrW(10))) Then
                        ' Separators are a closing quote, or a space, CR or LF outside quotes.
                        ' Tabs are kept as token text.
                        isSeparator = True
                    ElseIf ch = ChrW(34) Then
                        flagisQuotIn = True
                    Else
                        act = act & ch
                    End If
                    i += 1
                    ' Accumulated text is flushed at each separator and at the final character, so
                    ' a trailing token needs no separator.
                    If isSeparator Or i = le Then
                        If act.Length > 0 Then
                            ' we found separator, we have to dump accumulated string
                            ' Let's get otr from quots string
                            If flagisQuotIn AndAlso act.Length > 0 Then
                                act = TextHelper.FromFts3Syntax(act)
                            End If
                            ' lets store it in proper array
                            If negative Then
                                ' Each ReDim Preserve grows the array by exactly one slot, keeping
                                ' tokens in input order.
                                ReDim Preserve ExpressionList(es)
                                ExpressionList(es) = act
                                es += 1
                            Else
                                ReDim Preserve objectNames(os)
                                objectNames(os) = act
                                os += 1
                            End If
                            act = String.Empty
                        End If
                        ' The sign and quote state reset at every separator, even with no text, so
                        ' "- a" stores a as positive and repeated spaces are harmless.
                        negative = False
                        flagisQuotIn = False
                    End If
                Loop
            Catch ex As Exception
                AppLogger.Logger.LogMessage(1, "seachResult splitcriteria failed:{0}", ex.ToString)
                Return False
            End Try
        End If
        Return Not flagisQuotIn
    End Function
#End Region


End Class
