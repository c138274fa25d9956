Imports System.Data
Imports TelvoTra.Data

Namespace Part002
    ''' <summary>An IDatabase whose connect result and query rows the test sets; it records what is asked.</summary>
    Public Class FakeDatabase
        Implements IDatabase

        Public ConnectResult As ConnectResultEnum = ConnectResultEnum.Connected
        Public ReadOnly Rows As New Dictionary(Of GlobalQueryEnum, Func(Of Object(), DataTable))
        Public ReadOnly Asked As New List(Of String)
        Private m_connected As Boolean

        Public Property ServerName As String Implements IDatabase.ServerName
        Public Property DatabaseName As String Implements IDatabase.DatabaseName
        Public Property UserName As String = "tester" Implements IDatabase.UserName
        Public Property Password As String Implements IDatabase.Password
        Public Property Port As Integer Implements IDatabase.Port
        Public Property UseConnectionPooling As Boolean Implements IDatabase.UseConnectionPooling

        Public ReadOnly Property Connection As IDbConnection Implements IDatabase.Connection
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Connected As Boolean Implements IDatabase.Connected
            Get
                Return m_connected
            End Get
        End Property

        Public ReadOnly Property LastSystemError As String = String.Empty Implements IDatabase.LastSystemError

        ''' <summary>A table of the given rows, its columns typed by the first row.</summary>
        Public Shared Function Table(ParamArray rows()() As Object) As DataTable
            Dim t As New DataTable
            If rows.Length > 0 Then
                For i As Integer = 0 To rows(0).Length - 1
                    t.Columns.Add("c" & i, rows(0)(i).GetType())
                Next
            End If
            For Each row As Object() In rows
                t.Rows.Add(row)
            Next
            Return t
        End Function

        Public Function TableExists(sTableName As String) As Boolean Implements IDatabase.TableExists
            Return False
        End Function

        Public Function RequestSearchInstance(archive As TelvoTra.Archive) As Object Implements IDatabase.RequestSearchInstance
            Return Nothing
        End Function

        Public Function RunQuery(sSQL As String) As IDataReader Implements IDatabase.RunQuery
            Asked.Add(sSQL)
            Return New DataTable().CreateDataReader()
        End Function

        Public Function RunQuery(query As GlobalQueryEnum, ParamArray args() As Object) As IDataReader Implements IDatabase.RunQuery
            Asked.Add(query.ToString())
            Dim rowsOf As Func(Of Object(), DataTable) = Nothing
            If Rows.TryGetValue(query, rowsOf) Then Return rowsOf(args).CreateDataReader()
            Return New DataTable().CreateDataReader()
        End Function

        Public Function RunQuerySequentialAccess(query As GlobalQueryEnum, ParamArray args() As Object) As IDataReader Implements IDatabase.RunQuerySequentialAccess
            Return RunQuery(query, args)
        End Function

        Public Function ExecuteNonQuery(query As GlobalNonQueryEnum, ParamArray args() As Object) As Integer Implements IDatabase.ExecuteNonQuery
            Asked.Add(query.ToString())
            Return 0
        End Function

        Public Function TestConnection() As ConnectResultEnum Implements IDatabase.TestConnection
            Return ConnectResult
        End Function

        Public Sub Disconnect() Implements IDatabase.Disconnect
            m_connected = False
        End Sub

        Public Function Connect() As ConnectResultEnum Implements IDatabase.Connect
            m_connected = (ConnectResult = ConnectResultEnum.Connected)
            Return ConnectResult
        End Function
    End Class
End Namespace
