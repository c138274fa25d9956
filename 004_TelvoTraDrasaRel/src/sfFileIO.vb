Imports System.IO.File
Imports log4net
Imports log4net.Config
Imports System.Security

''' <summary>
''' IsStopWord takes a word and returns a Boolean result.
''' </summary>
Public Interface IFileChecker
    Function IsStopWord(ByVal word As String) As Boolean
End Interface

Public Interface ITextNormalizer
    Function Normalize(ByVal sPath As String) As String
End Interface
