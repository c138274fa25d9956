Imports System.Runtime.InteropServices
Imports TelvoTra.Data

''' <summary>
''' AccessData class - Abstracts 2000 access Database 
''' </summary>
<ComVisible(False)> _
Public Class AccessData
    Implements IDatabase

    ''' <summary>
    ''' When this is True, the Connection property opens a new connection on every read instead of
    ''' returning m_Connection. It defaults to False, so by default Connection hands out the shared
    ''' m_Connection.
    ''' </summary>
    Private m_bDatabaseFossil As Boolean

    ''' <summary>
    ''' The one long-lived connection. Connect opens it and Disconnect closes it. Connected checks
    ''' its state, and OpenReader and ExecuteNonQuery run every command on it.
    ''' </summary>
    Private m_Connection As System.Data.OleDb.OleDbConnection
    Private m_ConnectionTimeout As Int32
    Private m_ServerName As String
    ''' <summary>
    ''' The database file path, inserted as the Data Source of the connection string. An empty value
    ''' makes the instance OpenConnection return MissingParameter without trying to open anything.
    ''' </summary>
    Private m_sDatabaseName As String
    Private m_sUserName As String
    ''' <summary>
    ''' A password that is Nothing or empty leaves the password keyword out of the connection string
    ''' entirely.
    ''' </summary>
    Private m_sPassword As String
    ''' <summary>
    ''' RunQuerySequentialAccess sets this to True only for the length of its call, so that
    ''' OpenReader opens its reader with CommandBehavior.SequentialAccess. It is per instance, so
    ''' every query running on this object during that call sees it too.
    ''' </summary>
    Private m_bStreamlineIsActive As Boolean
    ''' <summary>
    ''' True by default. While it is set, every argument passed to the enum-based RunQuery and to
    ''' ExecuteNonQuery is converted with ToString and passed through JetKeyPath before being
    ''' formatted into SQL.
    ''' </summary>
    Private m_bConvertJetKeys As Boolean = True

    ''' <summary>
    ''' Holds the full ex.ToString() of the most recent failed open. A later successful open does
    ''' not clear it, so it can describe an earlier failure.
    ''' </summary>
    Private sLastSystemError As String = String.Empty

    ''' <summary>
    ''' The new value is only used by the next Connect or TestConnection. Changing it does not
    ''' affect a connection that is already open.
    ''' </summary>
    Public Property DatabaseName() As String Implements IDatabase.DatabaseName
        Get
            Return m_sDatabaseName
        End Get
        Set(ByVal Value As String)
            m_sDatabaseName = Value
        End Set
    End Property

    Public Property Password() As String Implements IDatabase.Password
        Get
            Return m_sPassword
        End Get
        Set(ByVal Value As String)
            m_sPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Always reads 0, and any assigned value is discarded. The connection string has no port
    ''' keyword.
    ''' </summary>
    Public Property Port() As Integer Implements IDatabase.Port
        Get
            Return 0
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' This property should return a String type, ServerName of the database
    ''' </summary>
    Public Property ServerName() As String Implements IDatabase.ServerName
        Get
            Return String.Empty
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' This property should return a boolean data type, based on the existance of the passed table
    ''' </summary>
    Public Function TableExists(ByVal sTableName As String) As Boolean Implements IDatabase.TableExists
        ' Returns False for any table name, including names of tables that exist, so callers
        ' cannot use it to probe the schema here.
        Return False
    End Function

    Public Property UserName() As String Implements IDatabase.UserName
        Get
            ' Always returns "Admin", and assignments are ignored. The connection string built
            ' below carries no user id, only the optional password.
            Return "Admin"
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public ReadOnly Property Connection() As System.Data.IDbConnection Implements IDatabase.Connection
        Get
            ' In the fossil branch, each read of this property creates and opens its own
            ' connection, and the caller must close it. In the other branch the shared
            ' m_Connection is returned as is, which is Nothing or closed until Connect succeeds.
            If m_bDatabaseFossil Then
                AppLogger.Logger.LogMessage(1, "Connection failed: Database has no attached dbfossil.")
                ' Any exception from opening the connection is not caught here, so it reaches
                ' whoever read the property.
                Return OpenConnection(m_sDatabaseName, m_sPassword)
            Else
                Return m_Connection
            End If
        End Get
    End Property

    Public ReadOnly Property Connected() As Boolean Implements IDatabase.Connected
        Get
            ' True only when m_Connection exists and its state is neither Closed nor Broken. Every
            ' other state, such as Open, Connecting, Executing or Fetching, counts as connected.
            Return ConnectionOK(m_Connection)
        End Get
    End Property

    ''' <summary>
    ''' This property should as well be implemented from the interface
    '''  Just return false, accesss database does not support this feature
    ''' </summary>
    Public Property UseConnectionPooling() As Boolean Implements IDatabase.UseConnectionPooling
        Get
            ' Reading always gives False. Assigning any value, even False, throws, so shared setup
            ' code that sets this property must skip this class.
            Return False
        End Get
        Set(ByVal value As Boolean)
            Throw New NotSupportedException("Connection pooling settings not supported.")
        End Set
    End Property

    ''' <summary>
    ''' This property must be set for the last system error
    ''' when a connection fails
    ''' </summary>
    Public ReadOnly Property LastSystemError() As String Implements IDatabase.LastSystemError
        Get
            ' Set only by the instance OpenConnection when opening throws. Failures in queries are
            ' logged but never stored here.
            Return sLastSystemError
        End Get
    End Property

    ''' <summary>
    ''' Builds the OLE DB connection string from its two arguments. Example: ("C:\db\a.accdb", "")
    ''' gives Provider=Microsoft.ACE.OLEDB.12.0;Data Source=C:\db\a.accdb;Mode=ReadWrite;Extended
    ''' Properties="". A non-empty password adds a Jet OLEDB:Database Password clause before Data
    ''' Source. Both values are inserted as they are.
    ''' </summary>
    Private Shared Function BuildConnectionString(ByVal sDatabaseName As String, ByVal sPassword As String) As String
        Dim result As String

        If (String.IsNullOrEmpty(sPassword)) Then
            result = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Mode=ReadWrite;Extended Properties=""""", sDatabaseName)
        Else
            result = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Jet OLEDB:Database Password={1};Data Source={0};Mode=ReadWrite;Extended Properties=""""", sDatabaseName, sPassword)
        End If

        Return result
    End Function

    Private Shared Function BuildConnectionString(ByVal sDatabaseName As String) As String
        ' Delegates with an empty password, so it always produces the form with no password
        ' clause.
        Return BuildConnectionString(sDatabaseName, String.Empty)
    End Function

    ''' <summary>
    ''' Opens an OleDb connection to access a database
    ''' </summary>
    ''' <param name="sDatabaseName">Database file</param>
    ''' <param name="sPassword">Password</param>
    ''' <returns>Open connection</returns>
    ''' <remarks></remarks>
    Private Shared Function OpenConnection(ByVal sDatabaseName As String, ByVal sPassword As String) As System.Data.OleDb.OleDbConnection
        ' The new connection belongs to the caller of this function, who must close it. If Open
        ' throws, the exception propagates and the unopened object is never returned.
        Dim con As New System.Data.OleDb.OleDbConnection(BuildConnectionString(sDatabaseName, sPassword))
        con.Open()
        Return con
    End Function

    ''' <summary>
    ''' Closes the connection only when ConnectionOK reports it usable. Passing Nothing just logs at
    ''' level 3, and any exception from Close is logged at level 1 and swallowed. The argument is
    ''' ByRef, but it is never reassigned, so the caller keeps a reference to the now-closed object.
    ''' </summary>
    Private Shared Sub CloseConnection(ByRef oleDbConnection As System.Data.OleDb.OleDbConnection)
        Try
            If oleDbConnection IsNot Nothing Then
                AppLogger.Logger.LogMessage(3, "CloseConnection({0}). ", oleDbConnection.State)
                If ConnectionOK(oleDbConnection) Then
                    oleDbConnection.Close()
                End If
            Else
                AppLogger.Logger.LogMessage(3, "Attempt to close OleDbConnection - null connection object passed.")
            End If
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "Exception closing OleDbConnection: {0}.", ex)
        End Try
    End Sub

    Private Shared Function ConnectionOK(ByVal oleDbConnection As System.Data.OleDb.OleDbConnection) As Boolean
        Dim result As Boolean = False
        ' OrElse stops at Nothing before State is read, so the plain Or inside cannot dereference
        ' a null connection. Example: State Open gives True, and State Broken gives False.
        If oleDbConnection Is Nothing OrElse (oleDbConnection.State = ConnectionState.Closed Or oleDbConnection.State = ConnectionState.Broken) Then
            result = False
        Else
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Closes whatever connection the caller passes, then replaces it with a newly opened one
    ''' through ByRef. The result starts as SystemError and only becomes Connected when the new
    ''' connection passes ConnectionOK. A missing database name returns MissingParameter. A thrown
    ''' exception records LastSystemError, logs the failure and leaves the caller's variable
    ''' pointing at the old, closed object.
    ''' </summary>
    Private Function OpenConnection(ByRef oleDbConnection As System.Data.OleDb.OleDbConnection) As ConnectResultEnum
        Dim result As ConnectResultEnum = ConnectResultEnum.SystemError
        CloseConnection(oleDbConnection)  'close the connection if it's possible
        If String.IsNullOrEmpty(m_sDatabaseName) Then
            result = ConnectResultEnum.MissingParameter
        Else
            Try
                ' If this call throws, the assignment never happens, which is why the old object
                ' survives in the catch path.
                oleDbConnection = OpenConnection(m_sDatabaseName, m_sPassword)
                If ConnectionOK(oleDbConnection) Then
                    result = ConnectResultEnum.Connected
                End If
            Catch ex As Exception
                sLastSystemError = ex.ToString
                AppLogger.Logger.LogMessage(1, "Database {0} open failed. {1}.", m_sDatabaseName, sLastSystemError)
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Connects to given database.
    ''' </summary>
    ''' <returns>Success.</returns>
    ''' <remarks></remarks>
    Public Function Connect() As ConnectResultEnum Implements TelvoTra.Data.IDatabase.Connect
        ' Disconnect closes m_Connection first. OpenConnection then calls CloseConnection on the
        ' same object again, which does nothing because ConnectionOK is already False, and finally
        ' stores the new connection into m_Connection through ByRef.
        Disconnect()  'close the connection if it's possible
        Return OpenConnection(m_Connection)
    End Function

    ''' <summary>
    ''' Checks that current login data gives access to given db.
    ''' Database connection is closed at end.
    ''' </summary>
    ''' <returns></returns>
    Public Function TestConnection() As ConnectResultEnum Implements IDatabase.TestConnection
        ' Uses a local variable, so m_Connection and Connected are untouched. The test connection
        ' is closed whatever the result, and LastSystemError is set if the open failed.
        Dim oleDbConnection As System.Data.OleDb.OleDbConnection = Nothing
        Dim result As ConnectResultEnum = OpenConnection(oleDbConnection)
        CloseConnection(oleDbConnection)
        Return result
    End Function

    ''' <summary>
    ''' Close connection to currently open database.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Disconnect() Implements IDatabase.Disconnect
        ' m_Connection keeps referring to the closed object, so Connected becomes False and a
        ' later Connect replaces it.
        CloseConnection(m_Connection)
    End Sub

    Private Function OpenReader(ByVal sSQL As String) As System.Data.IDataReader
        ' When nothing is connected, the method logs and returns Nothing instead of throwing, so
        ' every caller of RunQuery must check for Nothing.
        If Connected Then
            Dim reader As System.Data.OleDb.OleDbDataReader = Nothing
            Try
                AppLogger.Logger.LogMessage(2, "RunQuery")
                Dim command As New System.Data.OleDb.OleDbCommand(sSQL, m_Connection)
                ' With SequentialAccess, the caller must read columns in ascending ordinal order,
                ' and each column can be read only once per row.
                If m_bStreamlineIsActive Then
                    reader = command.ExecuteReader(CommandBehavior.SequentialAccess)
                Else
                    reader = command.ExecuteReader()
                End If
            Catch ex As Exception
                AppLogger.Logger.LogMessage(1, "Failed to execute query: {0}.", ex.ToString)
                ' The original exception is only logged. Callers receive a generic SystemException
                ' whose message is "Failure.", with no inner exception.
                Throw New SystemException("Failure.")
            End Try
            ' The reader stays open on m_Connection, and the caller is responsible for closing it.
            Return reader
        Else
            AppLogger.Logger.LogMessage(1, "Failed to open reader... No database connected.")
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the number of rows affected, or -1 when the query value has no SQL or nothing is
    ''' connected. The lock, session and email values throw NotImplementedException before anything
    ''' runs. UpdateWidthHeight is the only value with SQL here, and any other value is logged as
    ''' filtered.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal nonQuery As GlobalNonQueryEnum, ByVal ParamArray args() As [Object]) As Integer Implements IDatabase.ExecuteNonQuery
        Dim nonQueryString As String = String.Empty
        Dim recordsAffected As Integer = -1
        'special conversion of keys to respect at MS Jet database this form for same entries
        If m_bConvertJetKeys Then
            ' An empty ParamArray has an upper bound of -1, so the loop does not run. A Nothing
            ' element makes ToString throw. When the caller passed an explicit array, that same
            ' array is changed in place.
            For i As Integer = 0 To args.GetUpperBound(0)
                args(i) = JetKeyPath(args(i).ToString)
            Next
        End If
        Select Case nonQuery
            Case GlobalNonQueryEnum.RemoveLock01
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalNonQueryEnum.RemoveLock02
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalNonQueryEnum.AddLock01
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalNonQueryEnum.AddLock02
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalNonQueryEnum.SetSessionDetails01
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalNonQueryEnum.UpdateUserEmail01
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalNonQueryEnum.UpdateWidthHeight
                ' Example: arguments (800, 600, 42) give UPDATE Images SET Width = 800, Height =
                ' 600 where (ImageId = 42 and Width = 0). Because of the Width = 0 condition, a
                ' second call for the same image affects 0 rows.
                nonQueryString = "UPDATE Images SET Width = {0}, Height = {1} where (ImageId = {2} and Width = 0)"
        End Select
        If String.IsNullOrEmpty(nonQueryString) Then
            AppLogger.Logger.LogMessage(1, "Executed non query: {0} is filtered.", nonQuery.ToString)
        Else
            ' This runs outside the Try, so supplying fewer arguments than the template has
            ' placeholders raises FormatException directly to the caller.
            nonQueryString = String.Format(nonQueryString, args)
            Dim stopwatch As Stopwatch = Stopwatch.StartNew()
            ' When nothing is connected, the statement is skipped, recordsAffected stays -1 and
            ' the timing line below is still logged.
            If Connected Then
                Try
                    Using command = New System.Data.OleDb.OleDbCommand(nonQueryString, m_Connection)
                        recordsAffected = command.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    AppLogger.Logger.LogMessage(1, "Failed to execute query: {0}.", ex.ToString)
                    Throw New SystemException("Failure.")
                End Try
            Else
                AppLogger.Logger.LogMessage(1, "Failed to open reader... No database connected.")
            End If
            AppLogger.Logger.LogMessage(2, String.Format("{0} millisecs to execute nonquery[{1}]", stopwatch.ElapsedMilliseconds.ToString, recordsAffected))
        End If
        Return recordsAffected
    End Function

    ''' <summary>
    ''' Prefixes every single quote with @. Example: O'Neil becomes O@'Neil, while a number such as
    ''' 42 passes through as "42" unchanged.
    ''' </summary>
    Private Function JetKeyPath(ByVal sInput As String) As String
        Return sInput.Replace("'", "@'")
    End Function

    ''' <summary>
    ''' The SQL is passed through exactly as given: no JetKeyPath conversion and no formatting. Like
    ''' OpenReader, it returns Nothing when nothing is connected.
    ''' </summary>
    Public Function RunQuery(ByVal sSQL As String) As System.Data.IDataReader Implements IDatabase.RunQuery
        Return OpenReader(sSQL)
    End Function

    ''' <summary>
    ''' Converts the arguments, picks the SQL template for the enum value and formats the arguments
    ''' into its placeholders, then opens a reader on m_Connection. Unsupported values throw
    ''' NotImplementedException before any SQL runs. Values that match no Case leave sSQL empty and
    ''' return Nothing.
    ''' </summary>
    Public Function RunQuery(ByVal query As GlobalQueryEnum, ByVal ParamArray args() As [Object]) As System.Data.IDataReader Implements IDatabase.RunQuery
        Dim sSQL As String = String.Empty
        Dim reader As System.Data.IDataReader = Nothing

        'special conversion of keys to respect at MS Jet database this form for same entries
        If m_bConvertJetKeys Then
            For iI As Integer = 0 To args.GetUpperBound(0)
                args(iI) = JetKeyPath(args(iI).ToString)
            Next
        End If

        Select Case query
            Case GlobalQueryEnum.GetFoldersQuery01
                sSQL = "SELECT LinkID, FolderName, FolderID, LinkedDB, FolderKeywords, FolderDescription FROM Folders WHERE ParentFolderID = {0} ORDER BY FolderName"
            Case GlobalQueryEnum.GetFoldersQuery02
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.GetFolderQuery01
                ' This is the only template that puts its argument inside quotes. After
                ' JetKeyPath, the argument a'b ends up as 'a@'b' in the statement, while the other
                ' templates insert their arguments without quotes.
                sSQL = "SELECT * FROM Folders WHERE FolderID = '{0}'"
            Case GlobalQueryEnum.GetFolderQuery02
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.GetChildIdsQuery01

                ' Needs three arguments, one for each placeholder, for example (7, 7, 7) for
                ' folder 7. Passing a single value makes String.Format throw FormatException.
                sSQL = "SELECT FolderID FROM Folders WHERE ItemType IS NULL AND ParentFolderID = {0} UNION SELECT D.DocumentID as FolderID FROM Documents D WHERE D.FolderID = {1} UNION SELECT I.ImageID as FolderID FROM Images I WHERE I.FolderID = {2}"

            Case GlobalQueryEnum.GetChildIdsQuery02
                ' Passed to the provider exactly as written. Query 03 takes a second argument for
                ' LinkedDB.
                sSQL = "SELECT FolderID FROM Folders START WITH FolderID = {0} CONNECT BY PARENTFOLDERID = PRIOR FolderID"
            Case GlobalQueryEnum.GetChildIdsQuery03
                sSQL = "SELECT FolderID FROM Folders START WITH FolderID = {0} AND LinkedDB = {1} CONNECT BY PARENTFOLDERID = PRIOR FolderID"
            Case GlobalQueryEnum.GetDocumentsQuery01
                sSQL = "SELECT * FROM Documents, Folders WHERE Documents.FolderID = {0} AND [Folders].[FolderID] =[Documents].[DocumentID] ORDER BY DocumentID"
            Case GlobalQueryEnum.GetDocumentsQuery02
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.GetDocumentQuery01
                sSQL = "SELECT * FROM Documents WHERE DocumentID = {0}"
            Case GlobalQueryEnum.GetDocumentQuery02
                Throw New NotImplementedException("Query not available for MS jet.")

            Case GlobalQueryEnum.GetPageCount
                sSQL = "SELECT Count(ImageID) as PageCount FROM Images WHERE FolderID = {0}"
            Case GlobalQueryEnum.GetPageNrQuery
                sSQL = "SELECT PageNumber FROM Images WHERE ImageID = {0}"
            Case GlobalQueryEnum.GetPageIdQuery
                ' When several images in the folder share the same page number, TOP 1 with ORDER
                ' BY ImageID returns the lowest ImageID.
                sSQL = "SELECT top 1 I.ImageID FROM Images I WHERE I.FolderID = {0} AND I.PageNumber = {1} ORDER BY I.ImageID"
            Case GlobalQueryEnum.GetPageIdsQuery
                ' {1} appears before {0} in the text, but the arguments still go in order (list,
                ' linkedDb). The first argument is a ready-made comma list such as 3,5,9, which
                ' JetKeyPath leaves unchanged because it contains no quotes.
                sSQL = "SELECT I.ImageId, I.PageNumber FROM Folders F, Images I WHERE I.FolderID = F.FolderID AND LinkedDB = {1} AND F.FolderID IN ({0}) ORDER BY I.FolderID, I.PageNumber"
            Case GlobalQueryEnum.GetDocumentIdQuery
                sSQL = "SELECT I.FolderId, I.PageNumber FROM Images I WHERE I.ImageId = {0}"

            Case GlobalQueryEnum.GetPageContentQuery01
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.GetPageContentQuery02
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.GetPageContentQuery03
                Throw New NotImplementedException("Query not available for MS jet.")

            Case GlobalQueryEnum.GetPageMetaData
                ' {1} directly follows LinkedDB with no operator, so the second argument must
                ' supply its own comparison. Example: "= 2" gives (LinkedDB = 2 OR LinkedDB is
                ' null).
                sSQL = "SELECT * FROM Images WHERE ImageID= {0} AND (LinkedDB {1} OR LinkedDB is null)"
            Case GlobalQueryEnum.GetVirtualPathQuery
                sSQL = "SELECT FolderName, FolderId, ParentFolderId FROM Folders WHERE FolderId = {0}"
            Case GlobalQueryEnum.VirtualPathIdQuery
                ' Same pattern as GetPageMetaData: {0} is a comma list for IN, and {1} carries its
                ' own operator, for example "= 2".
                sSQL = "SELECT F.FolderID, F.FolderName FROM Folders as F WHERE F.FolderID in ({0}) AND (F.LinkedDB {1} OR F.LinkedDB is null) ORDER BY F.FolderID"
            Case GlobalQueryEnum.GetImageInfoQuery
                sSQL = "SELECT ImageID, Width, Height FROM Images WHERE ImageID =  {0}"

            Case GlobalQueryEnum.UsersQuery01
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.UsersQuery02
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.LicenseInformationQuery01
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.LicenseInformationQuery02
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.LicenseInformationQuery03
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.AccessRightsQuery01
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.HasLoginRightsQuery
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.LicenseInformationQuery04
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.LicenseInformationQuery05
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.LicenseInformationQuery06
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.LicenseInformationQuery07
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.LicenseInformationQuery08
                Throw New NotImplementedException("Query not available for MS jet.")

            Case GlobalQueryEnum.DocumentQuery01
                sSQL = "SELECT * FROM Documents WHERE DocumentID = {0}"
            Case GlobalQueryEnum.ItemTypeQuery
                sSQL = "SELECT FolderID, ItemType FROM Folders WHERE FolderID = {0}"

            Case GlobalQueryEnum.ThumbsQuery01
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.ThumbsQuery02
                Throw New NotImplementedException("Query not available for MS jet.")

            Case GlobalQueryEnum.LayoutQuery01
                Throw New NotImplementedException("Query not available for MS jet.")

            Case GlobalQueryEnum.WebSessionQuery01
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.GetUsersQuery01
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.GetUserGroups01
                Throw New NotImplementedException("Query not available for MS jet.")
            Case GlobalQueryEnum.GetUserGroups02
                ' Has no placeholders, so any arguments passed are ignored by String.Format.
                sSQL = "SELECT UserGroups.GroupCode, UserGroups.GroupDesc, UserGroups.LimitDateType, UserGroups.LimitDate, UserGroups.LimitDays, UserGroups.LimitType, UserGroups.EnableSecurity, UserGroups.TrackLimit, UserGroups.TrackingExpirationDate, UserGroups.TrackingExpirationDays from UserGroups ORDER BY GroupCode;"
            Case GlobalQueryEnum.GetUserGroups03
                Throw New NotImplementedException("Query not available for MS jet.")

            Case GlobalQueryEnum.GetInfoDocumentCount
                ' The three info counts also take no arguments. Each returns one row with a single
                ' named count column.
                sSQL = "SELECT COUNT(DocumentID) as DocumentCount FROM Documents"
            Case GlobalQueryEnum.GetInfoFolderCount
                sSQL = "SELECT COUNT (FolderID) as FolderCount FROM Folders"
            Case GlobalQueryEnum.GetInfoPageCount
                sSQL = "SELECT COUNT (ImageID) as PageCount FROM Images"
        End Select
        If String.IsNullOrEmpty(sSQL) Then
            ' Reached only for enum values that no Case matches. The method logs the value and
            ' returns Nothing.
            AppLogger.Logger.LogMessage(1, "Query String is: {0}.", query.ToString)
        Else
            Dim stopwatch As Stopwatch = Stopwatch.StartNew()
            ' The timing covers formatting and execution. A SystemException from OpenReader
            ' propagates, and the timing line is skipped in that case.
            reader = OpenReader(String.Format(sSQL, args))
            AppLogger.Logger.LogMessage(2, String.Format("{0} millisecs to execute Reader", stopwatch.ElapsedMilliseconds.ToString))
        End If
        Return reader
    End Function

    ''' <summary>
    ''' Run query in archive database connection with sequential access flag.
    ''' </summary>
    ''' <param name="query">Query enum.</param>
    ''' <param name="args">Query arguments.</param>
    ''' <returns>Reader object.</returns>
    ''' <remarks></remarks>
    Public Function RunQuerySequentialAccess(ByVal query As GlobalQueryEnum, ByVal ParamArray args() As [Object]) As System.Data.IDataReader Implements TelvoTra.Data.IDatabase.RunQuerySequentialAccess
        ' The Finally block resets the flag even when RunQuery throws. It always resets to False
        ' rather than to the previous value.
        m_bStreamlineIsActive = True
        Try
            Return RunQuery(query, args)
        Finally
            m_bStreamlineIsActive = False
        End Try
    End Function

    Public Function RequestSearchInstance(ByVal archive As Archive) As Object Implements IDatabase.RequestSearchInstance
        ' Always throws, so callers cannot get a search instance from this database type.
        Throw New NotImplementedException("Search not available for MS jet.")
    End Function

    Public Overrides Function ToString() As String
        ' Reports the file name only while Connected is True. A closed or broken connection reads
        ' as "Not connected!".
        If Connected Then
            Return String.Format("Connected to database[{0}]", m_sDatabaseName)
        Else
            Return "Not connected!"
        End If
    End Function

    Partial Private NotInheritable Class DataReaderWrapper
        Implements System.Data.IDataReader

        ''' <summary>
        ''' Every member forwards to this reader. Only Close and Read check it for Nothing; the
        ''' other members dereference it directly and throw NullReferenceException when it is
        ''' Nothing.
        ''' </summary>
        Private m_oleReader As System.Data.OleDb.OleDbDataReader
        Private m_oleDbConnection As System.Data.OleDb.OleDbConnection
        Private m_bStreamlineIsActive As Boolean
        Private m_bDatabaseFossil As Boolean

        Public Sub Close() Implements IDataReader.Close
            ' A Nothing reader is logged at level 1 instead of throwing. Only the reader is closed
            ' here; no connection is touched.
            If m_oleReader Is Nothing Then
                AppLogger.Logger.LogMessage(1, "Attempt to close null reader.")
            Else
                m_oleReader.Close()
            End If
        End Sub

        Public ReadOnly Property Depth() As Integer Implements IDataReader.Depth
            Get
                Return m_oleReader.Depth
            End Get
        End Property

        Public Function GetSchemaTable() As System.Data.DataTable Implements IDataReader.GetSchemaTable
            Return m_oleReader.GetSchemaTable
        End Function

        Public ReadOnly Property IsClosed() As Boolean Implements IDataReader.IsClosed
            Get
                Return m_oleReader.IsClosed
            End Get
        End Property

        Public Function NextResult() As Boolean Implements IDataReader.NextResult
            Return m_oleReader.NextResult
        End Function

        ''' <summary>
        ''' Read next record
        ''' </summary>
        ''' <returns>True if the read operation succeeds, otherwise false</returns>
        ''' <remarks></remarks>
        Public Function Read() As Boolean Implements IDataReader.Read
            ' Returning False when there is no reader makes a caller's While Read() loop end
            ' immediately instead of failing.
            If Not m_oleReader Is Nothing Then
                Return m_oleReader.Read()
            Else
                AppLogger.Logger.LogMessage(1, "Failed to read data.... no reader.")
                Return False
            End If
        End Function

        Public ReadOnly Property RecordsAffected() As Integer Implements IDataReader.RecordsAffected
            Get
                Return m_oleReader.RecordsAffected
            End Get
        End Property

        Public ReadOnly Property FieldCount() As Integer Implements IDataRecord.FieldCount
            Get
                Return m_oleReader.FieldCount
            End Get
        End Property

        Public Function GetBoolean(ByVal i As Integer) As Boolean Implements IDataRecord.GetBoolean
            Return m_oleReader.GetBoolean(i)
        End Function

        Public Function GetByte(ByVal i As Integer) As Byte Implements IDataRecord.GetByte
            Return m_oleReader.GetByte(i)
        End Function

        ''' <summary>
        ''' Forwards unchanged. As with OleDbDataReader, a Nothing buffer returns the field's total
        ''' length in bytes.
        ''' </summary>
        Public Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetBytes
            Return m_oleReader.GetBytes(i, fieldOffset, buffer, bufferoffset, length)
        End Function

        ''' <summary>
        ''' Reads one character at field offset 0 into a one-element buffer and returns the first
        ''' character of the field. If the field is empty, nothing is copied and the buffer's
        ''' default Chr(0) is returned.
        ''' </summary>
        Public Function GetChar(ByVal i As Integer) As Char Implements IDataRecord.GetChar
            Dim data(0) As Char
            m_oleReader.GetChars(i, 0, data, 0, 1)
            Return data(0)
        End Function

        Public Function GetChars(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer() As Char, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetChars
            Return m_oleReader.GetChars(i, fieldOffset, buffer, bufferoffset, length)
        End Function

        Public Function GetData(ByVal i As Integer) As IDataReader Implements IDataRecord.GetData
            ' Calls through the IDataRecord interface. The nested reader for the column is
            ' returned directly, not wrapped in DataReaderWrapper.
            Return CType(m_oleReader, IDataRecord).GetData(i)
        End Function

        Public Function GetDataTypeName(ByVal i As Integer) As String Implements IDataRecord.GetDataTypeName
            Return m_oleReader.GetDataTypeName(i)
        End Function

        Public Function GetDateTime(ByVal i As Integer) As Date Implements IDataRecord.GetDateTime
            Return m_oleReader.GetDateTime(i)
        End Function

        Public Function GetDecimal(ByVal i As Integer) As Decimal Implements IDataRecord.GetDecimal
            Return m_oleReader.GetDecimal(i)
        End Function

        Public Function GetDouble(ByVal i As Integer) As Double Implements IDataRecord.GetDouble
            Return m_oleReader.GetDouble(i)
        End Function

        Public Function GetFieldType(ByVal i As Integer) As System.Type Implements IDataRecord.GetFieldType
            Return m_oleReader.GetFieldType(i)
        End Function

        Public Function GetFloat(ByVal i As Integer) As Single Implements IDataRecord.GetFloat
            Return m_oleReader.GetFloat(i)
        End Function

        Public Function GetGuid(ByVal i As Integer) As System.Guid Implements IDataRecord.GetGuid
            Return m_oleReader.GetGuid(i)
        End Function

        Public Function GetInt16(ByVal i As Integer) As Short Implements IDataRecord.GetInt16
            Return m_oleReader.GetInt16(i)
        End Function

        Public Function GetInt32(ByVal i As Integer) As Integer Implements IDataRecord.GetInt32
            Return m_oleReader.GetInt32(i)
        End Function

        Public Function GetInt64(ByVal i As Integer) As Long Implements IDataRecord.GetInt64
            Return m_oleReader.GetInt64(i)
        End Function

        Public Function GetName(ByVal i As Integer) As String Implements IDataRecord.GetName
            Return m_oleReader.GetName(i)
        End Function

        Public Function GetOrdinal(ByVal name As String) As Integer Implements IDataRecord.GetOrdinal
            Return m_oleReader.GetOrdinal(name)
        End Function

        Public Function GetString(ByVal i As Integer) As String Implements IDataRecord.GetString
            Return m_oleReader.GetString(i)
        End Function

        Public Function GetValue(ByVal i As Integer) As Object Implements IDataRecord.GetValue
            Return m_oleReader.GetValue(i)
        End Function

        Public Function GetValues(ByVal values() As Object) As Integer Implements IDataRecord.GetValues
            Return m_oleReader.GetValues(values)
        End Function

        Public Function IsDBNull(ByVal i As Integer) As Boolean Implements IDataRecord.IsDBNull
            Return m_oleReader.IsDBNull(i)
        End Function

        ''' <summary>
        ''' Returns the raw column value, which is DBNull.Value for null columns rather than
        ''' Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal i As Integer) As Object Implements IDataRecord.Item
            Get
                Return m_oleReader(i)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Object Implements IDataRecord.Item
            Get
                Return m_oleReader(name)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            ' SuppressFinalize stops the runtime from finalizing this object after it has been
            ' disposed explicitly.
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Class
