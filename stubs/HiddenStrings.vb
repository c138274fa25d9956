' Stand-in for the string-hiding classes of the suite (StringTable, StringResources).
' Their data is not in the repository. This file decodes nothing: it answers each id with a
' token of its own, "s" & id, which is unique, non-empty and safe as an XML name, a registry
' key or a format string. It is linked into each project that calls these classes.

Friend NotInheritable Class StringTable
    Public Shared Function GetString(ByVal id As Integer) As String
        Return "s" & id
    End Function

    Public Shared Function dvx(ByVal id As Integer) As String
        Return "s" & id
    End Function
End Class

Friend NotInheritable Class StringResources
    Public Shared Function DecodeString(ByVal id As Integer) As String
        Return "s" & id
    End Function

    Public Shared Function GetString(ByVal id As Integer) As String
        Return "s" & id
    End Function

    Public Shared Function crv(ByVal id As Integer) As String
        Return "s" & id
    End Function

    Public Shared Function wd(ByVal id As Integer) As String
        Return "s" & id
    End Function
End Class
