' Keeps per-category good and bad token counts for a Bayesian filter, with a SQLite database as
' the store and an in-memory Hashtable as the cache, and also provides a sorted stop-word list
' read from a text file. Load must run first: it makes sure the tables exist, reads the stored
' total, and then fills the cache row by row, and CancelLoad can stop it from another thread. Each
' increment changes the cached array, then runs a select and either an insert or an update under
' the transaction opened by BeginTransaction, which Close2 commits and RollbackTransaction
' discards. Seek switches a category on or off, loading its rows into the cache or dropping them
' and adjusting the stored totals. Every database helper borrows a connection from the provider,
' and most hand it back with SetConnection in their Finally blocks.
Imports System.IO
Imports System.Data.SQLite
Imports NClassifier.Bayesian

''' <summary>
''' Word store of a Bayesian filter, backed by an Sqlite db
''' </summary>
Public NotInheritable Class SqliteWordStore
    Implements IDocumentSession, IDocumentTransfer

#Region "Members"
    ''' <summary>
    ''' Table and column names are filled from resources in the constructor and spliced into every
    ''' command text; LoadWords reads the selected columns positionally, so their order in each
    ''' query decides which value lands where.
    ''' </summary>
    Protected LabelColumn As String
    Protected _connectionProvider As IConnectionProvider
    Protected CategoryColumn As String
    Protected CountColumn As String
    Protected TableName As String
    Protected WordColumn As String
    Private _hasPendingChanges As Boolean
    ''' <summary>
    ''' The three commands are prepared on first use, bound to the connection obtained at that
    ''' moment, and reused with new parameter values on every later call.
    ''' </summary>
    Private _selectCommand As SQLiteCommand
    Private _updateCommand As SQLiteCommand
    Private _insertCommand As SQLiteCommand
    ''' <summary>
    ''' Whether the words are loaded or not
    ''' </summary>
    Private _isLoaded As Boolean
    ''' <summary>
    ''' Set by BeginTransaction and attached to every insert and update, so increments made between
    ''' BeginTransaction and Close2 or RollbackTransaction commit or roll back together; it is
    ''' Nothing outside that window.
    ''' </summary>
    Private _transaction As IDbTransaction
    ''' <summary>
    ''' Number of words stored for all categories combined
    ''' </summary>
    Private _wordCount As Long
    ''' <summary>
    ''' Number of words loaded so far
    ''' </summary>
    Private _loadedCount As Long
    ''' <summary>
    ''' Whether we need to abort our work
    ''' </summary>
    Private Shared _loadCancelled As Boolean
    ''' <summary>
    ''' Cache of the word counts
    ''' </summary>
    ''' <remarks>Hashtable 'key' is the category index,
    ''' whose values are a Hashtable whose 'key' is the token, and whose values is
    ''' an array of Longs: [0] is the good count, whereas [1] is the bad count</remarks>
    Private _cache As Hashtable = New Hashtable()
    Private _log As Logger = New Logger(StringResources.crv(264868385), StringResources.crv(264866415))
    Private _stopwatch As Stopwatch = New Stopwatch()
#End Region

    ''' <summary>
    ''' DirectCast throws InvalidCastException if the holder passed in does not also implement
    ''' IConnectionProvider.
    ''' </summary>
    Public Sub New(ByVal dbMgr As IConnectionHolder)
        TableName = StringResources.crv(264839783)
        WordColumn = StringResources.crv(264868395)
        LabelColumn = StringResources.crv(264868412)
        CategoryColumn = StringResources.crv(264868429)
        CountColumn = StringResources.crv(264868435)
        _connectionProvider = DirectCast(dbMgr, IConnectionProvider)
    End Sub

    ''' <summary>
    ''' Becomes True on the first StoreWord call and is reset only when LoadWords reloads the cache;
    ''' committing or rolling back does not clear it.
    ''' </summary>
    Public Function HasPendingChanges() As Boolean
        Return _hasPendingChanges
    End Function

    Public Function IsLoaded() As Boolean
        Return _isLoaded
    End Function

    Public Function IsLoadCancelled() As Boolean
        Return _loadCancelled
    End Function

    ''' <summary>
    ''' The flag is Shared, so a cancel stops the loading loops of every instance, and Load resets
    ''' it for all of them; calling this after loading has finished has no effect.
    ''' </summary>
    Public Sub CancelLoad()
        If Not _isLoaded Then
            _log.WriteLog(2, StringResources.crv(264868273), New Object() {})
            _loadCancelled = True
        End If
    End Sub

    ''' <summary>
    ''' Uses the stored total (_wordCount, read by EnsureWordCountTable before LoadWords starts)
    ''' against the rows read so far. Example: 10000 words, 2500 loaded after 4000 ms gives a ratio
    ''' of 4 and (4*4000-4000)/1000 = 12 seconds. Returns 0 once loaded, -1 when the stored total is
    ''' zero, and at least 1 when a total exists but no row has been read yet.
    ''' </summary>
    Public Function EstimateSecondsRemaining() As Integer
        _log.WriteLog(2, StringResources.crv(264868300), New Object() {})
        If _isLoaded Then
            Return 0
        End If

        Dim secsUntilDone As Integer = -1
        Dim percentComplete As Double

        If _wordCount > 0 Then
            If _loadedCount > 0 Then
                percentComplete = CDbl(_wordCount) / CDbl(_loadedCount)
                secsUntilDone = CInt(Fix((percentComplete * _stopwatch.ElapsedMilliseconds - _stopwatch.ElapsedMilliseconds) / 1000))
            End If
            secsUntilDone = Math.Max(secsUntilDone, 1)
        End If

        _log.WriteLog(2, StringResources.crv(264868325), New Object() {secsUntilDone, _wordCount, _stopwatch.ElapsedMilliseconds})
        Return secsUntilDone
    End Function

    ''' <summary>
    ''' Any transaction still open is committed first, so at most one is outstanding; a failed
    ''' commit is logged and the new transaction starts anyway.
    ''' </summary>
    Public Sub BeginTransaction()
        _log.WriteLog(3, StringResources.crv(264868141), New Object() {})
        If _transaction IsNot Nothing AndAlso _transaction.Connection IsNot Nothing Then
            Try
                _transaction.Commit()
            Catch ex As Exception
                _log.WriteLog(1, StringResources.crv(264868154), New Object() {ex})
            End Try
        End If
        _transaction = _connectionProvider.BeginTransaction()
    End Sub

    ''' <summary>
    ''' Commits only while the transaction's connection is still open; otherwise it logs. In both
    ''' cases the field is cleared, so later writes run without a transaction until BeginTransaction
    ''' is called again.
    ''' </summary>
    Public Sub Close2() Implements IDocumentSession.Close2
        _log.WriteLog(3, StringResources.crv(264868201), New Object() {})
        If _transaction IsNot Nothing AndAlso _transaction.Connection IsNot Nothing AndAlso _transaction.Connection.State <> ConnectionState.Closed Then
            Try
                _transaction.Commit()
            Catch ex As Exception
                _log.WriteLog(1, StringResources.crv(264868481), New Object() {ex})
            End Try
        Else
            _log.WriteLog(1, StringResources.crv(264868535), New Object() {})
        End If
        _transaction = Nothing
    End Sub

    ''' <summary>
    ''' Rollback errors are logged, not thrown, and the field is cleared whatever happened, so
    ''' cached counts changed since BeginTransaction are not reverted.
    ''' </summary>
    Public Sub RollbackTransaction() Implements IDocumentSession.RollbackTransaction
        _log.WriteLog(3, StringResources.crv(264868580), New Object() {})
        If _transaction IsNot Nothing AndAlso _transaction.Connection IsNot Nothing Then
            Try
                _transaction.Rollback()
            Catch ex As Exception
                _log.WriteLog(1, StringResources.crv(264868606), New Object() {ex})
            End Try
        End If
        _transaction = Nothing
    End Sub

    ''' <summary>
    ''' Exceptions from any step are logged and swallowed, so callers must check IsLoaded to learn
    ''' whether the cache was filled.
    ''' </summary>
    Public Sub Load()
        Try
            _log.WriteLog(2, StringResources.crv(264868450), New Object() {})

            _loadCancelled = False

            ' Tables are created before LoadWords queries them, and EnsureWordCountTable sets
            ' _wordCount before loading so EstimateSecondsRemaining has a total to divide by.
            CreateWordTable()
            EnsureWordCountTable()
            CreateCategoryTable()
            LoadWords()
        Catch ex As Exception
            _log.WriteLog(1, StringResources.crv(264868742), New Object() {ex})
        End Try
    End Sub

    ''' <summary>
    ''' Looks the table name up in the connection's schema collection and runs the create statement
    ''' only when no matching row is found, so repeated Load calls leave an existing table alone.
    ''' Any failure is wrapped in ClassifierException, which Load then logs.
    ''' </summary>
    Private Sub CreateWordTable()
        _log.WriteLog(2, StringResources.crv(264868760), New Object() {})

        Dim cn As SQLiteConnection = Nothing
        Try
            cn = DirectCast(_connectionProvider.GetConnection(), SQLiteConnection)

            Dim createCmd As SQLiteCommand = Nothing

            Dim tables() As DataRow = cn.GetSchema(StringResources.crv(264865212)).Select(StringResources.crv(264865219) & TableName & StringResources.crv(264887116))

            If tables Is Nothing OrElse tables.Length = 0 Then
                _log.WriteLog(2, StringResources.crv(264868796), New Object() {TableName})

                createCmd = _
                    New SQLiteCommand( _
                        StringResources.crv(264868820) & TableName & _
                        StringResources.crv(264868835) & WordColumn & _
                        StringResources.crv(264868852) & LabelColumn & _
                        StringResources.crv(264868631) & CategoryColumn & _
                        StringResources.crv(264868631) & CountColumn & _
                        StringResources.crv(264868657) & WordColumn & _
                        StringResources.crv(264868711) & LabelColumn & _
                        StringResources.crv(264868712), cn)

                createCmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            _log.WriteLog(1, StringResources.crv(264868722), New Object() {ex})
            Throw New ClassifierException(StringResources.crv(264869020), ex)
        Finally
            If cn IsNot Nothing Then
                Try
                    _connectionProvider.SetConnection(cn)
                Catch ex As Exception
                    _log.WriteLog(1, StringResources.crv(264869053), New Object() {ex})
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same check-then-create pattern as CreateWordTable, but both the schema filter and the create
    ''' statement are fixed resource strings with no names spliced in.
    ''' </summary>
    Private Sub CreateCategoryTable()
        _log.WriteLog(2, StringResources.crv(264869095), New Object() {})

        Dim cn As SQLiteConnection = Nothing
        Try
            cn = DirectCast(_connectionProvider.GetConnection(), SQLiteConnection)

            Dim createCmd As SQLiteCommand = Nothing

            Dim tables() As DataRow = cn.GetSchema(StringResources.crv(264865212)).Select(StringResources.crv(264869116))

            If tables Is Nothing OrElse tables.Length = 0 Then
                _log.WriteLog(2, StringResources.crv(264868891), New Object() {})

                createCmd = New SQLiteCommand(StringResources.crv(264868932), cn)

                createCmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            _log.WriteLog(1, StringResources.crv(264868722), New Object() {ex})
            Throw New ClassifierException(StringResources.crv(264869305), ex)
        Finally
            If cn IsNot Nothing Then
                Try
                    _connectionProvider.SetConnection(cn)
                Catch ex As Exception
                    _log.WriteLog(1, StringResources.crv(264869053), New Object() {ex})
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' A successful read takes the stored total from the first column of the first row; a failed
    ''' read is treated as a missing table, two setup statements run, and the total starts at zero.
    ''' If those setup statements fail too, the outer handler wraps the error in
    ''' ClassifierException.
    ''' </summary>
    Private Sub EnsureWordCountTable()
        _log.WriteLog(2, StringResources.crv(264869343), New Object() {})

        Dim cn As SQLiteConnection = Nothing
        Try
            cn = DirectCast(_connectionProvider.GetConnection(), SQLiteConnection)

            Dim updateCmd As SQLiteCommand = Nothing

            updateCmd = New SQLiteCommand(StringResources.crv(264869353), cn)
            Try
                Dim reader As IDataReader = updateCmd.ExecuteReader()
                If reader.Read() Then
                    _wordCount = reader.GetInt64(0)
                End If
                reader.Close()
            Catch
                _log.WriteLog(2, StringResources.crv(264869143), New Object() {})
                updateCmd = New SQLiteCommand(StringResources.crv(264869173), cn)
                updateCmd.ExecuteNonQuery()

                updateCmd = New SQLiteCommand(StringResources.crv(264869528), cn)
                updateCmd.ExecuteNonQuery()
                _wordCount = 0
            End Try

        Catch ex As Exception
            _log.WriteLog(1, StringResources.crv(264868722), New Object() {ex})
            Throw New ClassifierException(StringResources.crv(264869305), ex)
        Finally
            If cn IsNot Nothing Then
                Try
                    _connectionProvider.SetConnection(cn)
                Catch ex As Exception
                    _log.WriteLog(1, StringResources.crv(264869053), New Object() {ex})
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes the word total and the number of cached categories by concatenating them into the
    ''' statement text; callers pass _cache.Count as totalCount.
    ''' </summary>
    Private Sub UpdateWordCount(ByVal count As Long, ByVal totalCount As Integer)
        Dim cn As SQLiteConnection = Nothing
        Try
            cn = DirectCast(_connectionProvider.GetConnection(), SQLiteConnection)

            Dim updateCmd As SQLiteCommand = Nothing
            Dim params As Object() = {StringResources.crv(264869604), count, StringResources.crv(264869388), totalCount}
            updateCmd = New SQLiteCommand(String.Concat(params), cn)
            updateCmd.ExecuteNonQuery()

        Catch ex As Exception
            _log.WriteLog(1, StringResources.crv(264869414), New Object() {ex})
            Throw New ClassifierException(StringResources.crv(264869305), ex)
        Finally
            If cn IsNot Nothing Then
                Try
                    _connectionProvider.SetConnection(cn)
                Catch ex As Exception
                    _log.WriteLog(1, StringResources.crv(264869455), New Object() {ex})
                End Try
            End If
        End Try
    End Sub

#Region "Filter Implementation"
    ''' <summary>
    ''' Counts only categories that currently have at least one cached token, since entries are
    ''' created only by CacheWord; categories stored in the database but not loaded are not counted.
    ''' </summary>
    Public Function CategoryCount() As Integer
        Return _cache.Count
    End Function

    Public Function DbPath() As String
        Return _connectionProvider.GetConnectionString()
    End Function

    Public Sub Flush() Implements IDocumentSession.CloseConnection
    End Sub

#Region "WordProbability Operations"
    ''' <summary>
    ''' Creates the inner token table on the first token of a category; an existing array for the
    ''' same token is replaced, not summed.
    ''' </summary>
    Private Sub CacheWord(ByVal index As Integer, ByVal token As String, ByVal wordCounts As Long())
        Dim ht As Hashtable = CType(_cache(index), Hashtable)

        If ht Is Nothing Then
            ht = New Hashtable
        End If

        ht(token) = wordCounts
        _cache(index) = ht
    End Sub

    ''' <summary>
    ''' The cache is updated before the database write, so if PersistWord throws, the cache already
    ''' holds the new counts.
    ''' </summary>
    Private Sub StoreWord(ByVal index As Integer, ByVal token As String, ByVal wordCounts As Long())
        _hasPendingChanges = True
        CacheWord(index, token, wordCounts)
        PersistWord(index, token, wordCounts)
    End Sub

    Public Function GetWordProbability(ByVal token As String) As WordProbability
        Return GetWordProbability(0, token)
    End Function

    ''' <summary>
    ''' Integer.Parse throws on a null or non-numeric category string, and nothing here catches it.
    ''' </summary>
    Public Function GetWordProbabilityInCategory(ByVal category As String, ByVal token As String) As WordProbability
        Return GetWordProbability(Integer.Parse(category), token)
    End Function

    ''' <summary>
    ''' A missing category or token yields a WordProbability with both counts zero instead of an
    ''' error.
    ''' </summary>
    Private Function GetWordProbability(ByVal index As Integer, ByVal token As String) As WordProbability
        Dim goodCount As Long = 0
        Dim badCount As Long = 0
        If _cache.ContainsKey(index) Then
            Dim ht As Hashtable = CType(_cache(index), Hashtable)
            If ht.ContainsKey(token) Then
                Dim wordCounts() As Long = CType(ht(token), Long())
                goodCount = wordCounts(0)
                badCount = wordCounts(1)
            End If
        End If

        Return New WordProbability(token, goodCount, badCount)
    End Function

    ''' <summary>
    ''' Returns the cached array itself when present, so the increment methods change the cached
    ''' counts in place; otherwise it returns a new {0, 0} array that StoreWord then caches.
    ''' </summary>
    Private Function GetWordCounts(ByVal index As Integer, ByVal token As String) As Long()
        Dim res(1) As Long

        Dim returnValue As Long() = res
        If _cache.ContainsKey(index) Then
            Dim ht As Hashtable = CType(_cache(index), Hashtable)
            If ht.ContainsKey(token) Then
                returnValue = CType(ht(token), Long())
            End If
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Enumerates the live cache, with category indexes as keys and token tables as values;
    ''' changing the cache during enumeration makes the Hashtable enumerator throw.
    ''' </summary>
    Public Function GetCategoryEnumerator() As IDictionaryEnumerator
        Return _cache.GetEnumerator()
    End Function
#End Region

    Public Sub IncrementGood(ByVal token As String)
        IncrementGood(0, token)
    End Sub

    Public Sub IncrementGood(ByVal category As String, ByVal token As String)
        IncrementGood(Integer.Parse(category), token)
    End Sub

    Private Sub IncrementGood(ByVal index As Integer, ByVal token As String)
        Dim wordCounts As Long() = GetWordCounts(index, token)
        wordCounts(0) += 1
        StoreWord(index, token, wordCounts)
    End Sub

    ''' <summary>
    ''' Adds one to the bad count of the token in category 0.
    ''' </summary>
    Public Sub Open(ByVal token As String) Implements IDocumentSession.Open
        IncrementBad(0, token)
    End Sub

    Public Sub IncrementBad(ByVal category As String, ByVal token As String) Implements IDocumentTransfer.AddNonMatch
        IncrementBad(Integer.Parse(category), token)
    End Sub

    Private Sub IncrementBad(ByVal index As Integer, ByVal token As String)
        Dim wordCounts As Long() = GetWordCounts(index, token)
        wordCounts(1) += 1
        StoreWord(index, token, wordCounts)
    End Sub

#End Region

    ''' <summary>
    ''' Clears the cache and restarts the stopwatch twice: the first interval covers running the
    ''' query and is logged, and the second covers reading rows and feeds EstimateSecondsRemaining.
    ''' The shared cancel flag is checked before each row.
    ''' </summary>
    Private Sub LoadWords()
        _log.WriteLog(2, StringResources.crv(264869500), New Object() {})
        _hasPendingChanges = False
        _isLoaded = False
        _stopwatch.Reset()
        _stopwatch.Start()
        _loadCancelled = False

        _cache.Clear()

        Dim cn As SQLiteConnection = DirectCast(_connectionProvider.GetConnection(), SQLiteConnection)
        Dim rdr As IDataReader = Nothing
        Dim cmd As SQLiteCommand
        Dim failed As Boolean = False

        Try
            cmd = _
                New SQLiteCommand( _
                    StringResources.crv(264839294) & LabelColumn & _
                    StringResources.crv(264886981) & WordColumn & _
                    StringResources.crv(264886981) & CategoryColumn & _
                    StringResources.crv(264886981) & CountColumn & _
                    StringResources.crv(264869781) & TableName & _
                    StringResources.crv(264869784), cn)

            rdr = cmd.ExecuteReader()
            _log.WriteLog(2, StringResources.crv(264869862), New Object() {_stopwatch.ElapsedMilliseconds})
            _stopwatch.Reset()
            _stopwatch.Start()

            _loadedCount = 0

            ' Columns are read by position: column 0 (LabelColumn) is the category index used as
            ' the cache key, 1 (WordColumn) the token, 2 (CategoryColumn) the good count and 3
            ' (CountColumn) the bad count.
            While rdr.Read() AndAlso Not _loadCancelled
                _loadedCount += 1
                Dim wordCounts(1) As Long
                wordCounts(0) = rdr.GetInt64(2)
                wordCounts(1) = rdr.GetInt64(3)
                Dim tmp As Long() = wordCounts
                CacheWord(rdr.GetInt32(0), rdr.GetString(1), tmp)
            End While

            ' After a full read, the stored total is replaced by the actual row count, so the next
            ' load's estimate uses an accurate denominator.
            If Not _loadCancelled Then
                _wordCount = _loadedCount
                UpdateWordCount(_wordCount, _cache.Count)
            End If
        Catch ex As Exception
            _log.WriteLog(1, StringResources.crv(264869646), New Object() {ex})
            failed = True
        Finally
            If rdr IsNot Nothing Then
                rdr.Close()
            End If
        End Try

        ' A cancelled load discards everything read so far. After an exception the cache keeps the
        ' partial rows, but _isLoaded stays False.
        If _loadCancelled Then
            _log.WriteLog(2, StringResources.crv(264869677), New Object() {})
            _isLoaded = False
            _cache.Clear()
        ElseIf Not failed Then
            _isLoaded = True
        End If

        _log.WriteLog(2, StringResources.crv(264869697), New Object() {_stopwatch.ElapsedMilliseconds})
    End Sub

#Region "Word Persistence"
    ''' <summary>
    ''' Checks whether a row already exists for this token and category, then either inserts or
    ''' updates it; the reader is closed before either write runs. Any failure is rethrown as
    ''' ClassifierException to StoreWord's caller.
    ''' </summary>
    Private Sub PersistWord(ByVal index As Integer, ByVal token As String, ByVal wordCounts As Long())
        Try
            Dim selectCmd As IDbCommand = GetWordSelectCommand(index, token)
            Dim r As IDataReader = selectCmd.ExecuteReader()
            If Not r.Read() Then
                r.Close()
                InsertWord(index, token, wordCounts)
            Else
                r.Close()
                UpdateWord(index, token, wordCounts)
            End If
        Catch ex As Exception
            _log.WriteLog(1, StringResources.crv(264869723), New Object() {ex})
            Throw New ClassifierException(StringResources.crv(264870028), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parameters are matched by name: the token, the category index, then the good and bad counts.
    ''' Only inserts raise the word total, which is written back at once together with the cached
    ''' category count.
    ''' </summary>
    Private Sub InsertWord(ByVal index As Integer, ByVal token As String, ByVal wordCounts As Long())
        Try
            Dim cn As SQLiteConnection = DirectCast(_connectionProvider.GetConnection(), SQLiteConnection)

            If _insertCommand Is Nothing Then
                Me._insertCommand = New SQLiteCommand(StringResources.crv(264843033) & TableName & _
                                                      StringResources.crv(264870068) & WordColumn & _
                                                      StringResources.crv(264886981) & LabelColumn & _
                                                      StringResources.crv(264886981) & CategoryColumn & _
                                                      StringResources.crv(264886981) & CountColumn & _
                                                      StringResources.crv(264870079), cn)
                _insertCommand.Parameters.Add(New SQLiteParameter(StringResources.crv(264870129)))
                _insertCommand.Parameters.Add(New SQLiteParameter(StringResources.crv(264869893)))
                _insertCommand.Parameters.Add(New SQLiteParameter(StringResources.crv(264869909)))
                _insertCommand.Parameters.Add(New SQLiteParameter(StringResources.crv(264869914)))
                _insertCommand.Prepare()
            End If

            _insertCommand.Parameters(StringResources.crv(264870129)).Value = token
            _insertCommand.Parameters(StringResources.crv(264869893)).Value = index
            _insertCommand.Parameters(StringResources.crv(264869909)).Value = wordCounts(0)
            _insertCommand.Parameters(StringResources.crv(264869914)).Value = wordCounts(1)
            _insertCommand.Transaction = DirectCast(_transaction, SQLiteTransaction)
            _insertCommand.ExecuteNonQuery()

            'Update the number of words stored
            _wordCount += 1
            UpdateWordCount(_wordCount, _cache.Count)
        Catch ex As Exception
            _log.WriteLog(1, StringResources.crv(264869940), New Object() {ex})
            Throw New ClassifierException(StringResources.crv(264869962), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the shared prepared command with its token and index parameters refreshed, so a
    ''' caller must finish with the result before calling this again.
    ''' </summary>
    Private Function GetWordSelectCommand(ByVal index As Integer, ByVal token As String) As IDbCommand
        Dim cn As SQLiteConnection = DirectCast(_connectionProvider.GetConnection(), SQLiteConnection)

        If _selectCommand Is Nothing Then
            Me._selectCommand = New SQLiteCommand(StringResources.crv(264839294) & CategoryColumn & _
                                                  StringResources.crv(264886981) & CountColumn & _
                                                  StringResources.crv(264869781) & TableName & _
                                                  StringResources.crv(264869999) & WordColumn & _
                                                  StringResources.crv(264870013) & LabelColumn & _
                                                  StringResources.crv(264870281), cn)
            _selectCommand.Parameters.Add(New SQLiteParameter(StringResources.crv(264870129)))
            _selectCommand.Parameters.Add(New SQLiteParameter(StringResources.crv(264869893)))
            _selectCommand.Prepare()
        End If

        _selectCommand.Parameters(StringResources.crv(264870129)).Value = token
        _selectCommand.Parameters(StringResources.crv(264869893)).Value = index

        Return _selectCommand
    End Function

    ''' <summary>
    ''' Takes the same four named parameters as InsertWord but leaves the word total unchanged,
    ''' because the row already exists.
    ''' </summary>
    Private Sub UpdateWord(ByVal index As Integer, ByVal token As String, ByVal wordCounts As Long())
        Dim cn As SQLiteConnection = DirectCast(_connectionProvider.GetConnection(), SQLiteConnection)

        If _updateCommand Is Nothing Then
            Me._updateCommand = New SQLiteCommand(StringResources.crv(264886946) & TableName & _
                                                  StringResources.crv(264870298) & CategoryColumn & _
                                                  StringResources.crv(264870318) & CountColumn & _
                                                  StringResources.crv(264870341) & WordColumn & _
                                                  StringResources.crv(264870013) & LabelColumn & _
                                                  StringResources.crv(264870281), cn)
            _updateCommand.Parameters.Add(New SQLiteParameter(StringResources.crv(264870129)))
            _updateCommand.Parameters.Add(New SQLiteParameter(StringResources.crv(264869893)))
            _updateCommand.Parameters.Add(New SQLiteParameter(StringResources.crv(264869909)))
            _updateCommand.Parameters.Add(New SQLiteParameter(StringResources.crv(264869914)))
            _updateCommand.Prepare()
        End If

        _updateCommand.Parameters(StringResources.crv(264870129)).Value = token
        _updateCommand.Parameters(StringResources.crv(264869893)).Value = index
        _updateCommand.Parameters(StringResources.crv(264869909)).Value = wordCounts(0)
        _updateCommand.Parameters(StringResources.crv(264869914)).Value = wordCounts(1)

        _updateCommand.Transaction = DirectCast(_transaction, SQLiteTransaction)
        _updateCommand.ExecuteNonQuery()
    End Sub
#End Region

#Region "Category Operations"
    ''' <summary>
    ''' Returns the first column of the category's row, 0 when no row exists, and 2 when any
    ''' exception occurs, since the error is logged and the initial value is kept.
    ''' </summary>
    Public Function ReadValue(ByVal categoryId As Integer) As Integer Implements IDocumentSession.ReadValue
        Dim ret As Integer = 2

        Dim cn As SQLiteConnection = Nothing
        Try
            cn = DirectCast(_connectionProvider.GetConnection(), SQLiteConnection)

            Dim selectCmd As SQLiteCommand = Nothing

            selectCmd = New SQLiteCommand(String.Concat(StringResources.crv(264870363), categoryId, StringResources.crv(264887116)), cn)

            Dim reader As IDataReader = selectCmd.ExecuteReader()
            If reader.Read() Then
                ret = reader.GetInt32(0)
            Else
                _log.WriteLog(2, StringResources.crv(264870172), New Object() {categoryId})
                ret = 0
            End If
            reader.Close()
        Catch ex As Exception
            _log.WriteLog(1, StringResources.crv(264870217), New Object() {ex})
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' If the category row exists, deactivating removes its tokens from the cache and subtracts
    ''' their number from the total (for example 1000 words with 120 in the category leaves 880),
    ''' while activating loads the category only when it is not cached yet; the row's flag is then
    ''' set to 1 or 0. If no row exists, one is added with the flag. Returns False on any logged
    ''' exception.
    ''' </summary>
    Public Function Seek(ByVal categoryId As Integer, ByVal isActive As Boolean) As Boolean Implements IDocumentSession.Seek
        Dim bln As Boolean = False
        Dim cn As SQLiteConnection = Nothing
        Try
            cn = DirectCast(_connectionProvider.GetConnection(), SQLiteConnection)

            Dim updateCmd As SQLiteCommand = Nothing
            Dim act As Integer = 0
            If isActive Then
                act = 1
            End If

            updateCmd = New SQLiteCommand(String.Concat(StringResources.crv(264870248), categoryId), cn)

            Dim reader As IDataReader = updateCmd.ExecuteReader()

            If reader.Read() Then
                Dim ht As Hashtable
                If Not isActive Then
                    If Me._cache.ContainsKey(categoryId) Then
                        ht = CType(_cache(categoryId), Hashtable)
                        Me._wordCount -= ht.Count
                        Me._cache.Remove(categoryId)
                        UpdateWordCount(_wordCount, _cache.Count)
                    End If
                ElseIf Not Me._cache.ContainsKey(categoryId) Then
                    Me.LoadCategory(categoryId)
                End If
                updateCmd = New SQLiteCommand(String.Concat(New Object() {StringResources.crv(264870562), act, StringResources.crv(264870614), categoryId}), cn)
            Else
                updateCmd = New SQLiteCommand(String.Concat(New Object() {StringResources.crv(264870639), categoryId, StringResources.crv(264850985), act, StringResources.crv(264870435)}), cn)
            End If
            ' The reader is closed before the write runs, so the update or insert does not execute
            ' while the read is still open.
            reader.Close()
            updateCmd.ExecuteNonQuery()
            bln = True

        Catch ex As Exception
            _log.WriteLog(1, StringResources.crv(264870443), New Object() {ex})
        End Try
        Return bln
    End Function

    ''' <summary>
    ''' Runs inside its own serializable transaction, appends the index to the query text, and adds
    ''' one to _wordCount for each row read. A cancel clears the whole cache, not only this
    ''' category.
    ''' </summary>
    Private Sub LoadCategory(ByVal index As Integer)
        Dim cn As SQLiteConnection = DirectCast(_connectionProvider.GetConnection(), SQLiteConnection)

        Dim t As IDbTransaction = cn.BeginTransaction(IsolationLevel.Serializable)

        Dim cmd As New SQLiteCommand(StringResources.crv(264839294) & LabelColumn & _
            StringResources.crv(264886981) & WordColumn & _
            StringResources.crv(264886981) & CategoryColumn & _
            StringResources.crv(264886981) & CountColumn & _
            StringResources.crv(264869781) & TableName & _
            StringResources.crv(264870485) & index, cn)

        Dim rdr As IDataReader = cmd.ExecuteReader()

        While rdr.Read() AndAlso Not _loadCancelled
            Me._wordCount += 1
            Dim wordCounts(1) As Long
            wordCounts(0) = rdr.GetInt64(2)
            wordCounts(1) = rdr.GetInt64(3)
            Dim tmp As Long() = wordCounts
            CacheWord(rdr.GetInt32(0), rdr.GetString(1), tmp)
        End While

        If Not _loadCancelled Then
            UpdateWordCount(_wordCount, _cache.Count)
        Else
            Me._cache.Clear()
        End If
        t.Commit()
        rdr.Close()
    End Sub
#End Region

End Class


''' <summary>
''' Sorted list of words read from a file
''' </summary>
Public NotInheritable Class WordList
    Implements IFileChecker

    Private _filePath As String
    Private _words As String()

    ''' <summary>
    ''' Creates a new instance of a WordList with a specific
    ''' source file
    ''' </summary>
    Public Sub New(ByVal srcFile As String)
        _filePath = srcFile
        ReadWords()
    End Sub

    ''' <summary>
    ''' Creates a new instance of a WordList from the default file
    ''' </summary>
    Public Sub New()
        Me.New(DefaultPath)
    End Sub

    ''' <summary>
    ''' Shared and read only when the parameterless constructor runs, so changing it affects only
    ''' lists created afterwards.
    ''' </summary>
    Public Shared DefaultPath As String = StringResources.crv(264870498)

    ''' <summary>
    ''' Reads the source file
    ''' </summary>
    Protected Sub ReadWords()
        Dim lst As ArrayList = New ArrayList()
        Dim tr As TextReader = File.OpenText(_filePath)
        Dim line As String = tr.ReadLine()
        While line IsNot Nothing
            lst.Add(line.Trim())
            line = tr.ReadLine()
        End While
        tr.Close()
        Me._words = CType(lst.ToArray(GetType(String)), String())
        Array.Sort(Me._words)
    End Sub

    ''' <summary>
    ''' Returns true if the token is in the list
    ''' </summary>
    ''' <param name="token">Token to test</param>
    Public Function IsStopWord(ByVal token As String) As Boolean Implements IFileChecker.IsStopWord
        ' Lookups compare the token exactly as given: entries were trimmed when read, but the
        ' token is not trimmed here, and the default comparer treats letter case as significant.
        Return Array.BinarySearch(Me._words, token) >= 0
    End Function
End Class
