#Region "Class CategoryList"

''' <summary>
''' Represents a collection of categories.
''' </summary>
<System.Reflection.DefaultMember("Item")>
Partial Public NotInheritable Class CategoryList
#Region "Member Definitions"
    '''<summary>Dictionary containing all categories</summary>
    Private m_Categories As Generic.Dictionary(Of Integer, Category)
#End Region

#Region "Constructors"
    '''<summary>Constructor.</summary>
    Public Sub New()
        m_Categories = New Generic.Dictionary(Of Integer, Category)
    End Sub

#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Add a category to the collection
    ''' </summary>
    ''' <param name="a_category">The category object</param>
    Public Sub Add(a_category As Category)
        ' The key is the id at the time of adding, and a duplicate id throws ArgumentException. A
        ' later SetId does not rekey the entry, so Remove and ContainsCategory look up the
        ' category's current id.
        m_Categories.Add(a_category.GetId, a_category)
    End Sub

    ''' <summary>
    ''' Remove all categories
    ''' </summary>
    Public Sub Clear()
        m_Categories.Clear()
    End Sub


#End Region

#Region "Properties"

    ''' <summary>Check if category is included in the collection</summary>
    ''' <param name="a_category">The category</param>
    ''' <returns>True if category is included in the collection</returns>
    Public Function ContainsCategory(a_category As Category) As Boolean
        Return m_Categories.ContainsKey(a_category.GetId)
    End Function

    ''' <summary>Check if category is included in the collection</summary>
    ''' <param name="a_category_id">The category id</param>
    ''' <returns>True if category is included in the collection</returns>
    Public Function ContainsId(a_category_id As Integer) As Boolean
        Return m_Categories.ContainsKey(a_category_id)
    End Function


    ''' <summary>
    ''' Returns the number of categories in the collection.
    ''' </summary>
    ''' <returns>Number of objects</returns>
    Public Function Count() As Integer
        Return m_Categories.Count
    End Function

    ''' <summary>
    ''' Check if collection is readonly
    ''' </summary>
    Public Function IsReadOnly() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Removes the specified category from the collection.
    ''' </summary>
    ''' <param name="a_category">The category to be removed</param>
    ''' <returns>True if item is successfully removed; False if the category was not in the collection.</returns>
    Public Function Remove(a_category As Category) As Boolean
        Return m_Categories.Remove(a_category.GetId)
    End Function

    ''' <summary>
    ''' Removes the specified category from the collection.
    ''' </summary>
    ''' <param name="a_category_id">The id of the category to be removed</param>
    ''' <returns>True if item is successfully removed; False if the category was not in the collection.</returns>
    Public Function RemoveById(a_category_id As Integer) As Boolean
        Return m_Categories.Remove(a_category_id)
    End Function


    ''' <summary>
    ''' Check if the given category is existing in the collection
    ''' </summary>
    ''' <param name="a_category_id">The category id</param>
    ''' <returns>True if category id is present in the collection</returns>
    Public Function HasKey(a_category_id As Integer) As Boolean
        Return m_Categories.ContainsKey(a_category_id)
    End Function


    ''' <summary>
    ''' Returns the category with the given id.
    ''' </summary>
    Public Function GetCategory(a_category_id As Integer) As Category
        ' An absent id throws KeyNotFoundException; TryGetCategory returns False instead.
        Return m_Categories(a_category_id)
    End Function

    ''' <summary>
    ''' The key set as a read-only list.
    ''' </summary>
    Public Function GetSortedKeys() As IntList
        ' Keys are added in the dictionary's enumeration order, and no sorting happens here; the
        ' list is made read-only before it is returned.
        Dim lis As New IntList
        For Each key In m_Categories.Keys
            lis.Add(key)
        Next
        lis.SetReadOnly(True)
        Return lis
    End Function

    ''' <summary>
    ''' Returns the category with the given id, if present.
    ''' </summary>
    ''' <param name="a_category_id">The category id</param>
    ''' <param name="a_category">Receives the category</param>
    ''' <returns>True if the category was found</returns>
    Public Function TryGetCategory(a_category_id As Integer, ByRef a_category As Category) As Boolean
        Return m_Categories.TryGetValue(a_category_id, a_category)
    End Function

    ''' <summary>
    ''' Overridden, displays the categories as string
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
        Dim s As String = String.Empty
        For Each item In m_Categories.Values
            s = s & item.ToString & StringTable.GetString(1423651863)
        Next
        ' This drops one trailing character after the last entry; the length check keeps an empty
        ' collection as an empty string.
        If s.Length > 0 Then s = s.Substring(0, s.Length - 1)
        Return s
    End Function

    ''' <summary>
    ''' Returns the categories as Array of Category.
    ''' </summary>
    Public Function ToArray() As Category()
        Dim i As Integer = 0
        ' VB array bounds are inclusive, so the upper bound Count - 1 gives a zero-length array
        ' when the collection is empty.
        Dim Array(m_Categories.Count - 1) As Category

        For Each item In m_Categories.Values
            Array(i) = item
            i = i + 1
        Next
        Return Array
    End Function

    ''' <summary>
    ''' Returns the categories sorted by sort criteria.
    ''' </summary>
    ''' <param name="a_sort_items">Items to sort.</param>
    ''' <param name="a_sort_order">Sort order for items.</param>
    ''' <returns>Sorted array with categories.</returns>
    Public Function SortedCategories(ByVal a_sort_items As CategorySortKey, ByVal a_sort_order As CategorySortDirection) As ICollection(Of Category)
        Dim count = m_Categories.Count
        Dim files_arr(count - 1) As Category
        Dim sorter As New CategorySortComparer
        Dim sw = New Stopwatch
        sw = Stopwatch.StartNew()
        AppContext.Log.LogMessage(2, StringTable.GetString(1423603625), a_sort_items.ToString, a_sort_order.ToString)

        ' With SortByNothing no level is set and every comparison yields 0; Array.Sort is not
        ' stable, so the result order is then unspecified.
        If a_sort_items <> CategorySortKey.SortByNothing Then sorter.SetSortBy(0, a_sort_items)
        If a_sort_items <> CategorySortKey.SortByNothing Then sorter.SetSortOrder(0, a_sort_order)

        AppContext.Log.LogMessage(2, StringTable.GetString(1423603577), count.ToString)
        ' The array starts in the dictionary's enumeration order before sorting.
        m_Categories.Values.CopyTo(files_arr, 0)
        AppContext.Log.LogMessage(2, StringTable.GetString(1423603545), files_arr.Length.ToString)
        ' The range is 0 to count - 1; with count 0 the sort does nothing.
        Array.Sort(files_arr, 0, count, sorter)
        AppContext.Log.LogMessage(2, StringTable.GetString(1423603513), sw.ElapsedMilliseconds.ToString)
        Return files_arr
    End Function

#End Region

#Region "Comparer implementation"
    ''' <summary>
    ''' Implements comparer for sorting the categories
    ''' </summary>
    Partial Private NotInheritable Class CategorySortComparer
        Implements IComparer(Of Category)

        ''' <summary>Sort items.</summary>
        Private sort_item(2) As CategorySortKey
        ''' <summary>Sort order.</summary>
        Private sort_order(2) As Integer

        ''' <summary>
        ''' Every level starts unset with a multiplier of 1, so a level that is never set has no
        ''' effect.
        ''' </summary>
        Public Sub New()
            For i As Integer = 0 To 2
                sort_item(i) = CategorySortKey.SortByNothing
                sort_order(i) = 1
            Next
        End Sub

        ''' <summary>
        ''' Compares two categories by the sort criteria
        ''' </summary>
        ''' <param name="x"></param>
        ''' <param name="y"></param>
        ''' <returns></returns>
        Public Function Compare(ByVal x As Category, ByVal y As Category) As Integer Implements IComparer(Of Category).Compare

            Dim sortlevel As Integer = 0
            Dim sort_it As Boolean = True
            Dim compare_res As Integer = 0

            Try
                ' Levels are tried in the order 0, 1, 2. The first non-zero result decides, and an
                ' unset level leaves 0 and passes on to the next.
                While compare_res = 0 And sortlevel < 3

                    Select Case sort_item(sortlevel)
                        Case CategorySortKey.SortById
                            compare_res = x.GetId - y.GetId
                        Case CategorySortKey.SortByName
                            compare_res = String.Compare(x.GetName, y.GetName)
                        Case CategorySortKey.SortByDate
                            ' If either date fails the check, this level yields 0, so the pair
                            ' ties on date and falls through to the next level.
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
                ' An exception is logged with both ids, and whatever result was reached so far is
                ' returned, so the sort goes on instead of failing.
                AppContext.Log.LogMessage(1, StringTable.GetString(1423603674), x.GetId.ToString, y.GetId.ToString, ex.ToString)
            End Try

            Return compare_res
        End Function

    End Class
#End Region

#Region "Enums"
    ''' <summary>The category collection sorted by</summary>
    Public Enum CategorySortKey As Integer
        ''' <summary>No sort</summary>
        SortByNothing = 0
        ''' <summary>Sort by id</summary>
        SortById = 1
        ''' <summary>Sort by name</summary>
        SortByName = 2
        ''' <summary>Sort by date</summary>
        SortByDate = 3
    End Enum

    ''' <summary>The sort order for items</summary>
    Public Enum CategorySortDirection As Integer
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
