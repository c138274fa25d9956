Imports log4net
Imports log4net.Config

Public Interface IDocumentSession
    Sub Open(ByVal stext As String)
    Sub Close2()
    Sub RollbackTransaction()
    Sub CloseConnection()
    Function ReadValue(ByVal ind As Integer) As Integer
    Function Seek(ByVal ind As Integer, ByVal bCond As Boolean) As Boolean
End Interface

''' <summary>
''' Adds AddNonMatch, which takes a category and a word, to every IDocumentSession member.
''' </summary>
Public Interface IDocumentTransfer
    Inherits IDocumentSession

    Sub AddNonMatch(ByVal category As String, ByVal word As String)
End Interface
