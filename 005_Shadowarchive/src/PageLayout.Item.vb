Partial Public NotInheritable Class PageLayout

    Partial Public NotInheritable Class LayoutItem

        ''' <summary>
        ''' What an item (a rule of the layout) looks at: the file's name or its text. A layout file
        ''' stores it as its number (FormatType).
        ''' </summary>
        Public Enum ItemKind
            Name = 1
            Content = 2
        End Enum

        ''' <summary>
        ''' How the item's data is looked for, stored as its number (FormatId): contained.
        ''' </summary>
        Public Enum ItemAlignment
            Contains = 2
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

        ''' <summary>
        ''' An exportable item matches where its data is not found.
        ''' </summary>
        Public Function IsExportable() As Boolean
            Return byg
        End Function

        Public Sub SetExportable(ByVal value As Boolean)
            byg = value
        End Sub

    End Class

End Class
