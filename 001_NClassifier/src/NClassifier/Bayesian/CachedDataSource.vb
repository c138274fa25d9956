' Keeps per-category word match and non-match counts in an in-memory two-level Hashtable (category
' integer to word to a two-element Long array) loaded from a SQLite table, and writes each count
' change back through prepared commands. Init must run first: it creates the words and
' classifiable_folders tables when missing, reads the stored row count, then PopulateAll streams
' every row into the cache, which the shared Cancel flag can abort. Lookups answer only from the
' cache, so a word not yet cached reads as zero counts. AddMatch and AddNonMatch change the cache
' first and then insert or update the matching row inside the transaction opened by
' BeginTransaction. A row with zero match and non-match counts records the running row count and
' category count. A second class wraps one ODBC connection that it reopens on demand.
Imports System.Data.SQLite

Imports NClassifier
Imports NClassifier.Bayesian

Namespace NClassifier.Bayesian
	''' <summary>
	''' An implementation of IWordsDataSource that stores all words in a cache
	''' that is loaded from a database.
	''' </summary>
	''' <remarks>The performance loss on a cache miss is significant because the
	''' data source that retrieves data for missing words simply returns empty - it
	''' doesn't try to go to the database to service the request (because it is the
	''' database via the GUI that requests info from the data source).</remarks>
	Public Class CachedDataSource
		Implements ICategorizedWordsDataSource, IWordsDataSource
		' Instance vars
		' Caches words and their attribs
		Private words As Hashtable = New Hashtable()
		''' <summary>
		''' Log level 1 is used for exceptions, 2 for progress and 3 for transaction calls
		''' throughout the class.
		''' </summary>
		Private log As Logger = New Logger(StringTable.dvx(1770404850), StringTable.dvx(1770398648))
		''' <summary>
		''' The connection manager for this cache.
		''' </summary>
		Protected connectionManager As FastSQLiteConnectionManager
		''' <summary>
		''' The table name used by this cache.
		''' </summary>
		Protected tableName As String = "words"
		''' <summary>
		''' The column name used for the words.
		''' </summary>
		Protected wordColumn As String = "word"
		''' <summary>
		''' The column name used for the categories.
		''' </summary>
		Protected categoryColumn As String = "category"
		''' <summary>
		''' The column name used for the match counts.
		''' </summary>
		Protected matchCountColumn As String = "match_count"
		''' <summary>
		''' The column name used for the non-match counts.
		''' </summary>
		Protected nonMatchCountColumn As String = "non_match_count"
		''' <summary>
		''' Set by every count change through updateWordCount and cleared only by PopulateAll;
		''' IsChanged reports it.
		''' </summary>
		Private isDirty As Boolean = False
		''' <summary>
		''' These three commands are built and prepared on first use, then reused with only their
		''' parameter values changed; each stays bound to the connection current when it was
		''' created.
		''' </summary>
		Private selectCmd As System.Data.SQLite.SQLiteCommand
		Private insertCmd As System.Data.SQLite.SQLiteCommand
		Private updateCmd As System.Data.SQLite.SQLiteCommand
		''' <summary>
		''' True only after PopulateAll has read every row with no cancel and no exception.
		''' </summary>
		Private initialized As Boolean = False
		''' <summary>
		''' Shared by the insert and update commands; when Nothing they run without an explicit
		''' transaction.
		''' </summary>
		Private tran As System.Data.IDbTransaction
		''' <summary>
		''' Row count read by GetCachedWordCountFromDB before a load, then raised by inserts and
		''' category loads; SecondsRemaining uses it as the expected total.
		''' </summary>
		Private totalCount As Long
		''' <summary>
		''' Rows read so far by the current PopulateAll.
		''' </summary>
		Private currentCount As Long
		''' <summary>
		''' Shared, so a cancel set through any instance stops the load loop of every instance; Init
		''' and PopulateAll reset it.
		''' </summary>
		Private Shared blnCancel As Boolean
		''' <summary>
		''' Times the load query, then is restarted to time the row loop that SecondsRemaining
		''' extrapolates from.
		''' </summary>
		Private sw As Stopwatch = New Stopwatch()

		''' <summary>
		''' Only stores the manager; no database work happens until Init.
		''' </summary>
		Public Sub New(ByVal conMgr As IDbConnectionManager)
			connectionManager = conMgr
		End Sub

#Region "Interface for external users"
		Public Function IsChanged() As Boolean
			Return isDirty
		End Function

		Public Function IsInitialized() As Boolean
			Return initialized
		End Function

		Public Function HasBeenCanceled() As Boolean
			Return blnCancel
		End Function

		''' <summary>
		''' Has effect only while the cache is not loaded; after a successful load the flag is left
		''' as it is.
		''' </summary>
		Public Sub Cancel()
			If Not initialized Then
				log.WriteLog(2, "Cancel(): Sending cancel signal.", New Object() {})
				blnCancel = True
			End If
		End Sub

		''' <summary>
		''' Returns 0 once loaded, -1 when no total is known, and otherwise an estimate of at least
		''' 1 second.
		''' </summary>
		Public Function SecondsRemaining() As Integer
			log.WriteLog(2, "SecondsRemaining() called.", New Object() {})

			If initialized Then
				Return 0
			End If

			Dim intSeconds As Integer = -1
			Dim dblPercentage As Double

			If totalCount > 0 Then
				If currentCount > 0 Then
					' Ratio of expected rows to rows read, e.g. totalCount 10000 and currentCount
					' 2500 give 4.
					dblPercentage = totalCount / currentCount
					' Remaining time is elapsed time times the ratio minus the elapsed time: with
					' ratio 4 and 4000 ms elapsed, (16000 - 4000) / 1000 = 12 seconds.
					Dim dbltotalSeconds As Double = (dblPercentage * sw.ElapsedMilliseconds - sw.ElapsedMilliseconds) / 1000

					intSeconds = CInt(Math.Truncate(dbltotalSeconds))
				End If
				' Raises -1 (no rows read yet) or 0 to 1, so a running load never reports
				' finished.
				intSeconds = Math.Max(intSeconds, 1)
			End If

			log.WriteLog(2, "SecondsRemaining() - Seconds remaining ({0}) based on {1} in {2}ms.", New Object() {intSeconds, totalCount, sw.ElapsedMilliseconds})
			Return intSeconds
		End Function

		''' <summary>
		''' Begins a transaction for updating the datasource.
		''' </summary>
		Public Sub BeginTransaction() Implements IWordsDataSource.BeginTransaction
			log.WriteLog(3, "BeginTransaction() called.", New Object() {})

			' A transaction still open from an earlier BeginTransaction is committed first, so its
			' writes are kept; a commit failure is only logged and the new transaction replaces
			' it.
			If Not tran Is Nothing Then
				If Not tran.Connection Is Nothing Then
					Try
						tran.Commit()
					Catch ex As Exception
						log.WriteLog(1, "BeginTransaction() - Exception: ", New Object() {ex})
					End Try
				End If
			End If

			tran = connectionManager.BeginTransaction()
		End Sub

		''' <summary>
		''' Commits the current transaction.
		''' </summary>
		Public Sub CommitTransaction() Implements IWordsDataSource.CommitTransaction
			log.WriteLog(3, "CommitTransaction() called.", New Object() {})
			' Commits only when the transaction still has an open connection; otherwise the skip
			' is logged and the field cleared.
			If Not tran Is Nothing AndAlso Not tran.Connection Is Nothing AndAlso tran.Connection.State <> ConnectionState.Closed Then
				Try
					tran.Commit()
				Catch ex As Exception
					log.WriteLog(1, "CommitTransaction() - Exception: ", New Object() {ex})
					Try
						' After a failed commit a rollback is tried; its own failure is only
						' logged and the commit exception is what propagates.
						tran.Rollback()
					Catch rbEx As Exception
						log.WriteLog(1, "CommitTransaction() - Rollback exception: ", New Object() {rbEx})
					End Try
					tran = Nothing
					Throw New ClassifierException("Error committing transaction", ex)
				End Try
			Else
				log.WriteLog(1, "CommitTransaction() - Connection unavailable, skipping commit.", New Object() {})
			End If

			' Cleared on success or skip so the next BeginTransaction starts from nothing.
			tran = Nothing
		End Sub

		''' <summary>
		''' Rolls back the current transaction.
		''' </summary>
		Public Sub RollbackTransaction() Implements IWordsDataSource.RollbackTransaction
			log.WriteLog(3, "RollbackTransaction() called.", New Object() {})
			If Not tran Is Nothing AndAlso Not tran.Connection Is Nothing Then
				Try
					tran.Rollback()
				Catch ex As Exception
					log.WriteLog(1, "RollbackTransaction() - Exception: ", New Object() {ex})
				End Try
			End If
			' Cleared even when the rollback throws.
			tran = Nothing
		End Sub

		''' <summary>
		''' The steps depend on order: the table must exist before it is counted, and the count must
		''' be read before PopulateAll so SecondsRemaining has a total during the load. Any
		''' exception is logged and swallowed, so callers must check IsInitialized.
		''' </summary>
		Public Sub Init()
			Try
				log.WriteLog(2, "Init() - Initiating.", New Object() {})
				blnCancel = False

				' Initialize the datasource here
				CreateWordsDBStructure()

				GetCachedWordCountFromDB()

				CreateClassifiableStructure()

				PopulateAll()
			Catch ex As Exception
				log.WriteLog(1, "Init() - Caught exception: ", New Object() {ex})
			End Try
		End Sub

		Private Sub CreateWordsDBStructure()
			log.WriteLog(2, "CreateWordsDBStructure() - Creating words DB structure.", New Object() {})

			Dim conn As SQLiteConnection = Nothing

			Try

				conn = connectionManager.GetConnection()

				Dim SQLiteCommand As SQLiteCommand = Nothing
				Dim ds As DataRow()

				'Look for the table in the existing collection
				ds = conn.GetSchema("Tables").Select("TABLE_NAME='" + tableName + "'")

				If ds Is Nothing OrElse ds.Length = 0 Then
					log.WriteLog(2, "CreateWordsDBStructure() - The words table '{0}' does not exist. Creating.", New Object() {tableName})
					' The index on word and category serves the per-word lookup and update
					' commands used on every count change.
					SQLiteCommand = New SQLiteCommand("CREATE TABLE " + tableName + " (" + wordColumn + " nchar, " _
					 + categoryColumn + " INTEGER, " _
					 + matchCountColumn + " INTEGER, " _
					 + nonMatchCountColumn + " INTEGER); CREATE INDEX idx_words_word_category ON words(" _
					 + wordColumn + ", " + categoryColumn + ")", conn)
					SQLiteCommand.ExecuteNonQuery()
				End If
			Catch ex As Exception
				log.WriteLog(1, "CreateWordsDBStructure() - Caught exception: ", New Object() {ex})
				' The wrapped exception reaches Init, which logs it and stops initialization.
				Throw New ClassifierException("Error creating data store structure.", ex)
			Finally
				If Not conn Is Nothing Then
					Try
						' The connection goes back to the manager whether or not creation
						' succeeded.
						connectionManager.ReturnConnection(conn)
					Catch ex As Exception
						log.WriteLog(1, "CreateWordsDBStructure() - Caught exception during closing of connection: ", New Object() {ex})
					End Try
				End If
			End Try
		End Sub

		Private Sub CreateClassifiableStructure()
			log.WriteLog(2, "CreateClassifiableStructure() - Creating Classifiable Folders DB structure.", New Object() {})

			Dim conn As SQLiteConnection = Nothing

			Try
				conn = connectionManager.GetConnection()

				Dim SQLiteCommand As SQLiteCommand = Nothing
				Dim ds As DataRow()

				'Look for the table in the existing collection
				ds = conn.GetSchema("Tables").Select("TABLE_NAME='classifiable_folders'")

				If ds Is Nothing OrElse ds.Length = 0 Then
					log.WriteLog(2, "CreateClassifiableStructure() - The table 'classifiable_folders' does not exist. Creating.", New Object() {})
					' folder_id as primary key allows one row per folder; classifiable holds the 0
					' or 1 written by SetClassifiable.
					SQLiteCommand = New SQLiteCommand("create table classifiable_folders ( " _
					 + " folder_id int primary key not null," _
					 + " classifiable int not null)", conn)
					SQLiteCommand.ExecuteNonQuery()
				End If
			Catch ex As Exception
				log.WriteLog(1, "CreateWordsDBStructure() - Caught exception: ", New Object() {ex})
				Throw New ClassifierException("Error creating classifiable data store structure.", ex)
			Finally
				If Not conn Is Nothing Then
					Try
						connectionManager.ReturnConnection(conn)
					Catch ex As Exception
						log.WriteLog(1, "CreateWordsDBStructure() - Caught exception during closing of connection: ", New Object() {ex})
					End Try
				End If
			End Try
		End Sub

		Private Sub PopulateAll()
			log.WriteLog(2, "PopulateAll() - populating all items.", New Object() {})

			' Both flags are reset before loading so a partly filled cache never reads as
			' initialized or changed.
			isDirty = False
			initialized = False

			sw.Reset()
			sw.Start()

			blnCancel = False
			words.Clear()

			Dim conn As SQLiteConnection = connectionManager.GetConnection()
			Dim dr As IDataReader = Nothing
			Dim failed As Boolean = True
			Dim selectCmd As SQLiteCommand

			Try
				' The ORDER BY only sets the order rows enter the hashtables; lookups do not
				' depend on it.
				selectCmd = New SQLiteCommand("SELECT " + categoryColumn + ", " + wordColumn + ", " + matchCountColumn + ", " + nonMatchCountColumn + " FROM " + tableName + " ORDER BY word ASC", conn)
				dr = selectCmd.ExecuteReader()

				log.WriteLog(2, "PopulateAll() - Time to query data from DB: {0}ms.", New Object() {sw.ElapsedMilliseconds})

				' Restarted so SecondsRemaining measures only the row loop, not the query.
				sw.Reset()
				sw.Start()

				currentCount = 0
				' Cancel is checked before each row, so a cancel stops the load after the current
				' row.
				While dr.Read() AndAlso Not blnCancel
					currentCount += 1

					' Index 0 holds the match count and index 1 the non-match count, the layout
					' used everywhere in the class.
					Dim counts() As Long = New Long(1) {}

					counts(0) = dr.GetInt64(2)
					counts(1) = dr.GetInt64(3)

					Dim cat As Integer = dr.GetInt32(0)
					Dim word As String = dr.GetString(1)

					' The bookkeeping row written by SetCachedWordCountDB is read like any other
					' row and lands in the cache under its category number with zero counts.
					addCount(cat, word, counts)
				End While
				failed = False
				If Not blnCancel Then
					' After a full read the actual row count replaces the earlier estimate and is
					' stored together with the category count.
					totalCount = currentCount
					SetCachedWordCountDB(totalCount, words.Count)
				End If
			Catch ex As Exception
				log.WriteLog(1, "Caught exception populating cache: ", New Object() {ex})
			Finally
				If Not dr Is Nothing Then
					' Only the reader is closed here; the connection is not handed back.
					dr.Close()
				End If
			End Try

			' An exception while reading is only logged. Like a cancel, it leaves the cache
			' cleared and not initialized.
			If blnCancel Then
				log.WriteLog(2, "PopulateAll() - In the middle of population but a cancel signal was received. Clearing data and returning.", New Object() {})
				initialized = False
				words.Clear()
			ElseIf failed Then
				initialized = False
				words.Clear()
			Else
				initialized = True
			End If

			log.WriteLog(2, "PopulateAll() - All items populated. Time elapsed: {0} ms.", New Object() {sw.ElapsedMilliseconds})
		End Sub

		''' <summary>
		''' Runs the prepared select for this word and category: with no row found UpdateDB inserts
		''' a new one, otherwise OverwriteDB rewrites the counts. The reader is closed before either
		''' write.
		''' </summary>
		Private Sub AddDB(ByVal categoryID As Integer, ByVal word As String, ByVal counts() As Long)
			' Access the datastore here
			Try
				Dim cmd As IDbCommand = GetInsertCommand(categoryID, word)

				Dim dr As IDataReader = cmd.ExecuteReader()
				If Not dr.Read() Then
					dr.Close()
					UpdateDB(categoryID, word, counts)
				Else
					dr.Close()
					OverwriteDB(categoryID, word, counts)
				End If
			Catch ex As Exception
				log.WriteLog(1, "AddDB() - Exception: ", New Object() {ex})
				Throw New ClassifierException("Error adding new word to data store", ex)
			End Try
		End Sub

		''' <summary>
		''' Inserts one row, then raises totalCount and rewrites the bookkeeping row, so every
		''' insert also runs the delete and replace of SetCachedWordCountDB.
		''' </summary>
		Private Sub UpdateDB(ByVal categoryID As Integer, ByVal word As String, ByVal counts() As Long)
			Dim conn As SQLiteConnection

			Try
				' Access the datastore here
				conn = connectionManager.GetConnection()

				If insertCmd Is Nothing Then
					insertCmd = New SQLiteCommand("insert into " + tableName _
					 + " (" + wordColumn + ", " + categoryColumn + ", " + matchCountColumn + ", " + nonMatchCountColumn + ")" _
					 + " VALUES" _
					 + " (?, ?, ?, ?)", conn)
					' The ? placeholders bind in the order parameters are added, so this order
					' must match the column list; the names are only used to set values.
					insertCmd.Parameters.Add(New SQLiteParameter("word"))
					insertCmd.Parameters.Add(New SQLiteParameter("categoryID"))
					insertCmd.Parameters.Add(New SQLiteParameter("matchCount"))
					insertCmd.Parameters.Add(New SQLiteParameter("nonMatchCount"))
					insertCmd.Prepare()
				End If

				insertCmd.Parameters("word").Value = word
				insertCmd.Parameters("categoryID").Value = categoryID

				insertCmd.Parameters("matchCount").Value = counts(0)
				insertCmd.Parameters("nonMatchCount").Value = counts(1)

				' Joins the transaction from BeginTransaction, or none when it is Nothing.
				insertCmd.Transaction = tran
				insertCmd.ExecuteNonQuery()

				totalCount += 1
				SetCachedWordCountDB(totalCount, words.Count)
			Catch ex As Exception
				log.WriteLog(1, "UpdateDB() - Exception: ", New Object() {ex})
				Throw New ClassifierException("Error updating word in data store", ex)
			End Try
		End Sub

		''' <summary>
		''' Returns the prepared SELECT of both counts for one word in one category; the caller
		''' executes it.
		''' </summary>
		Private Function GetInsertCommand(ByVal categoryID As Integer, ByVal word As String) As IDbCommand
			' Access the datastore here
			Dim conn As SQLiteConnection = connectionManager.GetConnection()

			If selectCmd Is Nothing Then
				selectCmd = New System.Data.SQLite.SQLiteCommand("SELECT " + matchCountColumn + ", " + nonMatchCountColumn + " FROM " + tableName + " where " + wordColumn + "=? AND " + categoryColumn + "=?", conn)
				selectCmd.Parameters.Add(New System.Data.SQLite.SQLiteParameter("word"))
				selectCmd.Parameters.Add(New System.Data.SQLite.SQLiteParameter("categoryID"))
				selectCmd.Prepare()
			End If

			selectCmd.Parameters("word").Value = word
			selectCmd.Parameters("categoryID").Value = categoryID

			Return selectCmd
		End Function

		''' <summary>
		''' Returns the stored value (0 or 1 as written by SetClassifiable), 0 when the folder has
		''' no row, and 2 when the query throws.
		''' </summary>
		Public Function IsClassifiable(ByVal folderId As Integer) As Integer Implements IWordsDataSource.IsClassifiable
			Dim classifiable As Integer = 2

			Dim conn As SQLiteConnection = Nothing
			Try
				conn = connectionManager.GetConnection()

				Dim cmd As SQLiteCommand = Nothing
				cmd = New SQLiteCommand("SELECT classifiable FROM classifiable_folders WHERE folder_id='" & folderId & "'", conn)
				Dim dr As IDataReader = cmd.ExecuteReader()
				If (dr.Read()) Then
					classifiable = dr.GetInt32(0)
				Else
					log.WriteLog(2, "IsClassifiable() - No matching FolderID found in DB for folder: {0}", New Object() {folderId})
					classifiable = 0
				End If
				dr.Close()
			Catch exception As Exception
				log.WriteLog(1, "IsClassifiable() - Exception: ", New Object() {exception})
			End Try

			Return classifiable
		End Function

		''' <summary>
		''' An existing folder row first adjusts the cache and is then updated; a missing row is
		''' inserted and the cache is left alone. Returns True only when the write ran without an
		''' exception.
		''' </summary>
		Public Function SetClassifiable(ByVal folderId As Integer, ByVal classifiable As Boolean) As Boolean Implements IWordsDataSource.SetClassifiable
			Dim success As Boolean = False

			Dim conn As SQLiteConnection = Nothing
			Try
				conn = connectionManager.GetConnection()

				Dim cmd As SQLiteCommand = Nothing
				Dim classifiableInt As Integer
				If (classifiable) Then
					classifiableInt = 1
				Else
					classifiableInt = 0
				End If

				cmd = New SQLiteCommand("SELECT 1 FROM classifiable_folders WHERE folder_id=" + folderId.ToString(), conn)
				Dim dr As IDataReader = cmd.ExecuteReader()

				If dr.Read() Then
					' Clean up cached list of words
					If (Not classifiable) Then
						' The folder is not classifiable anymore - so clean up the cached items for the folder
						If (words.ContainsKey(folderId)) Then
							' The folder id is used as the category key, and the number of
							' distinct words cached for it is taken off totalCount.
							Dim wordsInFolder As Hashtable = CType(words(folderId), Hashtable)
							totalCount -= wordsInFolder.Count
							words.Remove(folderId)
							SetCachedWordCountDB(totalCount, words.Count)
						End If
					Else
						' The folder is now classifiable - load the words in the folder
						If Not words.ContainsKey(folderId) Then
							' Load the words in this folder
							PopulateWordsInCategory(folderId)
						End If
					End If
					cmd = New SQLiteCommand("UPDATE classifiable_folders SET classifiable=" + classifiableInt.ToString() + " WHERE folder_id=" + folderId.ToString(), conn)
				Else
					' A folder seen for the first time gets a row, but its words are not loaded
					' into the cache on this path.
					cmd = New SQLiteCommand("INSERT INTO classifiable_folders (folder_id, classifiable) VALUES (" + folderId.ToString() + ", " + classifiableInt.ToString() + ");", conn)
				End If
				' The reader is closed before the write command runs on the same connection.
				dr.Close()

				cmd.ExecuteNonQuery()
				success = True
			Catch exception As Exception
				log.WriteLog(1, "SetClassifiable() - Exception: ", New Object() {exception})
			End Try

			Return success
		End Function

		''' <summary>
		''' Adds one category's rows to the cache and to totalCount. The read is wrapped in a
		''' serializable transaction on the connection, committed before the reader is closed.
		''' </summary>
		Private Sub PopulateWordsInCategory(ByVal categoryID As Integer)
			Dim conn As SQLiteConnection = connectionManager.GetConnection()
			Dim tran As IDbTransaction = conn.BeginTransaction(IsolationLevel.Serializable)

			Dim selectCmd As SQLiteCommand = New SQLiteCommand("SELECT " + categoryColumn + ", " + wordColumn + ", " + matchCountColumn + ", " + nonMatchCountColumn + " FROM " + tableName + " where category=" & categoryID, conn)
			Dim dr As IDataReader = selectCmd.ExecuteReader()

			While dr.Read AndAlso Not blnCancel
				totalCount += 1

				Dim counts() As Long = New Long(1) {}

				counts(0) = dr.GetInt64(2)
				counts(1) = dr.GetInt64(3)

				Dim cat As Integer = dr.GetInt32(0)
				Dim word As String = dr.GetString(1)

				addCount(cat, word, counts)
			End While

			If Not blnCancel Then
				SetCachedWordCountDB(totalCount, words.Count)
			Else
				' A cancel clears the whole cache, not only the category being loaded.
				words.Clear()
			End If

			tran.Commit()

			dr.Close()
		End Sub
#End Region

#Region "Methods to aid caching"

		''' <summary>
		''' Creates the inner table on a category's first word; assigning through Item replaces any
		''' earlier entry, so a repeated word keeps the last counts. The array is stored by
		''' reference, so later changes to it show in the cache.
		''' </summary>
		Private Sub addCount(ByVal category As Integer, ByVal word As String, ByVal counts() As Long)
			' Hashtable.Item returns Nothing for a missing key; keys are boxed Integers, so string
			' categories must be parsed before lookup, as the public overloads do.
			Dim wordHT As Hashtable = words.Item(category)

			If wordHT Is Nothing Then
				wordHT = New Hashtable()
			End If

			wordHT.Item(word) = counts

			words.Item(category) = wordHT
		End Sub

		''' <summary>
		''' The cache changes before the database; if AddDB throws, the cache keeps the new counts
		''' and isDirty stays True.
		''' </summary>
		Private Sub updateWordCount(ByVal category As Integer, ByVal word As String, ByVal counts() As Long)
			isDirty = True
			addCount(category, word, counts)

			' now update DB
			AddDB(category, word, counts)
		End Sub

		Public Function GetWordProbability(ByVal word As String) As WordProbability Implements IWordsDataSource.GetWordProbability
			' The uncategorized interface always maps to category 0.
			Return GetWordProbabilityForCategory(0, word)
		End Function

		Public Function GetWordProbability(ByVal category As String, ByVal word As String) As WordProbability Implements ICategorizedWordsDataSource.GetWordProbability
			' Integer.Parse throws on a category string that is not an integer.
			Return GetWordProbabilityForCategory(Integer.Parse(category), word)
		End Function

		''' <summary>
		''' Answers from the cache only: a missing category or word yields zero match and non-match
		''' counts.
		''' </summary>
		Private Function GetWordProbabilityForCategory(ByVal category As Integer, ByVal word As String) As WordProbability
			' initial values
			Dim match As Long = 0
			Dim nonmatch As Long = 0

			If words.ContainsKey(category) Then
				Dim wordHT As Hashtable = words.Item(category)

				If wordHT.ContainsKey(word) Then
					' match
					Dim counts() As Long = CType(wordHT.Item(word), Long())
					match = counts(0)
					nonmatch = counts(1)
				End If
			End If

			Return New WordProbability(word, match, nonmatch)
		End Function

		''' <summary>
		''' Returns the cached array itself when present, so the caller's increment changes the
		''' cache directly; otherwise a new {0, 0} array. For a word cached with {3, 1},
		''' AddMatchCategory turns it into {4, 1} in place before updateWordCount stores it again.
		''' </summary>
		Private Function GetRawWordCounts(ByVal category As Integer, ByVal word As String) As Long()
			Dim counts() As Long = New Long(1) {}
			Dim countsMod() As Long = counts

			If words.ContainsKey(category) Then
				Dim wordHT As Hashtable = words.Item(category)

				If wordHT.ContainsKey(word) Then
					' match
					countsMod = CType(wordHT.Item(word), Long())
				End If
			End If

			Return countsMod
		End Function

		''' <summary>
		''' Enumerates category to inner Hashtable pairs; changing the cache during enumeration
		''' invalidates the enumerator.
		''' </summary>
		Public Function GetAll() As IDictionaryEnumerator
			Return words.GetEnumerator()
		End Function

		Public Sub AddMatch(ByVal word As String) Implements IWordsDataSource.AddMatch
			AddMatchCategory(0, word)
		End Sub

		Public Sub AddMatch(ByVal category As String, ByVal word As String) Implements ICategorizedWordsDataSource.AddMatch
			AddMatchCategory(Integer.Parse(category), word)
		End Sub

		Private Sub AddMatchCategory(ByVal category As Integer, ByVal word As String)
			Dim counts() As Long = GetRawWordCounts(category, word)
			counts(0) += 1
			updateWordCount(category, word, counts)
		End Sub

		Public Sub AddNonMatch(ByVal word As String) Implements IWordsDataSource.AddNonMatch
			AddNonMatchCategory(0, word)
		End Sub

		Public Sub AddNonMatch(ByVal category As String, ByVal word As String) Implements ICategorizedWordsDataSource.AddNonMatch
			AddNonMatchCategory(Integer.Parse(category), word)
		End Sub

		Private Sub AddNonMatchCategory(ByVal category As Integer, ByVal word As String)
			Dim counts() As Long = GetRawWordCounts(category, word)
			counts(1) += 1
			updateWordCount(category, word, counts)
		End Sub
#End Region

#Region "DB-persistance helper methods"
		''' <summary>
		''' Reads COUNT(word) into totalCount, which then includes the bookkeeping row. If the count
		''' query fails, the words table is dropped and recreated without the index and with
		''' category as nchar, and the count starts at 0.
		''' </summary>
		Private Sub GetCachedWordCountFromDB()
			log.WriteLog(2, "GetCachedWordCountFromDB() - Looking for the number of existing words in the table.", New Object() {})

			Dim conn As SQLiteConnection = Nothing

			Try
				conn = connectionManager.GetConnection()
				Dim cmd As SQLiteCommand = Nothing
				' Queries the literal words table, not tableName.
				cmd = New SQLiteCommand("SELECT COUNT(word) FROM words;", conn)

				Try
					Dim dr As IDataReader = cmd.ExecuteReader()
					If dr.Read() Then
						totalCount = dr.GetInt64(0)
					End If
					dr.Close()
				Catch doesntExist As Exception
					log.WriteLog(2, "GetCachedWordCountFromDB() - Creating words table since it may be corrupt or not exist.", New Object() {})
					cmd = New SQLiteCommand("DROP TABLE words;", conn)
					cmd.ExecuteNonQuery()
					cmd = New SQLiteCommand("CREATE TABLE words (word nchar, category nchar, match_count INTEGER, non_match_count INTEGER);", conn)
					cmd.ExecuteNonQuery()
					totalCount = 0
				End Try
			Catch ex As Exception
				log.WriteLog(1, "CreateWordsDBStructure() - Caught exception: ", New Object() {ex})
				Throw New ClassifierException("Error creating classifiable data store structure.", ex)
			Finally
				If Not conn Is Nothing Then
					Try
						connectionManager.ReturnConnection(conn)
					Catch ex As Exception
						log.WriteLog(1, "CreateWordsDBStructure() - Caught exception during closing of connection: ", New Object() {ex})
					End Try
				End If
			End Try
		End Sub

		''' <summary>
		''' Deletes every row whose two counts are both zero, which removes the previous bookkeeping
		''' row and any real word row left at zero, then writes one row holding the category count
		''' in the category column and the row count as text in the word column. With totalCount
		''' 1200 and 3 categories the row is (3, '1200', 0, 0).
		''' </summary>
		Private Sub SetCachedWordCountDB(ByVal newCount As Long, ByVal newCategoryCount As Integer)
			Dim conn As SQLiteConnection = Nothing

			Try
				conn = connectionManager.GetConnection()
				Dim cmd As SQLiteCommand = Nothing
				cmd = New SQLiteCommand("DELETE FROM " + tableName + " WHERE " + matchCountColumn + "=0 AND " + nonMatchCountColumn + "=0;", conn)
				cmd.ExecuteNonQuery()
				' The table created by this class has no unique constraint, so REPLACE acts as a
				' plain insert; the DELETE above is what keeps a single such row.
				cmd = New SQLiteCommand("REPLACE INTO " + tableName + "(" + categoryColumn + ", " + wordColumn + "," + matchCountColumn + ", " + nonMatchCountColumn + ") VALUES (" + newCategoryCount.ToString + ", '" + newCount.ToString + "', 0, 0);", conn)
				cmd.ExecuteNonQuery()
			Catch ex As Exception
				log.WriteLog(1, "SetCachedWordCountDB() - Caught exception: ", New Object() {ex})
				Throw New ClassifierException("Error creating classifiable data store structure.", ex)
			Finally
				If Not conn Is Nothing Then
					Try
						connectionManager.ReturnConnection(conn)
					Catch ex As Exception
						log.WriteLog(1, "SetCachedWordCountDB() - Caught exception during closing of connection: ", New Object() {ex})
					End Try
				End If
			End Try
		End Sub

		''' <summary>
		''' Number of category keys in the cache, which can include the bookkeeping row's category.
		''' </summary>
		Public Function GetCachedCategoryCount() As Integer
			Return words.Count
		End Function

		Public Function GetConnectionString() As String Implements IWordsDataSource.GetConnectionString
			Return connectionManager.GetConnectionString()
		End Function

		Public Sub CloseConnection() Implements IWordsDataSource.CloseConnection
			' connection is handled by the manager and may not be holding the same connection now
			' so we just let him handle it for now. Eventually we'll find a good way of closing the
			' connection.
		End Sub
#End Region

#Region "Overrides for optimized persistence"

		''' <summary>
		''' Rewrites the counts of an existing row; totalCount is unchanged because no row is added.
		''' Parameters are added in placeholder order: match, non-match, word, category.
		''' </summary>
		Private Sub OverwriteDB(ByVal categoryID As Integer, ByVal word As String, ByVal counts() As Long)
			Dim conn As SQLiteConnection

			conn = connectionManager.GetConnection()

			If updateCmd Is Nothing Then
				updateCmd = New System.Data.SQLite.SQLiteCommand("update " + tableName + " set " + matchCountColumn + "=?, " + nonMatchCountColumn + "=? where " + wordColumn + "=? AND " + categoryColumn + "=?", conn)
				updateCmd.Parameters.Add(New System.Data.SQLite.SQLiteParameter("matchCount"))
				updateCmd.Parameters.Add(New System.Data.SQLite.SQLiteParameter("nonMatchCount"))
				updateCmd.Parameters.Add(New System.Data.SQLite.SQLiteParameter("word"))
				updateCmd.Parameters.Add(New System.Data.SQLite.SQLiteParameter("categoryID"))
				updateCmd.Prepare()
			End If

			updateCmd.Parameters("word").Value = word
			updateCmd.Parameters("categoryID").Value = categoryID

			updateCmd.Parameters("matchCount").Value = counts(0)
			updateCmd.Parameters("nonMatchCount").Value = counts(1)

			updateCmd.Transaction = tran
			updateCmd.ExecuteNonQuery()
		End Sub

#End Region

	End Class

	''' <summary>
	''' Holds one ODBC connection, reopens it when closed or recreates it from the saved string when
	''' missing, and gives that same instance to every caller.
	''' </summary>
	Public Class FastOdbcConnectionManager
		Implements IDbConnectionManager
		Private _Connection As System.Data.Odbc.OdbcConnection
		''' <summary>
		''' Only stored and reported by UseTop.
		''' </summary>
		Private bUseTop As Boolean
		Private ConnectionString As String = String.Empty
		Public Sub New(ByVal connection As IDbConnection, ByVal bUseTop As Boolean)
			Me.ConnectionString = connection.ConnectionString
			' CType throws InvalidCastException when the connection is not an OdbcConnection.
			Me._Connection = CType(connection, System.Data.Odbc.OdbcConnection)
			Me.bUseTop = bUseTop
		End Sub
		Public Function UseTop() As Boolean
			Return Me.bUseTop
		End Function
		Public Function GetConnection() As System.Data.IDbConnection Implements IDbConnectionManager.GetConnection
			If Me._Connection Is Nothing Then
				Me._Connection = New System.Data.Odbc.OdbcConnection(ConnectionString)
				Me._Connection.Open()
			End If
			If Me._Connection.State = ConnectionState.Closed Then
				Me._Connection.Open()
			End If
			Return Me._Connection
		End Function
		Public Sub ReturnConnection(ByVal connection As System.Data.IDbConnection) Implements IDbConnectionManager.ReturnConnection
			' The shared connection stays open when returned; only a connection other than the
			' held one is closed.
			If connection IsNot Me._Connection Then
				connection.Close()
			End If
		End Sub
		''' <summary>
		''' Opens a read-committed transaction on the shared connection, opening it first if needed.
		''' </summary>
		Friend Function BeginReadCommittedTransaction() As System.Data.IDbTransaction
			Return Me.GetConnection.BeginTransaction(IsolationLevel.ReadCommitted)
		End Function
	End Class
End Namespace
