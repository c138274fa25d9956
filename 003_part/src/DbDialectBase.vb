' Abstract base for database back ends that keeps a connection string and a DialectKind, leaving
' connections, commands, readers, commits, running a LogWrapper and table checks to subclasses.
' The two label helpers differ in their source: one asks the subclass through
' IsConnectionAvailable, the other reads the Dialect field.
Partial Friend MustInherit Class DbDialectBase
    Friend Dialect As DialectKind
    Friend DialectConnectionString As String
    Public MustOverride Function CreateLink() As IDbConnection
    Public MustOverride Function IsConnectionAvailable() As DialectKind
    Public MustOverride Function CountRows(ByVal query As String) As Integer
    Public MustOverride Function CreateStatement(ByVal sql_query As String) As IDbCommand
    Public MustOverride Function GetDialectName() As String
    Public MustOverride Function GetDataReader(ByVal sql_query As String) As IDataReader
    Public MustOverride Sub CommitData()
    Public MustOverride Sub Perform(ByVal obj As LogWrapper)
    Public MustOverride Function HasTable(ByVal database_path As String) As Boolean


    Friend Sub New()
        DialectConnectionString = String.Empty


    End Sub
    Friend Sub New(ByVal path As String)
        DialectConnectionString = path

    End Sub

    Friend Function GetDialectConnectionString() As String
        Return DialectConnectionString
    End Function

    Public Function GetDialectKindPrefix() As String
        ' Both MS SQL kinds share the label "MS SQL"; SQLite and text kinds get an empty label,
        ' and any other value gives "Unknown".
        Select Case IsConnectionAvailable()

            Case DialectKind.MSSQL2005
                Return "MS SQL"
            Case DialectKind.MSSQL2008
                Return "MS SQL"
            Case DialectKind.SQLIteDB
                Return String.Empty
            Case DialectKind.TextDB
                Return String.Empty
            Case Else
                Return "Unknown"
        End Select

    End Function

    Public Function GetDialectPrefix() As String
        ' Unlike the method above, the SQL Server version stays in the label, and unlisted kinds,
        ' TextDB included, give an empty string.
        Select Case Dialect
            Case DialectKind.MSSQL2005
                Return "MS SQL2005"
            Case DialectKind.MSSQL2008
                Return "MS SQL2008"
            Case DialectKind.SQLIteDB
                Return String.Empty
            Case Else
                Return String.Empty
        End Select
    End Function
End Class
