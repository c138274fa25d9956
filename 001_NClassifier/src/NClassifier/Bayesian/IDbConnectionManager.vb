Imports System.Data

Namespace NClassifier.Bayesian
    ''' <summary>
    ''' IDbConnectionManager is used by a generic database data source
    ''' to retrieve or return a database connection for a database.
    ''' </summary>
    Public Interface IDbConnectionManager
        ''' <summary>
        ''' Gets a database connection.
        ''' </summary>
        ''' <returns>Database connection.</returns>
        Function GetConnection() As IDbConnection

        ''' <summary>
        ''' Returns the connection to the connection pool.
        ''' </summary>
        ''' <param name="connection">Connection that is closed and returned to the connection pool.</param>
        Sub ReturnConnection(ByVal connection As IDbConnection)
    End Interface
End Namespace
