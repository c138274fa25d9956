Imports System.Data.SQLite
Imports NClassifier.Bayesian
Imports TelvoTra.DrasaRel

Namespace Part004
    ''' <summary>The classifier's word stores: counting words per category, and the store's transactions on a SQLite file.</summary>
    Public Class WordStoreTests
        Implements IDisposable

        Private ReadOnly folder As String = NewTempFolder()
        Private ReadOnly connection As New SQLiteConnection("Data Source=" & Path.Combine(folder, "words.db"))

        Public Sub Dispose() Implements IDisposable.Dispose
            connection.Dispose()
            Directory.Delete(folder, True)
        End Sub

        Private Function Execute(ByVal sql As String) As Object
            Using command As New SQLiteCommand(sql, connection)
                Return command.ExecuteScalar()
            End Using
        End Function

        <Fact>
        Public Sub SqliteStoreCountsWordsUpToItsHiddenSql()
            Dim store As New SqliteWordStore(New ConnectionHost(connection, False))
            store.Load()
            ' The store's table and queries are hidden strings: it loads nothing and its first write
            ' fails there, but the count it made stays in its cache and is read back.
            Assert.False(store.IsLoaded())
            Assert.Throws(Of ClassifierException)(Sub() store.IncrementGood("3", "invoice"))
            Assert.Throws(Of ClassifierException)(Sub() store.IncrementBad("3", "invoice"))
            Dim counted As WordProbability = store.GetWordProbabilityInCategory("3", "invoice")
            Assert.Equal({1L, 1L}, {counted.GetMatchingCount(), counted.GetNonMatchingCount()})
            Assert.True(store.HasPendingChanges())
            Assert.Equal(0L, store.GetWordProbability("invoice").GetMatchingCount())
            Assert.Throws(Of FormatException)(Sub() store.GetWordProbabilityInCategory("letters", "invoice"))
        End Sub

        <Fact>
        Public Sub InMemoryStoreCountsMatchesAndNonMatches()
            Dim store As New InMemoryWordStore()
            Dim session As IDocumentSession = store
            store.AddSpam("offer")
            session.Open("offer")
            session.Open("offer")
            session.Open("meeting")
            Assert.Equal({1L, 2L}, {store.Find("offer").GetMatchingCount(), store.Find("offer").GetNonMatchingCount()})
            Assert.Equal({0L, 1L}, {store.Find("meeting").GetMatchingCount(), store.Find("meeting").GetNonMatchingCount()})
            Assert.Null(store.Find("unknown"))
            Assert.Equal(2, store.AllWords().Count)
            Assert.Throws(Of MissingMethodException)(Sub() session.ReadValue(1))
        End Sub

        <Fact>
        Public Sub TransactionsCommitAndRollBackOnTheStoresConnection()
            Dim session As IDocumentSession = New SqliteWordStore(New ConnectionHost(connection, False))
            Dim store As SqliteWordStore = DirectCast(session, SqliteWordStore)
            connection.Open()
            Execute("create table t (v integer)")

            store.BeginTransaction()
            Execute("insert into t values (1)")
            session.RollbackTransaction()
            Assert.Equal(0L, Execute("select count(*) from t"))

            store.BeginTransaction()
            Execute("insert into t values (2)")
            ' A second begin commits the open transaction first, so the rollback keeps the row.
            store.BeginTransaction()
            session.RollbackTransaction()
            store.BeginTransaction()
            Execute("insert into t values (3)")
            session.Close2()
            Assert.Equal(5L, Execute("select sum(v) from t"))
        End Sub

    End Class
End Namespace
