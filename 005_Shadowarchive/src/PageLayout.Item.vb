Partial Public NotInheritable Class PageLayout

    Partial Public NotInheritable Class LayoutItem

        ''' <summary>
        ''' The kind of an item, as a layout file numbers it (FormatType).
        ''' </summary>
        Public Enum ItemKind
            Unknown = 0
        End Enum

        ''' <summary>
        ''' The alignment of an item, as a layout file numbers it (FormatId).
        ''' </summary>
        Public Enum ItemAlignment
            Unknown = 0
        End Enum

        Public Function GetAlignment() As ItemAlignment
            Return byd
        End Function

        Public Sub SetAlignment(ByVal value As ItemAlignment)
            byd = value
        End Sub

        Public Function GetKind() As ItemKind
            Return bye
        End Function

        Public Sub SetKind(ByVal value As ItemKind)
            bye = value
        End Sub

        Public Function GetData() As String
            Return byf
        End Function

        Public Sub SetData(ByVal value As String)
            byf = value
        End Sub

        Public Function IsExportable() As Boolean
            Return byg
        End Function

        Public Sub SetExportable(ByVal value As Boolean)
            byg = value
        End Sub

    End Class

End Class
