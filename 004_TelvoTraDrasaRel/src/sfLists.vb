' Declares contracts for splitting text into lines, formatting a string with an integer argument,
' and writing or appending strings, alone or with a delimiter.
Imports log4net

Public Interface ILineSplitter
    Function SplitLines(ByVal sText As String) As String()
End Interface

Public Interface IStringFormatter
    Function Format(ByVal stext As String, ByVal aligln As Integer) As String
End Interface

Public Interface IWriter
    Sub Write(ByVal slist As String)
    Sub WritePair(ByVal slist As String, ByVal sDelimiter As String)
    Sub Append(ByVal pVariable As String)
    Sub AppendPair(ByVal pVariable As String, ByVal sDelimiter As String)
End Interface
