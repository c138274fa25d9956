''' <summary>
''' Runs stored queries picked by QueryId and session commands picked by SessionCommand; arguments
''' go in an untyped object array, so no parameter types are checked here.
''' </summary>
Public Interface IQueryGateway
    Sub SetConnectionString(ByVal connectionString As String)
    Function GetSessionToken() As String
    Sub SetSessionToken(ByVal sessionToken As String)
    Function GetDatabaseName() As String
    Sub SetDatabaseName(ByVal databaseName As String)
    Sub SetPageSize(ByVal pageSize As Integer)
    Sub SetEnabled(ByVal enabled As Boolean)
    Function GetServerVersion() As String
    Function GetSettingValue(ByVal source As AdapterSource) As Object
    Function ExecuteQueryReader(ByVal query As QueryId, ByVal parameters() As Object) As IDataReader
    ''' <summary>
    ''' Takes the same arguments as ExecuteQueryReader.
    ''' </summary>
    Function ExecuteCachedQueryReader(ByVal query As QueryId, ByVal parameters() As Object) As IDataReader
    Function ExecuteCommand(ByVal command As SessionCommand, ByVal parameters() As Object) As Integer
End Interface
