Imports System.Data.Common
Imports TelvoTra.Utils

''' <summary>
''' A database behind a thin layer that hides its client classes, so that the callers run alike
''' against SQLite, ODBC and other engines (003's DbProviderBase follows the same plan). Each
''' engine overrides one member per slot: GetConnection, GetDatabaseKind, LogConnectionState,
''' GetDatabaseName, TableExists, ExecuteNonQuery, ExecuteReader, CreateCommand and Close. The
''' connection string is kept in connect_string (also named ConString), the DBMS found on
''' connecting in _dbtype (also named DBType); Kind tells the SQL dialect.
''' </summary>
Friend MustInherit Class Database

    ''' <summary>
    ''' The DBMS behind a connection, as GetDatabaseKind tells it.
    ''' </summary>
    Public Enum DbConnectionState
        NoType = 0
        SqlServer
        ODBC
        Oracle
        SQLite
        DB2
    End Enum

    Friend connect_string As String = String.Empty
    Friend _dbtype As DbConnectionState = DbConnectionState.NoType
    Friend Kind As DatabaseKind = DatabaseKind.Unknown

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
    Public MustOverride Sub LogConnectionState(ByVal log As Log)
    Public MustOverride Function GetDatabaseName() As String
    Public MustOverride Function TableExists(ByVal tableName As String) As Boolean
    Public MustOverride Function ExecuteNonQuery(ByVal sql As String) As Integer
    Public MustOverride Function ExecuteReader(ByVal sql As String) As IDataReader
    Public MustOverride Function CreateCommand(ByVal sql As String) As IDbCommand
    Public MustOverride Sub Close()

    Friend Function GetConnectionString() As String
        Return connect_string
    End Function

    ''' <summary>
    ''' The file of the database: the Data Source of the connection string, or the whole string
    ''' where it names none.
    ''' </summary>
    Friend ReadOnly Property DatabasePath() As String
        Get
            Dim builder As New DbConnectionStringBuilder()
            Try
                builder.ConnectionString = connect_string
            Catch ex As ArgumentException
                Return connect_string
            End Try
            If builder.ContainsKey("Data Source") Then
                Return builder("Data Source").ToString
            End If
            Return connect_string
        End Get
    End Property

End Class
