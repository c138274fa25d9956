Imports System.Text.RegularExpressions

Namespace NClassifier
    ''' <summary>
    ''' Splits a text into its words, lower-cased: each run of letters and digits is a word.
    ''' </summary>
    Public Class DefaultTokenizer
        Implements ITokenizer

        Public Function Tokenize(ByVal input As String) As String() Implements ITokenizer.Tokenize
            Return Regex.Matches(input.ToLower(), "[\p{L}\p{Nd}]+").Cast(Of Match)().Select(Function(m) m.Value).ToArray()
        End Function
    End Class
End Namespace
