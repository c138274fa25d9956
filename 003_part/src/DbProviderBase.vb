' Abstract base for database providers that keeps a connection string and a DatabaseKind, leaving
' connections, commands, readers, disconnecting, running a LogWrapper and table checks to
' subclasses. GetKindPrefix labels the kind reported by the subclass's GetKind, while GetPrefix
' reads the Kind field itself.
Partial Friend MustInherit Class DbProviderBase

    Friend Kind As DatabaseKind

    Friend ConnectionString As String
    Public MustOverride Function CreateConnection() As IDbConnection
    Public MustOverride Function GetKind() As DatabaseKind
    Public MustOverride Function ExecuteNonQuery(ByVal query As String) As Integer
    Public MustOverride Function CreateCommand(ByVal sql_query As String) As IDbCommand
    Public MustOverride Function GetProviderName() As String
    Public MustOverride Function ExecuteReader(ByVal sql_query As String) As IDataReader
    Public MustOverride Sub Disconnect()
    Public MustOverride Sub Run(ByVal obj As LogWrapper)
    Public MustOverride Function TableExists(ByVal database_path As String) As Boolean


    Friend Sub New()
        ConnectionString = String.Empty

    End Sub
    Friend Sub New(ByVal path As String)
        ConnectionString = path

    End Sub

    Friend Function GetConnectionString() As String
        Return ConnectionString
    End Function

    Public Function GetKindPrefix() As String
        ' Both MS SQL versions map to "MS SQL", SQLite and text kinds to an empty string, and
        ' anything else to "Unknown".
        Select Case GetKind()

            Case DatabaseKind.MSSQL2005
                Return "MS SQL"
            Case DatabaseKind.MSSQL2008
                Return "MS SQL"
            Case DatabaseKind.SQLIteDB
                Return String.Empty
            Case DatabaseKind.TextDB
                Return String.Empty
            Case Else
                Return "Unknown"
        End Select

    End Function

    Public Function GetPrefix() As String

        ' Keeps the SQL Server version in the label; every other kind, TextDB included, yields an
        ' empty string.
        Select Case Kind
            Case DatabaseKind.MSSQL2005
                Return "MS SQL2005"
            Case DatabaseKind.MSSQL2008
                Return "MS SQL2008"
            Case DatabaseKind.SQLIteDB
                Return String.Empty
            Case Else
                Return String.Empty
        End Select
    End Function

End Class
