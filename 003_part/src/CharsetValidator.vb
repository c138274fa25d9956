''' <summary>
''' Returns True only when a non-empty string consists of digits, letters A to Z in either case, '#'
''' or '*'; empty or null input returns False.
''' </summary>
Friend NotInheritable Class CharsetValidator
    Public Shared Function IsAllowedCode(ByVal field As String) As Boolean
        Try
            If field.Length > 0 Then
                field = field.ToUpper
                For Each letter As Char In field
                    If Not "1234567890ABCDEFGHIJKLMNOPQRSTUVXZWY#*".Contains(letter) Then
                        Return False
                    End If
                Next
                Return True 'otherwise field is valid.
            End If
        Catch

        End Try

        Return False

    End Function
End Class
