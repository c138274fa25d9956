' The other halves of the sorting comparers: how a sort level and its direction are set.

Partial Public NotInheritable Class ItemList
    Partial Private NotInheritable Class ItemSortComparer
        Public Sub SetSortBy(ByVal level As Integer, ByVal sortBy As ItemSortKey)
            sort_item(level) = sortBy
        End Sub

        ''' <summary>
        ''' Descending reverses the level; ascending and unspecified keep it.
        ''' </summary>
        Public Sub SetSortOrder(ByVal level As Integer, ByVal sortOrder As ItemSortDirection)
            sort_order(level) = If(sortOrder = ItemSortDirection.Descending, -1, 1)
        End Sub
    End Class
End Class

Partial Public NotInheritable Class CategoryList
    Partial Private NotInheritable Class CategorySortComparer
        Public Sub SetSortBy(ByVal level As Integer, ByVal sortBy As CategorySortKey)
            sort_item(level) = sortBy
        End Sub

        ''' <summary>
        ''' Descending reverses the level; ascending and unspecified keep it.
        ''' </summary>
        Public Sub SetSortOrder(ByVal level As Integer, ByVal sortOrder As CategorySortDirection)
            sort_order(level) = If(sortOrder = CategorySortDirection.Descending, -1, 1)
        End Sub
    End Class
End Class

Partial Public NotInheritable Class IntList
    Partial Private NotInheritable Class DescendingComparer
        ''' <summary>
        ''' Descending puts the larger values first; any other order sorts ascending.
        ''' </summary>
        Public Sub SetSortOrder(ByVal order As SortOrder)
            descending = (order = SortOrder.Descending)
        End Sub
    End Class
End Class
