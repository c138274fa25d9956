' Stand-in for the exporter's database plug-in (005_Shadowarchive), the outside program that
' ArchiveJob adds as an extension when SkipHidden is set. The plug-in is not in the repository, and
' nothing tells which files it takes or how it is reached: this stand-in can't be connected, so
' ArchiveJob logs it and leaves it out, as it does with a plug-in that is not installed.

Friend NotInheritable Class DatabasePlugin
    Inherits ComHostBase

    Friend Overrides Function Connect() As Boolean
        Return False
    End Function

    Friend Overrides Function ParseBoolean(ByVal value As String) As Boolean
        Return False
    End Function

End Class
