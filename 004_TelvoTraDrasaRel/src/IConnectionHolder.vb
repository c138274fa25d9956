' Declares a getter and setter pair for holding an IDbConnection.
Imports System.IO.File

Public Interface IConnectionHolder
    Function GetConnection() As IDbConnection
    Sub SetConnection(ByVal cn As IDbConnection)
End Interface
