''' <summary>
''' Runs the simple and advanced archive searches for a search panel. Both build one SQL text, read
''' its rows into SearchResult objects, then load relation strings for hits past page 1. The m_
''' state is reset at the start of each search and describes only the latest one.
''' </summary>
Friend NotInheritable Class ArchiveSearcher
    Implements ISearchPanel

    Private m_MaxItemCount As Integer
    Private m_SearchWordsInList As List(Of String)

    ' Do we surround any word with wildcards
    Private m_IncludeWildcards As Boolean


    Private m_Archive As TelvoTra.Archive
    Private m_db As IArchiveService
    Private m_IsDirectHitForLastQuery As Boolean
    ''' <summary>
    ''' m_FilesCount counts rows flagged as documents and m_KeyCount the rest; both are reset by
    ''' each search.
    ''' </summary>
    Private m_FilesCount As Integer
    Private m_KeyCount As Integer

    ''' <summary>
    ''' Cleared at the start of each search and checked once per row read.
    ''' </summary>
    Private m_StopSearch As Boolean
    Private m_SearchError As Boolean

    Public Sub New(ByVal a As TelvoTra.Archive)

        m_Archive = a
        m_db = m_Archive.InternalAccess

        ' We always build the searchWordList
        m_SearchWordsInList = New List(Of String)

        ' Set same defaults
        m_IncludeWildcards = True
        ' A count of zero or less removes both the SQL limit clause and the in-loop cap.
        m_MaxItemCount = 200
    End Sub


    Public Event SearchResult As ISearchPanel.SearchResultHandler Implements ISearchPanel.SearchResult

    Public Property MaxItemCount() As Integer Implements ISearchPanel.MaxItemCount
        Get
            Return m_MaxItemCount
        End Get
        Set(ByVal value As Integer)
            m_MaxItemCount = value
        End Set
    End Property


    ''' <summary>
    ''' This hands out the same list the searches fill, not a copy; every search clears it first, so
    ''' a caller holding it sees it change.
    ''' </summary>
    Public ReadOnly Property GetRecentSearches() As List(Of String) Implements ISearchPanel.GetRecentSearches
        Get
            Return m_SearchWordsInList
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes m_IncludeWildcards, which picks between the two format templates for each
    ''' clause.
    ''' </summary>
    Public Property GetShowHidden() As Boolean Implements ISearchPanel.GetShowHidden
        Get
            Return m_IncludeWildcards
        End Get
        Set(ByVal value As Boolean)
            m_IncludeWildcards = value
        End Set
    End Property


    Public Property IncludeWildcards() As Boolean Implements ISearchPanel.IncludeWildcards
        Get
            ' Never used, but must be there
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public ReadOnly Property StopSearch() As Boolean Implements ISearchPanel.StopSearch
        Get
            Return m_StopSearch
        End Get
    End Property

    Public ReadOnly Property SearchError() As Boolean Implements ISearchPanel.SearchError
        Get
            Return m_SearchError
        End Get
    End Property



    ''' <summary>
    ''' Search archive for single word
    ''' </summary>
    ''' <param name="Word">Word to search for</param>
    ''' <param name="ItemId">0=Search all documents, else only one document ID</param>
    ''' <param name="DaysLast">0=Search all period, else restrict to X days</param>
    ''' <returns>List with SearchResult classes</returns>
    Public Function SearchArchive(ByVal Word As String, ByVal ItemId As Integer, ByVal DaysLast As Integer) _
        As List(Of TelvoTra.Archive.SearchResult) _
        Implements ISearchPanel.SearchArchive

        Dim Seperators() As String = New String() {}

        Dim WildcardMatch() As String = New String() {}

        Dim IncludeFilesId() As Integer = New Integer() {}

        Dim WhereClauseKeys As String = String.Empty
        Dim ParentsOr As String = String.Empty
        Dim SearchCriteria As String = String.Empty
        Dim LimitClause As String = String.Empty
        Dim SubPath As String = String.Empty

        Dim SqlKeyItemLines As String = String.Empty

        ' List with info from the archive
        Dim ArchiveDayRet As List(Of TelvoTra.Archive.SearchResult)
        Dim PerfWatchAll As Stopwatch = Stopwatch.StartNew
        Dim PerfWatch As Stopwatch = Stopwatch.StartNew


        ' Reset, when calling a second time it began with old info.
        ArchiveDayRet = New List(Of TelvoTra.Archive.SearchResult)
        Me.m_SearchWordsInList.Clear()
        Me.m_StopSearch = False
        Me.m_SearchError = False

        Me.m_FilesCount = 0
        Me.m_KeyCount = 0

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342563958), {})

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342563924), {m_IncludeWildcards})
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342563890), {Word})
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342563880), {DaysLast})
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342563846), {ItemId})

        ' Test on itemID
        Dim FromIpos As Integer
        ' When the search text carries a positive numeric value for this tag, every other
        ' criterion is ignored and a fixed query for that value runs. A missing tag or a
        ' non-numeric value leaves FromIpos at 0.
        Integer.TryParse(GetSearchCriteriaValue(Word, StringResources.DecodeString(1342564064)), FromIpos)
        If FromIpos > 0 Then
            SqlKeyItemLines = String.Format(StringResources.DecodeString(1342564073), FromIpos)
        Else
            ' Replace DOUBLEQUOTE with SPACE
            If GetWordSearchCriteria(Word, Seperators, WildcardMatch) = False Then
                AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342564212), {})
                GetWordSearchCriteria(Word.Replace(ControlChars.Quote, " "c), Seperators, WildcardMatch)
            End If

            SearchCriteria = StringResources.DecodeString(1342564179)
            ' Array IncludeFilesId= Document ID from Restrict to Document # 

            If ItemId > 0 Then
                ' The document and every child returned by GetChildrenItems are matched. For
                ' ItemId 7 with children 8 and 9, the list is 7, 8 and 9 joined by the same
                ' separator.
                ParentsOr = ItemId.ToString
                m_db.GetChildrenItems(ItemId, IncludeFilesId, True, False)
                If IncludeFilesId.Length > 0 Then
                    ParentsOr = ParentsOr & StringResources.DecodeString(1342564168) & String.Join(StringResources.DecodeString(1342564168), Array.ConvertAll(IncludeFilesId, New Converter(Of Integer, String)(AddressOf Convert.ToString)))
                End If

                SearchCriteria = SearchCriteria & StringResources.DecodeString(1342564144) & ParentsOr & StringResources.DecodeString(1342564135)
            End If

            If DaysLast > 0 Then
                ' Whole days are counted back from the current time of day, so DaysLast 30 at
                ' 14:00 gives 14:00 thirty days earlier.
                Dim FromDate As Date = Now.Subtract(New TimeSpan(DaysLast, 0, 0, 0))
                SearchCriteria = SearchCriteria & String.Format(StringResources.DecodeString(1342564112), FromDate.ToString(StringResources.DecodeString(1342564105)))
            End If

            Dim WildPrefix As String
            Dim WildSuffix As String

            For Each HasWord As String In Seperators
                If HasWord.EndsWith(StringResources.DecodeString(1342564344)) Then
                    HasWord = TextHelper.TrimQuotes(HasWord)
                    WildPrefix = String.Empty
                    WildSuffix = String.Empty
                Else
                    WildPrefix = StringResources.DecodeString(1342564320)
                    WildSuffix = StringResources.DecodeString(1342546768)
                End If

                ' Only included terms are recorded here; excluded terms from WildcardMatch are
                ' not.
                m_SearchWordsInList.Add(HasWord)

                If m_IncludeWildcards Then
                    ' Every user value passes through this same Replace before it is formatted
                    ' into the SQL text; any new clause should do the same.
                    WhereClauseKeys &= String.Format(StringResources.DecodeString(1342506286), HasWord.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)), WildPrefix, WildSuffix)
                Else
                    WhereClauseKeys &= String.Format(StringResources.DecodeString(1342506618), HasWord.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)), WildSuffix)
                End If
            Next
            ' Terms written with a leading "-" arrive here and use their own templates.
            For Each HasWord As String In WildcardMatch
                If HasWord.EndsWith(StringResources.DecodeString(1342564344)) Then
                    HasWord = TextHelper.TrimQuotes(HasWord)
                    WildPrefix = String.Empty
                    WildSuffix = String.Empty
                Else
                    WildPrefix = StringResources.DecodeString(1342564320)
                    WildSuffix = StringResources.DecodeString(1342546768)
                End If

                If m_IncludeWildcards Then
                    WhereClauseKeys &= String.Format(StringResources.DecodeString(1342506691), HasWord.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)), WildPrefix, WildSuffix)
                Else
                    WhereClauseKeys &= String.Format(StringResources.DecodeString(1342506770), HasWord.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)), WildSuffix)
                End If
            Next

            SearchCriteria &= WhereClauseKeys

            ' A count of zero or less adds no limit clause, so the query returns every match.
            If m_MaxItemCount > 0 Then
                LimitClause = StringResources.DecodeString(1342511230) & m_MaxItemCount.ToString
            End If

            ' Embedded and server connections use different templates, and the server one also
            ' takes the database name and port as format arguments 2 and 3.
            If m_db.GetConnectionInfo().IsEmbedded() Then
                SqlKeyItemLines = StringResources.DecodeString(1342511211)
                SqlKeyItemLines = String.Format(SqlKeyItemLines, LimitClause, SearchCriteria)
            Else
                SqlKeyItemLines = StringResources.DecodeString(1342511260)
                SqlKeyItemLines = String.Format(SqlKeyItemLines, LimitClause, SearchCriteria, m_db.GetConnectionInfo().GetDatabaseName(), m_db.GetConnectionInfo().GetServerPort())
            End If
        End If


        Try
            Dim TooFast As Boolean
            TooFast = False

            ' Any failure opening or reading the query is logged and sets m_SearchError, and rows
            ' read before the failure are still returned.
            Using DataReader As IDataReader = m_db.GetDatabase().RunQuery(SqlKeyItemLines)

                AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342569479), {PerfWatchAll.ElapsedMilliseconds.ToString})
                PerfWatch = Stopwatch.StartNew

                Dim KeywordItemId As Integer

                ' Read runs before the TooFast check, so the row after the cap is read but not
                ' added. TooFast turns true only once Count exceeds m_MaxItemCount, so up to
                ' m_MaxItemCount + 1 results come back; with the default 200 the loop stops after
                ' the 201st. A true m_StopSearch ends the loop and keeps the rows gathered so far.
                While (DataReader.Read() AndAlso Not TooFast) And Not m_StopSearch

                    ' Column positions must match the select list of every template: 0 is the item
                    ' id, 4 the file text, 5 the first-document flag, and 1, 2, 3 and 6 pass
                    ' straight into SearchResult.
                    Dim Word2 As String = DataReaderHelper.RdrGetString(4, DataReader)

                    KeywordItemId = DataReaderHelper.RdrGetInteger(0, DataReader)
                    ' Page starts as the item id and is replaced only for page links whose text
                    ' starts with the tag. The number is read from the third character on, and a
                    ' non-numeric rest sets Page to 0, because TryParse writes 0 when it fails.
                    Dim Page As Integer = KeywordItemId
                    Dim O As ContentKind

                    m_db.TryGetFile(Word2, O, SubPath)
                    If O = ContentKind.CoverPage And Word2.StartsWith(StringResources.DecodeString(1342562005)) Then
                        Integer.TryParse(Word2.Substring(2), Page)
                    End If

                    ' Any nonzero value marks the row as a document itself; every other row counts
                    ' as a keyword line.
                    Dim IsFirstDoc As Boolean = (DataReaderHelper.RdrGetInteger(5, DataReader) <> 0)

                    ArchiveDayRet.Add(New TelvoTra.Archive.SearchResult(m_Archive, KeywordItemId,
                                                                   DataReaderHelper.RdrGetInteger(3, DataReader), Page,
                                                                   IsFirstDoc,
                                                                   DataReaderHelper.RdrGetString(1, DataReader), DataReaderHelper.RdrGetString(2, DataReader),
                                                                   DataReaderHelper.RdrGetInteger(6, DataReader), SubPath))

                    If IsFirstDoc Then
                        m_FilesCount += 1
                    Else
                        ' we have lines with Found keywords
                        m_KeyCount += 1
                    End If



                    If m_MaxItemCount > 0 Then
                        TooFast = ArchiveDayRet.Count > m_MaxItemCount
                    End If

                End While

                AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342569682), {ArchiveDayRet.Count, PerfWatch.ElapsedMilliseconds})
            End Using
        Catch ex As Exception
            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342511857), {ex.ToString, PerfWatchAll.ElapsedMilliseconds})
            Me.m_SearchError = True
        End Try


        ' Get relation info for records that are not on the first page
        FixRelationFromArchive(ArchiveDayRet)

        If m_StopSearch Then
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342569842), {ArchiveDayRet.Count, PerfWatchAll.ElapsedMilliseconds})
        Else
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342569802), {ArchiveDayRet.Count, PerfWatchAll.ElapsedMilliseconds})
        End If

        Return ArchiveDayRet
    End Function

    ''' <summary>
    ''' This follows the same flow as SearchArchive but adds per-field clauses. Title, the five
    ''' fields, Subject, Words, Keyword and Category must not be Nothing, because their Length or
    ''' Replace is read unconditionally. Dates and the expiry date go into the query as the given
    ''' text.
    ''' </summary>
    Public Function AdvancedSearch(ByVal Title As String, ByVal Field1 As String, ByVal Field2 As String,
                                   ByVal Field3 As String, ByVal Field4 As String, ByVal Field5 As String,
                                   ByVal Subject As String, ByVal Words As String, ByVal Keyword As String,
                                   ByVal Category As String, ByVal ExactMatch As Boolean, ByVal FixedFilter As Boolean,
                                   ByVal DateFrom As String, ByVal DateTo As String,
                                   ByVal ExpirationTag As TelvoTra.Data.ExpirationTagsEnum, ByVal ExpirationDate As String,
                                   ByVal ItemId As Integer) _
        As List(Of TelvoTra.Archive.SearchResult) _
        Implements ISearchPanel.AdvancedSearch

        Dim Seperators() As String = New String() {}
        Dim WildcardMatch() As String = New String() {}
        Dim IncludeFilesId() As Integer = New Integer() {}
        Dim ParentsOr As String = String.Empty
        Dim FieldValues() As String = New String() {Field1, Field2, Field3, Field4, Field5}
        Dim SearchCriteria As String = String.Empty
        Dim LimitClause As String = String.Empty
        Dim SubPath As String = String.Empty
        Dim PerfWatchAll As Stopwatch = Stopwatch.StartNew
        Dim PerfWatch As Stopwatch = Stopwatch.StartNew
        Dim ArchiveDayRet As New List(Of TelvoTra.Archive.SearchResult)

        m_SearchWordsInList.Clear()
        m_StopSearch = False
        m_SearchError = False
        m_FilesCount = 0
        m_KeyCount = 0

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342569750), {})
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342563924), {m_IncludeWildcards})
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342569972), {ExactMatch})
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342569936), {FixedFilter})
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342563846), {ItemId})
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342569932), {DateFrom, DateTo})
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342569900), {Title, Field1, Field2, Field3, Field4, Field5, Subject,
                                    Words.Replace(StringResources.DecodeString(1342540069), StringResources.DecodeString(1342540520)), Category})
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342570079), {ExpirationDate, ExpirationTag})

        Dim FromIpos As Integer
        ' The tag is read from Title here, not from Words.
        Integer.TryParse(GetSearchCriteriaValue(Title, StringResources.DecodeString(1342564064)), FromIpos)
        Dim SqlKeyItemLines As String
        Dim WildSuffix As String
        Dim WildPrefix As String

        If FromIpos > 0 Then
            SqlKeyItemLines = String.Format(StringResources.DecodeString(1342564073), FromIpos)
        Else
            If GetWordSearchCriteria(Words, Seperators, WildcardMatch) = False Then
                AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342570022), {})
                GetWordSearchCriteria(Words.Replace(ControlChars.Quote, " "c), Seperators, WildcardMatch)
            End If

            WildSuffix = StringResources.DecodeString(1342546768)
            WildPrefix = StringResources.DecodeString(1342564320)
            ' ExactMatch clears both wildcards for the title, field, subject, keyword and category
            ' clauses.
            If ExactMatch Then
                WildSuffix = String.Empty
                WildPrefix = String.Empty
            End If

            SearchCriteria = StringResources.DecodeString(1342564179)

            If ItemId > 0 Then
                ParentsOr = ItemId.ToString
                m_db.GetChildrenItems(ItemId, IncludeFilesId, True, False)
                If IncludeFilesId.Length > 0 Then
                    ParentsOr = ParentsOr & StringResources.DecodeString(1342564168) & String.Join(StringResources.DecodeString(1342564168), Array.ConvertAll(IncludeFilesId, New Converter(Of Integer, String)(AddressOf Convert.ToString)))
                End If

                SearchCriteria = SearchCriteria & StringResources.DecodeString(1342564144) & ParentsOr & StringResources.DecodeString(1342564135)
            End If

            ' With wildcards on, only WildPrefix is passed here; with them off, only WildSuffix.
            If Title.Length > 0 Then
                If m_IncludeWildcards Then
                    SearchCriteria &= String.Format(StringResources.DecodeString(1342511839), Title.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)), WildPrefix)
                Else
                    SearchCriteria &= String.Format(StringResources.DecodeString(1342511773), Title.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)), WildSuffix)
                End If
            End If

            ' FixedFilter replaces dates, expiry, fields, subject, keyword, category and all word
            ' terms with one fixed clause. Only ItemId and Title still apply, and
            ' m_SearchWordsInList stays empty.
            If FixedFilter Then
                SearchCriteria &= StringResources.DecodeString(1342570146)
            Else
                ' A date range is added only when both ends have a value, so one end alone adds
                ' nothing.
                If ValueChecker.HasValue(DateFrom) AndAlso ValueChecker.HasValue(DateTo) Then
                    SearchCriteria &= String.Format(StringResources.DecodeString(1342570140),
                                                    DateFrom.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)),
                                                    DateTo.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)))
                End If
                If ValueChecker.HasValue(ExpirationDate) Then
                    Dim SafeExpirationDate As String = ExpirationDate.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613))
                    ' Any other tag value adds no expiry clause.
                    Select Case ExpirationTag
                        Case TelvoTra.Data.ExpirationTagsEnum.ExpiredAfter
                            SearchCriteria = SearchCriteria & StringResources.DecodeString(1342570309) & SafeExpirationDate & StringResources.DecodeString(1342570303)
                        Case TelvoTra.Data.ExpirationTagsEnum.ExpiredAt
                            SearchCriteria = SearchCriteria & StringResources.DecodeString(1342570281) & SafeExpirationDate & StringResources.DecodeString(1342570303)
                        Case TelvoTra.Data.ExpirationTagsEnum.ExpiredBefore
                            SearchCriteria = SearchCriteria & StringResources.DecodeString(1342570243) & SafeExpirationDate & StringResources.DecodeString(1342570303)
                    End Select
                End If

                ' Empty fields add nothing.
                For i As Integer = 0 To FieldValues.GetUpperBound(0)
                    If FieldValues(i).Length > 0 Then
                        If m_IncludeWildcards Then
                            SearchCriteria &= String.Format(StringResources.DecodeString(1342511968), FieldValues(i).Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)), WildPrefix)
                        Else
                            SearchCriteria &= String.Format(StringResources.DecodeString(1342511903), FieldValues(i).Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)), WildSuffix)
                        End If
                    End If
                Next

                If Subject.Length > 0 Then
                    If m_IncludeWildcards Then
                        SearchCriteria &= String.Format(StringResources.DecodeString(1342512019), Subject.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)), WildPrefix)
                    Else
                        SearchCriteria &= String.Format(StringResources.DecodeString(1342512211), Subject.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)), WildSuffix)
                    End If
                End If

                ' Keyword always takes WildSuffix, whatever m_IncludeWildcards is, and it is
                ' recorded in m_SearchWordsInList ahead of the word terms.
                If Keyword.Length > 0 Then
                    m_SearchWordsInList.Add(Keyword)
                    SearchCriteria &= String.Format(StringResources.DecodeString(1342512186), Keyword.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)), WildSuffix)
                End If

                If Category.Length > 0 Then
                    If m_IncludeWildcards Then
                        SearchCriteria &= String.Format(StringResources.DecodeString(1342512137), Category.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)), WildPrefix, WildSuffix)
                    Else
                        SearchCriteria &= String.Format(StringResources.DecodeString(1342512287), Category.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)), WildSuffix)
                    End If
                End If

                ' These loops reassign WildPrefix and WildSuffix for every term, so any clause
                ' that should follow ExactMatch must be appended before this point. A term ending
                ' in the marker has its quotes trimmed and gets no wildcards; every other term
                ' gets both, whatever ExactMatch says.
                For Each HasWord As String In Seperators
                    If HasWord.EndsWith(StringResources.DecodeString(1342564344)) Then
                        HasWord = TextHelper.TrimQuotes(HasWord)
                        WildPrefix = String.Empty
                        WildSuffix = String.Empty
                    Else
                        WildPrefix = StringResources.DecodeString(1342564320)
                        WildSuffix = StringResources.DecodeString(1342546768)
                    End If

                    m_SearchWordsInList.Add(HasWord)

                    If m_IncludeWildcards Then
                        SearchCriteria &= String.Format(StringResources.DecodeString(1342512442), HasWord.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)), WildPrefix)
                    Else
                        SearchCriteria &= String.Format(StringResources.DecodeString(1342512635), HasWord.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)), WildSuffix)
                    End If
                Next

                For Each HasWord As String In WildcardMatch
                    If HasWord.EndsWith(StringResources.DecodeString(1342564344)) Then
                        HasWord = TextHelper.TrimQuotes(HasWord)
                        WildPrefix = String.Empty
                        WildSuffix = String.Empty
                    Else
                        WildPrefix = StringResources.DecodeString(1342564320)
                        WildSuffix = StringResources.DecodeString(1342546768)
                    End If

                    If m_IncludeWildcards Then
                        SearchCriteria &= String.Format(StringResources.DecodeString(1342512579), HasWord.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)), WildPrefix)
                    Else
                        SearchCriteria &= String.Format(StringResources.DecodeString(1342512516), HasWord.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613)), WildSuffix)
                    End If
                Next
            End If

            If m_MaxItemCount > 0 Then
                LimitClause = StringResources.DecodeString(1342511230) & m_MaxItemCount.ToString
            End If

            If m_db.GetConnectionInfo().IsEmbedded() Then
                SqlKeyItemLines = StringResources.DecodeString(1342511211)
                SqlKeyItemLines = String.Format(SqlKeyItemLines, LimitClause, SearchCriteria)
            Else
                SqlKeyItemLines = StringResources.DecodeString(1342511260)
                SqlKeyItemLines = String.Format(SqlKeyItemLines, LimitClause, SearchCriteria, m_db.GetConnectionInfo().GetDatabaseName(), m_db.GetConnectionInfo().GetServerPort())
            End If
        End If

        ' The full SQL text is logged at level 3 here, which SearchArchive does not do.
        AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342567519), {SqlKeyItemLines})

        Dim TooFast As Boolean
        TooFast = False
        Try
            Using DataReader As IDataReader = m_db.GetDatabase().RunQuery(SqlKeyItemLines)

                AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342567458), {PerfWatchAll.ElapsedMilliseconds.ToString})
                PerfWatch = Stopwatch.StartNew

                While (DataReader.Read() AndAlso Not TooFast) And Not m_StopSearch

                    Dim Word2 As String = DataReaderHelper.RdrGetString(4, DataReader)
                    Dim KeywordItemId As Integer = DataReaderHelper.RdrGetInteger(0, DataReader)
                    Dim Page As Integer = KeywordItemId
                    Dim O As ContentKind

                    m_db.TryGetFile(Word2, O, SubPath)
                    If O = ContentKind.CoverPage And Word2.StartsWith(StringResources.DecodeString(1342562005)) Then
                        Integer.TryParse(Word2.Substring(2), Page)
                    End If

                    Dim IsFirstDoc As Boolean = (DataReaderHelper.RdrGetInteger(5, DataReader) <> 0)

                    ArchiveDayRet.Add(New TelvoTra.Archive.SearchResult(m_Archive, KeywordItemId,
                                                                   DataReaderHelper.RdrGetInteger(3, DataReader), Page,
                                                                   IsFirstDoc,
                                                                   DataReaderHelper.RdrGetString(1, DataReader), DataReaderHelper.RdrGetString(2, DataReader),
                                                                   DataReaderHelper.RdrGetInteger(6, DataReader), SubPath))

                    If IsFirstDoc Then
                        m_FilesCount += 1
                    Else
                        ' we have lines with Found keywords
                        m_KeyCount += 1
                    End If

                    If m_MaxItemCount > 0 Then
                        TooFast = ArchiveDayRet.Count > m_MaxItemCount
                    End If

                End While

                AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342567437), {ArchiveDayRet.Count, PerfWatch.ElapsedMilliseconds})
            End Using
        Catch ex As Exception
            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342569636), {ex.ToString, PerfWatchAll.ElapsedMilliseconds})
            m_SearchError = True
        End Try

        FixRelationFromArchive(ArchiveDayRet)

        ' PerfWatch was restarted when the reader opened, so this time covers reading plus the
        ' relation lookups.
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342567647), {PerfWatch.ElapsedMilliseconds.ToString})

        If m_StopSearch Then
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342567595), {ArchiveDayRet.Count, PerfWatchAll.ElapsedMilliseconds})
        Else
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342567779), {ArchiveDayRet.Count, PerfWatchAll.ElapsedMilliseconds})
        End If

        Return ArchiveDayRet
    End Function

    ''' <summary>
    ''' For each hit past page 1 with a positive item id, this runs one query and lets the result
    ''' parse the first string returned. That means up to m_MaxItemCount + 1 extra queries per
    ''' search. When no row comes back, the result is left unchanged. It is called outside the
    ''' search Try, so an error here reaches the caller instead of setting m_SearchError.
    ''' </summary>
    Private Sub FixRelationFromArchive(ByVal a As List(Of TelvoTra.Archive.SearchResult))

        Dim PerfWatch As Stopwatch = Stopwatch.StartNew
        Dim MaxWords As Integer
        MaxWords = 0

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342567759), {})

        For Each sr As TelvoTra.Archive.SearchResult In a
            If sr.PageNr > 1 And sr.ItemId > 0 Then
                ' Find First 
                Using DataReader As IDataReader = m_db.GetDatabase().RunQuery(String.Format(StringResources.DecodeString(1342567699), sr.ItemId))
                    If DataReader.Read Then
                        sr.FromRelationString(DataReaderHelper.RdrGetString(0, DataReader))
                    End If
                End Using
            End If

        Next

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342567905), {MaxWords, PerfWatch.ElapsedMilliseconds})


    End Sub

    Private Function TrimSpaces(ByVal InputString As String) As String
        Dim Ret As String
        Ret = InputString
        Try
            While Ret.StartsWith(StringResources.DecodeString(1342564320))
                Ret = Ret.Substring(1)
            End While
            While Ret.EndsWith(StringResources.DecodeString(1342564320))
                Ret = Ret.Substring(0, Ret.Length - 1)
            End While
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342567887), {ex.ToString})
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Returns the first index at or after StartPos whose character differs from the tag, or the
    ''' length when none does. A negative StartPos counts as 0, and an exception returns 0. Starting
    ''' at 2 in a string whose characters 2 to 4 match gives 5.
    ''' </summary>
    Private Function SkipSpaces(ByVal StartPos As Integer, ByVal InputString As String) As Integer
        Try
            Dim l As Integer
            l = InputString.Length
            If StartPos < 0 Then
                StartPos = 0
            End If
            Dim Pos As Integer = StartPos
            Dim IsSpace As Boolean = Pos < l
            While IsSpace
                If InputString(Pos) = StringResources.DecodeString(1342540520) Then
                    Pos += 1
                    IsSpace = Pos < l
                Else
                    IsSpace = False
                End If
            End While
            Return Pos
        Catch ex As System.Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342567828), {ex.ToString})
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' The searchstring contains parameters such as search for filepath
    ''' </summary>
    ''' <param name="InputString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSearchCriteriaValue(ByVal InputString As String, ByVal searchTag As String) As String
        ' Get Item String 
        Dim B1stError As Boolean
        Dim temp As String = String.Empty
        Dim i As Integer
        Dim l As Integer
        l = InputString.Length
        i = InputString.IndexOf("$" & searchTag, 0, StringComparison.OrdinalIgnoreCase)
        Dim GoOn As Boolean
        Dim EqualPos As Integer
        Dim c As Char

        Try
            If i >= 0 Then
                ' i start at parameter
                i += searchTag.Length + 1
                GoOn = i < l
                If GoOn Then
                    EqualPos = SkipSpaces(i, InputString)
                    If InputString(EqualPos) = "="c Then
                        i = SkipSpaces(EqualPos + 1, InputString)
                        GoOn = i < l
                        If GoOn Then
                            ' B1stError marks a value that opened with a quote.
                            B1stError = InputString(i) = ControlChars.Quote
                            If B1stError Then
                                i += 1
                            End If
                        End If
                        While GoOn And i < l
                            c = InputString(i)
                            ' And binds tighter than Or, so a space stops only an unquoted value
                            ' and a quote stops only a quoted one.
                            If c = " "c And Not B1stError Or c = ControlChars.Quote And B1stError Then
                                GoOn = False
                            Else
                                ' Get String
                                temp &= c
                                i += 1
                            End If
                        End While
                    End If
                End If
            End If
        Catch ex As System.Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342568053), {ex.ToString})
        End Try
        If temp.Length > 0 Then
            AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342568001), {searchTag, temp})
        End If

        Return temp
    End Function

    ''' <summary>
    ''' Split the input argument string
    ''' </summary>
    ''' <param name="Word">Input argument string</param>
    ''' <param name="KeyWordList">Resulting list of word</param>
    ''' <param name="WildcardMatchList">Resulting list of Wildcardword</param>
    ''' <returns>False if error occured</returns>
    Private Function GetWordSearchCriteria(ByVal Word As String, ByRef KeyWordList As String(),
                                           ByRef WildcardMatchList As String()) As Boolean

        ' Outside quotes, terms split on spaces, CR and LF. A "-" at the start of a term sends the
        ' term to WildcardMatchList, and a "+" cancels that; anywhere else both characters stay as
        ' text. "-foo +bar" gives KeyWordList {bar} and WildcardMatchList {foo}, while "a-b" stays
        ' one term.
        Dim temp As String = String.Empty
        Dim IsInQuotes As Boolean
        Dim [isNot] As Boolean

        KeyWordList = New String() {}
        WildcardMatchList = New String() {}

        Dim l As Integer
        l = Word.Length
        If l > 0 Then

            Dim Pos As Integer = 0
            Dim nwords As Integer = 0
            Dim WildCardWords As Integer = 0
            Dim Chars() As Char
            Dim Criteria As Char

            Try
                Chars = Word.ToCharArray()
                While Pos < l
                    Criteria = Chars(Pos)
                    Dim EndOfWord As Boolean = False

                    If Criteria = "-"c And Not IsInQuotes And temp.Length = 0 Then
                        ' Not operator accepted only after beginning of new words
                        ' and not within double quotes
                        [isNot] = True
                    ElseIf Criteria = "+"c And Not IsInQuotes And temp.Length = 0 Then
                        [isNot] = False
                    ElseIf Criteria = ControlChars.Quote And IsInQuotes Or Not IsInQuotes And (Criteria = " "c Or (Criteria = ControlChars.Cr Or Criteria = ControlChars.Lf)) Then
                        EndOfWord = True
                    ElseIf Criteria = ControlChars.Quote Then
                        IsInQuotes = True
                    Else
                        temp &= Criteria
                    End If

                    Pos += 1
                    ' The last character always ends the term, so an unclosed quote still yields
                    ' its phrase.
                    If Pos = l Then
                        EndOfWord = True
                    End If

                    If EndOfWord Then
                        If temp.Length > 0 Then
                            ' Only a term that ends while IsInQuotes is set goes through
                            ' FromFts3Syntax, so this check must stay before the reset below.
                            If IsInQuotes AndAlso temp.Length > 0 Then
                                ' Original search was a phrase
                                ' convert in valid Fts3 syntax
                                temp = TextHelper.FromFts3Syntax(temp)
                            End If

                            If [isNot] Then
                                ' NOT operator begins WildCardsWords
                                ReDim Preserve WildcardMatchList(WildCardWords)
                                WildcardMatchList(WildCardWords) = temp
                                WildCardWords += 1
                            Else
                                ReDim Preserve KeyWordList(nwords)
                                KeyWordList(nwords) = temp
                                nwords += 1
                            End If
                            temp = String.Empty
                        End If
                        ' Both flags reset at every separator, even when no term was collected, so
                        ' "- foo" does not exclude foo.
                        [isNot] = False
                        IsInQuotes = False
                    End If
                End While
            Catch ex As System.Exception
                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342567983), {ex.ToString})
                ' Search string is invalid
                Return False
            End Try
        End If

        ' Return False if we are within quotes at the end of the search string
        Return Not IsInQuotes
    End Function

    Private Structure ItemPages
        Public ItemId As Integer
        Public PageCount As Integer
        Public PageNumbers() As Integer
    End Structure

End Class
