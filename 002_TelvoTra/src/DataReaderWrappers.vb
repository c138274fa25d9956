Imports System.Data.Odbc
Imports System.Data.SqlClient

' The other halves of the reader wrappers: how each one opens its reader, and how it lets go of
' the reader and of the connection opened for it.

Partial Public Class AccessData
    Partial Private NotInheritable Class DataReaderWrapper
        ''' <summary>
        ''' A connection opened for this reader alone (a database without dbfossil) is closed with it.
        ''' </summary>
        Private Sub Dispose(ByVal disposing As Boolean)
            If Not disposing Then Return
            If m_oleReader IsNot Nothing Then m_oleReader.Close()
            If m_bDatabaseFossil AndAlso m_oleDbConnection IsNot Nothing Then m_oleDbConnection.Close()
        End Sub
    End Class
End Class

Partial Public Class MsSQLData
    Partial Private NotInheritable Class LoggingDataReader
        ''' <summary>
        ''' Runs the query on its own pooled connection; autoCommit reads sequentially, and with
        ''' closeConnection the connection closes with the reader.
        ''' </summary>
        Friend Sub Open(ByVal sSQL As String, ByVal connection As SqlConnection, ByVal autoCommit As Boolean, ByVal closeConnection As Boolean)
            m_connection = connection
            m_autoCommit = autoCommit
            Dim behavior As CommandBehavior = CommandBehavior.Default
            If autoCommit Then behavior = behavior Or CommandBehavior.SequentialAccess
            If closeConnection Then behavior = behavior Or CommandBehavior.CloseConnection
            Using command As New SqlCommand(sSQL, connection)
                m_dr = command.ExecuteReader(behavior)
            End Using
        End Sub

        Private Overloads Sub Dispose(ByVal disposing As Boolean)
            If m_hasBeenCalled OrElse Not disposing Then Return
            m_hasBeenCalled = True
            If m_dr IsNot Nothing Then m_dr.Close()
            If m_connection IsNot Nothing Then m_connection.Dispose()
        End Sub
    End Class
End Class

Partial Public Class MySqlData
    Partial Private NotInheritable Class WrappedDataReader
        ''' <summary>
        ''' Runs the query on its own pooled connection; loadAllRecords reads sequentially, and with
        ''' closeConnection the connection closes with the reader.
        ''' </summary>
        Friend Sub Initialize(ByVal sSQL As String, ByVal connection As OdbcConnection, ByVal loadAllRecords As Boolean, ByVal closeConnection As Boolean)
            myConnection = connection
            Dim behavior As CommandBehavior = CommandBehavior.Default
            If loadAllRecords Then behavior = behavior Or CommandBehavior.SequentialAccess
            If closeConnection Then behavior = behavior Or CommandBehavior.CloseConnection
            Using command As New OdbcCommand(sSQL, connection)
                myReader = command.ExecuteReader(behavior)
            End Using
        End Sub

        Private Sub Dispose(ByVal disposing As Boolean)
            If bFinished OrElse Not disposing Then Return
            bFinished = True
            If myReader IsNot Nothing Then myReader.Close()
            If myConnection IsNot Nothing Then myConnection.Dispose()
        End Sub
    End Class
End Class
