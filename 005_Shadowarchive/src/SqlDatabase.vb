Imports TelvoTra.Utils

Partial Public NotInheritable Class SqlDatabase
    Implements IQueryGateway

    ''' <summary>
    ''' When True, every operation opens its own connection through _Con and closes it afterwards,
    ''' and _conn is ignored; when False, operations run on the long-lived _conn that Connect opens.
    ''' </summary>
    Private _enableConnectionPool As Boolean
    ''' <summary>
    ''' Shared connection used only when pooling is off; Connect fills it and _CloseCon resets it to
    ''' Nothing through its ByRef parameter.
    ''' </summary>
    Private _conn As SqlClient.SqlConnection
    Private _pageSize As Integer
    Private _databaseName As String
    Private _serverName As String
    Private _userName As String
    Private _password As String
    ''' <summary>
    ''' Set only for the length of ExecuteSequentialQueryReader; _NewReaderUsePool reads it to
    ''' choose sequential access for the reader it opens.
    ''' </summary>
    Private _singleQueryOnly As Boolean
    ''' <summary>
    ''' When True, ExecuteCommand and ExecuteQueryReader pass every argument through _EscapeValue
    ''' before formatting it into the SQL template.
    ''' </summary>
    Private _escapeValues As Boolean = True
    ''' <summary>
    ''' Starts empty; _GetConUsePool stores the full exception text here when a connection attempt
    ''' fails, and GetServerVersion returns it.
    ''' </summary>
    Private _connString As String = String.Empty

#Region "Initialization"

    Public Function GetServerName() As String
        Return _serverName
    End Function

    Public Sub SetServerName(value As String) Implements IQueryGateway.SetServerName
        _serverName = value
    End Sub

    Public Function GetDatabaseName() As String Implements IQueryGateway.GetDatabaseName
        Return _password
    End Function

    Public Sub SetDatabaseName(value As String) Implements IQueryGateway.SetDatabaseName
        _password = value
    End Sub

    Public Function GetPageSize() As Integer Implements IQueryGateway.GetPageSize
        Return _pageSize
    End Function

    Public Sub SetPageSize(value As Integer) Implements IQueryGateway.SetPageSize
        _pageSize = value
    End Sub

    ''' <summary>
    ''' Holds the database name that _Con receives as its first argument in pooled execution.
    ''' </summary>
    Public Property InitialCatalog As String
        Get
            Return _databaseName
        End Get
        Set(value As String)
            _databaseName = value
        End Set
    End Property

    Public Function ChangeDatabase(strDatabase As String) As Boolean
        Return False
    End Function

    Public Function GetSessionToken() As String Implements IQueryGateway.GetSessionToken
        Return _userName
    End Function

    Public Sub SetSessionToken(value As String) Implements IQueryGateway.SetSessionToken
        _userName = value
    End Sub

    ''' <summary>
    ''' In pooled mode each read opens a new connection that the caller owns and must close;
    ''' otherwise it returns the shared _conn, which may be Nothing or closed.
    ''' </summary>
    Public ReadOnly Property Connection As IDbConnection
        Get
            If _enableConnectionPool Then
                AppContext.Logger.LogMessage(LogLevel.Warning, StringTable.GetString(1423673935))
                Return _Con(_databaseName, _serverName, _userName, _password)
            End If
            Return _conn
        End Get
    End Property

    ''' <summary>
    ''' In pooled mode this opens and closes a real connection on every check, so each call costs a
    ''' round trip to the server; otherwise it only inspects the state of _conn.
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            Dim connected As Boolean = False
            If _enableConnectionPool Then
                Try
                    Using con As SqlClient.SqlConnection = _Con(_databaseName, _serverName, _userName, _password)
                        connected = _IsOpen(con)
                        con.Close()
                    End Using
                Catch ex As Exception
                    ' A failed open is logged and swallowed, so connected stays False and the
                    ' property never throws for connection errors.
                    AppContext.Logger.LogMessage(LogLevel.Warning, StringTable.GetString(1423684876),
                                                 _serverName, _databaseName, _userName, ex.ToString())
                End Try
            Else
                connected = _IsOpen(_conn)
            End If
            Return connected
        End Get
    End Property

    Public Function GetEnabled() As Boolean
        Return _enableConnectionPool
    End Function

    ''' <summary>
    ''' Only changes the mode flag: an already open _conn stays open until Disconnect or the next
    ''' Connect closes it.
    ''' </summary>
    Public Sub SetEnabled(value As Boolean) Implements IQueryGateway.SetEnabled
        AppContext.Logger.LogMessage(LogLevel.Info, StringTable.GetString(1423684790), value)
        _enableConnectionPool = value
    End Sub

    Public Function GetServerVersion() As String Implements IQueryGateway.GetServerVersion
        Return _connString
    End Function

    ''' <summary>
    ''' Arguments fill placeholders 0 to 3 in the order database, server, user, password, so the
    ''' template must use those indices.
    ''' </summary>
    Private Shared Function _GetSqlConString(ByVal DatabaseName As [String], ByVal ServerName As [String], ByVal UserName As [String], ByVal Password As [String]) As String
        Dim formattedStr As String = String.Format(StringTable.GetString(1423684765), DatabaseName, ServerName, UserName, Password)
        Return formattedStr
    End Function

    ''' <summary>
    ''' The connection is opened before it is returned, so callers get a live connection they must
    ''' close; if Open throws, the exception reaches the caller and no object is returned.
    ''' </summary>
    Private Shared Function _Con(ByVal DatabaseName As [String], ByVal ServerName As [String], ByVal UserName As [String], ByVal Password As [String]) As SqlClient.SqlConnection
        Dim sqlCNew As New SqlClient.SqlConnection(_GetSqlConString(DatabaseName, ServerName, UserName, Password))
        sqlCNew.Open()

        Return sqlCNew
    End Function

    ''' <summary>
    ''' Tolerates Nothing and already closed connections, so callers can invoke it unconditionally
    ''' before reconnecting or during cleanup.
    ''' </summary>
    Private Shared Sub _CloseCon(ByRef sqlCon As SqlClient.SqlConnection)
        Try
            If sqlCon IsNot Nothing Then
                AppContext.Logger.LogMessage(LogLevel.Verbose, StringTable.GetString(1423673639), sqlCon.State)
                If _IsOpen(sqlCon) Then
                    sqlCon.Close()
                End If
                ' Because sqlCon is ByRef, this clears the caller's own variable, for example
                ' _conn; if Close throws, this line is skipped and the reference is kept.
                sqlCon = Nothing
            Else
                AppContext.Logger.LogMessage(LogLevel.Verbose, StringTable.GetString(1423673606))
            End If
        Catch ex As Exception
            ' Close failures are only logged, so disconnecting never raises an exception to the
            ' caller.
            AppContext.Logger.LogMessage(LogLevel.Warning, StringTable.GetString(1423673573), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Treats Connecting, Open, Executing and Fetching as open, and only Nothing, Closed or Broken
    ''' as not open.
    ''' </summary>
    Private Shared Function _IsOpen(ByVal sqlCon As SqlClient.SqlConnection) As Boolean
        If sqlCon Is Nothing OrElse (sqlCon.State = ConnectionState.Closed Or sqlCon.State = ConnectionState.Broken) Then
            Return False
        End If
        Return True
    End Function

    '----------------------------------------------------------------------------

    Private Function _GetConUsePool(ByRef conn As SqlClient.SqlConnection) As LoginResult
        ' Stays SystemError if the open throws an error that matches neither credential message,
        ' or if the connection comes back in a state _IsOpen rejects.
        Dim retVal As LoginResult = LoginResult.SystemError
        ' Any connection already held in conn is closed first, so a reconnect never leaves the
        ' previous connection open.
        _CloseCon(conn)
        ' All four settings must be non-empty; for example an empty password returns
        ' MissingParameter without touching the server.
        If Not (String.IsNullOrEmpty(_databaseName) Or String.IsNullOrEmpty(_serverName) Or String.IsNullOrEmpty(_userName) Or String.IsNullOrEmpty(_password)) Then
            Try
                conn = _Con(_databaseName, _serverName, _userName, _password)

                If _IsOpen(conn) Then
                    retVal = LoginResult.Connected
                End If
            Catch ex As Exception
                ' The exception text is kept in _connString as well as logged, so it stays
                ' readable after the call returns.
                _connString = ex.ToString()
                AppContext.Logger.LogMessage(LogLevel.Warning, StringTable.GetString(1423684689),
                                             _serverName, _databaseName, _userName, _connString)
                Dim exMsg As String = ex.Message
                ' Messages are lower-cased before the search, so the match does not depend on
                ' letter case; both table strings lead to the same InvalidUserNamePassword result.
                If exMsg.ToLower().Contains(StringTable.GetString(1423684614)) Then
                    retVal = LoginResult.InvalidUserNamePassword
                ElseIf exMsg.ToLower().Contains(StringTable.GetString(1423698505)) Then
                    retVal = LoginResult.InvalidUserNamePassword
                End If
            End Try
        Else
            retVal = LoginResult.MissingParameter
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Opens the shared _conn whatever the pooling flag is; the extra close inside _GetConUsePool
    ''' finds _conn already Nothing after Disconnect.
    ''' </summary>
    Public Function Connect() As LoginResult Implements IQueryGateway.Open
        Disconnect()
        Return _GetConUsePool(_conn)
    End Function

    ''' <summary>
    ''' Uses a local connection and closes it again, so _conn is left untouched; a failure still
    ''' overwrites _connString.
    ''' </summary>
    Public Function TestConnection() As LoginResult
        Dim con As SqlClient.SqlConnection = Nothing
        Dim retVal As LoginResult = _GetConUsePool(con)
        _CloseCon(con)
        Return retVal
    End Function

    ''' <summary>
    ''' Afterwards _conn is Nothing, so IsConnected returns False in non-pooled mode until Connect
    ''' runs again.
    ''' </summary>
    Public Sub Disconnect() Implements IQueryGateway.Close
        _CloseCon(_conn)
    End Sub

#End Region

    '----------------------------------------------------------------------------

#Region "Execute"

    ''' <summary>
    ''' Pooled mode hands a fresh connection to a DataReaderWrapper; direct mode runs the command on
    ''' _conn and returns Nothing when that connection is not open, so callers must check the result
    ''' for Nothing.
    ''' </summary>
    Private Function _NewReaderUsePool(ByVal strSQL As String) As IDataReader
        If _enableConnectionPool = True Then
            Dim reader As DataReaderWrapper = Nothing
            Dim con As SqlClient.SqlConnection = Nothing
            Try
                AppContext.Logger.LogMessage(LogLevel.Info, StringTable.GetString(1423684585))
                reader = New DataReaderWrapper()
                ' GetServerName, GetSessionToken and GetDatabaseName supply the server, user and
                ' password arguments of _Con here.
                con = _Con(InitialCatalog, GetServerName(), GetSessionToken(), GetDatabaseName())
                reader.Initialize(strSQL, con, _singleQueryOnly, True)

                Return reader
            Catch ex As Exception
                ' The freshly opened connection is closed before rethrowing, because no wrapper
                ' will own it; con is still Nothing if _Con itself failed.
                _CloseCon(con)
                AppContext.Logger.LogMessage(LogLevel.Warning, StringTable.GetString(1423673446), ex.ToString())
                ' The original exception is only logged, and callers receive a SystemException
                ' with a fixed message instead.
                Throw New SystemException(StringTable.GetString(1423673413))
            End Try
        Else
            ' In direct mode IsConnected does not open anything, so this only succeeds after a
            ' successful Connect.
            If IsConnected Then
                Dim reader As SqlClient.SqlDataReader = Nothing
                Try
                    AppContext.Logger.LogMessage(LogLevel.Info, StringTable.GetString(1423673465))
                    Dim cmd As New SqlClient.SqlCommand(strSQL, _conn)
                    ' SequentialAccess makes the reader deliver columns strictly in order, so the
                    ' caller must read fields left to right and cannot go back to an earlier
                    ' column.
                    If _singleQueryOnly Then
                        reader = cmd.ExecuteReader(CommandBehavior.SequentialAccess)
                    Else
                        reader = cmd.ExecuteReader()
                    End If
                Catch ex As Exception
                    AppContext.Logger.LogMessage(LogLevel.Warning, StringTable.GetString(1423673446), ex.ToString())
                    Throw New SystemException(StringTable.GetString(1423673413))
                End Try
                Return reader
            Else
                AppContext.Logger.LogMessage(LogLevel.Warning, StringTable.GetString(1423673383))
                ' Returning Nothing rather than throwing means a missing connection surfaces in
                ' callers only as a Nothing reader.
                Return Nothing
            End If

        End If
    End Function

    ''' <summary>
    ''' Looks up a SQL template for the command, formats the escaped arguments into it and runs it
    ''' as a non-query; it returns the affected-row count from ExecuteNonQuery, or -1 when the
    ''' command has no template or no connection is available.
    ''' </summary>
    Public Function ExecuteCommand(ByVal command As SessionCommand, ByVal ParamArray args As Object()) As Integer Implements IQueryGateway.ExecuteCommand
        Dim strSQL As String = String.Empty
        Dim result As Integer = -1
        If _escapeValues Then
            ' When args is empty the upper bound is -1 and the loop does not run; a Nothing
            ' argument throws here because ToString is called on it.
            For i As Integer = 0 To args.GetUpperBound(0)
                ' The escaped strings replace the elements in place, so an array the caller passes
                ' explicitly is changed after the call.
                args(i) = _EscapeValue(args(i).ToString())
            Next
        End If

        Select Case command
            Case SessionCommand.RemoveLock01
                strSQL = StringTable.GetString(1423684539)
            Case SessionCommand.RemoveLock02
                strSQL = StringTable.GetString(1423684450)
            Case SessionCommand.AddLock01
                strSQL = StringTable.GetString(1423684347)
            Case SessionCommand.AddLock02
                strSQL = StringTable.GetString(1423684236)
            Case SessionCommand.SetSessionDetails01
                strSQL = StringTable.GetString(1423684113)
            Case SessionCommand.UpdateUserEmail01
                strSQL = StringTable.GetString(1423684050)
            Case SessionCommand.UpdateWidthHeight
                strSQL = StringTable.GetString(1423673257)
        End Select

        ' Any SessionCommand without a Case above ends here, which only logs a warning and returns
        ' -1.
        If String.IsNullOrEmpty(strSQL) Then
            AppContext.Logger.LogMessage(LogLevel.Warning, StringTable.GetString(1423673199), command.ToString())
        Else
            ' Placeholder n takes args(n) as text: with args (5, 7) a template using {0} and {1}
            ' gets "5" and "7" after escaping; a placeholder above the last index throws
            ' FormatException outside the Try blocks.
            strSQL = String.Format(strSQL, args)
            ' The stopwatch covers the connection open, when pooled, and the statement execution,
            ' and its time is logged with the result.
            Dim sw As Stopwatch = Stopwatch.StartNew()
            If _enableConnectionPool Then
                Try
                    AppContext.Logger.LogMessage(LogLevel.Verbose, StringTable.GetString(1423683997))
                    ' The Using block disposes the per-command connection even when
                    ' ExecuteNonQuery throws, before the catch rewraps the error.
                    Using con As SqlClient.SqlConnection = _Con(InitialCatalog, GetServerName(), GetSessionToken(), GetDatabaseName())
                        Using dbComm As New SqlClient.SqlCommand(strSQL, con)
                            result = dbComm.ExecuteNonQuery()
                        End Using
                        con.Close()
                    End Using
                Catch ex As Exception
                    AppContext.Logger.LogMessage(LogLevel.Warning, StringTable.GetString(1423673156), ex.ToString())
                    Throw New SystemException(StringTable.GetString(1423673119))
                End Try
            ElseIf IsConnected Then
                Try
                    Using dbComm As New SqlClient.SqlCommand(strSQL, _conn)
                        result = dbComm.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    AppContext.Logger.LogMessage(LogLevel.Warning, StringTable.GetString(1423673156), ex.ToString())
                    Throw New SystemException(StringTable.GetString(1423673119))
                End Try
            Else
                ' Neither pooled nor connected, so the command is skipped and result stays -1,
                ' though the timing line below still logs it.
                AppContext.Logger.LogMessage(LogLevel.Warning, StringTable.GetString(1423673085))
            End If
            AppContext.Logger.LogMessage(LogLevel.Info, String.Format(StringTable.GetString(1423673027), sw.ElapsedMilliseconds.ToString(), result))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Replaces every occurrence of one StringTable entry with another inside an argument before it
    ''' is formatted into SQL.
    ''' </summary>
    Private Function _EscapeValue(ByVal value As String) As String
        Return value.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970))
    End Function

    ''' <summary>
    ''' Runs caller-built SQL as is, without the argument escaping that the templated methods apply.
    ''' </summary>
    Public Function ExecuteReader(ByVal strSQL As String) As IDataReader Implements IQueryGateway.ExecuteSql
        Return _NewReaderUsePool(strSQL)
    End Function

    ''' <summary>
    ''' Works like ExecuteCommand for the template lookup, escaping and formatting, but returns an
    ''' open reader instead of a row count; the caller must close it.
    ''' </summary>
    Public Function ExecuteQueryReader(ByVal query As QueryId, ByVal ParamArray args As Object()) As IDataReader Implements IQueryGateway.ExecuteQueryReader
        Dim strSQL As String = String.Empty
        Dim reader As IDataReader = Nothing
        If _escapeValues Then
            For i As Integer = 0 To args.GetUpperBound(0)
                args(i) = _EscapeValue(args(i).ToString())
            Next
        End If

        Select Case query
            Case QueryId.GetFoldersQuery01
                strSQL = StringTable.GetString(1423672963)
            Case QueryId.GetFoldersQuery02
                strSQL = StringTable.GetString(1423683954)
            Case QueryId.GetFolderQuery01
                strSQL = StringTable.GetString(1423672739)
            Case QueryId.GetFolderQuery02
                strSQL = StringTable.GetString(1423683535)
            Case QueryId.GetChildIdsQuery01
                strSQL = StringTable.GetString(1423672609)
            Case QueryId.GetChildIdsQuery02
                strSQL = StringTable.GetString(1423672520)
            Case QueryId.GetChildIdsQuery03
                strSQL = StringTable.GetString(1423672435)
            Case QueryId.GetDocumentsQuery01
                strSQL = StringTable.GetString(1423683110)
            Case QueryId.GetDocumentsQuery02
                strSQL = StringTable.GetString(1423682736)
            Case QueryId.GetDocumentQuery01
                strSQL = StringTable.GetString(1423682213)
            Case QueryId.GetDocumentQuery02
                strSQL = StringTable.GetString(1423681862)
            Case QueryId.GetPageCount
                strSQL = StringTable.GetString(1423671789)
            Case QueryId.GetPageNrQuery
                strSQL = StringTable.GetString(1423671698)
            Case QueryId.GetPageIdQuery
                strSQL = StringTable.GetString(1423671661)
            Case QueryId.GetPageIdsQuery
                strSQL = StringTable.GetString(1423671535)
            Case QueryId.GetDocumentIdQuery
                strSQL = StringTable.GetString(1423671438)
            Case QueryId.GetPageContentQuery01
                strSQL = StringTable.GetString(1423681309)
            Case QueryId.GetPageContentQuery02
                strSQL = StringTable.GetString(1423681237)
            Case QueryId.GetPageContentQuery03
                strSQL = StringTable.GetString(1423681151)
            Case QueryId.GetPageMetaData
                strSQL = StringTable.GetString(1423687579)
            Case QueryId.GetVirtualPathQuery
                strSQL = StringTable.GetString(1423687361)
            Case QueryId.VirtualPathIdQuery
                strSQL = StringTable.GetString(1423687294)
            Case QueryId.GetImageInfoQuery
                strSQL = StringTable.GetString(1423687203)
            Case QueryId.UsersQuery01
                strSQL = StringTable.GetString(1423681046)
            Case QueryId.UsersQuery02
                strSQL = StringTable.GetString(1423680882)
            Case QueryId.LicenseInformationQuery01
                strSQL = StringTable.GetString(1423650499)
            Case QueryId.LicenseInformationQuery02
                strSQL = StringTable.GetString(1423680747)
            Case QueryId.LicenseInformationQuery03
                strSQL = StringTable.GetString(1423680699)
            Case QueryId.AccessRightsQuery01
                strSQL = StringTable.GetString(1423680662)
            Case QueryId.HasLoginRightsQuery
                strSQL = StringTable.GetString(1423680360)
            Case QueryId.LicenseInformationQuery04
                strSQL = StringTable.GetString(1423680310)
            Case QueryId.LicenseInformationQuery05
                strSQL = StringTable.GetString(1423680267)
            Case QueryId.LicenseInformationQuery06
                strSQL = StringTable.GetString(1423680221)
            Case QueryId.LicenseInformationQuery07
                strSQL = StringTable.GetString(1423680179)
            Case QueryId.LicenseInformationQuery08
                strSQL = StringTable.GetString(1423680124)
            Case QueryId.DocumentQuery01
                strSQL = StringTable.GetString(1423687011)
            Case QueryId.ItemTypeQuery
                strSQL = StringTable.GetString(1423686966)
            Case QueryId.ThumbsQuery01
                strSQL = StringTable.GetString(1423680046)
            Case QueryId.ThumbsQuery02
                strSQL = StringTable.GetString(1423679980)
            Case QueryId.LayoutQuery01
                strSQL = StringTable.GetString(1423679904)
            Case QueryId.WebSessionQuery01
                strSQL = StringTable.GetString(1423679849)
            Case QueryId.GetUsersQuery01
                strSQL = StringTable.GetString(1423679795)
            Case QueryId.GetUserGroups01
                strSQL = StringTable.GetString(1423679746)
            Case QueryId.GetUserGroups02
                strSQL = StringTable.GetString(1423686826)
            Case QueryId.GetUserGroups03
                strSQL = StringTable.GetString(1423679680)
            Case QueryId.GetInfoDocumentCount
                strSQL = StringTable.GetString(1423686750)
            Case QueryId.GetInfoFolderCount
                strSQL = StringTable.GetString(1423679628)
            Case QueryId.GetInfoPageCount
                strSQL = StringTable.GetString(1423686581)
        End Select

        ' A QueryId without a Case above returns Nothing after a warning, just as a missing
        ' connection does.
        If String.IsNullOrEmpty(strSQL) Then
            AppContext.Logger.LogMessage(LogLevel.Warning, StringTable.GetString(1423686493), query.ToString())
        Else
            ' The logged time covers only opening the reader and running the query, not reading
            ' the rows afterwards.
            Dim sw As Stopwatch = Stopwatch.StartNew()
            reader = _NewReaderUsePool(String.Format(strSQL, args))
            AppContext.Logger.LogMessage(LogLevel.Info, String.Format(StringTable.GetString(1423686454), sw.ElapsedMilliseconds.ToString()))
        End If
        Return reader
    End Function

    ''' <summary>
    ''' Wraps ExecuteQueryReader with _singleQueryOnly set, so the returned reader uses sequential
    ''' access; the flag is instance state and applies to any reader opened on this object while it
    ''' is set.
    ''' </summary>
    Public Function ExecuteSequentialQueryReader(ByVal query As QueryId, ByVal ParamArray args As Object()) As IDataReader Implements IQueryGateway.ExecuteSequentialQueryReader
        _singleQueryOnly = True
        Dim reader As IDataReader
        Try
            reader = ExecuteQueryReader(query, args)
        Finally
            ' Resetting in Finally ensures a failing query does not leave later readers in
            ' sequential mode.
            _singleQueryOnly = False
        End Try
        Return reader
    End Function

    Public Function GetSettingValue(ByVal source As AdapterSource) As Object Implements IQueryGateway.GetSettingValue
        Return New PageLoader(source)
    End Function

#End Region

    ''' <summary>
    ''' Calls IsConnected, so in pooled mode formatting the object for display opens and closes a
    ''' real connection.
    ''' </summary>
    Public Overrides Function ToString() As String
        If IsConnected Then
            Return String.Format(StringTable.GetString(1423679556), _serverName, _databaseName)
        End If
        Return StringTable.GetString(1423679495)
    End Function

    Partial Private NotInheritable Class DataReaderWrapper
        Implements IDataReader

        ''' <summary>
        ''' Wrapped SqlDataReader that every member forwards to; _connection and _closeConnection
        ''' hold the connection that _NewReaderUsePool passes with the reader.
        ''' </summary>
        Private _reader As SqlClient.SqlDataReader
        Private _connection As SqlClient.SqlConnection
        Private _sequentialAccess As Boolean
        Private _closeConnection As Boolean

        ''' <summary>
        ''' With no reader it only logs a warning, so Close can be called on an uninitialized
        ''' wrapper without throwing.
        ''' </summary>
        Public Sub Close() Implements IDataReader.Close
            If _reader Is Nothing Then
                AppContext.Logger.LogMessage(LogLevel.Warning, StringTable.GetString(1423674076))
            Else
                _reader.Close()
            End If
        End Sub

        ''' <summary>
        ''' Unlike Close and Read, this and the other forwarding members read _reader without a
        ''' check and throw NullReferenceException when no reader is set.
        ''' </summary>
        Public ReadOnly Property Depth As Integer Implements IDataReader.Depth
            Get
                Return _reader.Depth
            End Get
        End Property

        Public Function GetSchemaTable() As DataTable Implements IDataReader.GetSchemaTable
            Return _reader.GetSchemaTable()
        End Function

        Public ReadOnly Property IsClosed As Boolean Implements IDataReader.IsClosed
            Get
                Return _reader.IsClosed
            End Get
        End Property

        Public Function NextResult() As Boolean Implements IDataReader.NextResult
            Return _reader.NextResult()
        End Function

        ''' <summary>
        ''' Returns False with a warning when no reader exists, so a read loop over an uninitialized
        ''' wrapper simply ends at once.
        ''' </summary>
        Public Function Read() As Boolean Implements IDataReader.Read
            If _reader IsNot Nothing Then
                Return _reader.Read()
            End If
            AppContext.Logger.LogMessage(LogLevel.Warning, StringTable.GetString(1423674039))
            Return False
        End Function

        Public ReadOnly Property RecordsAffected As Integer Implements IDataReader.RecordsAffected
            Get
                Return _reader.RecordsAffected
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer Implements IDataRecord.FieldCount
            Get
                Return _reader.FieldCount
            End Get
        End Property

        Public Function GetBoolean(i As Integer) As Boolean Implements IDataRecord.GetBoolean
            Return _reader.GetBoolean(i)
        End Function

        Public Function GetByte(i As Integer) As Byte Implements IDataRecord.GetByte
            Return _reader.GetByte(i)
        End Function

        Public Function GetBytes(i As Integer, fieldOffset As Long, buffer As Byte(), bufferOffset As Integer, length As Integer) As Long Implements IDataRecord.GetBytes
            Return _reader.GetBytes(i, fieldOffset, buffer, bufferOffset, length)
        End Function

        ''' <summary>
        ''' SqlDataReader does not support GetChar, so the first character is read through GetChars
        ''' into a one-element buffer; for an empty field nothing is copied and ChrW(0) is returned.
        ''' </summary>
        Public Function GetChar(i As Integer) As Char Implements IDataRecord.GetChar
            Dim chars(0) As Char
            _reader.GetChars(i, 0L, chars, 0, 1)
            Return chars(0)
        End Function

        Public Function GetChars(i As Integer, fieldOffset As Long, buffer As Char(), bufferOffset As Integer, length As Integer) As Long Implements IDataRecord.GetChars
            Return _reader.GetChars(i, fieldOffset, buffer, bufferOffset, length)
        End Function

        ''' <summary>
        ''' The cast calls the interface form of GetData, whose result type is IDataReader, as this
        ''' member requires.
        ''' </summary>
        Public Function GetData(i As Integer) As IDataReader Implements IDataRecord.GetData
            Return CType(_reader, IDataRecord).GetData(i)
        End Function

        Public Function GetDataTypeName(i As Integer) As String Implements IDataRecord.GetDataTypeName
            Return _reader.GetDataTypeName(i)
        End Function

        Public Function GetDateTime(i As Integer) As DateTime Implements IDataRecord.GetDateTime
            Return _reader.GetDateTime(i)
        End Function

        Public Function GetDecimal(i As Integer) As Decimal Implements IDataRecord.GetDecimal
            Return _reader.GetDecimal(i)
        End Function

        Public Function GetDouble(i As Integer) As Double Implements IDataRecord.GetDouble
            Return _reader.GetDouble(i)
        End Function

        Public Function GetFieldType(i As Integer) As Type Implements IDataRecord.GetFieldType
            Return _reader.GetFieldType(i)
        End Function

        Public Function GetFloat(i As Integer) As Single Implements IDataRecord.GetFloat
            Return _reader.GetFloat(i)
        End Function

        Public Function GetGuid(i As Integer) As Guid Implements IDataRecord.GetGuid
            Return _reader.GetGuid(i)
        End Function

        Public Function GetInt16(i As Integer) As Short Implements IDataRecord.GetInt16
            Return _reader.GetInt16(i)
        End Function

        Public Function GetInt32(i As Integer) As Integer Implements IDataRecord.GetInt32
            Return _reader.GetInt32(i)
        End Function

        Public Function GetInt64(i As Integer) As Long Implements IDataRecord.GetInt64
            Return _reader.GetInt64(i)
        End Function

        Public Function GetName(i As Integer) As String Implements IDataRecord.GetName
            Return _reader.GetName(i)
        End Function

        Public Function GetOrdinal(name As String) As Integer Implements IDataRecord.GetOrdinal
            Return _reader.GetOrdinal(name)
        End Function

        Public Function GetString(i As Integer) As String Implements IDataRecord.GetString
            Return _reader.GetString(i)
        End Function

        Public Function GetValue(i As Integer) As Object Implements IDataRecord.GetValue
            Return _reader.GetValue(i)
        End Function

        Public Function GetValues(values As Object()) As Integer Implements IDataRecord.GetValues
            Return _reader.GetValues(values)
        End Function

        Public Function IsDBNull(i As Integer) As Boolean Implements IDataRecord.IsDBNull
            Return _reader.IsDBNull(i)
        End Function

        Default Public ReadOnly Property Item(i As Integer) As Object Implements IDataRecord.Item
            Get
                Return _reader(i)
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Object Implements IDataRecord.Item
            Get
                Return _reader(name)
            End Get
        End Property

        ''' <summary>
        ''' Dispose(True) does the cleanup, and SuppressFinalize tells the runtime not to run a
        ''' finalizer for this object afterwards, as the standard dispose pattern does.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Class
