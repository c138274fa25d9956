Partial Public NotInheritable Class ValueConverter

    Partial Public NotInheritable Class CommandLine
        ''' <summary>
        ''' Keeps the arguments; one that starts with / or - is a switch, its name up to a = or :
        ''' and its value after it (empty without one). A repeated switch keeps its last value.
        ''' </summary>
        Private Sub ParseArguments(ByVal args As List(Of String))
            _arguments = New List(Of String)(args)
            For Each arg As String In args
                If arg.StartsWith("/") OrElse arg.StartsWith("-") Then
                    Dim separator As Integer = arg.IndexOfAny(New Char() {"="c, ":"c})
                    If separator < 0 Then
                        _switches(arg.Substring(1)) = String.Empty
                    Else
                        _switches(arg.Substring(1, separator - 1)) = arg.Substring(separator + 1)
                    End If
                End If
            Next
        End Sub
    End Class

End Class
