#Region "Class ItemList"

''' <summary>
''' Represents a collection of file descriptors.
''' </summary>
<System.Reflection.DefaultMember("Item")>
Partial Public NotInheritable Class ItemList

#Region "Member Definitions"
    '''<summary>Collection of the items</summary>
    Private m_Items As Generic.Dictionary(Of Integer, FileDescriptor)
#End Region

#Region "Constructors"
    '''<summary>Constructor.</summary>
    Public Sub New()
        m_Items = New Generic.Dictionary(Of Integer, FileDescriptor)
    End Sub

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Add an item to the collection
    ''' </summary>
    ''' <param name="a_item">The item</param>
    Public Sub Add(a_item As FileDescriptor)
        ' The key is GetId read at the time of adding, and a duplicate key throws ArgumentException.
        ' If GetId changes later, Remove and ContainsItem use the new value.
        m_Items.Add(a_item.GetId, a_item)
    End Sub

    ''' <summary>
    ''' Remove all items
    ''' </summary>
    Public Sub Clear()
        m_Items.Clear()
    End Sub


#End Region

#Region "Properties and queries about the collection"

    ''' <summary>
    ''' Check if item is included in the collection
    ''' </summary>
    ''' <param name="a_item">The item</param>
    ''' <returns>True if item is included in the collection</returns>
    Public Function ContainsItem(a_item As FileDescriptor) As Boolean
        Return m_Items.ContainsKey(a_item.GetId)
    End Function

    ''' <summary>
    ''' Check if item is included in the collection
    ''' </summary>
    ''' <param name="a_item_id">The item id</param>
    ''' <returns>True if item is included in the collection</returns>
    Public Function ContainsId(a_item_id As Integer) As Boolean
        Return m_Items.ContainsKey(a_item_id)
    End Function


    ''' <summary>
    ''' Returns the number of items in the collection.
    ''' </summary>
    ''' <returns>Number of items</returns>
    Public Function Count() As Integer
        Return m_Items.Count
    End Function

    ''' <summary>
    ''' Check if collection is readonly
    ''' </summary>
    Public Function IsReadOnly() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Removes the specified item from the collection.
    ''' </summary>
    ''' <param name="a_item">The item to be removed</param>
    ''' <returns>True if item is successfully removed; False if the item was not in the collection.</returns>
    Public Function Remove(a_item As FileDescriptor) As Boolean
        Return m_Items.Remove(a_item.GetId)
    End Function

    ''' <summary>
    ''' Removes the specified item from the collection.
    ''' </summary>
    ''' <param name="a_item_id">The id of the item to be removed</param>
    ''' <returns>True if item is successfully removed; False if the item was not in the collection.</returns>
    Public Function RemoveById(a_item_id As Integer) As Boolean
        Return m_Items.Remove(a_item_id)
    End Function


    ''' <summary>
    ''' Check if the given item is existing in the collection
    ''' </summary>
    ''' <param name="a_item_id">The item id</param>
    ''' <returns>True if item id is present in the collection</returns>
    Public Function HasKey(a_item_id As Integer) As Boolean
        Return m_Items.ContainsKey(a_item_id)
    End Function


    ''' <summary>
    ''' Returns the item with the given id.
    ''' </summary>
    Public Function GetItem(a_item_id As Integer) As FileDescriptor
        ' An absent id throws KeyNotFoundException; TryGetItem returns False instead.
        Return m_Items(a_item_id)
    End Function

    ''' <summary>
    ''' The key set as a read-only list.
    ''' </summary>
    Public Function GetSortedKeys() As IntList
        ' Keys are added in the dictionary's enumeration order, and no sorting happens here; the
        ' list is made read-only before it is returned.
        Dim lis As New IntList
        For Each key In m_Items.Keys
            lis.Add(key)
        Next
        lis.SetReadOnly(True)
        Return lis
    End Function

    ''' <summary>
    ''' Returns the item with the given id, if present.
    ''' </summary>
    ''' <param name="a_item_id">The item id</param>
    ''' <param name="a_item">Receives the item</param>
    ''' <returns>True if the item was found</returns>
    Public Function TryGetItem(a_item_id As Integer, ByRef a_item As FileDescriptor) As Boolean
        Return m_Items.TryGetValue(a_item_id, a_item)
    End Function

    ''' <summary>
    ''' Overridden, displays the items as string
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
        Dim s As String = String.Empty
        For Each item In m_Items.Values
            s = s & item.ToString & StringTable.GetString(1423651863)
        Next
        ' This drops one trailing character after the last entry; the length check keeps an empty
        ' collection as an empty string.
        If s.Length > 0 Then s = s.Substring(0, s.Length - 1)
        Return s
    End Function

    ''' <summary>
    ''' Returns the items as Array of FileDescriptor.
    ''' </summary>
    Public Function ToArray() As FileDescriptor()
        Dim i As Integer = 0
        ' VB array bounds are inclusive, so the upper bound Count - 1 gives a zero-length array
        ' when the collection is empty.
        Dim Array(m_Items.Count - 1) As FileDescriptor

        For Each item In m_Items.Values
            Array(i) = item
            i = i + 1
        Next
        Return Array
    End Function

    ''' <summary>
    ''' Returns the items sorted by sort criteria.
    ''' </summary>
    ''' <param name="a_sort_items">Items to sort.</param>
    ''' <param name="a_sort_order">Sort order for items.</param>
    ''' <returns>Sorted array with items.</returns>
    Public Function SortedItems(ByVal a_sort_items As ItemSortKey, ByVal a_sort_order As ItemSortDirection) As ICollection(Of FileDescriptor)
        Dim count = m_Items.Count
        Dim files_arr(count - 1) As FileDescriptor
        Dim sorter As New ItemSortComparer
        Dim sw = New Stopwatch
        sw = Stopwatch.StartNew()
        AppContext.Log.LogMessage(2, StringTable.GetString(1423603625), a_sort_items.ToString, a_sort_order.ToString)

        ' With SortByNothing no level is set and every comparison yields 0; Array.Sort is not
        ' stable, so the result order is then unspecified.
        If a_sort_items <> ItemSortKey.SortByNothing Then sorter.SetSortBy(0, a_sort_items)
        If a_sort_items <> ItemSortKey.SortByNothing Then sorter.SetSortOrder(0, a_sort_order)

        AppContext.Log.LogMessage(2, StringTable.GetString(1423603577), count.ToString)
        ' The array starts in the dictionary's enumeration order before sorting.
        m_Items.Values.CopyTo(files_arr, 0)
        AppContext.Log.LogMessage(2, StringTable.GetString(1423603545), files_arr.Length.ToString)
        ' The range is 0 to count - 1; with count 0 the sort does nothing.
        Array.Sort(files_arr, 0, count, sorter)
        AppContext.Log.LogMessage(2, StringTable.GetString(1423603513), sw.ElapsedMilliseconds.ToString)
        Return files_arr
    End Function

#End Region

#Region "Comparer implementation"
    ''' <summary>
    ''' Implements comparer for sorting the items
    ''' </summary>
    Partial Private NotInheritable Class ItemSortComparer
        Implements IComparer(Of FileDescriptor)

        ''' <summary>Sort items.</summary>
        Private sort_item(2) As ItemSortKey
        ''' <summary>Sort order.</summary>
        Private sort_order(2) As Integer

        ''' <summary>
        ''' Every level starts unset with a multiplier of 1, so a level that is never set has no
        ''' effect.
        ''' </summary>
        Public Sub New()
            For i As Integer = 0 To 2
                sort_item(i) = ItemSortKey.SortByNothing
                sort_order(i) = 1
            Next
        End Sub

        ''' <summary>
        ''' Compares two items by the sort criteria
        ''' </summary>
        ''' <param name="x"></param>
        ''' <param name="y"></param>
        ''' <returns></returns>
        Public Function Compare(ByVal x As FileDescriptor, ByVal y As FileDescriptor) As Integer Implements IComparer(Of FileDescriptor).Compare

            Dim sortlevel As Integer = 0
            Dim sort_it As Boolean = True
            Dim compare_res As Integer = 0

            Try
                ' Levels are tried in the order 0, 1, 2. The first non-zero result decides, and an
                ' unset level leaves 0 and passes on to the next.
                While compare_res = 0 And sortlevel < 3

                    Select Case sort_item(sortlevel)
                        Case ItemSortKey.SortById
                            compare_res = x.GetId - y.GetId
                        Case ItemSortKey.SortByName
                            compare_res = String.Compare(x.GetName, y.GetName)
                        Case ItemSortKey.SortByDate
                            ' If either GetDate value fails the check, this level yields 0, so the
                            ' pair ties and falls through to the next level.
                            If DateHelper.IsValidDate(x.GetDate) And DateHelper.IsValidDate(y.GetDate) Then
                                compare_res = Integer.Parse(x.GetDate) - Integer.Parse(y.GetDate)
                            End If
                    End Select

                    ' A multiplier of 1 keeps the level's result as it is; a negative multiplier
                    ' reverses the order at that level.
                    compare_res = sort_order(sortlevel) * compare_res
                    sortlevel = sortlevel + 1
                End While

            Catch ex As Exception
                ' An exception is logged with both GetId values, and whatever result was reached so
                ' far is returned, so the sort goes on instead of failing.
                AppContext.Log.LogMessage(1, StringTable.GetString(1423603674), x.GetId.ToString, y.GetId.ToString, ex.ToString)
            End Try

            Return compare_res
        End Function

    End Class
#End Region

#Region "Enums"
    ''' <summary>How the items are sorted.</summary>
    Public Enum ItemSortKey As Integer
        ''' <summary>No sort</summary>
        SortByNothing = 0
        ''' <summary>Sort by id</summary>
        SortById = 1
        ''' <summary>Sort by name</summary>
        SortByName = 2
        ''' <summary>Sort by date</summary>
        SortByDate = 3
    End Enum

    ''' <summary>The sort order for items.</summary>
    Public Enum ItemSortDirection As Integer
        ''' <summary>Unspecified</summary>
        Unspecified = 0
        ''' <summary>Sort in ascending order</summary>
        Ascending = 1
        ''' <summary>Sort in descending order</summary>
        Descending = 2
    End Enum
#End Region

End Class

#End Region
