''' <summary>
''' What SqliteWordStore asks of its connection holder beyond IConnectionHolder: BeginTransaction
''' begins a transaction on the connection, GetConnectionString gives the connection string.
''' </summary>
Public Interface IConnectionProvider
    Inherits IConnectionHolder
    Function BeginTransaction() As IDbTransaction
    Function GetConnectionString() As String
End Interface

''' <summary>
''' Keeps one database connection for the word stores and hands it out again and again, opening it
''' whenever it is found closed. WordStore uses it over ODBC, SqliteWordStore over SQLite.
''' </summary>
Public NotInheritable Class ConnectionHost
    Implements IConnectionProvider

    Private _connection As IDbConnection
    Private _useTop As Boolean

    ''' <summary>
    ''' useTop tells WordStore that the database takes a row limit written with TOP (UsesTop).
    ''' </summary>
    Public Sub New(ByVal connection As IDbConnection, ByVal useTop As Boolean)
        _connection = connection
        _useTop = useTop
    End Sub

    Public Function UsesTop() As Boolean
        Return _useTop
    End Function

    Public Function GetConnection() As IDbConnection Implements IConnectionHolder.GetConnection
        If _connection.State = ConnectionState.Closed Then
            _connection.Open()
        End If
        Return _connection
    End Function

    ''' <summary>
    ''' Takes a connection back. The held connection stays open for the next caller; any other is
    ''' closed.
    ''' </summary>
    Public Sub SetConnection(ByVal cn As IDbConnection) Implements IConnectionHolder.SetConnection
        If cn IsNot _connection Then
            cn.Close()
        End If
    End Sub

    Public Function BeginTransaction() As IDbTransaction Implements IConnectionProvider.BeginTransaction
        Return GetConnection().BeginTransaction()
    End Function

    Public Function GetConnectionString() As String Implements IConnectionProvider.GetConnectionString
        Return _connection.ConnectionString
    End Function

End Class
