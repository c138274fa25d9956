' Gives the program SQL access to a Jet database file over OLE DB through IQueryGateway. Connect
' builds a Jet 4.0 connection string from the stored data source and password and opens one shared
' connection. ExecuteQueryReader and ExecuteCommand check that connection with IsConnected before
' use, while ExecuteQuery runs raw SQL unchanged. The first two map an enum id to a SQL template,
' and CreateCommand turns its {n} placeholders into positional OLE DB parameters. Connect must
' succeed first, otherwise readers come back as Nothing and commands return -1; many ids and
' several settings accessors throw or return fixed values, and a nested class forwards the
' IDataReader members to an OleDbDataReader.
Imports System.Data.OleDb
Imports System.Text.RegularExpressions

Imports TelvoTra.Utils

Partial Public NotInheritable Class OleDbDataAccess
      Implements IQueryGateway

      ''' <summary>
      ''' true for the creation of individual connection
      ''' </summary>
      Private _useConnectionClone As Boolean

      ''' <summary>
      ''' The connection to use
      ''' </summary>
      Private _connection As OleDbConnection

      ''' <summary>
      ''' internal current state of the data provider
      ''' </summary>
      Private _state As Integer
      Private _connectionName As String
      ''' <summary>
      ''' Path of the Jet database file; BuildConnectionString wraps it in double quotes, and
      ''' EstablishConnection returns MissingParameter without trying to open while it is Nothing or
      ''' empty.
      ''' </summary>
      Private _dataSource As String
      Private _providerName As String
      ''' <summary>
      ''' Stored by SetDatabaseName and returned by GetDatabaseName, and passed to
      ''' BuildConnectionString as the Jet database password; an empty value leaves the password
      ''' clause out of the connection string.
      ''' </summary>
      Private _password As String
      ''' <summary>
      ''' True only while ExecuteSequentialQueryReader runs, which makes ExecuteReader open its
      ''' reader with CommandBehavior.SequentialAccess; being instance state, it affects whatever
      ''' reader this object opens during that call.
      ''' </summary>
      Private _sequentialAccess As Boolean
      Private _escapeValues As Boolean = True
      ''' <summary>
      ''' Holds the full exception text of the last failed open in EstablishConnection and starts
      ''' empty; EstablishConnection does not reset it after a later success, and GetServerVersion
      ''' returns it.
      ''' </summary>
      Private _lastError As String = String.Empty

      Public Function GetDataSource() As String Implements IQueryGateway.GetDataSource
            Return _dataSource
      End Function
      Public Sub SetDataSource(ByVal e As String) Implements IQueryGateway.SetDataSource
            _dataSource = e
      End Sub

      Public Function GetDatabaseName() As String Implements IQueryGateway.GetDatabaseName
            Return _password
      End Function
      Public Sub SetDatabaseName(ByVal e As String) Implements IQueryGateway.SetDatabaseName
            _password = e
      End Sub

      ''' <summary>
      ''' Paging is not supported here: the size is always reported as 0 and SetPageSize discards
      ''' its argument.
      ''' </summary>
      Public Function GetPageSize() As Integer Implements IQueryGateway.GetPageSize
            Return 0
      End Function
      Public Sub SetPageSize(ByVal e As Integer) Implements IQueryGateway.SetPageSize
      End Sub

      ''' <summary>
      ''' Always reads as empty; the setter discards what it is given.
      ''' </summary>
      Public Property Description() As String
            Get
                  Return String.Empty
            End Get
            Set(ByVal e As String)
            End Set
      End Property

      ''' <summary>
      ''' Answers False for any name without consulting the database.
      ''' </summary>
      Public Function ItemExists(ByVal name As String) As Boolean
            Return False
      End Function

      ''' <summary>
      ''' Returns a fixed "." token, and SetSessionToken ignores its argument.
      ''' </summary>
      Public Function GetSessionToken() As String Implements IQueryGateway.GetSessionToken
            Return "."
      End Function
      Public Sub SetSessionToken(ByVal e As String) Implements IQueryGateway.SetSessionToken
      End Sub

      ''' <summary>
      ''' With _useConnectionClone set, each call opens a fresh connection to the same file and
      ''' password, which the caller then owns and must close, and an open failure propagates as an
      ''' exception; otherwise it returns the shared _connection, which is Nothing or closed until
      ''' Connect succeeds.
      ''' </summary>
      Public Function GetConnection() As System.Data.IDbConnection
            If Me._useConnectionClone Then
                  AppContext.Log.LogMessage(1, "individual connection is set -> using clone of database connection")
                  Return OpenConnection(Me._dataSource, Me._password)
            Else
                  Return Me._connection
            End If
      End Function

      ''' <summary>
      ''' True only when the shared connection exists and is neither Closed nor Broken;
      ''' ExecuteReader and ExecuteCommand test this before every use.
      ''' </summary>
      Public Function IsConnected() As Boolean Implements IQueryGateway.IsConnected
            Return IsOpen(_connection)
      End Function

      Public Function GetEnabled() As Boolean
            Return False
      End Function
      ''' <summary>
      ''' Enabling is not supported: GetEnabled always answers False and this setter always throws
      ''' NotSupportedException.
      ''' </summary>
      Public Sub SetEnabled(ByVal e As Boolean) Implements IQueryGateway.SetEnabled
            Throw New System.NotSupportedException("00004.0343.0418")
      End Sub

      ''' <summary>
      ''' Returns the text kept in _lastError, which is empty until an open attempt in
      ''' EstablishConnection has failed.
      ''' </summary>
      Public Function GetServerVersion() As String Implements IQueryGateway.GetServerVersion
            Return _lastError
      End Function

      ''' <summary>
      ''' Create a connection string for the database file.
      ''' </summary>
      ''' <returns>A connection string for ADO</returns>
      Private Shared Function BuildConnectionString(ByVal dataSource As String, ByVal xPassword As String) As String
            Dim strVal As String

            ' The password clause is added only for a non-empty password. Example: data source
            ' a.mdb with no password gives Provider=Microsoft.Jet.OLEDB.4.0;Data Source="a.mdb";
            ' with password x the string also ends in ;Jet OLEDB:Database Password="x".
            If String.IsNullOrEmpty(xPassword) Then
                  strVal = String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=""{0}""", dataSource)
            Else
                  strVal = String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=""{0}"";Jet OLEDB:Database Password=""{1}""", dataSource, xPassword)
            End If

            Return strVal

      End Function

      ''' <summary>
      ''' Overload for a file without a password; the empty string makes the main overload leave out
      ''' the password clause.
      ''' </summary>
      Private Shared Function BuildConnectionString(ByVal dataSource As String) As String
            Return BuildConnectionString(dataSource, String.Empty)
      End Function

      ''' <summary>
      ''' Opens before returning, so a caller gets either an open connection or the exception thrown
      ''' by Open; in the failing case the new connection object never reaches the caller.
      ''' </summary>
      Private Shared Function OpenConnection(ByVal dataSource As String, ByVal xPassword As String) As OleDbConnection
            Dim Cnn As New OleDbConnection(BuildConnectionString(dataSource, xPassword))
            Cnn.Open()
            Return Cnn
      End Function

      ''' <summary>
      ''' closes a connection
      ''' </summary>
      Private Shared Sub CloseConnection(ByRef connection As OleDbConnection)
            ' Every exception raised while closing is logged and swallowed, so Connect, Close2 and
            ' TestConnection always continue; the reference itself is left in place and not set to
            ' Nothing.
            Try
                  If Not connection Is Nothing Then
                        AppContext.Log.LogMessage(3, "Closing connection with current state {0}", connection.State)
                        ' Only connections in an open-like state are closed; a Closed or Broken
                        ' one is just logged and left as it is.
                        If IsOpen(connection) Then
                              connection.Close()
                        End If
                  Else
                        AppContext.Log.LogMessage(3, "connection already closed")
                  End If
            Catch e As System.Exception
                  AppContext.Log.LogMessage(1, "An error occured while trying to close the connection: {0}", e)
            End Try
      End Sub

      ''' <summary>
      ''' test connection.State
      ''' </summary>
      Private Shared Function IsOpen(ByVal connection As OleDbConnection) As Boolean
            ' Nothing, Closed and Broken count as not open; every other state, including
            ' Connecting, Executing and Fetching, counts as open. OrElse keeps the State reads
            ' away from a Nothing reference.
            If connection Is Nothing OrElse (connection.State = ConnectionState.Closed Or connection.State = ConnectionState.Broken) Then
                  Return False
            Else
                  Return True
            End If
      End Function

      ''' <summary>
      ''' Returns MissingParameter when no data source is set, Connected when the new connection is
      ''' open, and SystemError otherwise, including a thrown open failure. The reference is
      ''' replaced only when OpenConnection returns, so after a failure it still points at the
      ''' previous, now closed object or at Nothing.
      ''' </summary>
      Private Function EstablishConnection(ByRef connection As OleDbConnection) As LoginResult

            Dim result As LoginResult = LoginResult.SystemError

            ' Closing first means a reconnect does not leave the earlier connection open alongside
            ' the new one.
            CloseConnection(connection)

            'Open database here
            If Not String.IsNullOrEmpty(_dataSource) Then
                  Try
                        connection = OpenConnection(_dataSource, _password)
                        If IsOpen(connection) Then
                              result = LoginResult.Connected
                        End If
                  Catch e As Exception
                        ' Keeps the full exception text, stack trace included, for
                        ' GetServerVersion and for the log line below.
                        _lastError = e.ToString()
                        AppContext.Log.LogMessage(1, "Error when trying to open database file: '{0}'\r\n{1}", _dataSource, _lastError)
                  End Try
            Else
                  result = LoginResult.MissingParameter
            End If

            Return result
      End Function
      ''' <summary>
      ''' Implements IQueryGateway.Open. Close2 closes the shared connection and EstablishConnection
      ''' closes it once more before reopening; that second close only logs, since the connection is
      ''' no longer open.
      ''' </summary>
      Public Function Connect() As LoginResult Implements IQueryGateway.Open
            Close2()
            Return EstablishConnection(Me._connection)
      End Function
      ''' <summary>
      ''' Works on a separate local connection that is opened and closed again, so the shared
      ''' _connection is left untouched; only _lastError can change, when the open fails.
      ''' </summary>
      Public Function TestConnection() As LoginResult
            Dim connection As OleDbConnection = Nothing
            Dim result As LoginResult = EstablishConnection(connection)
            CloseConnection(connection)
            Return result
      End Function

      ''' <summary>
      ''' Implements IQueryGateway.Close; the closed object stays in _connection until Connect
      ''' replaces it with a newly opened one.
      ''' </summary>
      Public Sub Close2() Implements IQueryGateway.Close
            CloseConnection(Me._connection)
      End Sub

      ''' <summary>
      ''' Passing Nothing selects the raw path of the main overload: the text is sent unchanged and
      ''' any {n} in it stays literal.
      ''' </summary>
      Private Function ExecuteReader(ByVal query As String) As IDataReader
            Return ExecuteReader(query, Nothing)
      End Function

      ''' <summary>
      ''' Builds a command for a query template whose {n} and '{n}' placeholders are bound as positional parameters.
      ''' </summary>
      Private Shared Function CreateCommand(ByVal query As String, ByVal connection As OleDbConnection, ByVal values As Object()) As OleDbCommand
            Dim cmd As New OleDbCommand()
            cmd.Connection = connection
            ' The alternation tries the quoted form first, so '{0}' is consumed whole, quotes
            ' included, and replaced by a bare ?. Each match adds one parameter named p0, p1, ...
            ' in text order, because OLE DB binds ? markers by position. Example: SET height =
            ' {1}, width = {2} WHERE pageAnnex_Id = {0} becomes three ? markers bound to p0 =
            ' values(1), p1 = values(2), p2 = values(0).
            cmd.CommandText = Regex.Replace(query, "'\{(\d+)\}'|\{(\d+)\}",
                  Function(m As Match) As String
                        Dim quoted As Boolean = m.Groups(1).Success
                        ' Group 1 holds the digits of the quoted form and group 2 those of the
                        ' bare form; exactly one of them succeeds per match.
                        Dim index As Integer = Integer.Parse(If(quoted, m.Groups(1).Value, m.Groups(2).Value))
                        ' An index past the end of the array, e.g. {1} with a single argument,
                        ' throws IndexOutOfRangeException while the command is being built.
                        Dim value As Object = values(index)
                        ' A quoted slot is bound as a string, so 42 becomes the parameter "42" and
                        ' the comparison stays textual; a Nothing value in a quoted slot throws
                        ' NullReferenceException, while a bare slot passes it on as it is.
                        If quoted Then
                              value = value.ToString()
                        End If
                        ' A placeholder used twice gets two parameters: the two {0} of
                        ' ItemTypeQuery become p0 and p1, both holding values(0).
                        cmd.Parameters.AddWithValue("p" & cmd.Parameters.Count.ToString(), value)
                        Return "?"
                  End Function)
            Return cmd
      End Function

      ''' <summary>
      ''' Returns the OleDbDataReader itself, or Nothing when the shared connection is not open, so
      ''' callers must check for Nothing. A Nothing values array sends the text unchanged; any other
      ''' array, including the empty one a ParamArray call with no arguments produces, goes through
      ''' CreateCommand.
      ''' </summary>
      Private Function ExecuteReader(ByVal query As String, ByVal values As Object()) As IDataReader
            If IsConnected() Then
                  Dim reader As OleDbDataReader = Nothing
                  Try
                        AppContext.Log.LogMessage(2, "Executing query")
                        Dim cmd As OleDbCommand
                        If values Is Nothing Then
                              cmd = New OleDbCommand(query, Me._connection)
                        Else
                              cmd = CreateCommand(query, Me._connection, values)
                        End If

                        If Me._sequentialAccess Then
                              'With SequentialAccess the data that is read from the datareader must be consumed sequentially.
                              reader = cmd.ExecuteReader(CommandBehavior.SequentialAccess)
                        Else
                              reader = cmd.ExecuteReader()
                        End If
                  Catch e As System.Exception
                        ' Any failure while building or executing the command is logged with its
                        ' full text here and then reaches the caller as a SystemException instead
                        ' of a Nothing result.
                        AppContext.Log.LogMessage(1, "Error while executing the query: {0}", e.ToString)
                        Throw New System.SystemException("An error occured when trying to execute query: {0}")
                  End Try
                  Return reader
            Else
                  AppContext.Log.LogMessage(1, "No connection is available")
                  Return Nothing
            End If
      End Function

      ''' <summary>
      ''' Executes a command which should not return any results (insert, update etc)
      ''' </summary>
      ''' <returns>number of affected rows, -1 if operation failed</returns>
      Public Function ExecuteCommand(ByVal command As SessionCommand, ByVal ParamArray values As Object()) As Integer Implements IQueryGateway.ExecuteCommand
            Dim query As String = String.Empty
            ' Stays -1 unless ExecuteNonQuery actually runs, so an unmapped command and a missing
            ' connection both return -1.
            Dim count As Integer = -1
            ' The lock, session-detail and e-mail commands throw NotImplementedException before
            ' the connection is touched; a command not listed here falls through with an empty
            ' query.
            Select Case command
                  Case SessionCommand.RemoveLock01
                        Throw New NotImplementedException(StringTable.GetString(1423673329))
                  Case SessionCommand.RemoveLock02
                        Throw New NotImplementedException(StringTable.GetString(1423673329))
                  Case SessionCommand.AddLock01
                        Throw New NotImplementedException(StringTable.GetString(1423673329))
                  Case SessionCommand.AddLock02
                        Throw New NotImplementedException(StringTable.GetString(1423673329))
                  Case SessionCommand.SetSessionDetails01
                        Throw New NotImplementedException(StringTable.GetString(1423673301))
                  Case SessionCommand.UpdateUserEmail01
                        Throw New NotImplementedException(StringTable.GetString(1423673301))
                  Case SessionCommand.UpdateWidthHeight
                        ' Arguments are expected as (page id, height, width); CreateCommand binds
                        ' them in text order as values(1), values(2), values(0) to match the three
                        ' ? markers.
                        query = "UPDATE jobvirtualpages SET height = {1}, width = {2} WHERE pageAnnex_Id = {0}"
            End Select
            If String.IsNullOrEmpty(query) Then
                  AppContext.Log.LogMessage(1, "No valid query was selected for the command: '{0}'", command.ToString)
            Else
                  ' The timing line below is written even when no connection was available, and
                  ' then reports -1 affected rows.
                  Dim sw As Stopwatch = Stopwatch.StartNew()
                  If IsConnected() Then
                        Try
                              ' Using disposes the command once the row count has been read; an
                              ' execution failure is logged and rethrown as SystemException rather
                              ' than returned as -1.
                              Using Cmd As OleDbCommand = CreateCommand(query, Me._connection, values)
                                    count = Cmd.ExecuteNonQuery
                              End Using
                        Catch e As System.Exception
                              AppContext.Log.LogMessage(1, "{0}", e.ToString)
                              Throw New System.SystemException("Failed to execute a command (update, add, delete etc)")
                        End Try
                  Else
                        AppContext.Log.LogMessage(1, "No connection is available")
                  End If

                  AppContext.Log.LogMessage(2, String.Format("Query execution is {0}ms for {1} affected rows", sw.ElapsedMilliseconds.ToString, count))
            End If
            Return count
      End Function
      ''' <summary>
      ''' Doubles each single quote for use inside a SQL string literal, so it's becomes it''s; a
      ''' Nothing value throws NullReferenceException.
      ''' </summary>
      Private Function EscapeValue(ByVal value As String) As String
            Return value.Replace("'", "''")
      End Function
      ''' <summary>
      ''' Implements IQueryGateway.ExecuteSql: the SQL runs exactly as given on the shared
      ''' connection, with no placeholder binding.
      ''' </summary>
      Public Function ExecuteQuery(ByVal query As String) As System.Data.IDataReader Implements IQueryGateway.ExecuteSql
            Return Me.ExecuteReader(query)
      End Function

      ''' <summary>
      ''' Maps the query id to a fixed SQL template and runs it through ExecuteReader with the
      ''' caller's arguments bound by CreateCommand. Returns Nothing when the id has no template
      ''' here or the shared connection is not open; many ids instead throw NotImplementedException
      ''' with a message taken from StringTable.
      ''' </summary>
      Public Function ExecuteQueryReader(ByVal e As QueryId, ByVal ParamArray [as] As Object()) As System.Data.IDataReader Implements IQueryGateway.ExecuteQueryReader
            Dim query As String = String.Empty
            Dim s As IDataReader = Nothing
            Select Case e
                  Case QueryId.GetFoldersQuery01
                        query = "SELECT * FROM projects WHERE project_deleted = 0 ORDER BY project_lfn ASC"
                  Case QueryId.GetFoldersQuery02
                        Throw New NotImplementedException(StringTable.GetString(1423672782))
                  Case QueryId.GetFolderQuery01
                        query = "SELECT * FROM projects WHERE projectId = {0} AND project_deleted = 0 ORDER BY project_lfn ASC"
                  Case QueryId.GetFolderQuery02
                        Throw New NotImplementedException(StringTable.GetString(1423672782))
                  Case QueryId.GetChildIdsQuery01
                        ' The three child-id variants differ only in whether deleted jobs are
                        ' filtered out and whether rows are ordered by ABS of jobID.
                        query = "SELECT * From jobids WHERE projectID = {0} AND job_deleted = 0 ORDER BY ABS([jobID])"
                  Case QueryId.GetChildIdsQuery02
                        query = "SELECT * FROM [jobIds] WHERE [projectID] = {0} ORDER BY ABS([jobid])"
                  Case QueryId.GetChildIdsQuery03
                        query = "SELECT * FROM [Jobids] WHERE [projectID] = {0}"
                  Case QueryId.GetDocumentsQuery01
                        query = "SELECT * FROM jobvirtualpages AS jvp WHERE jvp.jobid IN (SELECT GUID FROM jobids WHERE jobID = {0} AND job_deleted = 0) ORDER BY jvp.page_no ASC"
                  Case QueryId.GetDocumentsQuery02
                        Throw New NotImplementedException(StringTable.GetString(1423672782))
                  Case QueryId.GetDocumentQuery01
                        ' Same SQL as GetDocumentsQuery01, so both ids return the same pages.
                        query = "SELECT * FROM jobvirtualpages AS jvp WHERE jvp.jobid IN (SELECT GUID FROM jobids WHERE jobID = {0} AND job_deleted = 0) ORDER BY jvp.page_no ASC"
                  Case QueryId.GetDocumentQuery02
                        Throw New NotImplementedException(StringTable.GetString(1423672782))
                  Case QueryId.GetPageCount
                        query = "SELECT count(pageAnnex_Id) as countId FROM jobvirtualpages WHERE jobid IN (SELECT GUID FROM jobids WHERE jobID = {0} AND job_deleted = 0)"
                  Case QueryId.GetPageNrQuery
                        query = "SELECT page_no FROM jobvirtualpages WHERE jobid IN (SELECT GUID FROM jobids WHERE jobID = {0} AND job_deleted = 0)"
                  Case QueryId.GetPageIdQuery
                        query = "SELECT pageAnnex_Id FROM jobvirtualpages WHERE jobid IN (SELECT GUID FROM jobids WHERE jobID = {0} AND job_deleted = 0)"
                  Case QueryId.GetPageIdsQuery
                        query = "SELECT * FROM [pageIds] WHERE [jobID] = {0}"
                  Case QueryId.GetDocumentIdQuery
                        ' The page id sits in the quoted form, so CreateCommand binds it as a
                        ' string parameter.
                        query = "SELECT jobid FROM jobvirtualpages WHERE pageAnnex_Id = '{0}'"
                  Case QueryId.GetPageContentQuery01
                        Throw New NotImplementedException(StringTable.GetString(1423687625))
                  Case QueryId.GetPageContentQuery02
                        Throw New NotImplementedException(StringTable.GetString(1423687625))
                  Case QueryId.GetPageContentQuery03
                        Throw New NotImplementedException(StringTable.GetString(1423687625))
                  Case QueryId.GetPageMetaData
                        query = "SELECT * FROM jobvirtualpages WHERE pageAnnex_Id = '{0}'"
                  Case QueryId.GetVirtualPathQuery
                        query = "SELECT * FROM jobstorage WHERE storageID IN (SELECT storage_id FROM jobrealpages WHERE page_id IN (SELECT pageAnnex_Id FROM jobvirtualpages WHERE pageAnnex_Id = '{0}' ))"
                  Case QueryId.VirtualPathIdQuery
                        query = "SELECT jobrealpages.storage_id FROM jobrealpages WHERE page_id IN (SELECT pageAnnex_Id FROM jobvirtualpages WHERE pageAnnex_Id = '{0}' )"
                  Case QueryId.GetImageInfoQuery
                        query = "SELECT * FROM thumb_url JOIN jobs ON jobid IN (SELECT GUID FROM jobids WHERE jobID = {0} AND job_deleted = 0)"
                  Case QueryId.UsersQuery01
                        Throw New NotImplementedException(StringTable.GetString(1423687084))
                  Case QueryId.UsersQuery02
                        Throw New NotImplementedException(StringTable.GetString(1423687084))
                  Case QueryId.LicenseInformationQuery01
                        Throw New NotImplementedException(StringTable.GetString(1423687049))
                  Case QueryId.LicenseInformationQuery02
                        Throw New NotImplementedException(StringTable.GetString(1423687049))
                  Case QueryId.LicenseInformationQuery03
                        Throw New NotImplementedException(StringTable.GetString(1423687049))
                  Case QueryId.AccessRightsQuery01
                        Throw New NotImplementedException(StringTable.GetString(1423687049))
                  Case QueryId.HasLoginRightsQuery
                        Throw New NotImplementedException(StringTable.GetString(1423672782))
                  Case QueryId.LicenseInformationQuery04
                        Throw New NotImplementedException(StringTable.GetString(1423672782))
                  Case QueryId.LicenseInformationQuery05
                        Throw New NotImplementedException(StringTable.GetString(1423672782))
                  Case QueryId.LicenseInformationQuery06
                        Throw New NotImplementedException(StringTable.GetString(1423672782))
                  Case QueryId.LicenseInformationQuery07
                        Throw New NotImplementedException(StringTable.GetString(1423672782))
                  Case QueryId.LicenseInformationQuery08
                        Throw New NotImplementedException(StringTable.GetString(1423672782))
                  Case QueryId.DocumentQuery01
                        query = "SELECT jobs.jobid FROM jobs WHERE jobs.jobid IN (SELECT GUID FROM jobids WHERE jobID = {0} AND job_deleted = 0)"
                  Case QueryId.ItemTypeQuery
                        ' The single {0} appears twice, so the first argument is bound twice, once
                        ' for each SELECT of the UNION.
                        query = "SELECT * FROM projects WHERE projectID = {0} UNION SELECT * FROM jobids WHERE jobID = {0}"
                  Case QueryId.ThumbsQuery01
                        Throw New NotImplementedException(StringTable.GetString(1423686896))
                  Case QueryId.ThumbsQuery02
                        Throw New NotImplementedException(StringTable.GetString(1423686896))
                  Case QueryId.LayoutQuery01
                        Throw New NotImplementedException(StringTable.GetString(1423687625))
                  Case QueryId.WebSessionQuery01
                        Throw New NotImplementedException("WebSessionQuery01")
                  Case QueryId.GetUsersQuery01
                        Throw New NotImplementedException(StringTable.GetString(1423687084))
                  Case QueryId.GetUserGroups01
                        Throw New NotImplementedException(StringTable.GetString(1423687084))
                  Case QueryId.GetUserGroups02
                        ' This template has no placeholder, so any arguments are ignored and no
                        ' parameters are added.
                        query = "SELECT * FROM jobs WHERE jobid = '' AND job_deleted = 0"
                  Case QueryId.GetUserGroups03
                        Throw New NotImplementedException(StringTable.GetString(1423687084))
                  Case QueryId.GetInfoDocumentCount
                        query = "SELECT count(jobid) AS Infocounter FROM jobs WHERE jobs.jobid IN (SELECT GUID FROM jobids WHERE jobID = {0} AND job_deleted = 0)"
                  Case QueryId.GetInfoFolderCount
                        query = "SELECT count(projectId) AS Infocounter FROM projects WHERE projects.projectid = {0}"
                  Case QueryId.GetInfoPageCount
                        query = "SELECT count(pageAnnex_Id) AS Infocounter FROM jobvirtualpages WHERE jobvirtualpages.jobid IN (SELECT GUID FROM jobids WHERE jobID = {0} AND job_deleted = 0)"
            End Select
            If String.IsNullOrEmpty(query) Then
                  AppContext.Log.LogMessage(1, "No valid query was selected for the command: '{0}'", e.ToString)
            Else
                  ' Measures only opening the reader; reading the rows happens later at the caller
                  ' and is not counted.
                  Dim sw As Stopwatch = Stopwatch.StartNew()
                  s = Me.ExecuteReader(query, [as])
                  AppContext.Log.LogMessage(2, String.Format("Query execution is {0}ms", sw.ElapsedMilliseconds.ToString))
            End If
            Return s
      End Function

      ''' <summary>
      ''' "XP processed SQL code -- always returns sequential read only data reader with MoveNext function."
      ''' The reader should consume all data from the data reader before processing the data!!!
      ''' </summary>
      Public Function ExecuteSequentialQueryReader(ByVal [query] As QueryId, ByVal ParamArray [as] As Object()) As IDataReader Implements IQueryGateway.ExecuteSequentialQueryReader
            ' The flag is read inside ExecuteReader during the nested call, and the Finally resets
            ' it even when that call throws, so later plain calls go back to normal access. With
            ' SequentialAccess the columns of each row must be read in ordinal order, and a column
            ' already passed cannot be read again.
            _sequentialAccess = True
            Dim reader As IDataReader = Nothing
            Try
                  reader = Me.ExecuteQueryReader([query], [as])
            Finally
                  _sequentialAccess = False
            End Try
            Return reader
      End Function

      ''' <summary>
      ''' Always throws NotImplementedException; this gateway serves no settings.
      ''' </summary>
      Public Function GetSettingValue(ByVal e As AdapterSource) As Object Implements IQueryGateway.GetSettingValue
            Throw New NotImplementedException("00004.0344.0425")
      End Function

      ''' <summary>
      ''' Shows the data source only while the shared connection is open.
      ''' </summary>
      Public Overrides Function ToString() As String
            If IsConnected() Then
                  Return String.Format("Database file: '{0}'", Me._dataSource)
            Else
                  Return "not connected, or database not set"
            End If
      End Function

      Partial Private NotInheritable Class OleDbReaderWrapper
            Implements IDataReader
            ''' <summary>
            ''' Every member below forwards to this reader; only Close and Read check it for
            ''' Nothing, the others throw NullReferenceException when it is missing.
            ''' </summary>
            Private _reader As OleDbDataReader
            Private _connection As OleDbConnection
            Private _closeConnection As Boolean
            Private _disposed As Boolean
            ''' <summary>
            ''' Closes only the inner reader; a missing reader is logged instead of raising an
            ''' error.
            ''' </summary>
            Public Sub Close() Implements IDataReader.Close
                  If _reader Is Nothing Then
                        AppContext.Log.LogMessage(1, "00004.0345.0429")
                  Else
                        _reader.Close()
                  End If
            End Sub
            Public ReadOnly Property Depth() As Integer Implements IDataReader.Depth
                  Get
                        Return _reader.Depth
                  End Get
            End Property
            Public Function GetSchemaTable() As DataTable Implements IDataReader.GetSchemaTable
                  Return _reader.GetSchemaTable
            End Function
            Public ReadOnly Property IsClosed() As Boolean Implements IDataReader.IsClosed
                  Get
                        Return _reader.IsClosed
                  End Get
            End Property
            Public Function NextResult() As Boolean Implements IDataReader.NextResult
                  Return _reader.NextResult
            End Function
            Public Function Read() As Boolean Implements IDataReader.Read
                  ' A missing reader behaves like an empty result, so a While Read() loop ends at
                  ' once.
                  If _reader Is Nothing Then
                        AppContext.Log.LogMessage(1, "00004.0346.0563")
                        Return False
                  Else
                        Return _reader.Read
                  End If

            End Function
            Public ReadOnly Property RecordsAffected() As Integer Implements IDataReader.RecordsAffected
                  Get
                        Return _reader.RecordsAffected
                  End Get
            End Property
            Public ReadOnly Property FieldCount() As Integer Implements IDataRecord.FieldCount
                  Get
                        Return _reader.FieldCount
                  End Get
            End Property
            Public Function GetBoolean(ByVal i As Integer) As Boolean Implements IDataRecord.GetBoolean
                  Return _reader.GetBoolean(i)
            End Function
            Public Function GetByte(ByVal i As Integer) As Byte Implements IDataRecord.GetByte
                  Return _reader.GetByte(i)
            End Function
            Public Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetBytes
                  Return _reader.GetBytes(i, fieldOffset, buffer, bufferoffset, length)
            End Function
            ''' <summary>
            ''' Reads one character at field offset 0 into a one-element buffer, so it returns the
            ''' field's first character; an empty field leaves the buffer at its default ChrW(0).
            ''' </summary>
            Public Function GetChar(ByVal i As Integer) As Char Implements IDataRecord.GetChar
                  Dim buffer(0) As Char
                  _reader.GetChars(i, 0, buffer, 0, 1)
                  Return buffer(0)
            End Function
            Public Function GetChars(ByVal i As Integer, ByVal fieldoffset As Long, ByVal buffer() As Char, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetChars
                  Return _reader.GetChars(i, fieldoffset, buffer, bufferoffset, length)
            End Function
            ''' <summary>
            ''' The cast reaches the inner reader's IDataRecord.GetData implementation.
            ''' </summary>
            Public Function GetData(ByVal i As Integer) As IDataReader Implements IDataRecord.GetData
                  Return CType(_reader, IDataRecord).GetData(i)
            End Function
            Public Function GetDataTypeName(ByVal i As Integer) As String Implements IDataRecord.GetDataTypeName
                  Return _reader.GetDataTypeName(i)
            End Function
            Public Function GetDateTime(ByVal i As Integer) As Date Implements IDataRecord.GetDateTime
                  Return _reader.GetDateTime(i)
            End Function
            Public Function GetDecimal(ByVal i As Integer) As Decimal Implements IDataRecord.GetDecimal
                  Return _reader.GetDecimal(i)
            End Function
            Public Function GetDouble(ByVal i As Integer) As Double Implements IDataRecord.GetDouble
                  Return _reader.GetDouble(i)
            End Function
            Public Function GetFieldType(ByVal i As Integer) As System.Type Implements IDataRecord.GetFieldType
                  Return _reader.GetFieldType(i)
            End Function
            Public Function GetFloat(ByVal i As Integer) As Single Implements IDataRecord.GetFloat
                  Return _reader.GetFloat(i)
            End Function
            Public Function GetGuid(ByVal i As Integer) As Guid Implements IDataRecord.GetGuid
                  Return _reader.GetGuid(i)
            End Function
            Public Function GetInt16(ByVal i As Integer) As Short Implements IDataRecord.GetInt16
                  Return _reader.GetInt16(i)
            End Function
            Public Function GetInt32(ByVal i As Integer) As Integer Implements IDataRecord.GetInt32
                  Return _reader.GetInt32(i)
            End Function
            Public Function GetInt64(ByVal i As Integer) As Long Implements IDataRecord.GetInt64
                  Return _reader.GetInt64(i)
            End Function
            Public Function GetName(ByVal i As Integer) As String Implements IDataRecord.GetName
                  Return _reader.GetName(i)
            End Function
            Public Function GetOrdinal(ByVal name As String) As Integer Implements IDataRecord.GetOrdinal
                  Return _reader.GetOrdinal(name)
            End Function
            Public Function GetString(ByVal i As Integer) As String Implements IDataRecord.GetString
                  Return _reader.GetString(i)
            End Function
            Public Function GetValue(ByVal i As Integer) As Object Implements IDataRecord.GetValue
                  Return _reader.GetValue(i)
            End Function
            Public Function GetValues(ByVal values() As Object) As Integer Implements IDataRecord.GetValues
                  Return _reader.GetValues(values)
            End Function
            Public Function IsDBNull(ByVal i As Integer) As Boolean Implements IDataRecord.IsDBNull
                  Return _reader.IsDBNull(i)
            End Function
            Default Public ReadOnly Property Item(ByVal i As Integer) As Object Implements IDataRecord.Item
                  Get
                        Return _reader.Item(i)
                  End Get
            End Property
            Default Public ReadOnly Property Item(ByVal name As String) As Object Implements IDataRecord.Item
                  Get
                        Return _reader.Item(name)
                  End Get
            End Property
            ''' <summary>
            ''' Runs the Dispose(Boolean) overload with True and then suppresses finalization,
            ''' following the usual IDisposable pattern.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                  Me.Dispose(True)
                  GC.SuppressFinalize(Me)
            End Sub
      End Class

End Class
