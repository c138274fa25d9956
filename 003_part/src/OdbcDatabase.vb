Imports System.Data.Common
Imports System.Data.Odbc

''' <summary>
''' <para>Communicates with ODBC databases.</para>
''' </summary>
Friend NotInheritable Class OdbcDatabase
  Inherits DbProviderBase

  ''' <summary>
  ''' One connection per instance, recreated by openconnection whenever it is Nothing or closed.
  ''' </summary>
  Private mconnection As OdbcConnection


#Region "Constructors"

  Friend Sub New()
    MyBase.New()
    ' With an empty connection string, openconnection never tries to connect and returns False.
    ConnectionString = String.Empty
  End Sub

  Friend Sub New(ByVal connection_string As String)
    MyBase.New()
    ConnectionString = connection_string
  End Sub

#End Region

  Public Overrides Function CreateConnection() As System.Data.IDbConnection
    openconnection()
    ' Returns the held connection even if opening failed, so it may be Nothing or closed.
    CreateConnection = mconnection
  End Function

  Public Overrides Function GetKind() As DatabaseKind

    'Open the connection to determine the kind of the current database.
    If Not openconnection() Then
      ' Otherwise Kind is set as a side effect of opening; an unrecognised product name leaves the
      ' previous value.
      Kind = DatabaseKind.Unknown
    End If

    'Return the value.
    GetKind = Kind

  End Function

  Public Overrides Sub Run(ByVal log As LogWrapper)
    log.WriteFormatted(2, StringResources.wd(221366608), New Object() {})
  End Sub


  Public Overrides Function TableExists(ByVal TableName As String) As Boolean
    ' Single quotes are doubled because the name goes inside a quoted DataTable.Select filter;
    ' Nothing counts as an empty name.
    Dim rows() As DataRow

    'Open the connection to the current database.
    If Not openconnection() Then
      Return False
    End If

    'Get the rows of the schema that describe the table, with quotes in the name escaped.
    rows = mconnection.GetSchema(StringResources.wd(221366603)).Select(StringResources.wd(221366652) + If(TableName, String.Empty).Replace("'", "''") + StringResources.wd(221366633))

    'If the array is empty then the table does not exist
    If rows Is Nothing OrElse rows.Length <= 0 Then
      TableExists = False
    Else
      TableExists = True
    End If
  End Function

  Public Overrides Function GetProviderName() As String

    Dim dbname As String = String.Empty

    If openconnection() Then
      dbname = mconnection.Database
    End If
    Return dbname

  End Function

  Private Sub CloseConnection()
    ' Close errors are ignored. The field is kept, and its Closed state makes openconnection
    ' create a fresh connection later.
    If mconnection IsNot Nothing AndAlso mconnection.State <> ConnectionState.Closed Then
      Try
        mconnection.Close()
      Catch ex As Exception

      End Try
    End If
  End Sub

  'Opens the connection.
  'Parameters: none.
  'Return boolean value true if the connection has been opened, if false the connection
  'could not be opened.
  Private Function openconnection() As Boolean

    'Set default value.
    openconnection = False

    ' An existing connection in any state other than Closed is reused as is.
    If mconnection Is Nothing OrElse mconnection.State = ConnectionState.Closed Then
      Dim tbl As DataTable
      Dim r As DataRow
      Dim t As String

      If ConnectionString.Trim.Length <> 0 Then
        Try
          'Connection is not open, open it.
          mconnection = New OdbcConnection(ConnectionString)
          mconnection.Open()

          'Get the schema information.
          tbl = mconnection.GetSchema(DbMetaDataCollectionNames.DataSourceInformation)

          'Get the data source information.
          r = tbl.Rows(0)

          'Determine type of database.
          t = r.Item(DbMetaDataColumnNames.DataSourceProductName).ToString

          ' Product names are compared exactly, case included.
          If t.Equals(StringResources.wd(221366662)) Then
            Kind = DatabaseKind.SQLServer
          ElseIf t.Equals(StringResources.wd(221366666)) Then
            Kind = DatabaseKind.MySQL
          ElseIf t.Equals(StringResources.wd(221366689)) Then
            Kind = DatabaseKind.PostgreSQL
          ElseIf t.Equals(StringResources.wd(221366354)) Then
            Kind = DatabaseKind.MSAccess
          End If

          'Set connection status to true.
          openconnection = True

        Catch ex As Exception
          ' mconnection may now hold an unopened connection; its Closed state makes the next call
          ' try again.
          openconnection = False
        End Try
      End If
    Else
      openconnection = True
    End If

  End Function

  Public Overrides Function ExecuteNonQuery(ByVal sql As String) As Integer

    'Create default value.
    ExecuteNonQuery = 0

    If openconnection() Then
      Dim c As New OdbcCommand(sql, mconnection)
      ExecuteNonQuery = c.ExecuteNonQuery()
    Else
      ' ADO.NET also returns -1 for statements that report no row count, so -1 alone does not mean
      ' the connection failed.
      ExecuteNonQuery = -1
    End If

  End Function

  Public Overrides Function ExecuteReader(ByVal sql As String) As IDataReader

    Dim dr As IDataReader = Nothing

    If openconnection() Then
      Dim c As New OdbcCommand(sql, mconnection)
      ' Returns Nothing when the connection cannot be opened.
      dr = c.ExecuteReader()
    End If

    'Return the new datareader.
    ExecuteReader = dr

  End Function

  Public Overrides Function CreateCommand(ByVal SqlStatement As String) As IDbCommand

    Dim command As OdbcCommand = Nothing

    If openconnection() Then
      command = New OdbcCommand(SqlStatement.ToString, mconnection)
    End If
    ' Nothing when opening fails.
    Return command

  End Function

  Public Overrides Sub Disconnect()
    CloseConnection()
  End Sub

End Class
