Imports System.Data.SqlClient
Imports TelvoTra.Data
Imports TelvoTra.Utils

<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Partial Public Class MsSQLData
    Implements IDatabase

#Region "Private Variables"
    ''' <summary>
    ''' When True, each query, non-query and Connected check opens its own SqlConnection through
    ''' GetNewConnection instead of using m_connection. When False, all work goes through the single
    ''' held connection that Connect creates. Only the UseConnectionPooling setter changes this
    ''' value.
    ''' </summary>
    Private m_useConnectionPooling As Boolean
    ''' <summary>
    ''' Holds the connection used when pooling is off. Connect(ByRef) assigns it. Disconnect passes
    ''' it ByRef to CloseConnection, which sets it back to Nothing, so it is Nothing before the
    ''' first Connect and after every Disconnect.
    ''' </summary>
    Private m_connection As SqlConnection

    Private m_port As Integer
    ''' <summary>
    ''' Server, database, user and password fill the four placeholders of the connection string. The
    ''' private Connect refuses to open a connection and returns MissingParameter when any one of
    ''' them is Nothing or empty.
    ''' </summary>
    Private m_serverName As String
    Private m_databaseName As String
    Private m_userName As String
    Private m_password As String

    ''' <summary>
    ''' Starts as True. While it is True, every argument to ExecuteNonQuery and to the enum-based
    ''' RunQuery is turned into a String and passed through CheckParameter before it is formatted
    ''' into the SQL template.
    ''' </summary>
    Private m_provideSpecialParameters As Boolean = True

    ''' <summary>
    ''' Holds the full ex.ToString() of the most recent failed connect attempt. It stays empty until
    ''' an attempt fails, and a later successful connect does not clear it.
    ''' </summary>
    Private m_lastErrorMessage As String = String.Empty

    ''' <summary>
    ''' Set to True only for the duration of RunQuerySequentialAccess. The non-pooled path reads it
    ''' to choose CommandBehavior.SequentialAccess, and the pooled path hands it to
    ''' LoggingDataReader.Open.
    ''' </summary>
    Private m_autoCommit As Boolean

#End Region

#Region "Properties"
    Public Property DatabaseName() As String Implements IDatabase.DatabaseName
        Get
            Return m_databaseName
        End Get
        Set(ByVal Value As String)
            m_databaseName = Value
        End Set
    End Property

    Public Property Password() As String Implements IDatabase.Password
        Get
            Return m_password
        End Get
        Set(ByVal Value As String)
            m_password = Value
        End Set
    End Property

    Public Property Port() As Integer Implements IDatabase.Port
        Get
            Return m_port
        End Get
        Set(ByVal Value As Integer)
            m_port = Value
        End Set
    End Property

    Public Property ServerName() As String Implements IDatabase.ServerName
        Get
            Return m_serverName
        End Get
        Set(ByVal Value As String)
            m_serverName = Value
        End Set
    End Property

    Public Function TableExists(ByVal sTableName As String) As Boolean Implements IDatabase.TableExists
        Return False
    End Function

    Public Property UserName() As String Implements IDatabase.UserName
        Get
            Return m_userName
        End Get
        Set(ByVal Value As String)
            m_userName = Value
        End Set
    End Property

    ''' <summary>
    ''' With pooling on, each read of this property opens a brand-new connection that the caller
    ''' receives open and has to close. With pooling off, it returns m_connection as is, which can
    ''' be Nothing or closed.
    ''' </summary>
    Public ReadOnly Property Connection() As System.Data.IDbConnection Implements IDatabase.Connection
        Get
            If m_useConnectionPooling Then
                ' This is logged at error severity on every read in pooled mode, just before a
                ' fresh connection is opened.
                AppLogger.Logger.LogMessage(LogMessageSeverity.svError, "Derzeit wird noch keine Verbindung vorgehalten.")
                Return GetNewConnection(m_serverName, m_databaseName, m_userName, m_password)
            Else
                Return m_connection
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reports whether a usable connection exists without throwing. In pooled mode it opens and
    ''' closes a throwaway connection, so a bad server or bad credentials end up as a logged
    ''' exception and False. In non-pooled mode it only inspects the state of the held connection
    ''' and never reopens it.
    ''' </summary>
    Public ReadOnly Property Connected() As Boolean Implements IDatabase.Connected
        Get
            Dim result As Boolean = False
            If m_useConnectionPooling Then
                Try
                    ' The Using block disposes the probe connection even when ConnectedInternal or
                    ' Close throws.
                    Using conn As SqlConnection = GetNewConnection(m_serverName, m_databaseName, m_userName, m_password)
                        result = ConnectedInternal(conn)
                        conn.Close()
                    End Using
                Catch ex As Exception
                    AppLogger.Logger.LogMessage(LogMessageSeverity.svError, "Db:{0}:{1} - User:{2}: {3} ", m_databaseName, m_serverName, m_userName, ex.ToString)
                Finally

                End Try
            Else
                result = ConnectedInternal(m_connection)
            End If
            Return result
        End Get
    End Property

    Public Property UseConnectionPooling() As Boolean Implements IDatabase.UseConnectionPooling
        Get
            Return m_useConnectionPooling
        End Get
        Set(ByVal Value As Boolean)
            ' The setter logs the new value but leaves m_connection untouched, so switching to
            ' pooling does not close a connection that is already held.
            AppLogger.Logger.LogMessage(LogMessageSeverity.svInfo, "UseConnectionPooling:{0}", Value)
            m_useConnectionPooling = Value
        End Set
    End Property

    Public ReadOnly Property LastSystemError() As String Implements IDatabase.LastSystemError
        Get
            Return m_lastErrorMessage
        End Get
    End Property
#End Region

#Region "New connection"
    ''' <summary>
    ''' The resource template receives server, database, user and password as {0} through {3}, in
    ''' that order. m_port is not passed in.
    ''' </summary>
    Private Overloads Shared Function GetNewConnectionString(ByVal sServer As String, ByVal sDatabase As String, ByVal sUser As String, ByVal sPassword As String) As String
        Return String.Format(StringResources.DecodeString(1342558340), sServer, sDatabase, sUser, sPassword)
    End Function

    ''' <summary>
    ''' The connection is returned already open. If Open throws, nothing is returned and the
    ''' exception goes to the caller: Connect and Connected catch it, and RunQuerySQL and
    ''' ExecuteNonQuery wrap it in a SystemException.
    ''' </summary>
    Private Overloads Shared Function GetNewConnection(ByVal sServer As String, ByVal sDatabase As String, ByVal sUser As String, ByVal sPassword As String) As SqlConnection
        Dim conn As SqlConnection
        conn = New SqlConnection(GetNewConnectionString(sServer, sDatabase, sUser, sPassword))
        conn.Open()
        Return conn
    End Function
#End Region

#Region "Close connection"
    ''' <summary>
    ''' The parameter is ByRef so that the caller's own variable ends up as Nothing. This is how
    ''' Disconnect clears m_connection and how TestConnection drops its temporary connection.
    ''' </summary>
    Private Overloads Shared Sub CloseConnection(ByRef conn As SqlConnection)
        Try
            If Not conn Is Nothing Then
                AppLogger.Logger.LogMessage(LogMessageSeverity.svDebug, "conn.State:{0}", conn.State)
                ' Close is only called for states other than Closed or Broken. A Broken connection
                ' is not closed here; the reference is simply dropped on the next line.
                If ConnectedInternal(conn) Then
                    conn.Close()
                End If
                conn = Nothing
            Else
                AppLogger.Logger.LogMessage(LogMessageSeverity.svDebug, "conn isNothing")
            End If
        Catch e As System.Exception
            ' Exceptions from closing are logged here instead of being propagated, so Connect and
            ' Disconnect continue even when closing fails.
            AppLogger.Logger.LogMessage(LogMessageSeverity.svError, StringResources.DecodeString(1342557172), e)
        End Try
    End Sub
#End Region

#Region "Check connection"
    ''' <summary>
    ''' Returns False for Nothing, Closed and Broken, and True for every other ConnectionState, such
    ''' as Open, Connecting, Executing or Fetching.
    ''' </summary>
    Private Overloads Shared Function ConnectedInternal(ByVal conn As SqlConnection) As Boolean
        If conn Is Nothing Then
            Return False
        End If
        ' And does not short-circuit, but both comparisons are cheap reads of State, so evaluating
        ' both does no harm.
        Return conn.State <> ConnectionState.Closed And conn.State <> ConnectionState.Broken
    End Function
#End Region

#Region "Private connect routine"
    ''' <summary>
    ''' Closes whatever conn holds, checks the credentials, then opens a new connection into the
    ''' caller's variable. The result starts as SystemError, so it stays SystemError when an
    ''' exception occurs whose message matches neither credential test.
    ''' </summary>
    Private Function Connect(ByRef conn As SqlConnection) As ConnectResultEnum
        Dim res As ConnectResultEnum = ConnectResultEnum.SystemError
        CloseConnection(conn)
        ' Or does not short-circuit: all four fields are checked. For example, a password of ""
        ' returns MissingParameter without contacting the server, even if the server would accept
        ' an empty password.
        If Not (String.IsNullOrEmpty(m_serverName) Or _
                String.IsNullOrEmpty(m_databaseName) Or _
                String.IsNullOrEmpty(m_userName) Or _
                String.IsNullOrEmpty(m_password)) Then

            Try
                conn = GetNewConnection(m_serverName, m_databaseName, m_userName, m_password)
                If ConnectedInternal(conn) Then
                    res = ConnectResultEnum.Connected
                End If
            Catch gfeErr As Exception
                ' The full exception text is stored before classification, so LastSystemError
                ' holds the details whichever result is returned.
                m_lastErrorMessage = gfeErr.ToString()
                AppLogger.Logger.LogMessage(LogMessageSeverity.svError, "Db:{0}:{1} - User:{2}: {3}", m_databaseName, m_serverName, m_userName, m_lastErrorMessage)
                Dim sMessage As String = gfeErr.Message
                ' The message is lowercased and searched for two substrings taken from the
                ' resources. Either match turns the result into InvalidUserNamePassword, and any
                ' other failure keeps SystemError.
                If sMessage.ToLower().Contains(StringResources.DecodeString(1342558713)) Then
                    res = ConnectResultEnum.InvalidUserNamePassword
                ElseIf sMessage.ToLower().Contains(StringResources.DecodeString(1342558672)) Then
                    res = ConnectResultEnum.InvalidUserNamePassword
                End If
            End Try
        Else
            res = ConnectResultEnum.MissingParameter
        End If

        Return res

    End Function
#End Region

#Region "Public connect interface"
    ''' <summary>
    ''' Disconnect first closes m_connection and sets it to Nothing. The private Connect then calls
    ''' CloseConnection again, which only logs "conn isNothing", and assigns the new connection to
    ''' m_connection through ByRef.
    ''' </summary>
    Public Function Connect() As ConnectResultEnum Implements IDatabase.Connect
        Disconnect()
        Return Connect(m_connection)
    End Function

    ''' <summary>
    ''' Works on a local variable, so m_connection and the pooling setting are not involved. The
    ''' temporary connection is closed whether or not the connect succeeded, and only the result
    ''' code is returned.
    ''' </summary>
    Public Function TestConnection() As ConnectResultEnum Implements IDatabase.TestConnection
        Dim tmpConn As SqlConnection = Nothing
        Dim res As ConnectResultEnum = Connect(tmpConn)
        CloseConnection(tmpConn)
        Return res
    End Function

    Public Sub Disconnect() Implements IDatabase.Disconnect
        CloseConnection(m_connection)
    End Sub
#End Region

#Region "Run query implementations"

    ''' <summary>
    ''' Runs the query and returns a data reader.
    ''' </summary>
    ''' <param name="sSQL">The query to run.</param>
    ''' <remarks>
    ''' If connection pooling is activated creates its own Sqlconnection and DataReader thus releasing the underlying ADO connection in .NET's Connection Pool
    ''' When connection pooling is not activated then the provider's connection is used.
    ''' </remarks>
    Private Function RunQuerySQL(ByVal sSQL As String) As IDataReader
        ' In pooled mode a new connection is opened for this one query and handed to the
        ' LoggingDataReader. It is not closed in this method, so it stays open for as long as the
        ' reader uses it.
        If m_useConnectionPooling Then
            Dim dataReader As LoggingDataReader = Nothing
            Try
                AppLogger.Logger.LogMessage(LogMessageSeverity.svInfo, "RunQuery with connection pooling")
                dataReader = New LoggingDataReader
                Dim conn As SqlConnection
                conn = GetNewConnection(ServerName, DatabaseName, UserName, Password)
                dataReader.Open(sSQL, conn, m_autoCommit, True)
                Return dataReader
            Catch e As System.Exception
                AppLogger.Logger.LogMessage(LogMessageSeverity.svError, StringResources.DecodeString(1342557297), e.ToString)
                ' The original exception is logged in full, but the caller receives a new
                ' SystemException with a generic message and no inner exception.
                Throw New System.SystemException("Die Abfrage konnte nicht ausgeführt werden.")
            End Try
        Else
            ' In non-pooled mode, Connected only checks the state of m_connection, so a query is
            ' attempted only after a successful Connect.
            If Connected Then
                Dim sDataReader As SqlDataReader = Nothing
                Try
                    AppLogger.Logger.LogMessage(LogMessageSeverity.svInfo, "RunQuery without connection pooling")
                    ' The command runs on the shared m_connection and is not disposed here. While
                    ' the returned reader is open, the same connection normally cannot start
                    ' another reader unless multiple active result sets are enabled in the
                    ' connection string.
                    Dim command As SqlCommand = New SqlCommand(sSQL, m_connection)
                    If m_autoCommit Then
                        ' SequentialAccess makes columns readable only in ascending order, and a
                        ' column cannot be reread once the reader has moved past it. Callers of
                        ' RunQuerySequentialAccess have to read fields in that order.
                        sDataReader = command.ExecuteReader(CommandBehavior.SequentialAccess)
                    Else
                        sDataReader = command.ExecuteReader()
                    End If
                Catch e As System.Exception
                    AppLogger.Logger.LogMessage(LogMessageSeverity.svError, StringResources.DecodeString(1342557297), e.ToString)
                    Throw New System.SystemException("Die Abfrage konnte nicht ausgeführt werden.")
                End Try
                Return sDataReader
            Else
                AppLogger.Logger.LogMessage(LogMessageSeverity.svError, "Fehler beim Vorbereiten der Abfrage: Keine Verbindung zur Datenbank")
                ' Unlike a failed execution, a missing connection returns Nothing instead of
                ' throwing, so callers have to check for Nothing before reading.
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Maps the enum to an SQL template from the resources, formats the arguments into it and
    ''' executes it. It returns the affected row count, or -1 for an unknown enum value or, in
    ''' non-pooled mode, a missing connection.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal nonQuery As GlobalNonQueryEnum, ByVal ParamArray args() As Object) As Integer Implements IDatabase.ExecuteNonQuery
        Dim sSQLCode As String = String.Empty
        Dim intAffectedRows As Integer = -1
        If m_provideSpecialParameters Then
            'This replaces the necessary special mssql style parameters by 
            ' a normal parameter. This is necessary only in ExecuteNonQuery
            ' variant because the RunQuery variant secures the parameters 
            ' automatically in the RunXXXX Methods in QueryContainer.
            For i As Integer = 0 To args.GetUpperBound(0)
                ' Each argument is overwritten in place with its cleaned string form. A Nothing
                ' argument throws NullReferenceException here, before any SQL is built. When the
                ' caller passes an explicit array, that array itself is modified.
                args(i) = CheckParameter(args(i).ToString())
            Next
        End If
        ' Enum values without a case leave sSQLCode empty, which the next check catches.
        Select Case nonQuery
            Case GlobalNonQueryEnum.RemoveLock01
                sSQLCode = StringResources.DecodeString(1342558618)

            Case GlobalNonQueryEnum.RemoveLock02
                sSQLCode = StringResources.DecodeString(1342558769)

            Case GlobalNonQueryEnum.AddLock01
                sSQLCode = StringResources.DecodeString(1342558938)

            Case GlobalNonQueryEnum.AddLock02
                sSQLCode = StringResources.DecodeString(1342559087)

            Case GlobalNonQueryEnum.SetSessionDetails01
                sSQLCode = StringResources.DecodeString(1342559204)

            Case GlobalNonQueryEnum.UpdateUserEmail01
                sSQLCode = StringResources.DecodeString(1342559137)

            Case GlobalNonQueryEnum.UpdateWidthHeight
                sSQLCode = StringResources.DecodeString(1342557384)
        End Select


        If String.IsNullOrEmpty(sSQLCode) Then
            AppLogger.Logger.LogMessage(LogMessageSeverity.svError, "unknown nonquery ({0}) requested", nonQuery.ToString)
            Return -1
        End If
        ' Placeholders such as {0} are filled from args in order. A template that references more
        ' placeholders than there are arguments throws FormatException here, outside any Try.
        sSQLCode = String.Format(sSQLCode, args)
        ' The elapsed time covers opening the connection as well as executing the statement.
        Dim sw As Stopwatch = Stopwatch.StartNew
        If m_useConnectionPooling Then
            Try
                AppLogger.Logger.LogMessage(LogMessageSeverity.svDebug, "ExecuteNonQuery with connection pooling")
                ' Both the command and the per-call connection are disposed by Using, so nothing
                ' stays open after the statement finishes.
                Using conn As SqlConnection = GetNewConnection(ServerName, DatabaseName, UserName, Password)
                    Using command As SqlCommand = New SqlCommand(sSQLCode, conn)
                        intAffectedRows = command.ExecuteNonQuery()
                    End Using
                    conn.Close()
                End Using
            Catch e As System.Exception
                AppLogger.Logger.LogMessage(LogMessageSeverity.svError, StringResources.DecodeString(1342557523), e.ToString)
                Throw New System.SystemException("Die Abfrage konnte nicht ausgeführt werden.")
            End Try
        Else
            ' Without a connection, only an error is logged. intAffectedRows stays -1 and
            ' execution continues to the timing log and the return.
            If Connected Then
                Try
                    Using command As SqlCommand = New SqlCommand(sSQLCode, m_connection)
                        intAffectedRows = command.ExecuteNonQuery()
                    End Using
                Catch e As System.Exception
                    AppLogger.Logger.LogMessage(LogMessageSeverity.svError, StringResources.DecodeString(1342557523), e.ToString)
                    Throw New System.SystemException("Die Abfrage konnte nicht ausgeführt werden.")
                End Try
            Else
                AppLogger.Logger.LogMessage(LogMessageSeverity.svError, "Fehler beim Vorbereiten der Abfrage: Keine Verbindung zur Datenbank")
            End If
        End If

        ' Logged even when no statement ran. In that case the row count shows -1.
        AppLogger.Logger.LogMessage(LogMessageSeverity.svInfo, String.Format("ExecuteNonQuery ({0}ms, {1} Zeile(n))", sw.ElapsedMilliseconds.ToString, intAffectedRows))
        Return intAffectedRows
    End Function


    ''' <summary>
    ''' Passes raw SQL straight through. Unlike the enum-based overload, no CheckParameter cleaning
    ''' and no String.Format take place.
    ''' </summary>
    Public Function RunQuery(ByVal sSQL As String) As IDataReader Implements IDatabase.RunQuery
        Return RunQuerySQL(sSQL)
    End Function

    ''' <summary>
    ''' Replaces every occurrence of one resource-held string with another. Only the enum-based
    ''' RunQuery and ExecuteNonQuery apply it, to each formatting argument.
    ''' </summary>
    Private Function CheckParameter(ByVal s As String) As String
        Return s.Replace(StringResources.DecodeString(1342557605), StringResources.DecodeString(1342557613))
    End Function

    ''' <summary>
    ''' Same pipeline as ExecuteNonQuery: clean the arguments, pick a template by enum, format, then
    ''' run through RunQuerySQL. It returns a reader, or Nothing for an unknown enum value or a
    ''' missing connection in non-pooled mode.
    ''' </summary>
    Public Function RunQuery(ByVal query As GlobalQueryEnum, ByVal ParamArray args() As Object) As IDataReader Implements IDatabase.RunQuery
        Dim sSQLCode As String = String.Empty
        Dim dr As IDataReader = Nothing

        If m_provideSpecialParameters Then
            'This replaces the necessary special mssql style parameters by 
            ' a normal parameter for RunQuery method calls
            For i As Integer = 0 To args.GetUpperBound(0)
                ' Each argument becomes a String here, so any format specifier in a template, such
                ' as {0:N2}, is applied to the string and not to the original number.
                args(i) = CheckParameter(args(i).ToString())
            Next
        End If

        ' Each case only selects a template. Values with no case leave sSQLCode empty, and the
        ' method then returns Nothing.
        Select Case query
            'Folder queries
            Case GlobalQueryEnum.GetFoldersQuery01
                sSQLCode = StringResources.DecodeString(1342557590)

            Case GlobalQueryEnum.GetFoldersQuery02
                sSQLCode = StringResources.DecodeString(1342559297)

            Case GlobalQueryEnum.GetFolderQuery01
                sSQLCode = StringResources.DecodeString(1342557878)

            Case GlobalQueryEnum.GetFolderQuery02
                sSQLCode = StringResources.DecodeString(1342559662)

            Case GlobalQueryEnum.GetChildIdsQuery01
                sSQLCode = StringResources.DecodeString(1342558008)

            Case GlobalQueryEnum.GetChildIdsQuery02
                sSQLCode = StringResources.DecodeString(1342558191)

            Case GlobalQueryEnum.GetChildIdsQuery03
                sSQLCode = StringResources.DecodeString(1342558086)

                'Document queries
            Case GlobalQueryEnum.GetDocumentsQuery01
                sSQLCode = StringResources.DecodeString(1342560245)

            Case GlobalQueryEnum.GetDocumentsQuery02
                sSQLCode = StringResources.DecodeString(1342564483)

            Case GlobalQueryEnum.GetDocumentQuery01
                sSQLCode = StringResources.DecodeString(1342565240)

            Case GlobalQueryEnum.GetDocumentQuery02
                sSQLCode = StringResources.DecodeString(1342565397)

            Case GlobalQueryEnum.GetPageCount
                sSQLCode = StringResources.DecodeString(1342554868)

            Case GlobalQueryEnum.GetPageNrQuery
                sSQLCode = StringResources.DecodeString(1342554789)

            Case GlobalQueryEnum.GetPageIdQuery
                sSQLCode = StringResources.DecodeString(1342554996)

            Case GlobalQueryEnum.GetPageIdsQuery
                sSQLCode = StringResources.DecodeString(1342555122)

            Case GlobalQueryEnum.GetDocumentIdQuery
                sSQLCode = StringResources.DecodeString(1342555025)

            Case GlobalQueryEnum.GetPageContentQuery01
                sSQLCode = StringResources.DecodeString(1342566112)

            Case GlobalQueryEnum.GetPageContentQuery02
                sSQLCode = StringResources.DecodeString(1342566056)

            Case GlobalQueryEnum.GetPageContentQuery03
                sSQLCode = StringResources.DecodeString(1342566238)

            Case GlobalQueryEnum.GetPageMetaData
                sSQLCode = StringResources.DecodeString(1342555326)

            Case GlobalQueryEnum.GetVirtualPathQuery
                sSQLCode = StringResources.DecodeString(1342555608)

            Case GlobalQueryEnum.VirtualPathIdQuery
                sSQLCode = StringResources.DecodeString(1342555521)

            Case GlobalQueryEnum.GetImageInfoQuery
                sSQLCode = StringResources.DecodeString(1342555702)

            Case GlobalQueryEnum.UsersQuery01
                sSQLCode = StringResources.DecodeString(1342566373)

            Case GlobalQueryEnum.UsersQuery02
                sSQLCode = StringResources.DecodeString(1342562369)

            Case GlobalQueryEnum.LicenseInformationQuery01
                sSQLCode = StringResources.DecodeString(1342562506)

            Case GlobalQueryEnum.LicenseInformationQuery02
                sSQLCode = StringResources.DecodeString(1342562456)

            Case GlobalQueryEnum.LicenseInformationQuery03
                sSQLCode = StringResources.DecodeString(1342562664)

            Case GlobalQueryEnum.AccessRightsQuery01
                sSQLCode = StringResources.DecodeString(1342562611)

            Case GlobalQueryEnum.HasLoginRightsQuery
                sSQLCode = StringResources.DecodeString(1342562841)

            Case GlobalQueryEnum.LicenseInformationQuery04
                sSQLCode = StringResources.DecodeString(1342563027)

            Case GlobalQueryEnum.LicenseInformationQuery05
                sSQLCode = StringResources.DecodeString(1342563000)

            Case GlobalQueryEnum.LicenseInformationQuery06
                sSQLCode = StringResources.DecodeString(1342562958)

            Case GlobalQueryEnum.LicenseInformationQuery07
                sSQLCode = StringResources.DecodeString(1342563152)

            Case GlobalQueryEnum.LicenseInformationQuery08
                sSQLCode = StringResources.DecodeString(1342563117)

            Case GlobalQueryEnum.DocumentQuery01
                sSQLCode = StringResources.DecodeString(1342556022)

            Case GlobalQueryEnum.ItemTypeQuery
                sSQLCode = StringResources.DecodeString(1342555977)

            Case GlobalQueryEnum.ThumbsQuery01
                sSQLCode = StringResources.DecodeString(1342563291)

            Case GlobalQueryEnum.ThumbsQuery02
                sSQLCode = StringResources.DecodeString(1342563229)

            Case GlobalQueryEnum.LayoutQuery01
                sSQLCode = StringResources.DecodeString(1342563393)

            Case GlobalQueryEnum.WebSessionQuery01
                sSQLCode = StringResources.DecodeString(1342563354)

            Case GlobalQueryEnum.GetUsersQuery01
                sSQLCode = StringResources.DecodeString(1342563536)

            Case GlobalQueryEnum.GetUserGroups01
                sSQLCode = StringResources.DecodeString(1342563519)

            Case GlobalQueryEnum.GetUserGroups02
                sSQLCode = StringResources.DecodeString(1342556109)

            Case GlobalQueryEnum.GetUserGroups03
                sSQLCode = StringResources.DecodeString(1342563681)

            Case GlobalQueryEnum.GetInfoDocumentCount
                sSQLCode = StringResources.DecodeString(1342560353)

            Case GlobalQueryEnum.GetInfoFolderCount
                sSQLCode = StringResources.DecodeString(1342563645)

            Case GlobalQueryEnum.GetInfoPageCount
                sSQLCode = StringResources.DecodeString(1342560460)

        End Select
        ' An unknown query is logged and Nothing is returned without touching any connection.
        If String.IsNullOrEmpty(sSQLCode) Then
            AppLogger.Logger.LogMessage(LogMessageSeverity.svError, "unknown query ({0}) requested", query.ToString)
        Else
            Dim sw As Stopwatch = Stopwatch.StartNew
            ' The elapsed time ends when the reader is returned, so it covers execution up to the
            ' first result and not the time the caller spends reading rows.
            dr = RunQuerySQL(String.Format(sSQLCode, args))
            AppLogger.Logger.LogMessage(LogMessageSeverity.svInfo, String.Format("RunQuery ({0}ms)", sw.ElapsedMilliseconds.ToString))
        End If
        Return dr
    End Function

    ''' <summary>
    ''' The flag is instance state, so any query running on this instance while it is set also uses
    ''' sequential access. Finally resets it to False even when RunQuery throws. It resets to False
    ''' and not to the previous value.
    ''' </summary>
    Public Function RunQuerySequentialAccess(ByVal query As GlobalQueryEnum, ByVal ParamArray args() As Object) As IDataReader Implements IDatabase.RunQuerySequentialAccess
        m_autoCommit = True
        Dim dataReader As IDataReader = Nothing
        Try
            dataReader = RunQuery(query, args)
        Finally
            m_autoCommit = False
        End Try
        Return dataReader
    End Function

    ''' <summary>
    ''' Only constructs an ArchiveSearch for the given archive; no connection is opened here.
    ''' </summary>
    Public Function RequestSearchInstance(ByVal archive As Archive) As Object Implements IDatabase.RequestSearchInstance
        Return New ArchiveSearch(archive)
    End Function

#End Region

    ''' <summary>
    ''' Calls Connected, which in pooled mode opens and closes a full connection each time ToString
    ''' runs.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Connected Then
            Return String.Format("{0}@{1}", m_databaseName, m_serverName)
        Else
            Return "Es besteht keine Verbindung zu einer Datenbank."
        End If
    End Function

    ''' <summary>
    ''' Legt eine Instanz zur Verwendung eines aborbaren Kontexts an.
    ''' </summary>
    Partial Private NotInheritable Class LoggingDataReader
        Implements System.Data.IDataReader

        ''' <summary>
        ''' Connection, auto-commit flag and call marker are held for this reader instance and are
        ''' set outside the members shown here.
        ''' </summary>
        Private m_connection As SqlConnection
        Private m_autoCommit As Boolean
        Private m_hasBeenCalled As Boolean
        ''' <summary>
        ''' The wrapped SqlDataReader. Close and Read check it for Nothing, but every other member
        ''' dereferences it directly and throws NullReferenceException when no reader has been
        ''' opened.
        ''' </summary>
        Private m_dr As SqlDataReader

        ''' <summary>
        ''' DataReader Object.
        ''' </summary>
        Sub New()
            'nop
        End Sub

        ''' <summary>
        ''' Closes Instance
        ''' </summary>
        Public Sub Close() Implements System.Data.IDataReader.Close
            ' Only the inner SqlDataReader is closed here. The connection held in m_connection is
            ' not closed by this method.
            If m_dr Is Nothing Then
                AppLogger.Logger.LogMessage(LogMessageSeverity.svError, "SqlDataReader ist nicht geöffnet!")
            Else
                m_dr.Close()
            End If
        End Sub

        ''' <summary>
        ''' Liefert Tiefe
        ''' </summary>
        Public ReadOnly Property Depth() As Integer Implements System.Data.IDataReader.Depth
            Get
                Return m_dr.Depth
            End Get
        End Property

        ''' <summary>
        ''' Liefert Schema Table bezogen auf Instance
        ''' </summary>
        Public Function GetSchemaTable() As System.Data.DataTable Implements System.Data.IDataReader.GetSchemaTable
            Return m_dr.GetSchemaTable
        End Function

        ''' <summary>
        ''' Liefert ob Datareader geschlossen ist.
        ''' </summary>
        Public ReadOnly Property IsClosed() As Boolean Implements System.Data.IDataReader.IsClosed
            Get
                Return m_dr.IsClosed
            End Get
        End Property

        ''' <summary>
        ''' Liefert ob naechstes resultat existiert
        ''' </summary>
        Public Function NextResult() As Boolean Implements System.Data.IDataReader.NextResult
            Return m_dr.NextResult
        End Function

        ''' <summary>
        ''' Liest naechste Reihe
        ''' </summary>
        Public Function Read() As Boolean Implements System.Data.IDataReader.Read
            ' Returning False when no reader exists lets a typical While Read() loop end at once
            ' instead of throwing.
            If m_dr Is Nothing Then
                AppLogger.Logger.LogMessage(LogMessageSeverity.svError, "SqlDataReader ist nicht geöffnet!")
                Return False
            End If
            Return m_dr.Read()
        End Function

        ''' <summary>
        ''' Liefert Anzahl Zeilen
        ''' </summary>
        Public ReadOnly Property RecordsAffected() As Integer Implements System.Data.IDataReader.RecordsAffected
            Get
                Return m_dr.RecordsAffected
            End Get
        End Property

        ''' <summary>
        ''' Liefert Anzahl Felder
        ''' </summary>
        Public ReadOnly Property FieldCount() As Integer Implements System.Data.IDataRecord.FieldCount
            Get
                Return m_dr.FieldCount
            End Get
        End Property

        ''' <summary>
        ''' Liefert Boolean Wert
        ''' </summary>
        ''' <param name="i">Index</param>
        Public Function GetBoolean(ByVal i As Integer) As Boolean Implements System.Data.IDataRecord.GetBoolean
            Return m_dr.GetBoolean(i)
        End Function

        ''' <summary>
        ''' Liefert Byte Wert
        ''' </summary>
        ''' <param name="i">Index</param>
        Public Function GetByte(ByVal i As Integer) As Byte Implements System.Data.IDataRecord.GetByte
            Return m_dr.GetByte(i)
        End Function

        ''' <summary>
        ''' Liefert Byte Array
        ''' </summary>
        ''' <param name="i">Index</param>
        ''' <param name="fieldOffset">Field Offset</param>
        ''' <param name="buffer">Buffer Array</param>
        ''' <param name="bufferoffset">Buffer Offset</param>
        ''' <param name="length">length</param>
        Public Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements System.Data.IDataRecord.GetBytes
            ' Passed straight through. As with any SqlDataReader, a Nothing buffer returns the
            ' field's total length in bytes instead of copying data.
            Return m_dr.GetBytes(i, fieldOffset, buffer, bufferoffset, length)
        End Function

        ''' <summary>
        ''' Liefert Char Wert
        ''' </summary>
        ''' <param name="i">Index</param>
        Public Function GetChar(ByVal i As Integer) As Char Implements System.Data.IDataRecord.GetChar
            ' Copies one character from offset 0 of the field into a one-element buffer. For a
            ' field holding "Abc" the result is "A". For an empty field nothing is copied and the
            ' default Char, Chr(0), is returned.
            Dim buffer(0) As Char
            m_dr.GetChars(i, 0, buffer, 0, 1)
            Return buffer(0)
        End Function

        ''' <summary>
        ''' Liefert Char Array
        ''' </summary>
        ''' <param name="i">Index</param>
        ''' <param name="fieldoffset">Field Offset</param>
        ''' <param name="buffer">Buffer Array</param>
        ''' <param name="bufferoffset">Buffer Offset</param>
        ''' <param name="length">length</param>
        Public Function GetChars(ByVal i As Integer, ByVal fieldoffset As Long, ByVal buffer() As Char, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements System.Data.IDataRecord.GetChars
            Return m_dr.GetChars(i, fieldoffset, buffer, bufferoffset, length)
        End Function

        ''' <summary>
        ''' Liefert Field bezogen auf Index
        ''' </summary>
        ''' <param name="i">Index</param>
        Public Function GetData(ByVal i As Integer) As System.Data.IDataReader Implements System.Data.IDataRecord.GetData
            Return m_dr.GetData(i)
        End Function

        ''' <summary>
        ''' Liefert Name des Datentypes bezogen auf Index
        ''' </summary>
        ''' <param name="i">Index</param>
        Public Function GetDataTypeName(ByVal i As Integer) As String Implements System.Data.IDataRecord.GetDataTypeName
            Return m_dr.GetDataTypeName(i)
        End Function

        ''' <summary>
        ''' Liefert DateTime Wert
        ''' </summary>
        ''' <param name="i">Index</param>
        Public Function GetDateTime(ByVal i As Integer) As Date Implements System.Data.IDataRecord.GetDateTime
            Return m_dr.GetDateTime(i)
        End Function

        ''' <summary>
        ''' Liefert Decimal Wert
        ''' </summary>
        ''' <param name="i">Index</param>
        Public Function GetDecimal(ByVal i As Integer) As Decimal Implements System.Data.IDataRecord.GetDecimal
            Return m_dr.GetDecimal(i)
        End Function

        ''' <summary>
        ''' Liefert Double Wert
        ''' </summary>
        ''' <param name="i">Index</param>
        Public Function GetDouble(ByVal i As Integer) As Double Implements System.Data.IDataRecord.GetDouble
            Return m_dr.GetDouble(i)
        End Function

        ''' <summary>
        ''' Liefert Feldtyp bezogen auf Index
        ''' </summary>
        ''' <param name="i">Index</param>
        Public Function GetFieldType(ByVal i As Integer) As System.Type Implements System.Data.IDataRecord.GetFieldType
            Return m_dr.GetFieldType(i)
        End Function

        ''' <summary>
        ''' Liefert Float Wert
        ''' </summary>
        ''' <param name="i">Index</param>
        Public Function GetFloat(ByVal i As Integer) As Single Implements System.Data.IDataRecord.GetFloat
            Return m_dr.GetFloat(i)
        End Function

        ''' <summary>
        ''' Liefert Guid Bezogen auf Index
        ''' </summary>
        ''' <param name="i">Index</param>
        Public Function GetGuid(ByVal i As Integer) As System.Guid Implements System.Data.IDataRecord.GetGuid
            Return m_dr.GetGuid(i)
        End Function

        ''' <summary>
        ''' Liefert Int16 Bezogen auf Index
        ''' </summary>
        ''' <param name="i">Index</param>
        Public Function GetInt16(ByVal i As Integer) As Short Implements System.Data.IDataRecord.GetInt16
            Return m_dr.GetInt16(i)
        End Function

        ''' <summary>
        ''' Liefert Int32 Bezogen auf Index
        ''' </summary>
        ''' <param name="i">Index</param>
        Public Function GetInt32(ByVal i As Integer) As Integer Implements System.Data.IDataRecord.GetInt32
            Return m_dr.GetInt32(i)
        End Function

        ''' <summary>
        ''' Liefert Int64 Bezogen auf Index
        ''' </summary>
        ''' <param name="i">Index</param>
        Public Function GetInt64(ByVal i As Integer) As Long Implements System.Data.IDataRecord.GetInt64
            Return m_dr.GetInt64(i)
        End Function

        ''' <summary>
        ''' Liefert Name bezogen auf Index
        ''' </summary>
        ''' <param name="i">Index</param>
        Public Function GetName(ByVal i As Integer) As String Implements System.Data.IDataRecord.GetName
            Return m_dr.GetName(i)
        End Function

        ''' <summary>
        ''' Liefert Index
        ''' </summary>
        ''' <param name="name">Name</param>
        Public Function GetOrdinal(ByVal name As String) As Integer Implements System.Data.IDataRecord.GetOrdinal
            Return m_dr.GetOrdinal(name)
        End Function

        ''' <summary>
        ''' Liefert String Wert
        ''' </summary>
        ''' <param name="i">Index</param>
        Public Function GetString(ByVal i As Integer) As String Implements System.Data.IDataRecord.GetString
            Return m_dr.GetString(i)
        End Function

        ''' <summary>
        ''' Liefert Wert bezogen auf Index
        ''' </summary>
        ''' <param name="i">Index</param>
        Public Function GetValue(ByVal i As Integer) As Object Implements System.Data.IDataRecord.GetValue
            Return m_dr.GetValue(i)
        End Function

        ''' <summary>
        ''' Uebertraegt Werte in Array
        ''' </summary>
        ''' <param name="values">Array bereich geuebeltragen wird</param>
        Public Function GetValues(ByVal values() As Object) As Integer Implements System.Data.IDataRecord.GetValues
            Return m_dr.GetValues(values)
        End Function

        ''' <summary>
        ''' Liefert ob Feld mit Index null
        ''' </summary>
        ''' <param name="i">Feldindex</param>
        Public Function IsDBNull(ByVal i As Integer) As Boolean Implements System.Data.IDataRecord.IsDBNull
            Return m_dr.IsDBNull(i)
        End Function

        ''' <summary>
        ''' Liefert Wert bezogen auf Index
        ''' </summary>
        ''' <param name="i">Index</param>
        Default Public ReadOnly Property Item(ByVal i As Integer) As Object Implements System.Data.IDataRecord.Item
            Get
                Return m_dr.Item(i)
            End Get
        End Property

        ''' <summary>
        ''' Liefert Wert bezogen auf Name
        ''' </summary>
        ''' <param name="name">Name des Feldes</param>
        Default Public ReadOnly Property Item(ByVal name As String) As Object Implements System.Data.IDataRecord.Item
            Get
                Return m_dr.Item(name)
            End Get
        End Property

        ''' <summary>
        ''' Zerstoert Instanz
        ''' </summary>
        Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
            ' Delegates to the Dispose(Boolean) overload with True, then suppresses finalization
            ' so the object is not finalized again.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Class
