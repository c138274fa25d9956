' The other halves of the sorting comparers: how a sort level and its direction are set.

Partial Public Class DocumentCollection
    Partial Private NotInheritable Class DocumentComparer
        Public Sub SetSortBy(ByVal nLevel As Integer, ByVal sortBy As SortByEnum)
            m_arSortBys(nLevel) = sortBy
        End Sub

        ''' <summary>
        ''' Descending reverses the level; ascending and unspecified keep it.
        ''' </summary>
        Public Sub SetSortOrder(ByVal nLevel As Integer, ByVal sortOrder As SortOrderEnum)
            m_arSortOrders(nLevel) = If(sortOrder = SortOrderEnum.Descending, -1, 1)
        End Sub
    End Class
End Class

Partial Public Class FolderCollection
    Partial Private NotInheritable Class FolderComparer
        Public Sub SetSortBy(ByVal nLevel As Integer, ByVal sortBy As SortByEnum)
            m_arSortBys(nLevel) = sortBy
        End Sub

        ''' <summary>
        ''' Descending reverses the level; ascending and unspecified keep it.
        ''' </summary>
        Public Sub SetSortOrder(ByVal nLevel As Integer, ByVal sortOrder As SortOrderEnum)
            m_arSortOrders(nLevel) = If(sortOrder = SortOrderEnum.Descending, -1, 1)
        End Sub
    End Class
End Class

Namespace Data
    Partial Public Class Ids
        Partial Private NotInheritable Class IdSortComparer
            ''' <summary>
            ''' Descending puts the larger ids first; any other order sorts ascending.
            ''' </summary>
            Public Sub SetSortOrder(ByVal order As SortOrder)
                m_bInverted = (order = SortOrder.Descending)
            End Sub
        End Class
    End Class
End Namespace
