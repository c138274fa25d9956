''' <summary>
''' Wraps a List of Integer as an IList with an optional lock: when the lock is set, each mutating
''' interface member throws before touching the list, while reads pass straight through. Friend
''' members let other code in the assembly swap the backing list, read it directly or toggle the
''' lock. Shared helpers build a list from an array and intersect two lists with a merge walk that
''' needs both lists sorted the same way, which Sort and the nested comparer provide. ToString joins
''' the items using a separator taken from StringTable.
''' </summary>
Public NotInheritable Class IntList
    Implements IList(Of Integer)
    Private values As List(Of Integer) = New List(Of Integer)
    ''' <summary>
    ''' Reported by IsReadOnly and checked by Add, Clear, Remove, Insert, RemoveAt and the Item
    ''' setter.
    ''' </summary>
    Private locked As Boolean

    Public Sub New()
        Me.New(False)
    End Sub

    Public Sub New(ByVal isLocked As Boolean)
        locked = isLocked
        values.Clear()
    End Sub

    ''' <summary>
    ''' Returns the backing list itself, so changes made through it skip the lock check.
    ''' </summary>
    Friend Function GetList() As List(Of Integer)
        Return values
    End Function

    ''' <summary>
    ''' Keeps the given reference, so the caller and this object share one list afterwards.
    ''' </summary>
    Friend Sub SetList(ByVal list As List(Of Integer))
        values = list
    End Sub

    Friend Sub SetReadOnly(ByVal isLocked As Boolean)
        locked = isLocked
    End Sub

    Public Sub Add(ByVal item As Integer) Implements IList(Of Integer).Add
        If locked Then
            Throw New Exception(StringTable.GetString(1423598791))
        End If

        values.Add(item)
    End Sub

    Public Sub Clear() Implements IList(Of Integer).Clear
        If locked Then
            Throw New Exception(StringTable.GetString(1423598791))
        End If

        values.Clear()
    End Sub

    Public Function Contains(ByVal item As Integer) As Boolean Implements IList(Of Integer).Contains
        Return values.Contains(item)
    End Function

    Public Sub CopyTo(ByVal array As Integer(), ByVal arrayIndex As Integer) Implements IList(Of Integer).CopyTo
        values.CopyTo(array, arrayIndex)
    End Sub

    ''' <summary>
    ''' Sorts in place through DescendingComparer and does not check the lock.
    ''' </summary>
    Public Sub Sort(ByVal order As SortOrder)
        values.Sort(New DescendingComparer(order))
    End Sub

    Public ReadOnly Property Count() As Integer Implements IList(Of Integer).Count
        Get
            Return values.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements IList(Of Integer).IsReadOnly
        Get
            Return locked
        End Get
    End Property

    Public Function Remove(ByVal item As Integer) As Boolean Implements IList(Of Integer).Remove
        If (locked) Then
            Throw New Exception(StringTable.GetString(1423598791))
        End If

        Return values.Remove(item)
    End Function

    Public Function IndexOf(ByVal item As Integer) As Integer Implements IList(Of Integer).IndexOf
        Return values.IndexOf(item)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal item As Integer) Implements IList(Of Integer).Insert
        If locked Then
            Throw New Exception(StringTable.GetString(1423598791))
        End If

        values.Insert(index, item)
    End Sub

    Default Public Property Item(ByVal index As Integer) As Integer Implements IList(Of Integer).Item
        Get
            Return values(index)
        End Get

        Set(ByVal value As Integer)
            If locked Then
                Throw New Exception(StringTable.GetString(1423598791))
            End If

            values(index) = value
        End Set
    End Property

    Public Sub RemoveAt(ByVal index As Integer) Implements IList(Of Integer).RemoveAt
        If locked Then
            Throw New Exception(StringTable.GetString(1423598791))
        End If

        values.RemoveAt(index)
    End Sub
    Public Function GetEnumerator() As Collections.Generic.IEnumerator(Of Integer) Implements Collections.Generic.IEnumerable(Of Integer).GetEnumerator
        Return values.GetEnumerator()
    End Function

    Private Function GetEnumeratorNonGeneric() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
        Return values.GetEnumerator()
    End Function
    Public Overrides Function ToString() As String
        Dim result As String = String.Empty

        ' Each item is followed by the separator, and the step below then drops the last character
        ' of the result; an empty list returns String.Empty.
        For index = 0 To Count - 1
            result = result & Item(index).ToString() & StringTable.GetString(1423651863)
        Next index

        If result.Length > 0 Then
            result = result.Substring(0, result.Length - 1)
        End If

        Return result
    End Function
    Public Shared Function FromArray(ByVal array As Integer()) As IntList
        Dim list As New IntList

        ' Walking from the lower to the upper bound also handles arrays whose lower bound is not
        ' zero; an empty array gives an empty, unlocked list.
        For index = array.GetLowerBound(0) To array.GetUpperBound(0)
            list.Add(array(index))
        Next index

        Return list
    End Function

    Public Shared Function Intersect(ByVal first As IntList, ByVal second As IntList) As IntList
        ' Passes None, which makes the overload below sort both inputs ascending in place.
        Return Intersect(first, second, SortOrder.None)
    End Function

    Public Shared Function Intersect(ByVal first As IntList, ByVal second As IntList, ByVal order As SortOrder) As IntList
        Dim result As New IntList
        Dim firstIndex As Integer = 0
        Dim secondIndex As Integer = 0
        Dim descending As Boolean = False
        Dim firstCount As Integer
        Dim secondCount As Integer

        ' With None, both inputs are reordered ascending in place, so the caller's lists change;
        ' with Ascending or Descending the inputs are assumed to be sorted that way already.
        If order = SortOrder.None Then
            first.Sort(SortOrder.Ascending)
            second.Sort(SortOrder.Ascending)
        End If

        If (order = SortOrder.Descending) Then
            descending = True
        End If

        firstCount = first.Count
        secondCount = second.Count

        ' Merge walk over two sorted lists, e.g. ascending {1,3,5} and {3,4,5}: 1<3 advances
        ' first, 3=3 is added, 5>4 advances second, 5=5 is added, giving {3,5}.
        While (firstIndex < firstCount And secondIndex < secondCount)
            ' Equal values are consumed in pairs, so a duplicate appears as often as its smaller
            ' count: {2,2,2} and {2,2} give {2,2}.
            If (first(firstIndex) = second(secondIndex)) Then
                result.Add(first(firstIndex))
                firstIndex = firstIndex + 1
                secondIndex = secondIndex + 1
            Else
                ' In ascending order the smaller value cannot occur later in the other list, so
                ' its index moves; in descending order the larger value is the one passed over.
                If first(firstIndex) < second(secondIndex) Then
                    If descending Then
                        secondIndex = secondIndex + 1
                    Else
                        firstIndex = firstIndex + 1
                    End If
                Else
                    If descending Then
                        firstIndex = firstIndex + 1
                    Else
                        secondIndex = secondIndex + 1
                    End If
                End If
            End If
        End While

        Return result
    End Function

    Partial Private NotInheritable Class DescendingComparer
        Implements IComparer(Of Integer)

        ''' <summary>
        ''' When True, Compare swaps its operands to reverse the order.
        ''' </summary>
        Private descending As Boolean

        Public Sub New()
            Me.New(SortOrder.Ascending)
        End Sub

        Public Sub New(ByVal order As SortOrder)
            SetSortOrder(order)
        End Sub

        Public Function Compare(ByVal x As Integer, _
                                ByVal y As Integer) As Integer _
                                Implements IComparer(Of Integer).Compare

            ' Swapping the operands gives descending order, e.g. Compare(1, 3) returns a positive
            ' value, so 3 sorts before 1.
            If descending Then
                Return y.CompareTo(x)
            Else
                Return x.CompareTo(y)
            End If
        End Function
    End Class
End Class
