Imports System.Data.Odbc
Imports TelvoTra.Utils

''' <summary>
''' Is a thin layer of classes and interfaces that 
''' hide actual client code. This allows the developer
''' to create near DBMS independent code and quickly
''' change which database the application is connected
''' to. 
''' This class provides ODBC connction
''' </summary>
Friend NotInheritable Class OdbcDatabaseConnection : Inherits Database

    ''' <summary>
    ''' ODBC connection
    ''' </summary>
    Private _connection As OdbcConnection

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Friend Sub New()
        connect_string = String.Empty
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="constr">ODBC connection string</param>
    Friend Sub New(ByVal constr As String)
        connect_string = constr
    End Sub

    ''' <summary>
    ''' Get ADO.NET connection from private member
    ''' </summary>
    Public Overrides Function GetConnection() As IDbConnection
        Open()
        Return _connection
    End Function

    ''' <summary>
    ''' Get DBMS type used
    ''' </summary>
    Public Overrides Function GetDatabaseKind() As Database.DbConnectionState
        If Not Open() Then
            _dbtype = DbConnectionState.NoType
            Return _dbtype
        End If
        Return _dbtype
    End Function

    Public Overrides Sub LogConnectionState(ByVal logger As Log)
        logger.LogMessage(2, StringTable.GetString(1423638697))
    End Sub

    ''' <summary>
    ''' If table exists
    ''' </summary>
    Public Overrides Function TableExists(ByVal tableName As String) As Boolean
        If Not Open() Then
            Return False
        End If
        Dim Tables As DataTable = _connection.GetSchema(StringTable.GetString(1423638672))
        Dim drTables() As DataRow = Tables.[Select](StringTable.GetString(1423638669) & tableName & StringTable.GetString(1423638646))
        If drTables Is Nothing OrElse drTables.Length <= 0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Database Name                         
    ''' </summary>
    Public Overrides Function GetDatabaseName() As String
        Dim res As String = String.Empty
        If Open() Then
            res = _connection.Database
        End If
        Return res
    End Function

    ''' <summary>
    ''' close odbc connection
    ''' </summary>
    Private Sub CloseOdbcConnection()
        If _connection IsNot Nothing Then
            If _connection.State <> ConnectionState.Closed Then
                Try
                    _connection.Close()
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' open odbc connection
    ''' </summary>
    Private Function Open() As Boolean
        Dim res As Boolean = False
        If _connection Is Nothing OrElse _connection.State = ConnectionState.Closed Then
            If connect_string.Trim.Length = 0 Then
                Return False
            End If
            Try
                _connection = New OdbcConnection(connect_string)
                _connection.Open()
                'Run a check here to see what DBMS we are using
                Dim tables As DataTable = _connection.GetSchema(System.Data.Common.DbMetaDataCollectionNames.DataSourceInformation)
                Dim row As DataRow = tables.Rows(0)
                Dim productName As String = row(System.Data.Common.DbMetaDataColumnNames.DataSourceProductName).ToString()
                If productName.Equals(StringTable.GetString(1423654887)) Then
                    _dbtype = DbConnectionState.SqlServer
                ElseIf productName.Equals(StringTable.GetString(1423654867)) Then
                    _dbtype = DbConnectionState.ODBC
                ElseIf productName.Equals(StringTable.GetString(1423654846)) Then
                    _dbtype = DbConnectionState.Oracle
                ElseIf productName.Equals(StringTable.GetString(1423654827)) Then
                    _dbtype = DbConnectionState.DB2
                End If
                res = True
            Catch ex As Exception
                res = False
            End Try
        Else
            res = True
        End If
        Return res
    End Function

    ''' <summary>
    ''' creates odbc command and returns number of affected rows 
    ''' </summary>
    Public Overrides Function ExecuteNonQuery(ByVal cmdText As String) As Integer
        Dim rows As Integer = 0
        If Open() Then
            Using cmd As New OdbcCommand(cmdText, _connection)
                rows = cmd.ExecuteNonQuery()
            End Using
        Else
            rows = -1
        End If
        Return rows
    End Function

    ''' <summary>
    ''' Create Odbc Datareader based on query.
    ''' </summary>
    ''' <returns>null if the connection could not be opened.</returns>
    Public Overrides Function ExecuteReader(ByVal cmdText As String) As IDataReader
        Dim reader As IDataReader = Nothing
        If Open() Then
            Dim cmd As New OdbcCommand(cmdText, _connection)
            reader = cmd.ExecuteReader()
        End If
        Return reader
    End Function

    ''' <summary>
    ''' Creates Odbc command.
    ''' </summary>
    ''' <returns>null if the connection could not be opened.</returns>
    Public Overrides Function CreateCommand(ByVal cmdText As String) As IDbCommand
        Dim cmd As OdbcCommand = Nothing
        If Open() Then
            cmd = New OdbcCommand(cmdText.ToString(), _connection)
        End If
        Return cmd
    End Function

    ''' <summary>
    ''' close Odbc connection
    ''' </summary>
    Public Overrides Sub Close()
        CloseOdbcConnection()
    End Sub
End Class
