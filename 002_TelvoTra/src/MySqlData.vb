Imports TelvoTra.Data
Imports System.Runtime.InteropServices
Imports System.Data.Odbc

''' <Summary>
''' Implements the MySql server. Since version 1.2.20.37
''' </Summary>
<ComVisible(False)>
Public Class MySqlData
    Implements IDatabase

    ''' <summary>
    ''' Chooses between one long-lived connection (False) and a freshly opened connection per
    ''' operation (True). Connection, Connected, _doRunQuery and ExecuteNonQuery all branch on this
    ''' flag.
    ''' </summary>
    Private bUseConnectionPool As Boolean
    ''' <summary>
    ''' Persistent connection, used only when pooling is off. Connect opens it through the ByRef
    ''' overload, and Disconnect closes it and sets it to Nothing.
    ''' </summary>
    Private myConnection As OdbcConnection

    ''' <summary>
    ''' Stored and returned through Port. The connection string built below is formatted from
    ''' server, database, user and password only.
    ''' </summary>
    Private _iPort As Integer
    ''' <summary>
    ''' Pooled operations read these on every call, so changed credentials take effect on the next
    ''' call without reconnecting. Connect requires all four to be non-empty.
    ''' </summary>
    Private _sServerName, _sDatabaseName, _sUserName, _sPassword As String

    ''' <Summary>
    ''' Use load all records method when retrieving data
    ''' </Summary>
    Private bLoadAllRecords As Boolean
    ''' <summary>
    ''' Starts as True and is not reassigned in this class, so every ParamArray argument goes
    ''' through _AddSingleQuote before it is formatted into SQL.
    ''' </summary>
    Private bDoubleSingleQuotes As Boolean = True

    Public Property DatabaseName() As String Implements IDatabase.DatabaseName
        Get
            Return _sDatabaseName
        End Get
        Set(ByVal value As String)
            _sDatabaseName = value
        End Set
    End Property

    Public Property Password() As String Implements IDatabase.Password
        Get
            Return _sPassword
        End Get
        Set(ByVal value As String)
            _sPassword = value
        End Set
    End Property

    Public Property Port() As Integer Implements IDatabase.Port
        Get
            Return _iPort
        End Get
        Set(ByVal value As Integer)
            _iPort = value
        End Set
    End Property

    Public Property ServerName() As String Implements IDatabase.ServerName
        Get
            Return _sServerName
        End Get
        Set(ByVal value As String)
            _sServerName = value
        End Set
    End Property
    Public Function TableExists(ByVal sTableName As String) As Boolean Implements IDatabase.TableExists

    End Function
    Public Property UserName() As String Implements IDatabase.UserName
        Get
            Return _sUserName
        End Get
        Set(ByVal value As String)
            _sUserName = value
        End Set
    End Property

    Public ReadOnly Property Connection() As System.Data.IDbConnection Implements IDatabase.Connection
        Get
            ' With pooling on, each Get opens a new connection that the caller then owns and must
            ' close. Otherwise it returns the shared connection, which is Nothing or closed until
            ' Connect succeeds.
            If bUseConnectionPool Then
                AppLogger.Logger.LogMessage(Enums.LogType.Important, StringResources.DecodeString(1342556778))
                Return _GetNewConnection(_sServerName, _sDatabaseName, _sUserName, _sPassword)
            End If
            Return myConnection
        End Get
    End Property
    Public ReadOnly Property Connected() As Boolean Implements IDatabase.Connected
        Get
            Dim bConnected As Boolean = False
            ' In pooling mode this probes by opening and closing a throwaway connection, so each
            ' read costs a server round trip. An open failure is logged and yields False instead
            ' of throwing.
            If bUseConnectionPool Then
                Try
                    Using oConn As OdbcConnection = _GetNewConnection(_sServerName, _sDatabaseName, _sUserName, _sPassword)
                        bConnected = _IsConnected(oConn)
                        oConn.Close()
                    End Using
                Catch ex As Exception
                    AppLogger.Logger.LogMessage(Enums.LogType.Important, StringResources.DecodeString(1342567950), _sDatabaseName, _sServerName, _sUserName, ex.ToString)
                Finally

                End Try
            Else
                bConnected = _IsConnected(myConnection)
            End If
            Return bConnected
        End Get
    End Property

    Public Property UseConnectionPooling() As Boolean Implements IDatabase.UseConnectionPooling
        Get
            Return bUseConnectionPool
        End Get
        Set(ByVal value As Boolean)
            ' Changing the mode neither opens nor closes myConnection. After switching from pooled
            ' to persistent, Connect must be called before queries succeed.
            AppLogger.Logger.LogMessage(Enums.LogType.Verbose, StringResources.DecodeString(1342558377), value)
            bUseConnectionPool = value
        End Set
    End Property
    ''' <summary>
    ''' Set only when Connect fails to open, and it holds the full exception text. A later
    ''' successful connect leaves the old text in place.
    ''' </summary>
    Private _sLastError As String = String.Empty 'We check this value to trace some environment problems

    Public ReadOnly Property LastSystemError As String Implements IDatabase.LastSystemError
        Get
            Return _sLastError
        End Get
    End Property

    Private Shared Function _GetConnectionString(ByVal sServerName As String, ByVal sDatabaseName As String, ByVal sUserName As String, ByVal sPassword As String) As String
        ' The four values fill the resource format string positionally as {0} through {3}.
        Return String.Format(StringResources.DecodeString(1342568127), sServerName, sDatabaseName, sUserName, sPassword)
    End Function

    ''' <summary>
    ''' Returns an already opened connection. Open throws on unreachable servers or rejected logins,
    ''' and each caller wraps this call in its own Try.
    ''' </summary>
    Private Shared Function _GetNewConnection(ByVal sServerName As String, ByVal sDatabaseName As String, ByVal sUserName As String, ByVal sPassword As String) As OdbcConnection
        Dim oConn As New OdbcConnection(_GetConnectionString(sServerName, sDatabaseName, sUserName, sPassword))
        oConn.Open()
        Return oConn
    End Function

    ''' <summary>
    ''' ByRef lets the helper clear the caller's variable, so myConnection becomes Nothing after
    ''' Disconnect. Errors from Close are logged and swallowed, never rethrown.
    ''' </summary>
    Private Shared Sub _CloseConnection(ByRef cn As OdbcConnection)
        Try
            If Not cn Is Nothing Then
                AppLogger.Logger.LogMessage(Enums.LogType.Debug, StringResources.DecodeString(1342556978), cn.State)

                If _IsConnected(cn) Then
                    cn.Close()
                End If
                cn = Nothing
            Else
                AppLogger.Logger.LogMessage(Enums.LogType.Debug, StringResources.DecodeString(1342556945))
            End If
        Catch ex As Exception
            AppLogger.Logger.LogMessage(Enums.LogType.Important, StringResources.DecodeString(1342557172), ex)
        End Try
    End Sub
    ''' <summary>
    ''' Of the ConnectionState values, only Nothing, Closed and Broken give False. Open, Connecting,
    ''' Executing and Fetching all count as connected.
    ''' </summary>
    Private Shared Function _IsConnected(ByVal cn As OdbcConnection) As Boolean
        If cn Is Nothing OrElse _
           (cn.State = System.Data.ConnectionState.Closed Or _
           cn.State = System.Data.ConnectionState.Broken) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Whatever cn held is closed first. If the open then throws, the assignment never happens and
    ''' cn stays Nothing.
    ''' </summary>
    Private Function Connect(ByRef cn As OdbcConnection) As ConnectResultEnum
        ' The result stays SystemError unless the open succeeds or the error text matches one of
        ' the credential messages below.
        Dim eRes As ConnectResultEnum = ConnectResultEnum.SystemError  'Default

        _CloseConnection(cn)

        ' VB's Or evaluates all four checks. Any empty value returns MissingParameter without
        ' contacting the server.
        If String.IsNullOrEmpty(_sServerName) Or String.IsNullOrEmpty(_sDatabaseName) Or String.IsNullOrEmpty(_sUserName) Or String.IsNullOrEmpty(_sPassword) Then
            eRes = ConnectResultEnum.MissingParameter
        Else
            Try
                cn = _GetNewConnection(_sServerName, _sDatabaseName, _sUserName, _sPassword)
                If _IsConnected(cn) Then
                    eRes = ConnectResultEnum.Connected
                End If
            Catch ex As Exception
                _sLastError = ex.ToString
                AppLogger.Logger.LogMessage(Enums.LogType.Important, StringResources.DecodeString(1342568266), _sDatabaseName, _sServerName, _sUserName, _sLastError)
                Dim sMessage As String = ex.Message
                ' Matching runs on the lowercased message, so the resource substrings only match
                ' in lowercase. Three different texts all map to InvalidUserNamePassword, and any
                ' other failure keeps SystemError.
                If sMessage.ToLower.Contains(StringResources.DecodeString(1342558713)) Then
                    eRes = ConnectResultEnum.InvalidUserNamePassword
                ElseIf sMessage.ToLower.Contains(StringResources.DecodeString(1342558672)) Then
                    eRes = ConnectResultEnum.InvalidUserNamePassword
                ElseIf sMessage.ToLower.Contains(StringResources.DecodeString(1342568438)) Then
                    eRes = ConnectResultEnum.InvalidUserNamePassword
                End If
            End Try

        End If
        Return eRes
    End Function

    ''' <Summary>
    ''' Connects and disconnects, depending on the PersistentConnection option
    ''' </Summary>
    Public Function Connect() As ConnectResultEnum Implements IDatabase.Connect
        ' The existing persistent connection is closed first. The private overload then reopens
        ' into myConnection by reference.
        Disconnect()

        Return Connect(myConnection)
    End Function

    Public Function TestConnection() As ConnectResultEnum Implements IDatabase.TestConnection
        ' A local variable is used, so testing never replaces or closes the persistent connection.
        ' The test connection is closed again before the result is returned.
        Dim cn As OdbcConnection = Nothing

        Dim eRes As ConnectResultEnum = Connect(cn)
        _CloseConnection(cn)
        Return eRes
    End Function
    Public Sub Disconnect() Implements IDatabase.Disconnect
        _CloseConnection(myConnection)
    End Sub

    ''' <summary>
    ''' In pooled mode the reader receives its own new connection plus the bLoadAllRecords flag. In
    ''' persistent mode the query runs on myConnection. Execution failures are logged with full
    ''' detail and rethrown as a SystemException carrying only a generic resource message.
    ''' </summary>
    Private Function _doRunQuery(ByVal sSQL As String) As IDataReader
        If bUseConnectionPool Then
            Dim oReader As WrappedDataReader = Nothing
            Dim cn As OdbcConnection

            Try
                AppLogger.Logger.LogMessage(Enums.LogType.Verbose, StringResources.DecodeString(1342558668))
                oReader = New WrappedDataReader
                cn = _GetNewConnection(ServerName, DatabaseName, UserName, Password)
                ' The last argument and the flag are handed to Initialize, which controls how the
                ' wrapper reads from the new connection.
                oReader.Initialize(sSQL, cn, bLoadAllRecords, True)
                Return oReader
            Catch ex As Exception
                AppLogger.Logger.LogMessage(Enums.LogType.Important, StringResources.DecodeString(1342557297), ex.ToString)
                Throw New SystemException(StringResources.DecodeString(1342557268))
            End Try

        Else
            ' This checks myConnection's state only. It does not reconnect.
            If Connected Then

                Dim reader As OdbcDataReader = Nothing
                Try
                    AppLogger.Logger.LogMessage(Enums.LogType.Verbose, StringResources.DecodeString(1342557080))
                    Dim oCommand As New OdbcCommand(sSQL, myConnection)
                    ' SequentialAccess requires the caller to read columns in ordinal order,
                    ' without going back to an earlier column. The flag is True only while
                    ' RunQuerySequentialAccess is running.
                    If bLoadAllRecords Then
                        reader = oCommand.ExecuteReader(CommandBehavior.SequentialAccess)
                    Else
                        reader = oCommand.ExecuteReader
                    End If
                Catch ex As Exception
                    AppLogger.Logger.LogMessage(Enums.LogType.Important, StringResources.DecodeString(1342557297), ex.ToString)
                    Throw New SystemException(StringResources.DecodeString(1342557268))
                End Try
                Return reader
            Else
                ' Execution falls through to the end of the function, so Nothing is returned
                ' without an exception. Callers must check for Nothing.
                AppLogger.Logger.LogMessage(Enums.LogType.Important, StringResources.DecodeString(1342557234))
            End If
        End If
    End Function

    ''' <summary>
    ''' Looks up a fixed SQL template by enum value, formats the escaped arguments into it and
    ''' executes it. Returns the affected row count, or -1 when the enum has no template or
    ''' persistent mode is not connected. Example: an argument "C:\x" becomes "C:\\x" and is placed
    ''' at {0}.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal nonQuery As GlobalNonQueryEnum, ByVal ParamArray args() As Object) As Integer Implements IDatabase.ExecuteNonQuery
        Dim sSQL As String = String.Empty
        Dim iRows As Integer = -1

        If bDoubleSingleQuotes Then
            'Conevrt ' to ''
            Dim i As Integer
            ' Each argument is replaced in the caller's array by its escaped string, so numbers
            ' become strings before formatting. A Nothing element throws NullReferenceException
            ' here, before any SQL runs. An empty array has GetUpperBound(0) = -1, so the loop is
            ' skipped.
            For i = 0 To args.GetUpperBound(0)
                args(i) = _AddSingleQuote(args(i).ToString)
            Next i
        End If


        Select Case nonQuery
            Case GlobalNonQueryEnum.RemoveLock01
                sSQL = StringResources.DecodeString(1342558618)
            Case GlobalNonQueryEnum.RemoveLock02
                sSQL = StringResources.DecodeString(1342558769)
            Case GlobalNonQueryEnum.AddLock01
                sSQL = StringResources.DecodeString(1342558938)
            Case GlobalNonQueryEnum.AddLock02
                sSQL = StringResources.DecodeString(1342559087)
            Case GlobalNonQueryEnum.SetSessionDetails01
                sSQL = StringResources.DecodeString(1342559204)
            Case GlobalNonQueryEnum.UpdateUserEmail01
                sSQL = StringResources.DecodeString(1342559137)
        End Select

        ' An enum value with no Case leaves sSQL empty. That value is logged, and -1 is returned.
        If String.IsNullOrEmpty(sSQL) Then
                AppLogger.Logger.LogMessage(Enums.LogType.Important, StringResources.DecodeString(1342557322), nonQuery.ToString)
            Else
            ' String.Format throws FormatException when the template uses an index beyond the
            ' arguments supplied, for example {2} with only two args.
            sSQL = String.Format(sSQL, args)

            Dim swStopWatch As Stopwatch = Stopwatch.StartNew()
            If bUseConnectionPool Then
                Try
                    AppLogger.Logger.LogMessage(Enums.LogType.Debug, StringResources.DecodeString(1342559328))
                    ' One connection is opened per call, and Using disposes it even when
                    ' ExecuteNonQuery throws.
                    Using cn As OdbcConnection = _GetNewConnection(ServerName, DatabaseName, UserName, Password)
                        Using cmd As New OdbcCommand(sSQL, cn)
                            iRows = cmd.ExecuteNonQuery
                        End Using
                        cn.Close()
                    End Using

                Catch ex As Exception
                    AppLogger.Logger.LogMessage(Enums.LogType.Important, StringResources.DecodeString(1342557523), ex.ToString)
                    Throw New SystemException(StringResources.DecodeString(1342557498))

                End Try
            Else
                If Connected Then
                    Try

                        Using cmd As New OdbcCommand(sSQL, myConnection)
                            iRows = cmd.ExecuteNonQuery
                        End Using

                    Catch ex As Exception
                        AppLogger.Logger.LogMessage(Enums.LogType.Important, StringResources.DecodeString(1342557523), ex.ToString)
                        Throw New SystemException(StringResources.DecodeString(1342557498))
                    End Try
                Else
                    ' Nothing is executed here, so iRows stays -1, but the timing line below is
                    ' still logged.
                    AppLogger.Logger.LogMessage(Enums.LogType.Important, StringResources.DecodeString(1342557468))
                End If

            End If

            ' In pooled mode the elapsed time includes opening the connection as well as executing
            ' the statement.
            AppLogger.Logger.LogMessage(Enums.LogType.Verbose, String.Format(StringResources.DecodeString(1342557678), swStopWatch.ElapsedMilliseconds.ToString, iRows))
        End If
        Return iRows
    End Function

    ''' <Summary>
    ''' Escapes backslashes and converts all "'" to "''"
    ''' </Summary>
    Private Function _AddSingleQuote(ByVal str As String) As String
        ' Backslashes are doubled before the second resource-based replacement runs. For example,
        ' "a\b" becomes "a\\b".
        Return str.Replace("\", "\\").Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613))
    End Function
    Public Function RunQuery(ByVal sSQL As String) As IDataReader Implements IDatabase.RunQuery
        ' Raw SQL is passed through as-is, with no template lookup or argument escaping.
        Return _doRunQuery(sSQL)
    End Function

    ''' <summary>
    ''' Follows the same template-and-escape flow as ExecuteNonQuery but returns a reader. Returns
    ''' Nothing when the enum has no template or when persistent mode is not connected.
    ''' </summary>
    Public Function RunQuery(ByVal query As GlobalQueryEnum, ByVal ParamArray args() As Object) As IDataReader Implements IDatabase.RunQuery
        Dim sSQL As String = String.Empty
        Dim oReader As IDataReader = Nothing

        If bDoubleSingleQuotes Then
            'Conevrt ' to ''
            Dim i As Integer
            For i = 0 To args.GetUpperBound(0)
                ' As in ExecuteNonQuery, the caller's array is overwritten with escaped strings,
                ' and a Nothing element throws here.
                args(i) = _AddSingleQuote(args(i).ToString)
            Next i
        End If

        Select Case query
            Case GlobalQueryEnum.GetFoldersQuery01
                sSQL = StringResources.DecodeString(1342568403)
            Case GlobalQueryEnum.GetFoldersQuery02
                sSQL = StringResources.DecodeString(1342507054)
            Case GlobalQueryEnum.GetFolderQuery01
                sSQL = StringResources.DecodeString(1342507637)
            Case GlobalQueryEnum.GetFolderQuery02
                sSQL = StringResources.DecodeString(1342507748)
            Case GlobalQueryEnum.GetChildIdsQuery01
                sSQL = StringResources.DecodeString(1342558008)
            Case GlobalQueryEnum.GetChildIdsQuery02
                sSQL = StringResources.DecodeString(1342558191)
            Case GlobalQueryEnum.GetChildIdsQuery03
                sSQL = StringResources.DecodeString(1342558086)
            Case GlobalQueryEnum.GetDocumentsQuery01
                sSQL = StringResources.DecodeString(1342508100)
            Case GlobalQueryEnum.GetDocumentsQuery02
                sSQL = StringResources.DecodeString(1342508515)
            Case GlobalQueryEnum.GetDocumentQuery01
                sSQL = StringResources.DecodeString(1342509033)
            Case GlobalQueryEnum.GetDocumentQuery02
                sSQL = StringResources.DecodeString(1342505114)
            Case GlobalQueryEnum.GetPageCount
                sSQL = StringResources.DecodeString(1342554868)
            Case GlobalQueryEnum.GetPageNrQuery
                sSQL = StringResources.DecodeString(1342554789)
            Case GlobalQueryEnum.GetPageIdQuery
                sSQL = StringResources.DecodeString(1342554996)
            Case GlobalQueryEnum.GetPageIdsQuery
                sSQL = StringResources.DecodeString(1342555122)
            Case GlobalQueryEnum.GetDocumentIdQuery
                sSQL = StringResources.DecodeString(1342505849)

            Case GlobalQueryEnum.GetPageContentQuery01
                sSQL = StringResources.DecodeString(1342566112)
            Case GlobalQueryEnum.GetPageContentQuery02
                sSQL = StringResources.DecodeString(1342566056)
            Case GlobalQueryEnum.GetPageContentQuery03
                sSQL = StringResources.DecodeString(1342566238)
            Case GlobalQueryEnum.GetPageMetaData
                sSQL = StringResources.DecodeString(1342555326)
            Case GlobalQueryEnum.GetVirtualPathQuery
                sSQL = StringResources.DecodeString(1342555608)
            Case GlobalQueryEnum.VirtualPathIdQuery
                sSQL = StringResources.DecodeString(1342555521)
            Case GlobalQueryEnum.GetImageInfoQuery
                sSQL = StringResources.DecodeString(1342555702)
            Case GlobalQueryEnum.UsersQuery01
                sSQL = StringResources.DecodeString(1342566373)
            Case GlobalQueryEnum.UsersQuery02
                sSQL = StringResources.DecodeString(1342562369)
            Case GlobalQueryEnum.LicenseInformationQuery01
                sSQL = StringResources.DecodeString(1342562506)
            Case GlobalQueryEnum.LicenseInformationQuery02
                sSQL = StringResources.DecodeString(1342562456)
            Case GlobalQueryEnum.LicenseInformationQuery03
                sSQL = StringResources.DecodeString(1342562664)
            Case GlobalQueryEnum.AccessRightsQuery01
                sSQL = StringResources.DecodeString(1342505893)
            Case GlobalQueryEnum.HasLoginRightsQuery
                sSQL = StringResources.DecodeString(1342562841)
            Case GlobalQueryEnum.LicenseInformationQuery04
                sSQL = StringResources.DecodeString(1342563027)
            Case GlobalQueryEnum.LicenseInformationQuery05
                sSQL = StringResources.DecodeString(1342563000)
            Case GlobalQueryEnum.LicenseInformationQuery06
                sSQL = StringResources.DecodeString(1342562958)
            Case GlobalQueryEnum.LicenseInformationQuery07
                sSQL = StringResources.DecodeString(1342563152)
            Case GlobalQueryEnum.LicenseInformationQuery08
                sSQL = StringResources.DecodeString(1342563117)
            Case GlobalQueryEnum.DocumentQuery01
                sSQL = StringResources.DecodeString(1342556022)
            Case GlobalQueryEnum.ItemTypeQuery
                sSQL = StringResources.DecodeString(1342555977)
            Case GlobalQueryEnum.ThumbsQuery01
                sSQL = StringResources.DecodeString(1342563291)
            Case GlobalQueryEnum.ThumbsQuery02
                sSQL = StringResources.DecodeString(1342563229)
            Case GlobalQueryEnum.LayoutQuery01
                sSQL = StringResources.DecodeString(1342563393)
            Case GlobalQueryEnum.WebSessionQuery01
                sSQL = StringResources.DecodeString(1342563354)
            Case GlobalQueryEnum.GetUsersQuery01
                sSQL = StringResources.DecodeString(1342563536)
            Case GlobalQueryEnum.GetUserGroups01
                sSQL = StringResources.DecodeString(1342563519)
            Case GlobalQueryEnum.GetUserGroups02
                sSQL = StringResources.DecodeString(1342556109)
            Case GlobalQueryEnum.GetUserGroups03
                sSQL = StringResources.DecodeString(1342563681)
            Case GlobalQueryEnum.GetInfoDocumentCount
                sSQL = StringResources.DecodeString(1342560353)
            Case GlobalQueryEnum.GetInfoFolderCount
                sSQL = StringResources.DecodeString(1342560261)
            Case GlobalQueryEnum.GetInfoPageCount
                sSQL = StringResources.DecodeString(1342560460)

        End Select

        ' An unknown enum value is logged, and Nothing is returned.
        If String.IsNullOrEmpty(sSQL) Then
            AppLogger.Logger.LogMessage(Enums.LogType.Important, StringResources.DecodeString(1342560612), query.ToString)
        Else
            Dim sw As Stopwatch = Stopwatch.StartNew()
            ' The stopwatch measures only opening the reader, not reading its rows.
            oReader = _doRunQuery(String.Format(sSQL, args))
            AppLogger.Logger.LogMessage(Enums.LogType.Verbose, String.Format(StringResources.DecodeString(1342560585), sw.ElapsedMilliseconds.ToString))
        End If
        Return oReader
    End Function

    Public Function RunQuerySequentialAccess(ByVal query As GlobalQueryEnum, ByVal ParamArray args() As Object) As System.Data.IDataReader Implements IDatabase.RunQuerySequentialAccess
        ' The instance flag is set for just this one call. Finally resets it even if RunQuery
        ' throws, so later calls use normal access.
        bLoadAllRecords = True 'True = All records are loaded at once
        Dim oReader As IDataReader = Nothing
        Try
            oReader = RunQuery(query, args)
        Finally
            bLoadAllRecords = False
        End Try
        Return oReader
    End Function

    Public Function RequestSearchInstance(ByVal archive As Archive) As Object Implements IDatabase.RequestSearchInstance
        ' A new searcher is created on every call, and nothing is cached on this instance.
        Return New ArchiveSearcher(archive)
    End Function

    ''' <Summary>
    ''' returns "Test (computer name)
    ''' or "Not connected" if Connection is not available
    ''' We call the Connected property before determining the ToString
    ''' </Summary>
    Public Overrides Function ToString() As String
        ' Calls Connected, which in pooled mode opens a connection, so even logging this object
        ' can contact the server. When connected, the resource text gets the database as {0} and
        ' the server as {1}.
        If Connected Then
            Return String.Format(StringResources.DecodeString(1342506123), _sDatabaseName, _sServerName)
        Else
            Return StringResources.DecodeString(1342506307)
        End If
    End Function


    ''' <Summary>
    ''' This IDataReader implementation avoids locking SQL resource
    ''' </Summary>
    Private NotInheritable Partial Class WrappedDataReader
        Implements IDataReader

        ''' <summary>
        ''' This is the inner ODBC reader that every member forwards to. Only Close and Read check
        ''' it for Nothing, and every other member dereferences it directly.
        ''' </summary>
        Private myReader As OdbcDataReader
        Private myConnection As OdbcConnection

        Private bWasRead As Boolean
        Private bFinished As Boolean

        ''' <summary>
        ''' Closes only the inner reader, not myConnection. When no reader was set, it logs instead
        ''' of throwing.
        ''' </summary>
        Public Sub Close() Implements System.Data.IDataReader.Close
            If myReader Is Nothing Then
                AppLogger.Logger.LogMessage(Enums.LogType.Important, StringResources.DecodeString(1342556428))
            Else

                myReader.Close()
            End If

        End Sub
        Public ReadOnly Property Depth() As Integer Implements System.Data.IDataReader.Depth
            Get
                Return myReader.Depth
            End Get
        End Property

        Public Function GetSchemaTable() As System.Data.DataTable Implements System.Data.IDataReader.GetSchemaTable
            Return myReader.GetSchemaTable
        End Function

        Public ReadOnly Property IsClosed() As Boolean Implements System.Data.IDataReader.IsClosed
            Get
                Return myReader.IsClosed
            End Get
        End Property

        Public Function NextResult() As Boolean Implements System.Data.IDataReader.NextResult
            Return myReader.NextResult
        End Function


        Public Function Read() As Boolean Implements System.Data.IDataReader.Read
            ' Returns False when there is no inner reader, so a While Read loop exits at once.
            If Not myReader Is Nothing Then
                Return myReader.Read
            Else
                AppLogger.Logger.LogMessage(Enums.LogType.Important, StringResources.DecodeString(1342556627))
                Return False
            End If
        End Function

        Public ReadOnly Property RecordsAffected() As Integer Implements System.Data.IDataReader.RecordsAffected
            Get
                Return myReader.RecordsAffected
            End Get
        End Property

        Public ReadOnly Property FieldCount() As Integer Implements System.Data.IDataRecord.FieldCount
            Get
                Return myReader.FieldCount
            End Get
        End Property

        Public Function GetBoolean(ByVal i As Integer) As Boolean Implements System.Data.IDataRecord.GetBoolean
            Return myReader.GetBoolean(i)
        End Function

        Public Function GetByte(ByVal i As Integer) As Byte Implements System.Data.IDataRecord.GetByte
            Return myReader.GetByte(i)
        End Function

        Public Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements System.Data.IDataRecord.GetBytes
            Return myReader.GetBytes(i, fieldOffset, buffer, bufferoffset, length)
        End Function

        Public Function GetChar(ByVal i As Integer) As Char Implements System.Data.IDataRecord.GetChar
            ' Copies the field's first character into a one-element buffer. If GetChars copies
            ' nothing, the buffer's default ChrW(0) is returned.
            Dim [cChar](0) As Char
            myReader.GetChars(i, 0, [cChar], 0, 1)
            Return [cChar](0)
        End Function

        Public Function GetChars(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer() As Char, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements System.Data.IDataRecord.GetChars
            Return myReader.GetChars(i, fieldOffset, buffer, bufferoffset, length)
        End Function

        Public Function GetData(ByVal i As Integer) As System.Data.IDataReader Implements System.Data.IDataRecord.GetData
            ' The cast selects the IDataRecord member, so the returned type matches the interface
            ' signature.
            Return DirectCast(myReader, IDataRecord).GetData(i)
        End Function

        Public Function GetDataTypeName(ByVal i As Integer) As String Implements System.Data.IDataRecord.GetDataTypeName
            Return myReader.GetDataTypeName(i)
        End Function

        Public Function GetDateTime(ByVal i As Integer) As Date Implements System.Data.IDataRecord.GetDateTime
            Return myReader.GetDateTime(i)
        End Function

        Public Function GetDecimal(ByVal i As Integer) As Decimal Implements System.Data.IDataRecord.GetDecimal
            Return myReader.GetDecimal(i)
        End Function

        Public Function GetDouble(ByVal i As Integer) As Double Implements System.Data.IDataRecord.GetDouble
            Return myReader.GetDouble(i)
        End Function

        Public Function GetFieldType(ByVal i As Integer) As System.Type Implements System.Data.IDataRecord.GetFieldType
            Return myReader.GetFieldType(i)
        End Function

        Public Function GetFloat(ByVal i As Integer) As Single Implements System.Data.IDataRecord.GetFloat
            Return myReader.GetFloat(i)
        End Function

        Public Function GetGuid(ByVal i As Integer) As System.Guid Implements System.Data.IDataRecord.GetGuid
            Return myReader.GetGuid(i)
        End Function

        Public Function GetInt16(ByVal i As Integer) As Short Implements System.Data.IDataRecord.GetInt16
            Return myReader.GetInt16(i)
        End Function

        Public Function GetInt32(ByVal i As Integer) As Integer Implements System.Data.IDataRecord.GetInt32
            Return myReader.GetInt32(i)
        End Function

        Public Function GetInt64(ByVal i As Integer) As Long Implements System.Data.IDataRecord.GetInt64
            Return myReader.GetInt64(i)
        End Function

        Public Function GetName(ByVal i As Integer) As String Implements System.Data.IDataRecord.GetName
            Return myReader.GetName(i)
        End Function

        Public Function GetOrdinal(ByVal name As String) As Integer Implements System.Data.IDataRecord.GetOrdinal
            Return myReader.GetOrdinal(name)
        End Function

        Public Function GetString(ByVal i As Integer) As String Implements System.Data.IDataRecord.GetString
            Return myReader.GetString(i)
        End Function

        Public Function GetValue(ByVal i As Integer) As Object Implements System.Data.IDataRecord.GetValue
            Return myReader.GetValue(i)
        End Function

        Public Function GetValues(ByVal values() As Object) As Integer Implements System.Data.IDataRecord.GetValues
            Return myReader.GetValues(values)
        End Function

        Public Function IsDBNull(ByVal i As Integer) As Boolean Implements System.Data.IDataRecord.IsDBNull
            Return myReader.IsDBNull(i)
        End Function

        Public ReadOnly Property Item(ByVal i As Integer) As Object Implements System.Data.IDataRecord.Item
            Get
                Return myReader.Item(i)
            End Get
        End Property

        Public ReadOnly Property Item(ByVal name As String) As Object Implements System.Data.IDataRecord.Item
            Get
                Return myReader.Item(name)
            End Get
        End Property

        ''' <Summary>
        ''' Don't call this class Dispose before reading every data using the Read property (e.g. after looping With myDataReader.Reader)
        ''' </Summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Runs cleanup through the Boolean overload. SuppressFinalize then skips finalization
            ' because cleanup has already happened.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Class
