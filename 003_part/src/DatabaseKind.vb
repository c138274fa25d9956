''' <summary>
''' The kinds of database a DbProviderBase can stand for: OdbcDatabase tells the first ones apart by
''' the product name of the data source.
''' </summary>
Friend Enum DatabaseKind
    Unknown
    SQLServer
    MySQL
    PostgreSQL
    MSAccess
    MSSQL2005
    MSSQL2008
    SQLIteDB
    TextDB
End Enum

''' <summary>
''' The dialects a DbDialectBase can speak.
''' </summary>
Friend Enum DialectKind
    MSSQL2005
    MSSQL2008
    SQLIteDB
    TextDB
End Enum
