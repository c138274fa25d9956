Imports log4net
Imports log4net.Config

Public Interface IDocumentSession
    Sub Open(ByVal stext As String)
    Sub Close2()
    Sub Reset()
    Sub IncInd()
    Function ReadValue(ByVal ind As Integer) As Integer
    Function Seek(ByVal ind As Integer, ByVal bCond As Boolean) As Boolean
End Interface

''' <summary>
''' Adds WriteEvent, which takes an event string and a data string, to every IDocumentSession
''' member.
''' </summary>
Public Interface IDocumentTransfer
    Inherits IDocumentSession

    Sub WriteEvent(ByVal sEvent As String, ByVal sData As String)
End Interface
