Imports System.Data.SQLite

Namespace NClassifier.Bayesian
    ''' <summary>
    ''' Keeps one SQLite connection for CachedDataSource and hands it out again and again, opening it
    ''' whenever it is found closed. BeginTransaction begins a transaction on it.
    ''' </summary>
    Public Class FastSQLiteConnectionManager
        Implements IDbConnectionManager

        Private _connection As SQLiteConnection

        Public Sub New(ByVal connectionString As String)
            _connection = New SQLiteConnection(connectionString)
        End Sub

        Public Function GetConnection() As IDbConnection Implements IDbConnectionManager.GetConnection
            If _connection.State = ConnectionState.Closed Then
                _connection.Open()
            End If
            Return _connection
        End Function

        ''' <summary>
        ''' The held connection stays open for the next caller; any other is closed.
        ''' </summary>
        Public Sub ReturnConnection(ByVal connection As IDbConnection) Implements IDbConnectionManager.ReturnConnection
            If connection IsNot _connection Then
                connection.Close()
            End If
        End Sub

        Public Function BeginTransaction() As IDbTransaction
            Return GetConnection().BeginTransaction()
        End Function

        Public Function GetConnectionString() As String
            Return _connection.ConnectionString
        End Function

        Public Sub Close()
            _connection.Close()
        End Sub
    End Class
End Namespace
