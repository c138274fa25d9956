Imports System.Data.Odbc

Partial Public NotInheritable Class OdbcDataAccess

    ''' <summary>
    ''' The ODBC connection string built from the server, database, user and password set on this
    ''' gateway.
    ''' </summary>
    Public Function GetConnectionString() As String Implements IQueryGateway.GetConnectionString
        Return GetConnectionString(_serverIp, _databaseName, _userName, _passwordText)
    End Function

    Public Function GetStatus() As LoginResult Implements IQueryGateway.GetStatus
        If TestParams() Then Return LoginResult.Connected
        Return LoginResult.SystemError
    End Function

    Public Function IsClosed() As Boolean Implements IQueryGateway.IsClosed
        Return Not CheckConnection(_connection)
    End Function

    Public Function IsBusy() As Boolean Implements IQueryGateway.IsBusy
        Return _connection IsNot Nothing AndAlso (_connection.State And (ConnectionState.Executing Or ConnectionState.Fetching)) <> 0
    End Function

End Class
