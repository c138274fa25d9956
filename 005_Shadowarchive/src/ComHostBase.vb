''' <summary>
''' An outside program that the export hands some files to (ArchiveJob's extensions): Connect
''' makes or finds its object, ParseBoolean tells whether it takes files of an extension.
''' </summary>
Public MustInherit Class ComHostBase

    Friend MustOverride Function Connect() As Boolean

    Friend MustOverride Function ParseBoolean(ByVal value As String) As Boolean

End Class
