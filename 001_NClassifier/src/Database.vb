Imports System.Data.Common
Imports System.Data.OleDb

''' <summary>
''' The base of the database classes: one connection string, the kind of database behind it and the
''' plain SQL calls run on it. Each subclass opens its own kind of connection when first needed.
''' </summary>
''' <remarks>PROVISIONAL: written for 005_Shadowarchive (OdbcDatabaseConnection, SqliteDatabase,
''' FileDatabase); 001 completes it with the members its own callers need.</remarks>
Public MustInherit Class Database

    ''' <summary>
    ''' The kind of database a connection reaches; NoType until a connection has told it.
    ''' </summary>
    Public Enum DbConnectionState
        NoType = 0
        SqlServer = 1
        ODBC = 2
        Oracle = 3
        SQLite = 4
        DB2 = 5
        Access = 6
    End Enum

    Protected connect_string As String = String.Empty
    Protected _dbtype As DbConnectionState = DbConnectionState.NoType

    Protected Property ConString() As String
        Get
            Return connect_string
        End Get
        Set(ByVal value As String)
            connect_string = value
        End Set
    End Property

    Protected Property DBType() As DbConnectionState
        Get
            Return _dbtype
        End Get
        Set(ByVal value As DbConnectionState)
            _dbtype = value
        End Set
    End Property

    Public MustOverride Function GetConnection() As IDbConnection
    Public MustOverride Function GetDatabaseKind() As DbConnectionState
    Public MustOverride Function GetDatabaseName() As String
    Public MustOverride Sub LogConnectionState(ByVal log As TelvoTra.Utils.Log)
    Public MustOverride Function CreateCommand(ByVal sql As String) As IDbCommand
    Public MustOverride Function ExecuteReader(ByVal sql As String) As IDataReader
    Public MustOverride Function ExecuteNonQuery(ByVal sql As String) As Integer
    Public MustOverride Function TableExists(ByVal tableName As String) As Boolean
    Public MustOverride Sub Close()

End Class

''' <summary>
''' A database held in one file and reached through OleDb (an Access archive): the connection
''' string names the file as its data source.
''' </summary>
Public NotInheritable Class FileDatabase
    Inherits Database

    Private m_log As TelvoTra.Utils.Log
    Private m_connection As OleDbConnection

    Public Sub New(ByVal log As TelvoTra.Utils.Log, ByVal connectionString As String)
        m_log = log
        connect_string = connectionString
    End Sub

    ''' <summary>
    ''' False when the connection string is empty or the connection does not open; the failure is
    ''' logged.
    ''' </summary>
    Private Function Open() As Boolean
        If m_connection IsNot Nothing AndAlso m_connection.State <> ConnectionState.Closed Then Return True
        If connect_string.Trim.Length = 0 Then Return False
        Try
            m_connection = New OleDbConnection(connect_string)
            m_connection.Open()
            _dbtype = DbConnectionState.Access
            Return True
        Catch ex As Exception
            If m_log IsNot Nothing Then m_log.LogMessage(1, "FileDatabase: {0}", ex.Message)
            Return False
        End Try
    End Function

    Public Overrides Function GetConnection() As IDbConnection
        Open()
        Return m_connection
    End Function

    Public Overrides Function GetDatabaseKind() As DbConnectionState
        If Not Open() Then _dbtype = DbConnectionState.NoType
        Return _dbtype
    End Function

    ''' <summary>
    ''' The file the connection string names as its data source; empty when it names none.
    ''' </summary>
    Public Overrides Function GetDatabaseName() As String
        Try
            Dim builder As New DbConnectionStringBuilder()
            builder.ConnectionString = connect_string
            Dim source As Object = Nothing
            If builder.TryGetValue("Data Source", source) Then Return CStr(source)
        Catch ex As ArgumentException
        End Try
        Return String.Empty
    End Function

    Public Overrides Sub LogConnectionState(ByVal log As TelvoTra.Utils.Log)
        If m_connection Is Nothing Then
            log.LogMessage(3, "FileDatabase {0}: not opened", GetDatabaseName())
        Else
            log.LogMessage(3, "FileDatabase {0}: {1}", GetDatabaseName(), m_connection.State)
        End If
    End Sub

    Public Overrides Function CreateCommand(ByVal sql As String) As IDbCommand
        If Not Open() Then Return Nothing
        Return New OleDbCommand(sql, m_connection)
    End Function

    ''' <summary>
    ''' Nothing when the connection does not open; errors of the SQL itself go to the caller.
    ''' </summary>
    Public Overrides Function ExecuteReader(ByVal sql As String) As IDataReader
        If Not Open() Then Return Nothing
        Return New OleDbCommand(sql, m_connection).ExecuteReader()
    End Function

    ''' <summary>
    ''' -1 when the connection does not open.
    ''' </summary>
    Public Overrides Function ExecuteNonQuery(ByVal sql As String) As Integer
        If Not Open() Then Return -1
        Return New OleDbCommand(sql, m_connection).ExecuteNonQuery()
    End Function

    Public Overrides Function TableExists(ByVal tableName As String) As Boolean
        If Not Open() Then Return False
        Dim tables As DataTable = m_connection.GetSchema("Tables", New String() {Nothing, Nothing, tableName, Nothing})
        Return tables.Rows.Count > 0
    End Function

    Public Overrides Sub Close()
        If m_connection IsNot Nothing AndAlso m_connection.State <> ConnectionState.Closed Then m_connection.Close()
    End Sub

End Class
