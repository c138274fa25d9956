Imports System.Runtime.CompilerServices

Friend NotInheritable Class SqlQueryRunner

    Implements ISearchService

    Private maxHits_ As Integer
    Private watchedTerms_ As List(Of String)
    Private normalizeTerms_ As Boolean
    Private deletedCount_ As Integer
    Private recordCount_ As Integer
    Private caseSensitive_ As Boolean
    Private owner_ As AdapterSource
    Private imageService_ As IImageService
    Private hasMore_ As Boolean
    Private hasUnsupported_ As Boolean
    Private resultCallback_ As ISearchService.SearchResultCallback

    Public Sub New(ByVal owner As AdapterSource)
        Me.owner_ = owner
        Me.imageService_ = Me.owner_.GetImageService()
        Me.watchedTerms_ = New List(Of String)
        Me.normalizeTerms_ = True
        Me.maxHits_ = 200
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub AddResultCallback(ByVal callback As ISearchService.SearchResultCallback) Implements ISearchService.AddResultCallback
        Me.resultCallback_ = CType([Delegate].Combine(Me.resultCallback_, callback), ISearchService.SearchResultCallback)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub RemoveResultCallback(ByVal callback As ISearchService.SearchResultCallback) Implements ISearchService.RemoveResultCallback
        Me.resultCallback_ = CType([Delegate].Remove(Me.resultCallback_, callback), ISearchService.SearchResultCallback)
    End Sub

    Public Function GetMaxResults() As Integer
        Return Me.maxHits_
    End Function

    Public Sub SetMaxResults(ByVal value As Integer) Implements ISearchService.SetMaxResults
        Me.maxHits_ = value
    End Sub

    Public Function GetWatchedTerms() As List(Of String)
        Return Me.watchedTerms_
    End Function

    Public Function GetIncludeArchived() As Boolean Implements ISearchService.GetIncludeArchived
        Return Me.normalizeTerms_
    End Function

    Public Sub SetIncludeArchived(ByVal value As Boolean) Implements ISearchService.SetIncludeArchived
        Me.normalizeTerms_ = value
    End Sub

    Public Function GetCaseSensitive() As Boolean
        Return False
    End Function

    Public Sub SetCaseSensitive(ByVal value As Boolean) Implements ISearchService.SetCaseSensitive

    End Sub

    Public Function HasResults() As Boolean Implements ISearchService.HasResults
        Return Me.hasMore_
    End Function

    Public Function HasUnsupportedConstructs() As Boolean Implements ISearchService.HasError
        Return Me.hasUnsupported_
    End Function

    Public Function SearchPages(ByVal criteria As String,
                                ByVal events As Integer,
                                ByVal days As Integer) As List(Of AdapterSource.CacheRow) Implements ISearchService.SearchPages

        Dim kind As ColumnKind
        Dim words As String() = New String() {}
        Dim phrases As String() = New String() {}
        Dim numbers As Integer() = New Integer() {}

        Dim condTerms As String = String.Empty
        Dim numbersAsString As String = String.Empty
        Dim orConditions As String = String.Empty
        Dim limit As String = String.Empty
        Dim voldesc As String = String.Empty

        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim swDbProcessingTime As Stopwatch = Stopwatch.StartNew()

        Dim records As List(Of AdapterSource.CacheRow) = New List(Of AdapterSource.CacheRow)

        Me.watchedTerms_.Clear()

        Me.hasMore_ = False
        Me.hasUnsupported_ = False
        Me.deletedCount_ = 0
        Me.recordCount_ = 0

        AppContext.Log.LogMessage(2, StringTable.GetString(1423597525))
        AppContext.Log.LogMessage(2, StringTable.GetString(1423597495), Me.normalizeTerms_)
        AppContext.Log.LogMessage(2, StringTable.GetString(1423597457), criteria)
        AppContext.Log.LogMessage(2, StringTable.GetString(1423597435), days)
        AppContext.Log.LogMessage(2, StringTable.GetString(1423597413), events)

        Dim ln As Integer

        Integer.TryParse(Me.ExtractValueAfter(criteria, StringTable.GetString(1423652203)), ln)

        Dim cmd As String

        If ln > 0 Then

            cmd = String.Format(StringTable.GetString(1423597379), ln)

        Else

            If Not Me.ExtractTerms(criteria, words, phrases) Then

                AppContext.Log.LogMessage(2, StringTable.GetString(1423597278))
                Me.ExtractTerms(criteria.Replace(""""c, " "c), words, phrases)

            End If

            orConditions = StringTable.GetString(1423597241)

            If events > 0 Then

                numbersAsString = events.ToString

                Me.imageService_.FindNumbers(events, numbers, True, False)

                If numbers.Length > 0 Then numbersAsString &= StringTable.GetString(1423651863) & String.Join(StringTable.GetString(1423651863), Array.ConvertAll(numbers, New Converter(Of Integer, String)(AddressOf Convert.ToString)))

                orConditions &= StringTable.GetString(1423597218) & numbersAsString & StringTable.GetString(1423597205)

            End If

            If days > 0 Then orConditions &= String.Format(StringTable.GetString(1423597186), Now.Subtract(New TimeSpan(days, 0, 0, 0)).ToString(StringTable.GetString(1423597163)))

            ' Search for terms

            For Each word As String In words

                Dim lBoulevard As String

                Dim rBoulevard As String

                If word.EndsWith(StringTable.GetString(1423597146)) Then

                    word = TextSystemHelpers.TrimQuotes(word)

                    lBoulevard = String.Empty

                    rBoulevard = String.Empty

                Else

                    lBoulevard = StringTable.GetString(1423697590)

                    rBoulevard = StringTable.GetString(1423700343)

                End If

                Me.watchedTerms_.Add(word)

                If Me.normalizeTerms_ Then

                    condTerms &= String.Format(StringTable.GetString(1423589547), word.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), lBoulevard, rBoulevard)

                Else

                    condTerms &= String.Format(StringTable.GetString(1423589383), word.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), rBoulevard)

                End If

            Next

            For Each term As String In phrases

                Dim lBoulevard As String

                Dim rBoulevard As String

                If term.EndsWith(StringTable.GetString(1423597146)) Then

                    term = TextSystemHelpers.TrimQuotes(term)

                    lBoulevard = String.Empty

                    rBoulevard = String.Empty

                Else

                    lBoulevard = StringTable.GetString(1423697590)

                    rBoulevard = StringTable.GetString(1423700343)

                End If

                If Me.normalizeTerms_ Then

                    condTerms &= String.Format(StringTable.GetString(1423605596), term.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), lBoulevard, rBoulevard)

                Else

                    condTerms &= String.Format(StringTable.GetString(1423605423), term.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), rBoulevard)

                End If

            Next

            orConditions &= condTerms

            If Me.maxHits_ > 0 Then limit = StringTable.GetString(1423605243) & Me.maxHits_.ToString

            If Me.imageService_.GetDatabase().HasFullTextIndex() Then

                cmd = StringTable.GetString(1423605236)

                cmd = String.Format(cmd, limit, orConditions)

            Else

                cmd = StringTable.GetString(1423605029)

                cmd = String.Format(cmd, limit,
                                    orConditions, Me.imageService_.GetDatabase().Key(), Me.imageService_.GetDatabase().CsKey())

            End If

        End If

        Try

            Dim getData As Boolean = False

            Using reader As IDataReader = Me.imageService_.GetDatabase().GetDataReader(cmd)

                AppContext.Log.LogMessage(2, StringTable.GetString(1423595901), sw.ElapsedMilliseconds.ToString)

                swDbProcessingTime = Stopwatch.StartNew()

                Do While reader.Read() AndAlso Not getData And Not Me.hasMore_

                    Dim path As String = DataReaderHelper.ReadStringColumn(4, reader)
                    Dim rowId As Integer = DataReaderHelper.ReadIntColumn(0, reader)
                    Dim recno As Integer = rowId

                    Me.imageService_.TryGetImageInfo(path, kind, voldesc)

                    If kind = ColumnKind.RecordReference And path.StartsWith(StringTable.GetString(1423685322)) Then

                        Integer.TryParse(path.Substring(2), recno)

                    End If

                    Dim exclude As Boolean = DataReaderHelper.ReadIntColumn(5, reader) <> 0

                    records.Add(New AdapterSource.CacheRow(Me.owner_,
                                                           rowId,
                                                           DataReaderHelper.ReadIntColumn(3, reader),
                                                           recno,
                                                           exclude,
                                                           DataReaderHelper.ReadStringColumn(1, reader),
                                                           DataReaderHelper.ReadStringColumn(2, reader),
                                                           DataReaderHelper.ReadIntColumn(6, reader),
                                                           voldesc))

                    If exclude Then

                        Me.deletedCount_ += 1

                    Else

                        Me.recordCount_ += 1

                    End If

                    If Me.maxHits_ > 0 Then getData = (records.Count > Me.maxHits_)

                Loop

                AppContext.Log.LogMessage(2, StringTable.GetString(1423595848), records.Count, swDbProcessingTime.ElapsedMilliseconds)

            End Using

        Catch ex As Exception

            AppContext.Log.LogMessage(2, StringTable.GetString(1423604622), ex.ToString, sw.ElapsedMilliseconds)

            Me.hasUnsupported_ = True

        End Try

        Me.CheckForExtendedData(records)

        If Me.hasMore_ Then

            AppContext.Log.LogMessage(1, StringTable.GetString(1423595752), records.Count, sw.ElapsedMilliseconds)

        Else

            AppContext.Log.LogMessage(1, StringTable.GetString(1423595696), records.Count, sw.ElapsedMilliseconds)

        End If

        Return records

    End Function

    Public Function SearchPagesAdvanced(ByVal pattern As String,
                                        ByVal term1 As String,
                                        ByVal term2 As String,
                                        ByVal term3 As String,
                                        ByVal term4 As String,
                                        ByVal term5 As String,
                                        ByVal subjectText As String,
                                        ByVal keywords As String,
                                        ByVal watchedText As String,
                                        ByVal extraText As String,
                                        ByVal exactMatch As Boolean,
                                        ByVal excludedOnly As Boolean,
                                        ByVal fromDate As String,
                                        ByVal toDate As String,
                                        ByVal expiryMode As ExpirationMode,
                                        ByVal expirationDate As String,
                                        ByVal events As Integer) As List(Of AdapterSource.CacheRow) Implements ISearchService.SearchPagesAdvanced

        Dim kind As ColumnKind
        Dim words As String() = New String() {}
        Dim phrases As String() = New String() {}
        Dim numbers As Integer() = New Integer() {}
        Dim numbersAsString As String = String.Empty

        Dim terms As String() = New String(4) _
                                {
                                    term1, term2, term3, term4, term5
                                }

        Dim orConditions As String = String.Empty
        Dim limit As String = String.Empty
        Dim voldesc As String = String.Empty

        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim swDbProcessingTime As Stopwatch = Stopwatch.StartNew()

        Dim records As List(Of AdapterSource.CacheRow) = New List(Of AdapterSource.CacheRow)

        Me.watchedTerms_.Clear()

        Me.hasMore_ = False
        Me.hasUnsupported_ = False

        Me.deletedCount_ = 0
        Me.recordCount_ = 0

        AppContext.Log.LogMessage(2, StringTable.GetString(1423595660))
        AppContext.Log.LogMessage(2, StringTable.GetString(1423597495), Me.normalizeTerms_)

        AppContext.Log.LogMessage(2, StringTable.GetString(1423595630), exactMatch)
        AppContext.Log.LogMessage(2, StringTable.GetString(1423595594), excludedOnly)
        AppContext.Log.LogMessage(2, StringTable.GetString(1423597413), events)

        AppContext.Log.LogMessage(2, StringTable.GetString(1423595574), fromDate, toDate)
        AppContext.Log.LogMessage(2, StringTable.GetString(1423595542),
                                  pattern, term1, term2, term3, term4, term5, subjectText,
                                  keywords.Replace(StringTable.GetString(1423685674), StringTable.GetString(1423652405)), extraText)

        AppContext.Log.LogMessage(2, StringTable.GetString(1423595461), expirationDate, expiryMode)

        Dim ln As Integer

        Integer.TryParse(Me.ExtractValueAfter(pattern, StringTable.GetString(1423652203)), ln)

        Dim cmd As String

        If ln > 0 Then

            cmd = String.Format(StringTable.GetString(1423597379), ln)

        Else

            If Not Me.ExtractTerms(keywords, words, phrases) Then

                AppContext.Log.LogMessage(2, StringTable.GetString(1423595420))
                Me.ExtractTerms(keywords.Replace(""""c, " "c), words, phrases)

            End If

            Dim rBoulevard As String = StringTable.GetString(1423700343)
            Dim lBoulevard As String = StringTable.GetString(1423697590)

            If exactMatch Then

                rBoulevard = String.Empty
                lBoulevard = String.Empty

            End If

            orConditions = StringTable.GetString(1423597241)

            If events > 0 Then

                numbersAsString = events.ToString

                Me.imageService_.FindNumbers(events, numbers, True, False)

                If numbers.Length > 0 Then numbersAsString &= StringTable.GetString(1423651863) & String.Join(StringTable.GetString(1423651863), Array.ConvertAll(numbers, New Converter(Of Integer, String)(AddressOf Convert.ToString)))

                orConditions &= StringTable.GetString(1423597218) & numbersAsString & StringTable.GetString(1423597205)

            End If

            If pattern.Length > 0 Then

                If Me.normalizeTerms_ Then

                    orConditions &= String.Format(StringTable.GetString(1423604568), pattern.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), lBoulevard)

                Else

                    orConditions &= String.Format(StringTable.GetString(1423604506), pattern.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), rBoulevard)

                End If

            End If

            If excludedOnly Then

                orConditions &= StringTable.GetString(1423595288)

            Else

                If DateHelper.IsValidDate(fromDate) AndAlso DateHelper.IsValidDate(toDate) Then orConditions &= String.Format(StringTable.GetString(1423595270), fromDate, toDate)

                If DateHelper.IsValidDate(expirationDate) Then

                    Select Case expiryMode

                        Case ExpirationMode.ExpiredAfter

                            orConditions &= StringTable.GetString(1423595199) & expirationDate & StringTable.GetString(1423595173)

                        Case ExpirationMode.ExpiredAt

                            orConditions &= StringTable.GetString(1423595155) & expirationDate & StringTable.GetString(1423595173)

                        Case ExpirationMode.ExpiredBefore

                            orConditions &= StringTable.GetString(1423595129) & expirationDate & StringTable.GetString(1423595173)

                    End Select

                End If

                For alpha As Integer = 0 To terms.GetUpperBound(0)

                    If terms(alpha).Length > 0 Then

                        If Me.normalizeTerms_ Then

                            orConditions &= String.Format(StringTable.GetString(1423604473), terms(alpha).Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), lBoulevard)

                        Else

                            orConditions &= String.Format(StringTable.GetString(1423604376), terms(alpha).Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), rBoulevard)

                        End If

                    End If

                Next

                If subjectText.Length > 0 Then

                    If Me.normalizeTerms_ Then

                        orConditions &= String.Format(StringTable.GetString(1423604268), subjectText.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), lBoulevard)

                    Else

                        orConditions &= String.Format(StringTable.GetString(1423604204), subjectText.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), rBoulevard)

                    End If

                End If

                If watchedText.Length > 0 Then

                    Me.watchedTerms_.Add(watchedText)

                    orConditions &= String.Format(StringTable.GetString(1423604167), watchedText.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), rBoulevard)

                End If

                If extraText.Length > 0 Then

                    If Me.normalizeTerms_ Then

                        orConditions &= String.Format(StringTable.GetString(1423604118), extraText.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), lBoulevard, rBoulevard)

                    Else

                        orConditions &= String.Format(StringTable.GetString(1423603992), extraText.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), rBoulevard)

                    End If

                End If

                For Each word As String In words

                    If word.EndsWith(StringTable.GetString(1423597146)) Then

                        word = TextSystemHelpers.TrimQuotes(word)

                        lBoulevard = String.Empty

                        rBoulevard = String.Empty

                    Else

                        lBoulevard = StringTable.GetString(1423697590)

                        rBoulevard = StringTable.GetString(1423700343)

                    End If

                    Me.watchedTerms_.Add(word)

                    If Me.normalizeTerms_ Then

                        orConditions &= String.Format(StringTable.GetString(1423603911), word.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), lBoulevard)

                    Else

                        orConditions &= String.Format(StringTable.GetString(1423603844), word.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), rBoulevard)

                    End If

                Next

                For Each term As String In phrases

                    If term.EndsWith(StringTable.GetString(1423597146)) Then

                        term = TextSystemHelpers.TrimQuotes(term)

                        lBoulevard = String.Empty
                        rBoulevard = String.Empty

                    Else

                        lBoulevard = StringTable.GetString(1423697590)
                        rBoulevard = StringTable.GetString(1423700343)

                    End If

                    If Me.normalizeTerms_ Then

                        orConditions &= String.Format(StringTable.GetString(1423603804), term.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), lBoulevard)

                    Else

                        orConditions &= String.Format(StringTable.GetString(1423603741), term.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970)), rBoulevard)

                    End If

                Next

            End If          ' excludedOnly

            If Me.maxHits_ > 0 Then limit = StringTable.GetString(1423605243) & Me.maxHits_.ToString

            If Me.imageService_.GetDatabase().HasFullTextIndex() Then

                cmd = StringTable.GetString(1423605236)

                cmd = String.Format(cmd, limit, orConditions)

            Else

                cmd = StringTable.GetString(1423605029)

                cmd = String.Format(cmd, limit,
                                    orConditions, Me.imageService_.GetDatabase().Key(), Me.imageService_.GetDatabase().CsKey())

            End If

            AppContext.Log.LogMessage(3, StringTable.GetString(1423593925), cmd)

            Dim hasMatchInBonds As Boolean = False

            Try

                Using reader As IDataReader = Me.imageService_.GetDatabase().GetDataReader(cmd)

                    AppContext.Log.LogMessage(2, StringTable.GetString(1423593880), sw.ElapsedMilliseconds.ToString)

                    swDbProcessingTime = Stopwatch.StartNew()

                    Do While reader.Read() AndAlso Not hasMatchInBonds And Not Me.hasMore_

                        Dim path As String = DataReaderHelper.ReadStringColumn(4, reader)
                        Dim rowId As Integer = DataReaderHelper.ReadIntColumn(0, reader)
                        Dim recno As Integer = rowId

                        Me.imageService_.TryGetImageInfo(path, kind, voldesc)

                        If kind = ColumnKind.RecordReference And path.StartsWith(StringTable.GetString(1423685322)) Then

                            Integer.TryParse(path.Substring(2), recno)

                        End If

                        Dim expired As Boolean = DataReaderHelper.ReadIntColumn(5, reader) <> 0

                        records.Add(New AdapterSource.CacheRow(Me.owner_,
                                                               rowId,
                                                               DataReaderHelper.ReadIntColumn(3, reader),
                                                               recno,
                                                               expired,
                                                               DataReaderHelper.ReadStringColumn(1, reader),
                                                               DataReaderHelper.ReadStringColumn(2, reader),
                                                               DataReaderHelper.ReadIntColumn(6, reader),
                                                               voldesc))

                        If expired Then

                            Me.deletedCount_ += 1

                        Else

                            Me.recordCount_ += 1

                        End If

                        If Me.maxHits_ > 0 Then hasMatchInBonds = (records.Count > Me.maxHits_)

                    Loop

                    AppContext.Log.LogMessage(2, StringTable.GetString(1423593847), records.Count, swDbProcessingTime.ElapsedMilliseconds)

                End Using

            Catch ex As Exception

                AppContext.Log.LogMessage(2, StringTable.GetString(1423595806), ex.ToString, sw.ElapsedMilliseconds)

                Me.hasUnsupported_ = True

            End Try

            Me.CheckForExtendedData(records)

        End If

        AppContext.Log.LogMessage(2, StringTable.GetString(1423593797), swDbProcessingTime.ElapsedMilliseconds.ToString)

        If Me.hasMore_ Then

            AppContext.Log.LogMessage(1, StringTable.GetString(1423593745), records.Count, sw.ElapsedMilliseconds)

        Else

            AppContext.Log.LogMessage(1, StringTable.GetString(1423593689), records.Count, sw.ElapsedMilliseconds)

        End If

        Return records

    End Function

    Private Sub CheckForExtendedData(ByVal records As List(Of AdapterSource.CacheRow))

        Dim chrono As Stopwatch = Stopwatch.StartNew()

        Dim extended As Integer = 0

        AppContext.Log.LogMessage(2, StringTable.GetString(1423593653))

        For Each rsi As AdapterSource.CacheRow In records

            If rsi.PageNr > 1 And rsi.ItemId > 0 Then

                Using reader As IDataReader = Me.imageService_.GetDatabase().GetDataReader(String.Format(StringTable.GetString(1423593609),
                                                                                                        rsi.ItemId))
                    If reader.Read() Then

                        rsi.FromRelationString(DataReaderHelper.ReadStringColumn(0, reader))

                    End If

                End Using

            End If

        Next

        AppContext.Log.LogMessage(2, StringTable.GetString(1423593563), extended, chrono.ElapsedMilliseconds)

    End Sub

#Region "Extract criteria"

    Private Function TrimDelimiters(ByVal text As String) As String

        Dim result As String = text

        Try

            Do While result.StartsWith(StringTable.GetString(1423697590))
                result = result.Substring(1)
            Loop

            Do While result.EndsWith(StringTable.GetString(1423697590))
                result = result.Substring(0, result.Length - 1)
            Loop

        Catch ex As Exception

            AppContext.Log.LogMessage(1, StringTable.GetString(1423593525), ex.ToString)

        End Try

        Return result

    End Function

    Private Function SkipSpaces(ByVal index As Integer, ByVal text As String) As Integer

        Try

            Dim length As Integer = text.Length

            If index < 0 Then index = 0

            Dim position As Integer = index
            Dim more As Boolean = position < length

            Do While more

                If CStr(text(position)) = StringTable.GetString(1423652405) Then

                    position += 1
                    more = position < length

                Else

                    more = False

                End If

            Loop

            Return position

        Catch ex As Exception

            AppContext.Log.LogMessage(1, StringTable.GetString(1423593486), ex.ToString)

        End Try

        Return 0

    End Function

    Private Function ExtractValueAfter(ByVal text As String, ByVal key As String) As String

        Dim quoted As Boolean
        Dim value As String = String.Empty
        Dim length As Integer = text.Length
        Dim position As Integer = text.IndexOf("$" & key, 0, StringComparison.OrdinalIgnoreCase)
        Dim more As Boolean
        Dim separator As Integer
        Dim c As Char

        Try

            If position >= 0 Then

                position += key.Length + 1

                more = position < length

                If more Then

                    separator = Me.SkipSpaces(position, text)

                    If text(separator) = "="c Then

                        position = Me.SkipSpaces(separator + 1, text)

                        more = position < length

                        If more Then

                            quoted = text(position) = """"c

                            If quoted Then position += 1

                        End If

                        Do While more And position < length

                            c = text(position)

                            If c = " "c And Not quoted Or c = """"c And quoted Then

                                more = False

                            Else

                                value &= CStr(c)
                                position += 1

                            End If

                        Loop

                    End If

                End If

            End If

        Catch ex As Exception

            AppContext.Log.LogMessage(1, StringTable.GetString(1423593455), ex.ToString)

        End Try

        If value.Length > 0 Then

            AppContext.Log.LogMessage(3, StringTable.GetString(1423593403), key, value)

        End If

        Return value

    End Function

    Private Function ExtractTerms(ByVal text As String, ByRef words As String(), ByRef phrases As String()) As Boolean

        Dim inQuotes As Boolean
        Dim exclude As Boolean
        Dim term As String = String.Empty

        words = New String() {}
        phrases = New String() {}

        Dim length As Integer = text.Length
        Dim index As Integer
        Dim wordCount As Integer
        Dim phraseCount As Integer
        Dim chars As Char()
        Dim c As Char

        If length > 0 Then

            index = 0
            wordCount = 0
            phraseCount = 0

            Try

                chars = text.ToCharArray()

                Do While index < length

                    c = chars(index)

                    Dim endOfTerm As Boolean = False

                    If c = "-"c And Not inQuotes And term.Length = 0 Then

                        exclude = True

                    ElseIf c = "+"c And Not inQuotes And term.Length = 0 Then

                        exclude = False

                    ElseIf c = """"c And inQuotes Or Not inQuotes And (c = " "c Or (c = ControlChars.Cr Or c = ControlChars.Lf)) Then

                        endOfTerm = True

                    ElseIf c = """"c Then

                        inQuotes = True

                    Else

                        term &= CStr(c)

                    End If

                    index += 1

                    If endOfTerm Or index = length Then

                        If term.Length > 0 Then

                            If inQuotes AndAlso term.Length > 0 Then term = TextSystemHelpers.QuoteValue(term)

                            If exclude Then

                                ReDim Preserve phrases(phraseCount)
                                phrases(phraseCount) = term
                                phraseCount += 1

                            Else

                                ReDim Preserve words(wordCount)
                                words(wordCount) = term
                                wordCount += 1

                            End If

                            term = String.Empty

                        End If

                        exclude = False
                        inQuotes = False

                    End If

                Loop

            Catch ex As Exception

                AppContext.Log.LogMessage(1, StringTable.GetString(1423593365), ex.ToString)

                Return False

            End Try

        End If

        Return Not inQuotes

    End Function

#End Region

#Region "Structures"

    Private Structure Span

        Public Start As Integer
        Public [End] As Integer
        Public Indexes As Integer()

    End Structure

#End Region

End Class
