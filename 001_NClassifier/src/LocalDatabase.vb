Imports System.Data.SQLite
Imports System.IO
Imports TelvoTra.Utils

''' <summary>
''' A SQLite database named by its connection string: in local mode the classifier tray keeps its
''' queue and its data in one. The connection opens on first use and again whenever it is found
''' closed. Errors of opening and of the SQL reach the caller.
''' </summary>
Friend Class LocalDatabase
    Inherits Database

    Private _connection As SQLiteConnection

    Friend Sub New(ByVal connection As String)
        connect_string = connection
        Kind = DatabaseKind.SQLIteDB
        _dbtype = DbConnectionState.SQLite
    End Sub

    Public Overrides Function GetConnection() As IDbConnection
        If _connection Is Nothing OrElse _connection.State = ConnectionState.Closed Then
            _connection = New SQLiteConnection(connect_string)
            _connection.Open()
        End If
        Return _connection
    End Function

    Public Overrides Function GetDatabaseKind() As DbConnectionState
        Return _dbtype
    End Function

    Public Overrides Sub LogConnectionState(ByVal log As Log)
        log.LogMessage(3, "Database {0}: {1}", DatabasePath, If(_connection Is Nothing, ConnectionState.Closed, _connection.State))
    End Sub

    ''' <summary>
    ''' The database file, which the exporter opens again by it.
    ''' </summary>
    Public Overrides Function GetDatabaseName() As String
        Return DatabasePath
    End Function

    Public Overrides Function TableExists(ByVal tableName As String) As Boolean
        Dim command As IDbCommand = CreateCommand("SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = @name")
        command.Parameters.Add(New SQLiteParameter("@name", tableName))
        Return Convert.ToInt32(command.ExecuteScalar()) > 0
    End Function

    Public Overrides Function ExecuteNonQuery(ByVal sql As String) As Integer
        Return CreateCommand(sql).ExecuteNonQuery()
    End Function

    Public Overrides Function ExecuteReader(ByVal sql As String) As IDataReader
        Return CreateCommand(sql).ExecuteReader()
    End Function

    Public Overrides Function CreateCommand(ByVal sql As String) As IDbCommand
        Return New SQLiteCommand(sql, GetConnection())
    End Function

    Public Overrides Sub Close()
        If _connection IsNot Nothing Then
            _connection.Close()
        End If
    End Sub

End Class

''' <summary>
''' The control database of the remote mode (queue, instances, database ids): a SQLite file in the
''' data folder, named by its connection string.
''' </summary>
Friend NotInheritable Class SqlDatabase
    Inherits LocalDatabase

    Friend Sub New(ByVal connection As String)
        MyBase.New(connection)
    End Sub

End Class

''' <summary>
''' A SQLite database file named by its connection string: the data database of the remote mode
''' and the exporter's archive database.
''' </summary>
Friend NotInheritable Class FileDatabase
    Inherits LocalDatabase

    Friend Sub New(ByVal log As Log, ByVal connection As String)
        MyBase.New(connection)
        LogConnectionState(log)
    End Sub

End Class
