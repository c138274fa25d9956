Imports System.Runtime.CompilerServices

Friend NotInheritable Class PageLoader
    Implements ISearchService

    Private maxResults As Integer
    Private searchTerms As List(Of String)
    Private includeArchived As Boolean
    Private shortcutCount As Integer
    Private documentCount As Integer
    Private owner As AdapterSource
    Private imageService As IImageService
    Private stopRequested As Boolean
    Private searchFailed As Boolean
    Private resultCallback As ISearchService.SearchResultCallback

    Private Structure RowRange
        Public Start As Integer
        Public Count As Integer
        Public Indices() As Integer
    End Structure

    Public Sub New(ByVal source As AdapterSource)

        owner = source
        imageService = owner.GetImageService()
        searchTerms = New List(Of String)
        includeArchived = True

        maxResults = 200

    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub AddResultCallback(ByVal callback As ISearchService.SearchResultCallback) Implements ISearchService.AddResultCallback
        resultCallback = CType([Delegate].Combine(resultCallback, callback), ISearchService.SearchResultCallback)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub RemoveResultCallback(ByVal callback As ISearchService.SearchResultCallback) Implements ISearchService.RemoveResultCallback
        resultCallback = CType([Delegate].Remove(resultCallback, callback), ISearchService.SearchResultCallback)
    End Sub

    Public Function GetMaxResults() As Integer
        Return maxResults
    End Function

    Public Sub SetMaxResults(ByVal value As Integer) Implements ISearchService.SetMaxResults
        maxResults = value
    End Sub

    Public Function GetSearchTerms() As List(Of String)
        Return searchTerms
    End Function

    Public Function GetIncludeArchived() As Boolean Implements ISearchService.GetIncludeArchived
        Return includeArchived
    End Function

    Public Sub SetIncludeArchived(ByVal value As Boolean) Implements ISearchService.SetIncludeArchived
        includeArchived = value
    End Sub

    Public Function GetCaseSensitive() As Boolean
        Return False
    End Function

    Public Sub SetCaseSensitive(ByVal value As Boolean) Implements ISearchService.SetCaseSensitive
    End Sub

    Public Function HasResults() As Boolean Implements ISearchService.HasResults
        Return stopRequested
    End Function

    Public Function HasError() As Boolean Implements ISearchService.HasError
        Return searchFailed
    End Function

    Public Function SearchPages(ByVal criteria As String, ByVal folderId As Integer, ByVal days As Integer) As List(Of AdapterSource.CacheRow) Implements ISearchService.SearchPages

        Dim kind As ColumnKind
        Dim includeTerms() As String = {}
        Dim excludeTerms() As String = {}
        Dim childFolders() As Integer = {}
        Dim conditions As String = String.Empty
        Dim folderList As String = String.Empty
        Dim whereClause As String = String.Empty
        Dim limitClause As String = String.Empty
        Dim displayName As String = String.Empty
        Dim totalWatch As Stopwatch = Stopwatch.StartNew
        Dim readWatch As Stopwatch = Stopwatch.StartNew
        Dim list As New List(Of AdapterSource.CacheRow)
        searchTerms.Clear()

        stopRequested = False
        searchFailed = False
        shortcutCount = 0
        documentCount = 0

        AppContext.Log.LogMessage(2, StringTable.GetString(1423597525))
        AppContext.Log.LogMessage(2, StringTable.GetString(1423597495), includeArchived)
        AppContext.Log.LogMessage(2, StringTable.GetString(1423597457), criteria)
        AppContext.Log.LogMessage(2, StringTable.GetString(1423597435), days)
        AppContext.Log.LogMessage(2, StringTable.GetString(1423597413), folderId)

        Dim numberOfPages As Integer
        Integer.TryParse(GetOperatorCriteria(criteria, StringTable.GetString(1423652203)), numberOfPages)

        Dim query As String
        Dim operatorText As String
        Dim prefixText As String

        If numberOfPages > 0 Then
            query = String.Format(StringTable.GetString(1423597379), numberOfPages)
        Else

            If Not TryGetFulltextCriteria(criteria, includeTerms, excludeTerms) Then
                AppContext.Log.LogMessage(2, StringTable.GetString(1423597278))
                TryGetFulltextCriteria(criteria.Replace(""""c, " "c), includeTerms, excludeTerms)
            End If
            whereClause = StringTable.GetString(1423597241)
            If folderId > 0 Then
                folderList = folderId.ToString()
                imageService.FindNumbers(folderId, childFolders, True, False)
                If childFolders.Length > 0 Then
                    folderList = String.Concat(folderList, StringTable.GetString(1423651863), String.Join(StringTable.GetString(1423651863), Array.ConvertAll(Of Integer, String)(childFolders, AddressOf Convert.ToString)))
                End If
                whereClause = String.Concat(whereClause, StringTable.GetString(1423597218), folderList, StringTable.GetString(1423597205))
            End If
            If days > 0 Then
                whereClause = String.Concat(whereClause, String.Format(StringTable.GetString(1423597186), Now.Subtract(New TimeSpan(days, 0, 0, 0)).ToString(StringTable.GetString(1423597163))))
            End If

            For Each term As String In includeTerms
                If term.EndsWith(StringTable.GetString(1423597146)) Then
                    term = TextSystemHelpers.TrimQuotes(term)
                    operatorText = String.Empty
                    prefixText = String.Empty
                Else
                    operatorText = StringTable.GetString(1423697590)
                    prefixText = StringTable.GetString(1423700343)
                End If

                searchTerms.Add(term)

                If includeArchived Then
                    conditions &= String.Format(StringTable.GetString(1423597138), term.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), operatorText, prefixText)
                Else
                    conditions &= String.Format(StringTable.GetString(1423597020), term.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), prefixText)
                End If
            Next

            For Each term As String In excludeTerms
                If term.EndsWith(StringTable.GetString(1423597146)) Then
                    term = TextSystemHelpers.TrimQuotes(term)
                    operatorText = String.Empty
                    prefixText = String.Empty
                Else
                    operatorText = StringTable.GetString(1423697590)
                    prefixText = StringTable.GetString(1423700343)
                End If

                If includeArchived Then
                    conditions &= String.Format(StringTable.GetString(1423596834), term.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), operatorText, prefixText)
                Else
                    conditions &= String.Format(StringTable.GetString(1423596704), term.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), prefixText)
                End If
            Next

            whereClause &= conditions

            If maxResults > 0 Then
                limitClause = String.Concat(StringTable.GetString(1423596522), maxResults.ToString())
            End If

            If imageService.GetDatabase().HasFullTextIndex() Then
                query = StringTable.GetString(1423596513)
                query = String.Format(query, limitClause, whereClause)
            Else
                query = StringTable.GetString(1423596299)
                query = String.Format(query, limitClause, whereClause, imageService.GetDatabase().Key(), imageService.GetDatabase().CsKey())
            End If

        End If

        Dim limitReached As Boolean = False

        Try
            Using reader As IDataReader = imageService.GetDatabase().GetDataReader(query)
                AppContext.Log.LogMessage(2, StringTable.GetString(1423595901), totalWatch.ElapsedMilliseconds.ToString())

                readWatch = Stopwatch.StartNew
                While reader.Read() AndAlso Not limitReached And Not stopRequested
                    Dim cacheKey As String = DataReaderHelper.ReadStringColumn(4, reader)
                    Dim rowId As Integer = DataReaderHelper.ReadIntColumn(0, reader)
                    Dim folderRowId As Integer = rowId
                    imageService.TryGetImageInfo(cacheKey, kind, displayName)
                    If kind = ColumnKind.Folder And cacheKey.StartsWith(StringTable.GetString(1423685322)) Then
                        Integer.TryParse(cacheKey.Substring(2), folderRowId)
                    End If

                    Dim isShortcut As Boolean = Not DataReaderHelper.ReadIntColumn(5, reader) = 0

                    list.Add(New AdapterSource.CacheRow(owner,
                                    rowId,
                                    DataReaderHelper.ReadIntColumn(3, reader),
                                    folderRowId,
                                    isShortcut,
                                    DataReaderHelper.ReadStringColumn(1, reader),
                                    DataReaderHelper.ReadStringColumn(2, reader),
                                    DataReaderHelper.ReadIntColumn(6, reader), displayName))

                    If isShortcut Then shortcutCount += 1 Else documentCount += 1

                    If maxResults > 0 Then limitReached = (list.Count > maxResults)
                End While

                AppContext.Log.LogMessage(2, StringTable.GetString(1423595848), list.Count, readWatch.ElapsedMilliseconds)
            End Using

        Catch ex As Exception
            AppContext.Log.LogMessage(2, StringTable.GetString(1423595806), ex.ToString(), totalWatch.ElapsedMilliseconds)
            searchFailed = True
        End Try

        CompleteRows(list)

        If stopRequested Then
            AppContext.Log.LogMessage(1, StringTable.GetString(1423595752), list.Count, totalWatch.ElapsedMilliseconds)
        Else
            AppContext.Log.LogMessage(1, StringTable.GetString(1423595696), list.Count, totalWatch.ElapsedMilliseconds)
        End If

        Return list

    End Function

    Public Function SearchPagesAdvanced(ByVal text As String,
                           ByVal field1 As String,
                           ByVal field2 As String,
                           ByVal field3 As String,
                           ByVal field4 As String,
                           ByVal field5 As String,
                           ByVal filterText As String,
                           ByVal fulltext As String,
                           ByVal fulltextCriteria As String,
                           ByVal restriction As String,
                           ByVal wildcard As Boolean,
                           ByVal defaultCriteria As Boolean,
                           ByVal dateFrom As String,
                           ByVal dateTo As String,
                           ByVal expirationMode As ExpirationMode,
                           ByVal expirationDate As String,
                           ByVal folderId As Integer) As List(Of AdapterSource.CacheRow) Implements ISearchService.SearchPagesAdvanced

        Dim kind As ColumnKind
        Dim includeTerms() As String = {}
        Dim excludeTerms() As String = {}
        Dim childFolders() As Integer = {}
        Dim folderList As String = String.Empty
        Dim fields() As String = {field1, field2, field3, field4, field5}
        Dim whereClause As String = String.Empty
        Dim limitClause As String = String.Empty
        Dim displayName As String = String.Empty
        Dim totalWatch As Stopwatch = Stopwatch.StartNew
        Dim readWatch As Stopwatch = Stopwatch.StartNew
        Dim list As New List(Of AdapterSource.CacheRow)
        searchTerms.Clear()

        stopRequested = False
        searchFailed = False
        shortcutCount = 0
        documentCount = 0

        AppContext.Log.LogMessage(2, StringTable.GetString(1423595660))
        AppContext.Log.LogMessage(2, StringTable.GetString(1423597495), includeArchived)
        AppContext.Log.LogMessage(2, StringTable.GetString(1423595630), wildcard)
        AppContext.Log.LogMessage(2, StringTable.GetString(1423595594), defaultCriteria)
        AppContext.Log.LogMessage(2, StringTable.GetString(1423597413), folderId)
        AppContext.Log.LogMessage(2, StringTable.GetString(1423595574), dateFrom, dateTo)
        AppContext.Log.LogMessage(2,
                       StringTable.GetString(1423595542),
                       text,
                       field1,
                       field2,
                       field3,
                       field4,
                       field5,
                       filterText,
                       fulltext.Replace(StringTable.GetString(1423685674), StringTable.GetString(1423652405)),
                       restriction)

        AppContext.Log.LogMessage(2, StringTable.GetString(1423595461), expirationDate, expirationMode)

        Dim numberOfPages As Integer
        Integer.TryParse(GetOperatorCriteria(text, StringTable.GetString(1423652203)), numberOfPages)

        Dim query As String
        Dim prefixText As String
        Dim operatorText As String
        Dim limitReached As Boolean

        If numberOfPages > 0 Then
            query = String.Format(StringTable.GetString(1423597379), numberOfPages)
        Else
            If Not TryGetFulltextCriteria(fulltext, includeTerms, excludeTerms) Then
                AppContext.Log.LogMessage(2, StringTable.GetString(1423595420))
                TryGetFulltextCriteria(fulltext.Replace(""""c, " "c), includeTerms, excludeTerms)
            End If
            prefixText = StringTable.GetString(1423700343)
            operatorText = StringTable.GetString(1423697590)
            If wildcard Then
                prefixText = String.Empty
                operatorText = String.Empty
            End If
            whereClause = StringTable.GetString(1423597241)
            If folderId > 0 Then
                folderList = folderId.ToString()
                imageService.FindNumbers(folderId, childFolders, True, False)
                If childFolders.Length > 0 Then
                    folderList = String.Concat(folderList, StringTable.GetString(1423651863), String.Join(StringTable.GetString(1423651863), Array.ConvertAll(Of Integer, String)(childFolders, AddressOf Convert.ToString)))
                End If
                whereClause = String.Concat(whereClause, StringTable.GetString(1423597218), folderList, StringTable.GetString(1423597205))
            End If
            If text.Length > 0 Then
                If includeArchived Then
                    whereClause &= String.Format(StringTable.GetString(1423595383), text.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), operatorText)
                Else
                    whereClause &= String.Format(StringTable.GetString(1423595343), text.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), prefixText)
                End If
            End If
            If defaultCriteria Then
                whereClause &= StringTable.GetString(1423595288)
            Else
                If DateHelper.IsValidDate(dateFrom) AndAlso DateHelper.IsValidDate(dateTo) Then
                    whereClause &= String.Format(StringTable.GetString(1423595270), dateFrom, dateTo)
                End If
                If DateHelper.IsValidDate(expirationDate) Then
                    Select Case expirationMode
                        Case ExpirationMode.ExpiredAfter
                            whereClause = String.Concat(whereClause, StringTable.GetString(1423595199), expirationDate, StringTable.GetString(1423595173))
                        Case ExpirationMode.ExpiredAt
                            whereClause = String.Concat(whereClause, StringTable.GetString(1423595155), expirationDate, StringTable.GetString(1423595173))
                        Case ExpirationMode.ExpiredBefore
                            whereClause = String.Concat(whereClause, StringTable.GetString(1423595129), expirationDate, StringTable.GetString(1423595173))
                    End Select
                End If
                For index As Integer = 0 To fields.GetUpperBound(0)
                    If fields(index).Length > 0 Then
                        If includeArchived Then
                            whereClause &= String.Format(StringTable.GetString(1423595111), fields(index).Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), operatorText)
                        Else
                            whereClause &= String.Format(StringTable.GetString(1423594985), fields(index).Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), prefixText)
                        End If
                    End If
                Next
                If filterText.Length > 0 Then
                    If includeArchived Then
                        whereClause &= String.Format(StringTable.GetString(1423594865), filterText.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), operatorText)
                    Else
                        whereClause &= String.Format(StringTable.GetString(1423594831), filterText.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), prefixText)
                    End If
                End If
                If fulltextCriteria.Length > 0 Then
                    searchTerms.Add(fulltextCriteria)
                    whereClause &= String.Format(StringTable.GetString(1423594782), fulltextCriteria.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), prefixText)
                End If
                For Each term As String In includeTerms
                    If term.EndsWith(StringTable.GetString(1423597146)) Then
                        term = TextSystemHelpers.TrimQuotes(term)
                        operatorText = String.Empty
                        prefixText = String.Empty
                    Else
                        operatorText = StringTable.GetString(1423697590)
                        prefixText = StringTable.GetString(1423700343)
                    End If
                    searchTerms.Add(term)
                    If includeArchived Then
                        whereClause &= String.Format(StringTable.GetString(1423594721), term.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), operatorText)
                    Else
                        whereClause &= String.Format(StringTable.GetString(1423594684), term.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), prefixText)
                    End If
                Next
                For Each term As String In excludeTerms
                    If term.EndsWith(StringTable.GetString(1423597146)) Then
                        term = TextSystemHelpers.TrimQuotes(term)
                        operatorText = String.Empty
                        prefixText = String.Empty
                    Else
                        operatorText = StringTable.GetString(1423697590)
                        prefixText = StringTable.GetString(1423700343)
                    End If
                    If includeArchived Then
                        whereClause &= String.Format(StringTable.GetString(1423594636), term.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), operatorText)
                    Else
                        whereClause &= String.Format(StringTable.GetString(1423594591), term.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), prefixText)
                    End If
                Next
            End If
            If restriction.Length > 0 Then
                If includeArchived Then
                    whereClause &= String.Format(StringTable.GetString(1423594543), restriction.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), operatorText, prefixText)
                Else
                    whereClause &= String.Format(StringTable.GetString(1423594437), restriction.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), prefixText)
                End If
            End If

            If maxResults > 0 Then
                limitClause = String.Concat(StringTable.GetString(1423596522), maxResults.ToString())
            End If

            If imageService.GetDatabase().HasFullTextIndex() Then
                query = StringTable.GetString(1423596513)
                query = String.Format(query, limitClause, whereClause)
            Else
                query = StringTable.GetString(1423594320)
                query = String.Format(query, limitClause, whereClause, imageService.GetDatabase().Key(), imageService.GetDatabase().CsKey())
            End If
        End If

        AppContext.Log.LogMessage(3, StringTable.GetString(1423593925), query)

        limitReached = False
        Try
            Using reader As IDataReader = imageService.GetDatabase().GetDataReader(query)
                AppContext.Log.LogMessage(2, StringTable.GetString(1423593880), totalWatch.ElapsedMilliseconds.ToString())

                readWatch = Stopwatch.StartNew
                While reader.Read() AndAlso Not limitReached And Not stopRequested
                    Dim cacheKey As String = DataReaderHelper.ReadStringColumn(4, reader)
                    Dim rowId As Integer = DataReaderHelper.ReadIntColumn(0, reader)
                    Dim folderRowId As Integer = rowId
                    imageService.TryGetImageInfo(cacheKey, kind, displayName)
                    If kind = ColumnKind.Folder And cacheKey.StartsWith(StringTable.GetString(1423685322)) Then
                        Integer.TryParse(cacheKey.Substring(2), folderRowId)
                    End If

                    Dim isShortcut As Boolean = Not DataReaderHelper.ReadIntColumn(5, reader) = 0

                    list.Add(New AdapterSource.CacheRow(owner,
                                    rowId,
                                    DataReaderHelper.ReadIntColumn(3, reader),
                                    folderRowId,
                                    isShortcut,
                                    DataReaderHelper.ReadStringColumn(1, reader),
                                    DataReaderHelper.ReadStringColumn(2, reader),
                                    DataReaderHelper.ReadIntColumn(6, reader), displayName))

                    If isShortcut Then shortcutCount += 1 Else documentCount += 1

                    If maxResults > 0 Then limitReached = (list.Count > maxResults)
                End While

                AppContext.Log.LogMessage(2, StringTable.GetString(1423593847), list.Count, readWatch.ElapsedMilliseconds)
            End Using

        Catch ex As Exception
            AppContext.Log.LogMessage(2, StringTable.GetString(1423595806), ex.ToString(), totalWatch.ElapsedMilliseconds)
            searchFailed = True
        End Try

        CompleteRows(list)

        AppContext.Log.LogMessage(2, StringTable.GetString(1423593797), readWatch.ElapsedMilliseconds.ToString())

        If stopRequested Then
            AppContext.Log.LogMessage(1, StringTable.GetString(1423593745), list.Count, totalWatch.ElapsedMilliseconds)
        Else
            AppContext.Log.LogMessage(1, StringTable.GetString(1423593689), list.Count, totalWatch.ElapsedMilliseconds)
        End If

        Return list

    End Function

    Private Sub CompleteRows(ByVal rows As List(Of AdapterSource.CacheRow))

        Dim watch As Stopwatch = Stopwatch.StartNew
        Dim count As Integer = 0

        AppContext.Log.LogMessage(2, StringTable.GetString(1423593653))

        For Each row As AdapterSource.CacheRow In rows
            If row.PageNr > 1 And row.ItemId > 0 Then
                Using reader As IDataReader = imageService.GetDatabase().GetDataReader(String.Format(StringTable.GetString(1423593609), row.ItemId))
                    If reader.Read() Then row.FromRelationString(DataReaderHelper.ReadStringColumn(0, reader))
                End Using
            End If
        Next

        AppContext.Log.LogMessage(2, StringTable.GetString(1423593563), count, watch.ElapsedMilliseconds)

    End Sub

    Private Function TrimMarker(ByVal text As String) As String

        Dim result As String = text

        Try
            While result.StartsWith(StringTable.GetString(1423697590))
                result = result.Substring(1)
            End While
            While result.EndsWith(StringTable.GetString(1423697590))
                result = result.Substring(0, result.Length - 1)
            End While

        Catch ex As Exception
            AppContext.Log.LogMessage(1, StringTable.GetString(1423593525), ex.ToString())
        End Try

        Return result

    End Function

    Private Function SkipBlanks(ByVal start As Integer, ByVal text As String) As Integer

        Try
            Dim length As Integer = text.Length
            If start < 0 Then start = 0
            Dim position As Integer = start
            Dim searching As Boolean = position < length
            While searching
                If text(position) = StringTable.GetString(1423652405) Then
                    position += 1
                    searching = position < length
                Else
                    searching = False
                End If
            End While
            Return position

        Catch ex As Exception
            AppContext.Log.LogMessage(1, StringTable.GetString(1423593486), ex.ToString())
        End Try

        Return 0

    End Function

    Private Function GetOperatorCriteria(ByVal text As String, ByVal name As String) As String

        Dim quoted As Boolean
        Dim value As String = String.Empty
        Dim length As Integer = text.Length
        Dim position As Integer = text.IndexOf("$" & name, 0, StringComparison.OrdinalIgnoreCase)
        Dim searching As Boolean
        Dim equalsAt As Integer
        Dim current As Char

        Try
            If position >= 0 Then
                position += name.Length + 1

                searching = position < length
                If searching Then
                    equalsAt = SkipBlanks(position, text)

                    If text(equalsAt) = "="c Then
                        position = SkipBlanks(equalsAt + 1, text)
                        searching = position < length
                        If searching Then
                            quoted = (text(position) = """"c)
                            If quoted Then position += 1
                        End If
                        Do While searching And position < length
                            current = text(position)
                            If current = " "c And Not quoted Or current = """"c And quoted Then
                                searching = False
                            Else
                                value &= current
                                position += 1
                            End If
                        Loop
                    End If
                End If

            End If

        Catch ex As Exception
            AppContext.Log.LogMessage(1, StringTable.GetString(1423593455), ex.ToString())
        End Try

        If value.Length > 0 Then AppContext.Log.LogMessage(3, StringTable.GetString(1423593403), name, value)

        Return value

    End Function

    Private Function TryGetFulltextCriteria(ByVal text As String, ByRef includeTerms() As String, ByRef excludeTerms() As String) As Boolean

        Dim inQuotes As Boolean
        Dim exclude As Boolean
        Dim word As String = String.Empty
        includeTerms = New String() {}
        excludeTerms = New String() {}
        Dim length As Integer = text.Length
        Dim position As Integer
        Dim includeCount As Integer
        Dim excludeCount As Integer
        Dim chars() As Char
        Dim current As Char
        Dim endOfWord As Boolean

        If length > 0 Then
            position = 0
            includeCount = 0
            excludeCount = 0
            Try
                chars = text.ToCharArray()
                While position < length
                    current = chars(position)
                    endOfWord = False
                    If current = "-"c And Not inQuotes And word.Length = 0 Then
                        exclude = True
                    ElseIf current = "+"c And Not inQuotes And word.Length = 0 Then
                        exclude = False
                    ElseIf current = """"c And inQuotes Or Not inQuotes And (current = " "c Or (current = ControlChars.Cr Or current = ControlChars.Lf)) Then
                        endOfWord = True
                    ElseIf current = """"c Then
                        inQuotes = True
                    Else
                        word &= current
                    End If

                    If Not endOfWord Then
                        position += 1
                        endOfWord = (position = length)
                    End If

                    If endOfWord Then
                        If word.Length > 0 Then
                            If inQuotes AndAlso word.Length > 0 Then
                                word = TextSystemHelpers.QuoteValue(word)
                            End If
                            If exclude Then
                                ReDim Preserve excludeTerms(excludeCount)
                                excludeTerms(excludeCount) = word
                                excludeCount += 1
                            Else
                                ReDim Preserve includeTerms(includeCount)
                                includeTerms(includeCount) = word
                                includeCount += 1
                            End If
                            word = String.Empty
                        End If
                        exclude = False
                        inQuotes = False
                        position += 1
                    End If
                End While

            Catch ex As Exception
                AppContext.Log.LogMessage(1, StringTable.GetString(1423593365), ex.ToString())
                Return False
            End Try
        End If

        Return Not inQuotes

    End Function

End Class
