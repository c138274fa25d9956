' Stand-in for COM activation by ProgID (Type.GetTypeFromProgID), which Mono doesn't have: it
' gives the class of the program whose ProgID fits (a ProgId attribute, or a ComClass by its full
' name), and Nothing where none does, as Windows does for a ProgID that is not registered.

Friend NotInheritable Class ComActivation

    Friend Shared Function GetTypeFromProgID(ByVal progId As String) As Type
        For Each candidate As Type In GetType(ComActivation).Assembly.GetTypes()
            Dim named As Runtime.InteropServices.ProgIdAttribute = CType(Attribute.GetCustomAttribute(candidate, GetType(Runtime.InteropServices.ProgIdAttribute)), Runtime.InteropServices.ProgIdAttribute)
            If named IsNot Nothing AndAlso named.Value = progId Then Return candidate
            If named Is Nothing AndAlso candidate.IsDefined(GetType(ComClassAttribute), False) AndAlso candidate.FullName = progId Then Return candidate
        Next
        Return Nothing
    End Function

End Class
