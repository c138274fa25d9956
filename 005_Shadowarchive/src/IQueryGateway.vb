''' <summary>
''' Declares a database session gateway whose connection settings are read and written through
''' paired getters and setters. Open and GetStatus report a LoginResult. Queries run either as raw
''' SQL or by QueryId with ParamArray parameters and return an IDataReader, while a SessionCommand
''' returns an Integer.
''' </summary>
Public Interface IQueryGateway
    Function GetDataSource() As String
    Sub SetDataSource(ByVal dataSource As String)
    Sub SetServerName(ByVal serverName As String)
    Function GetSessionToken() As String
    Sub SetSessionToken(ByVal sessionToken As String)
    Function GetDatabaseName() As String
    Sub SetDatabaseName(ByVal databaseName As String)
    Function GetPageSize() As Integer
    Sub SetPageSize(ByVal pageSize As Integer)
    Sub SetEnabled(ByVal enabled As Boolean)
    Function GetServerVersion() As String
    Function GetConnectionString() As String
    Function Open() As LoginResult
    Function GetStatus() As LoginResult
    Sub Close()
    Function IsConnected() As Boolean
    Function IsClosed() As Boolean
    Function IsBusy() As Boolean
    Function GetSettingValue(ByVal source As AdapterSource) As Object
    Function ExecuteSql(ByVal sql As String) As IDataReader
    ''' <summary>
    ''' With ParamArray, callers can pass the values as a comma list or as one array, or pass none
    ''' and get an empty array.
    ''' </summary>
    Function ExecuteQueryReader(ByVal query As QueryId, ByVal ParamArray parameters() As Object) As IDataReader
    Function ExecuteSequentialQueryReader(ByVal query As QueryId, ByVal ParamArray parameters() As Object) As IDataReader
    Function ExecuteCommand(ByVal command As SessionCommand, ByVal ParamArray parameters() As Object) As Integer
End Interface
