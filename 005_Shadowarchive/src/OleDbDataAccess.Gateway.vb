Imports System.Data.OleDb

Partial Public NotInheritable Class OleDbDataAccess

    ''' <summary>
    ''' A database file has no server; the name is not kept.
    ''' </summary>
    Public Sub SetServerName(ByVal e As String) Implements IQueryGateway.SetServerName
    End Sub

    ''' <summary>
    ''' The database file this gateway opens.
    ''' </summary>
    Public Function GetConnectionString() As String Implements IQueryGateway.GetConnectionString
        Return _dataSource
    End Function

    Public Function GetStatus() As LoginResult Implements IQueryGateway.GetStatus
        If IsConnected() Then Return LoginResult.Connected
        Return LoginResult.SystemError
    End Function

    Public Function IsClosed() As Boolean Implements IQueryGateway.IsClosed
        Return Not IsOpen(_connection)
    End Function

    Public Function IsBusy() As Boolean Implements IQueryGateway.IsBusy
        Return _connection IsNot Nothing AndAlso (_connection.State And (ConnectionState.Executing Or ConnectionState.Fetching)) <> 0
    End Function

End Class
