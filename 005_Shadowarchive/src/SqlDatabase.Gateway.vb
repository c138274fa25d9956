Partial Public NotInheritable Class SqlDatabase

    ''' <summary>
    ''' On a server the data source is the database (InitialCatalog).
    ''' </summary>
    Public Function GetDataSource() As String Implements IQueryGateway.GetDataSource
        Return InitialCatalog
    End Function

    Public Sub SetDataSource(ByVal value As String) Implements IQueryGateway.SetDataSource
        InitialCatalog = value
    End Sub

    Public Function GetConnectionString() As String Implements IQueryGateway.GetConnectionString
        Return _GetSqlConString(_databaseName, _serverName, _userName, _password)
    End Function

    Private Function IsConnectionOpen() As Boolean Implements IQueryGateway.IsConnected
        Return IsConnected
    End Function

    Public Function GetStatus() As LoginResult Implements IQueryGateway.GetStatus
        If IsConnected Then Return LoginResult.Connected
        Return LoginResult.SystemError
    End Function

    Public Function IsClosed() As Boolean Implements IQueryGateway.IsClosed
        Return Not _IsOpen(_conn)
    End Function

    Public Function IsBusy() As Boolean Implements IQueryGateway.IsBusy
        Return _conn IsNot Nothing AndAlso (_conn.State And (ConnectionState.Executing Or ConnectionState.Fetching)) <> 0
    End Function

End Class
