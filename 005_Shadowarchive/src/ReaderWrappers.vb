Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient

' The other halves of the gateways' reader wrappers: how each one opens its reader on a connection
' of its own, and how it lets go of the reader and of that connection.

Partial Public NotInheritable Class OdbcDataAccess
    Partial Private NotInheritable Class ReaderWrapper
        ''' <summary>
        ''' Runs the query on the connection opened for this reader; useCursor reads sequentially,
        ''' and with closeConnection the connection closes with the reader.
        ''' </summary>
        Friend Sub AttachConnection(ByVal query As String, ByVal connection As OdbcConnection, ByVal useCursor As Boolean, ByVal closeConnection As Boolean)
            _connection = connection
            _useCursor = useCursor
            Dim behavior As CommandBehavior = CommandBehavior.Default
            If useCursor Then behavior = behavior Or CommandBehavior.SequentialAccess
            If closeConnection Then behavior = behavior Or CommandBehavior.CloseConnection
            Using command As New OdbcCommand(query, connection)
                _reader = command.ExecuteReader(behavior)
            End Using
        End Sub

        Private Sub Dispose(ByVal disposing As Boolean)
            If _disposedValue OrElse Not disposing Then Return
            _disposedValue = True
            If _reader IsNot Nothing Then _reader.Close()
            If _connection IsNot Nothing Then _connection.Dispose()
        End Sub
    End Class
End Class

Partial Public NotInheritable Class OleDbDataAccess
    Partial Private NotInheritable Class OleDbReaderWrapper
        Private Sub Dispose(ByVal disposing As Boolean)
            If _disposed OrElse Not disposing Then Return
            _disposed = True
            If _reader IsNot Nothing Then _reader.Close()
            If _closeConnection AndAlso _connection IsNot Nothing Then _connection.Dispose()
        End Sub
    End Class
End Class

Partial Public NotInheritable Class SqlDatabase
    Partial Private NotInheritable Class DataReaderWrapper
        Private _disposed As Boolean

        ''' <summary>
        ''' Runs the query on the connection opened for this reader; sequentialAccess reads
        ''' sequentially, and with closeConnection the connection closes with the reader.
        ''' </summary>
        Friend Sub Initialize(ByVal query As String, ByVal connection As SqlConnection, ByVal sequentialAccess As Boolean, ByVal closeConnection As Boolean)
            _connection = connection
            _sequentialAccess = sequentialAccess
            _closeConnection = closeConnection
            Dim behavior As CommandBehavior = CommandBehavior.Default
            If sequentialAccess Then behavior = behavior Or CommandBehavior.SequentialAccess
            If closeConnection Then behavior = behavior Or CommandBehavior.CloseConnection
            Using command As New SqlCommand(query, connection)
                _reader = command.ExecuteReader(behavior)
            End Using
        End Sub

        Private Sub Dispose(ByVal disposing As Boolean)
            If _disposed OrElse Not disposing Then Return
            _disposed = True
            If _reader IsNot Nothing Then _reader.Close()
            If _closeConnection AndAlso _connection IsNot Nothing Then _connection.Dispose()
        End Sub
    End Class
End Class
