Imports System.Data.Odbc

Partial Public NotInheritable Class OdbcDataAccess
    Implements IQueryGateway

    ''' <summary>
    ''' Chooses between the two connection modes: when True, each query opens its own connection
    ''' from the stored parameters; when False, every call uses the one shared _connection.
    ''' SetEnabled sets it.
    ''' </summary>
    Private isService As Boolean
    ''' <summary>
    ''' This is the shared connection for the non-service mode. TestConnection opens it,
    ''' CloseConnection closes it and sets it to Nothing, and CheckConnection decides whether it is
    ''' usable.
    ''' </summary>
    Private _connection As OdbcConnection
    ''' <summary>
    ''' Holds the page size. GetPageSize and SetPageSize read and write this field; nothing else in
    ''' the class uses it.
    ''' </summary>
    Private Port As Integer
    Private _serverIp As String
    Private _databaseName As String
    Private _userName As String
    ''' <summary>
    ''' Passed as the fourth connection-string argument by GetConnection. GetDatabaseName and
    ''' SetDatabaseName read and write it.
    ''' </summary>
    Private _passwordText As String
    ''' <summary>
    ''' While True, readers are opened with sequential access. It is only raised for the length of
    ''' an ExecuteCursorReader call.
    ''' </summary>
    Private useCursor As Boolean
    ''' <summary>
    ''' Starts as True. While set, every argument to ExecuteCommand and ExecuteQueryReader goes
    ''' through FixSQLite before it is formatted into the query text.
    ''' </summary>
    Private fixString As Boolean = True
    ''' <summary>
    ''' Keeps the text of the last exception thrown while opening a connection in TestConnection.
    ''' GetServerVersion returns this text.
    ''' </summary>
    Private _lastError As String = String.Empty

    'constructor
    Public Sub New()

    End Sub
#Region "properties"

    Public Function GetDatabase() As String Implements IQueryGateway.GetDataSource
        Return _databaseName
    End Function

    Public Sub SetDatabase(value As String) Implements IQueryGateway.SetDataSource
        _databaseName = value
    End Sub

    ''' <summary>
    ''' Returns _passwordText, the same value GetConnection receives as its fourth argument.
    ''' </summary>
    Public Function GetDatabaseName() As String Implements IQueryGateway.GetDatabaseName
        Return _passwordText
    End Function

    Public Sub SetDatabaseName(value As String) Implements IQueryGateway.SetDatabaseName
        _passwordText = value
    End Sub

    Public Function GetPageSize() As Integer Implements IQueryGateway.GetPageSize
        Return Port
    End Function

    Public Sub SetPageSize(value As Integer) Implements IQueryGateway.SetPageSize
        Port = value
    End Sub

    Public Function GetServerIp() As String
        Return _serverIp
    End Function

    Public Sub SetServerIp(value As String) Implements IQueryGateway.SetServerName
        _serverIp = value
    End Sub

    Public Function ValidateQuery(query As String) As Boolean
        Return False
    End Function

    Public Function GetSessionToken() As String Implements IQueryGateway.GetSessionToken
        Return _userName
    End Function

    Public Sub SetSessionToken(value As String) Implements IQueryGateway.SetSessionToken
        _userName = value
    End Sub

    ''' <summary>
    ''' In service mode, each call opens a new connection, so the caller owns it and must close it.
    ''' Otherwise the shared _connection is returned as it is, open or not.
    ''' </summary>
    Public Function Connection() As IDbConnection
        If isService Then
            AppContext.Log.LogMessage(1, StringTable.GetString(1423673935))
            Return GetConnection(_serverIp, _databaseName, _userName, _passwordText)
        Else
            Return _connection
        End If
    End Function

    ''' <summary>
    ''' Reports whether a usable connection exists. In service mode it opens a throwaway connection,
    ''' checks its state and closes it, and any failure is logged and gives False. In shared mode it
    ''' only checks the state of _connection and opens nothing.
    ''' </summary>
    Public Function TestParams() As Boolean Implements IQueryGateway.IsConnected
        Dim valid = False
        If isService Then
            Try
                Using connect = GetConnection(_serverIp, _databaseName, _userName, _passwordText)
                    valid = CheckConnection(connect)
                    connect.Close()
                End Using
            Catch ex As Exception
                AppContext.Log.LogMessage(1, StringTable.GetString(1423593332), _databaseName, _serverIp, _userName, ex.ToString())
            End Try
        Else
            valid = CheckConnection(_connection)
        End If
        Return valid
    End Function

    Public Function GetEnabled() As Boolean
        Return isService
    End Function

    ''' <summary>
    ''' The flag is logged before it is stored. Switching modes does not close or open _connection.
    ''' </summary>
    Public Sub SetEnabled(value As Boolean) Implements IQueryGateway.SetEnabled
        AppContext.Log.LogMessage(2, StringTable.GetString(1423684790), value)
        isService = value
    End Sub

    Public Function GetServerVersion() As String Implements IQueryGateway.GetServerVersion
        Return _lastError
    End Function

    ''' <summary>
    ''' Fills a connection-string template from the string table positionally: server is {0},
    ''' database {1}, user {2} and password {3}. If the template uses fewer placeholders, the extra
    ''' values are simply ignored.
    ''' </summary>
    Private Shared Function GetConnectionString(serverName As String, databaseName As String, userName As String, passwordText As String) As String
        Dim conString = StringTable.GetString(1423593253)

        Dim params As Object() = {serverName, databaseName, userName, passwordText}
        Dim connectionString = String.Format(conString, params)
        Return connectionString
    End Function

    ''' <summary>
    ''' Builds the connection and opens it before returning it. An Open failure therefore reaches
    ''' the caller as an exception, never as a closed connection.
    ''' </summary>
    Private Shared Function GetConnection(serverName As String, databaseName As String, userName As String, passwordText As String) As OdbcConnection
        Dim connectionString = GetConnectionString(serverName, databaseName, userName, passwordText)
        Dim connect As New OdbcConnection(connectionString)
        connect.Open()
        Return connect
    End Function

    ''' <summary>
    ''' The parameter is ByRef, so the caller's variable is set to Nothing after closing. A later
    ''' CheckConnection on that variable then returns False. Close is only called when the state is
    ''' not Closed or Broken. Any exception is logged and swallowed, so callers can use this freely
    ''' during cleanup.
    ''' </summary>
    Private Shared Sub CloseConnection(ByRef connection As OdbcConnection)
        Try
            If connection IsNot Nothing Then
                AppContext.Log.LogMessage(3, StringTable.GetString(1423673639), connection.State)
                If CheckConnection(connection) Then
                    connection.Close()
                End If
                connection = Nothing
            Else
                AppContext.Log.LogMessage(3, StringTable.GetString(1423673606))
            End If
        Catch ex As Exception
            AppContext.Log.LogMessage(1, StringTable.GetString(1423673573), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing, Closed and Broken count as unusable. Every other state, such as Open, Connecting,
    ''' Executing or Fetching, counts as usable.
    ''' </summary>
    Private Shared Function CheckConnection(connection As OdbcConnection) As Boolean
        If (connection Is Nothing) OrElse ((connection.State = ConnectionState.Closed) Or (connection.State = ConnectionState.Broken)) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' First closes whatever connection the caller passed in, then rebuilds it from the four stored
    ''' fields. If any field is Nothing or empty, it returns MissingParameter without trying to
    ''' connect. A successful open gives Connected. On an exception, the lower-cased message is
    ''' searched for three table strings, and any match gives InvalidUserNamePassword. Any other
    ''' failure leaves the starting value, SystemError.
    ''' </summary>
    Private Function TestConnection(ByRef connection As OdbcConnection) As LoginResult
        Dim connectionStatus = LoginResult.SystemError
        CloseConnection(connection)

        If (Not (String.IsNullOrEmpty(_serverIp) Or String.IsNullOrEmpty(_databaseName) Or String.IsNullOrEmpty(_userName) Or String.IsNullOrEmpty(_passwordText))) Then
            Try
                connection = GetConnection(_serverIp, _databaseName, _userName, _passwordText)
                If CheckConnection(connection) Then
                    connectionStatus = LoginResult.Connected
                End If
            Catch ex As Exception
                ' The full exception text is saved so that GetServerVersion can expose it after
                ' the login attempt.
                _lastError = ex.ToString()
                AppContext.Log.LogMessage(1, StringTable.GetString(1423593136), _databaseName, _serverIp, _userName, _lastError)
                Dim odbcErrorString As String = ex.Message
                If odbcErrorString.ToLower.Contains(StringTable.GetString(1423684614)) Then
                    connectionStatus = LoginResult.InvalidUserNamePassword
                ElseIf odbcErrorString.ToLower.Contains(StringTable.GetString(1423698505)) Then
                    connectionStatus = LoginResult.InvalidUserNamePassword
                ElseIf odbcErrorString.ToLower.Contains(StringTable.GetString(1423698559)) Then
                    connectionStatus = LoginResult.InvalidUserNamePassword
                End If
            End Try
        Else
            connectionStatus = LoginResult.MissingParameter
        End If
        Return connectionStatus
    End Function

    ''' <summary>
    ''' The result of TestParams is discarded. The returned status comes only from TestConnection,
    ''' which closes _connection and opens it again as the new shared connection.
    ''' </summary>
    Public Function VerifyConnection() As LoginResult Implements IQueryGateway.Open
        TestParams()
        Return TestConnection(_connection)
    End Function

    ''' <summary>
    ''' Checks the stored parameters without touching _connection. The temporary connection is
    ''' opened, judged and closed again, so only the status comes back.
    ''' </summary>
    Public Function VerifyConnectionService() As LoginResult
        Dim tempConnect As OdbcConnection = Nothing
        Dim connectionStatus = TestConnection(tempConnect)
        CloseConnection(tempConnect)
        Return connectionStatus
    End Function

    Public Sub Disconnect() Implements IQueryGateway.Close
        CloseConnection(_connection)
    End Sub
#End Region

#Region "execute Queries"
    ''' <summary>
    ''' In service mode it opens a dedicated connection and hands it, together with the query, to a
    ''' ReaderWrapper, which then holds that connection while the caller reads. If setup fails, the
    ''' connection is closed and a SystemException is thrown in place of the original, which is only
    ''' logged. In shared mode it runs on _connection, with sequential access when useCursor is set.
    ''' It returns Nothing when TestParams reports no connection.
    ''' </summary>
    Private Function ExecuteReader(query As String) As IDataReader
        If isService Then
            Dim reader As ReaderWrapper = Nothing
            Dim connect As OdbcConnection = Nothing
            Dim retDataReader As IDataReader
            Try
                AppContext.Log.LogMessage(2, StringTable.GetString(1423684585))
                reader = New ReaderWrapper()
                connect = GetConnection(GetServerIp(), GetDatabase(), GetSessionToken(), GetDatabaseName())
                ' The wrapper receives the connection it will read from, along with the cursor
                ' flag, so the caller reads through the wrapper rather than through this class.
                reader.AttachConnection(query, connect, useCursor, True)
                retDataReader = reader
            Catch ex As Exception
                ' Closes the connection opened above if AttachConnection or something earlier
                ' failed, so an open connection is not left behind. If GetConnection itself threw,
                ' connect is still Nothing and only the "no connection" branch runs.
                CloseConnection(connect)
                AppContext.Log.LogMessage(1, StringTable.GetString(1423673446), ex.ToString())
                Throw New SystemException(StringTable.GetString(1423673413))
            End Try
            Return retDataReader
        Else
            If TestParams() Then
                Dim mdr As OdbcDataReader = Nothing
                Try
                    AppContext.Log.LogMessage(2, StringTable.GetString(1423673465))
                    Dim odbcCommand As OdbcCommand = New OdbcCommand(query, _connection)
                    If useCursor Then
                        ' SequentialAccess makes the caller read columns in order and lets large
                        ' values be streamed, not buffered whole.
                        mdr = odbcCommand.ExecuteReader(CommandBehavior.SequentialAccess)
                    Else
                        mdr = odbcCommand.ExecuteReader()
                    End If
                Catch ex As Exception
                    AppContext.Log.LogMessage(1, StringTable.GetString(1423673446), ex.ToString())
                    Throw New SystemException(StringTable.GetString(1423673413))
                End Try
                Return mdr
            Else
                AppContext.Log.LogMessage(1, StringTable.GetString(1423673383))
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up the SQL template for the command, formats the arguments into it and runs it as a
    ''' non-query, returning the affected-row count. It returns -1 when the command has no template,
    ''' or when the shared connection is down in non-service mode. Execution errors are logged and
    ''' rethrown as SystemException.
    ''' </summary>
    Public Function ExecuteCommand(ByVal sSql As SessionCommand, ByVal ParamArray args() As Object) As Integer Implements IQueryGateway.ExecuteCommand
        Dim sqlQuery As String = String.Empty
        Dim output As Integer = -1
        If fixString Then
            ' Each argument is replaced in the caller's array by its cleaned string form. ToString
            ' is called on every element, so each argument must be non-Nothing.
            For i1 As Integer = 0 To args.GetUpperBound(0)
                args(i1) = FixSQLite(args(i1).ToString)
            Next
        End If

        Select Case sSql
            Case SessionCommand.RemoveLock01
                sqlQuery = StringTable.GetString(1423684539)
            Case SessionCommand.RemoveLock02
                sqlQuery = StringTable.GetString(1423684450)
            Case SessionCommand.AddLock01
                sqlQuery = StringTable.GetString(1423684347)
            Case SessionCommand.AddLock02
                sqlQuery = StringTable.GetString(1423684236)
            Case SessionCommand.SetSessionDetails01
                sqlQuery = StringTable.GetString(1423684113)
            Case SessionCommand.UpdateUserEmail01
                sqlQuery = StringTable.GetString(1423684050)
        End Select

        ' A command with no Case above leaves sqlQuery empty. That is logged, and -1 is returned
        ' without touching the database.
        If String.IsNullOrEmpty(sqlQuery) Then
            AppContext.Log.LogMessage(1, StringTable.GetString(1423673199), sSql.ToString)
        Else
            ' Positional substitution: a template holding {0} and {1} takes args(0) and args(1).
            ' If the array has fewer items than the highest placeholder needs, String.Format
            ' throws FormatException before any connection is made.
            sqlQuery = String.Format(sqlQuery, args)
            Dim sw As Stopwatch = Stopwatch.StartNew()
            If isService Then
                Try
                    AppContext.Log.LogMessage(3, StringTable.GetString(1423683997))
                    ' Service mode opens a connection for this one statement. The Using blocks
                    ' dispose the command and the connection even if ExecuteNonQuery throws.
                    Using connect = GetConnection(GetServerIp(), GetDatabase(), GetSessionToken(), GetDatabaseName())
                        Using cmd As OdbcCommand = New OdbcCommand(sqlQuery, connect)
                            output = cmd.ExecuteNonQuery
                        End Using
                        connect.Close()
                    End Using
                Catch ex As Exception
                    AppContext.Log.LogMessage(1, StringTable.GetString(1423673156), ex.ToString())
                    Throw New SystemException(StringTable.GetString(1423673119))
                End Try
            Else
                If TestParams() Then
                    Try
                        Using cmd As OdbcCommand = New OdbcCommand(sqlQuery, _connection)
                            output = cmd.ExecuteNonQuery
                        End Using
                    Catch ex As Exception
                        AppContext.Log.LogMessage(1, StringTable.GetString(1423673156), ex.ToString())
                        Throw New SystemException(StringTable.GetString(1423673119))
                    End Try
                Else
                    AppContext.Log.LogMessage(1, StringTable.GetString(1423673085))
                End If
            End If
            ' Logs the elapsed milliseconds from the Stopwatch along with the result. When the
            ' shared connection was down, the result logged is -1.
            AppContext.Log.LogMessage(2, String.Format(StringTable.GetString(1423673027), sw.ElapsedMilliseconds.ToString(), output))
        End If
        Return output
    End Function

    ''' <summary>
    ''' Replaces every occurrence of one table string with another across the whole value.
    ''' ExecuteCommand and ExecuteQueryReader call it on each argument while fixString is set.
    ''' </summary>
    Private Function FixSQLite(ByVal value As String) As String
        Return value.Replace(StringTable.GetString(1423638646), StringTable.GetString(1423672970))
    End Function

    Public Function ExecuteGetReader(query As String) As IDataReader Implements IQueryGateway.ExecuteSql
        Return ExecuteReader(query)
    End Function

    ''' <summary>
    ''' Maps the QueryId to a stored SQL template, cleans and formats the arguments the same way
    ''' ExecuteCommand does, and passes the text to ExecuteReader. The caller must close the
    ''' returned reader. The result is Nothing for an unmapped id, or when ExecuteReader finds no
    ''' connection.
    ''' </summary>
    Public Function ExecuteQueryReader(whichData As QueryId, ParamArray arguments As Object()) As IDataReader Implements IQueryGateway.ExecuteQueryReader
        Dim sqlQuery As String = String.Empty
        Dim data As IDataReader = Nothing
        If fixString Then
            ' The arguments array is changed in place. Each element must be non-Nothing because
            ' ToString is called on it.
            For i1 As Integer = 0 To arguments.GetUpperBound(0)
                arguments(i1) = FixSQLite(arguments(i1).ToString)
            Next
        End If

        Select Case whichData
            Case QueryId.GetFoldersQuery01
                sqlQuery = StringTable.GetString(1423593068)
            Case QueryId.GetFoldersQuery02
                sqlQuery = StringTable.GetString(1423592875)
            Case QueryId.GetFolderQuery01
                sqlQuery = StringTable.GetString(1423592450)
            Case QueryId.GetFolderQuery02
                sqlQuery = StringTable.GetString(1423592317)
            Case QueryId.GetChildIdsQuery01
                sqlQuery = StringTable.GetString(1423672609)
            Case QueryId.GetChildIdsQuery02
                sqlQuery = StringTable.GetString(1423672520)
            Case QueryId.GetChildIdsQuery03
                sqlQuery = StringTable.GetString(1423672435)
            Case QueryId.GetDocumentsQuery01
                sqlQuery = StringTable.GetString(1423591901)
            Case QueryId.GetDocumentsQuery02
                sqlQuery = StringTable.GetString(1423591548)
            Case QueryId.GetDocumentQuery01
                sqlQuery = StringTable.GetString(1423591030)
            Case QueryId.GetDocumentQuery02
                sqlQuery = StringTable.GetString(1423590695)
            Case QueryId.GetPageCount
                sqlQuery = StringTable.GetString(1423671789)
            Case QueryId.GetPageNrQuery
                sqlQuery = StringTable.GetString(1423671698)
            Case QueryId.GetPageIdQuery
                sqlQuery = StringTable.GetString(1423671661)
            Case QueryId.GetPageIdsQuery
                sqlQuery = StringTable.GetString(1423671535)
            Case QueryId.GetDocumentIdQuery
                sqlQuery = StringTable.GetString(1423590150)
            Case QueryId.GetPageContentQuery01
                sqlQuery = StringTable.GetString(1423681309)
            Case QueryId.GetPageContentQuery02
                sqlQuery = StringTable.GetString(1423681237)
            Case QueryId.GetPageContentQuery03
                sqlQuery = StringTable.GetString(1423681151)
            Case QueryId.GetPageMetaData
                sqlQuery = StringTable.GetString(1423687579)
            Case QueryId.GetVirtualPathQuery
                sqlQuery = StringTable.GetString(1423687361)
            Case QueryId.VirtualPathIdQuery
                sqlQuery = StringTable.GetString(1423687294)
            Case QueryId.GetImageInfoQuery
                sqlQuery = StringTable.GetString(1423687203)
            Case QueryId.UsersQuery01
                sqlQuery = StringTable.GetString(1423681046)
            Case QueryId.UsersQuery02
                sqlQuery = StringTable.GetString(1423680882)
            Case QueryId.LicenseInformationQuery01
                sqlQuery = StringTable.GetString(1423650499)
            Case QueryId.LicenseInformationQuery02
                sqlQuery = StringTable.GetString(1423680747)
            Case QueryId.LicenseInformationQuery03
                sqlQuery = StringTable.GetString(1423680699)
            Case QueryId.AccessRightsQuery01
                sqlQuery = StringTable.GetString(1423589938)
            Case QueryId.HasLoginRightsQuery
                sqlQuery = StringTable.GetString(1423680360)
            Case QueryId.LicenseInformationQuery04
                sqlQuery = StringTable.GetString(1423680310)
            Case QueryId.LicenseInformationQuery05
                sqlQuery = StringTable.GetString(1423680267)
            Case QueryId.LicenseInformationQuery06
                sqlQuery = StringTable.GetString(1423680221)
            Case QueryId.LicenseInformationQuery07
                sqlQuery = StringTable.GetString(1423680179)
            Case QueryId.LicenseInformationQuery08
                sqlQuery = StringTable.GetString(1423680124)
            Case QueryId.DocumentQuery01
                sqlQuery = StringTable.GetString(1423687011)
            Case QueryId.ItemTypeQuery
                sqlQuery = StringTable.GetString(1423686966)
            Case QueryId.ThumbsQuery01
                sqlQuery = StringTable.GetString(1423680046)
            Case QueryId.ThumbsQuery02
                sqlQuery = StringTable.GetString(1423679980)
            Case QueryId.LayoutQuery01
                sqlQuery = StringTable.GetString(1423679904)
            Case QueryId.WebSessionQuery01
                sqlQuery = StringTable.GetString(1423679849)
            Case QueryId.GetUsersQuery01
                sqlQuery = StringTable.GetString(1423679795)
            Case QueryId.GetUserGroups01
                sqlQuery = StringTable.GetString(1423679746)
            Case QueryId.GetUserGroups02
                sqlQuery = StringTable.GetString(1423686826)
            Case QueryId.GetUserGroups03
                sqlQuery = StringTable.GetString(1423679680)
            Case QueryId.GetInfoDocumentCount
                sqlQuery = StringTable.GetString(1423686750)
            Case QueryId.GetInfoFolderCount
                sqlQuery = StringTable.GetString(1423686642)
            Case QueryId.GetInfoPageCount
                sqlQuery = StringTable.GetString(1423686581)
        End Select

        ' An id with no Case leaves the template empty, so the miss is logged and Nothing comes
        ' back without a query being run.
        If String.IsNullOrEmpty(sqlQuery) Then
            AppContext.Log.LogMessage(1, StringTable.GetString(1423686493), whichData.ToString)
        Else
            Dim sw As Stopwatch = Stopwatch.StartNew()
            ' Only the time to open the reader is measured. Rows read by the caller afterwards are
            ' not included.
            data = ExecuteReader(String.Format(sqlQuery, arguments))
            AppContext.Log.LogMessage(2, String.Format(StringTable.GetString(1423686454), sw.ElapsedMilliseconds.ToString()))
        End If
        Return data
    End Function

    ''' <summary>
    ''' Runs ExecuteQueryReader with useCursor raised, so the reader is opened with sequential
    ''' access or handed to the wrapper with the cursor flag. The Finally resets the flag even on an
    ''' exception. Because the flag lives on the instance, any other read running on this instance
    ''' at the same time also sees it.
    ''' </summary>
    Public Function ExecuteCursorReader(whichData As QueryId, ParamArray arguments As Object()) As IDataReader Implements IQueryGateway.ExecuteSequentialQueryReader
        Me.useCursor = True
        Dim data As IDataReader = Nothing
        Try
            data = ExecuteQueryReader(whichData, arguments)
        Finally
            Me.useCursor = False
        End Try
        Return data
    End Function

    ''' <summary>
    ''' Returns a new SqlQueryRunner built from source on every call. Nothing is cached or read from
    ''' this class's fields.
    ''' </summary>
    Public Function GetSettingValue(source As AdapterSource) As Object Implements IQueryGateway.GetSettingValue
        Dim connector = New SqlQueryRunner(source)
        Return connector

    End Function

    ''' <summary>
    ''' Reports the database and server only while _connection is usable by CheckConnection.
    ''' Otherwise it returns a fixed table string.
    ''' </summary>
    Public Overrides Function ToString() As String
        If CheckConnection(_connection) Then
            Return String.Format(StringTable.GetString(1423589652), _databaseName, _serverIp)
        End If
        Return StringTable.GetString(1423589596)
    End Function

#End Region

    Partial Private NotInheritable Class ReaderWrapper
        Implements IDataReader

        ''' <summary>
        ''' The reader being wrapped. Close and Read check it for Nothing, but every other member
        ''' passes straight through to it, so a reader must be attached before any of them is used.
        ''' </summary>
        Private _reader As OdbcDataReader
        ''' <summary>
        ''' The connection owned by this wrapper in service mode, received from AttachConnection
        ''' together with the reader.
        ''' </summary>
        Private _connection As OdbcConnection
        Private _useCursor As Boolean
        ''' <summary>
        ''' Tracks whether the wrapper has already been disposed, for the Dispose(Boolean) overload.
        ''' </summary>
        Private _disposedValue As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' With no reader attached, the call is only logged, so closing an empty wrapper does not
        ''' throw.
        ''' </summary>
        Public Sub Close() Implements IDataReader.Close
            If _reader Is Nothing Then
                AppContext.Log.LogMessage(1, StringTable.GetString(1423674076))
            Else
                _reader.Close()
            End If
        End Sub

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
        ''' Returns False when no reader is attached, so a normal While Read() loop simply ends at
        ''' once on an empty wrapper.
        ''' </summary>
        Public Function Read() As Boolean Implements IDataReader.Read
            If _reader IsNot Nothing Then
                Return _reader.Read()
            End If
            AppContext.Log.LogMessage(1, StringTable.GetString(1423674039))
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

        Public Function GetBytes(i As Integer, fieldOffset As Long, buffer As Byte(), bufferoffset As Integer, length As Integer) As Long Implements IDataRecord.GetBytes
            Return _reader.GetBytes(i, fieldOffset, buffer, bufferoffset, length)
        End Function

        ''' <summary>
        ''' Reads exactly one character from offset 0 of the field into a one-element buffer and
        ''' returns it. That character is the first in the column.
        ''' </summary>
        Public Function GetChar(i As Integer) As Char Implements IDataRecord.GetChar
            Dim buffer(0) As Char
            _reader.GetChars(i, 0L, buffer, 0, 1)
            Return buffer(0)
        End Function

        Public Function GetChars(i As Integer, fieldoffset As Long, buffer As Char(), bufferoffset As Integer, length As Integer) As Long Implements IDataRecord.GetChars
            Return _reader.GetChars(i, fieldoffset, buffer, bufferoffset, length)
        End Function

        ''' <summary>
        ''' The cast goes through the IDataRecord interface, whose GetData returns IDataReader,
        ''' matching this member's signature.
        ''' </summary>
        Public Function GetData(i As Integer) As IDataReader Implements IDataRecord.GetData
            Return DirectCast(_reader, IDataRecord).GetData(i)
        End Function

        Public Function GetDataTypeName(i As Integer) As String Implements IDataRecord.GetDataTypeName
            Return _reader.GetDataTypeName(i)
        End Function

        Public Function GetDateTime(i As Integer) As Date Implements IDataRecord.GetDateTime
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
        ''' Runs the Dispose(Boolean) overload with True, then stops the finalizer from running this
        ''' cleanup a second time.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class

End Class
