' Holds documents keyed by their Id in a dictionary and hands them out as lookups, arrays, a
' read-only Ids snapshot or a sorted array. SortedItems copies the values into an array and sorts
' it with the nested DocumentComparer, configured only in its first key slot from the caller's
' sort field and order. The comparer walks up to three key slots and stops at the first one that
' tells two documents apart; an exception inside a comparison is logged and the value reached so
' far is returned.
Imports System.Collections.Generic
Imports TelvoTra.Data
Imports TelvoTra.Utils
Imports System.Diagnostics

<System.Runtime.InteropServices.ComVisible(False)> _
Partial Public Class DocumentCollection

    ''' <summary>
    ''' Keyed by Document.Id, so two documents with the same Id cannot both be held.
    ''' </summary>
    Private m_items As Dictionary(Of Integer, Document)
    Public Enum SortByEnum
        SortByNothing = 0
        SortById = 1
        SortByName = 2
        SortByDate = 3
    End Enum
    Public Enum SortOrderEnum
        Unspecified = 0
        Ascending = 1
        Descending = 2
    End Enum

    Sub New()
        m_items = New Dictionary(Of Integer, Document)()
    End Sub
    Public Sub Add(ByVal item As Document)
        ' Dictionary.Add throws ArgumentException when a document with the same Id is already
        ' present.
        m_items.Add(item.Id, item)
    End Sub
    Public Sub Clear()
        m_items.Clear()
    End Sub
    Public Function Contains(ByVal item As Document) As Boolean
        ' Matches by Id only, so a different Document instance with an equal Id also counts as
        ' contained.
        Contains = m_items.ContainsKey(item.Id)
    End Function
    Public Function Contains(ByVal nId As Integer) As Boolean
        Contains = m_items.ContainsKey(nId)
    End Function
    Public ReadOnly Property Count() As Integer
        Get
            Count = m_items.Count
        End Get
    End Property
    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Function Remove(ByVal item As Document) As Boolean
        Remove = m_items.Remove(item.Id)
    End Function
    Public Function Remove(ByVal nId As Integer) As Boolean
        Remove = m_items.Remove(nId)
    End Function
    Public Function ContainsId(ByVal nId As Integer) As Boolean
        ContainsId = m_items.ContainsKey(nId)
    End Function
    Default Public ReadOnly Property Item(ByVal nId As Integer) As Document
        Get
            ' A missing id raises KeyNotFoundException; TryGetValue probes without an exception.
            Item = m_items(nId)
        End Get
    End Property
    Public ReadOnly Property Ids() As Ids
        Get
            ' A new Ids is built on each read and locked afterwards, so editing it throws and
            ' later changes to this collection are not reflected in it.
            Dim idList As New Ids()
            For Each id As Integer In m_items.Keys
                idList.Add(id)
            Next
            idList.SetReadOnly(True)
            Return idList
        End Get
    End Property
    Public Function TryGetValue(ByVal nId As Integer, ByRef value As Document) As Boolean
        TryGetValue = m_items.TryGetValue(nId, value)
    End Function
    Public Overrides Function ToString() As String
        Dim sValue As String = String.Empty
        For Each doc As Document In m_items.Values
            sValue += doc.ToString + StringResources.DecodeString(1342564168)
        Next
        ' The final character is dropped from the text appended after the last document; an empty
        ' collection returns an empty string.
        If sValue.Length > 0 Then sValue = sValue.Substring(0, sValue.Length - 1)
        Return sValue
    End Function
    Public Function ToArray() As Document()
        Dim index As Integer = 0
        ' The upper bound Count - 1 makes an empty collection yield a zero-length array; items
        ' follow the dictionary's enumeration order.
        Dim result(m_items.Count - 1) As Document
        For Each item As Document In m_items.Values
            result(index) = item
            index += 1
        Next
        Return result
    End Function


    Public ReadOnly Property SortedItems(ByVal sortBy As SortByEnum, ByVal sortOrder As SortOrderEnum) As ICollection(Of Document)
        Get
            Dim nCount As Integer = m_items.Count
            Dim sortedDocs(nCount - 1) As Document
            Dim sorter As New DocumentComparer()
            Dim sw As New Stopwatch()
            sw = Stopwatch.StartNew()
            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342512656), sortBy.ToString, sortOrder.ToString)
            ' Only slot 0 of the comparer is configured and slots 1 and 2 stay SortByNothing; with
            ' SortByNothing every pair compares as 0, so no key guides the order.
            If Not sortBy = SortByEnum.SortByNothing Then
                sorter.SetSortBy(0, sortBy)
            End If

            If Not sortBy = SortByEnum.SortByNothing Then
                sorter.SetSortOrder(0, sortOrder)
            End If

            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342512864), nCount.ToString)
            m_items.Values.CopyTo(sortedDocs, 0)
            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342512832), sortedDocs.Length.ToString)
            ' Array.Sort is not stable, so documents that compare equal on every key have no
            ' guaranteed relative order.
            Array.Sort(sortedDocs, 0, nCount, sorter)
            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342512800), (sw.ElapsedMilliseconds).ToString)
            Return sortedDocs
        End Get
    End Property


    Partial Private NotInheritable Class DocumentComparer
        Implements IComparer(Of Document)
        ''' <summary>
        ''' Three parallel slots: the field to compare on and a multiplier for its result, which
        ''' starts at 1 so an untouched slot keeps the natural order.
        ''' </summary>
        Private m_arSortBys(2) As SortByEnum
        Private m_arSortOrders(2) As Integer
        Public Sub New()
            For i As Integer = 0 To 2
                m_arSortBys(i) = SortByEnum.SortByNothing
                m_arSortOrders(i) = 1
            Next
        End Sub

        Public Function Compare(ByVal itemA As Document, ByVal itemB As Document) As Integer Implements System.Collections.Generic.IComparer(Of Document).Compare
            Dim nFld As Integer = 0
            Dim bFound As Boolean = True
            Dim nRetVal As Integer = 0
            Try
                ' Tries slot 0, then 1, then 2, leaving at the first non-zero result. Example with
                ' slot 0 set to SortById and multiplier 1: ids 7 and 3 give 4, so the first
                ' document sorts after the second.
                While (nRetVal = 0 And nFld < 3)
                    Select Case m_arSortBys(nFld)
                        Case SortByEnum.SortById
                            nRetVal = itemA.Id - itemB.Id
                        Case SortByEnum.SortByName
                            nRetVal = String.Compare(itemA.Name, itemB.Name)
                        Case SortByEnum.SortByDate
                            ' Both dates must pass the validity check, otherwise this key gives 0
                            ' and the next slot decides; valid values are compared as parsed
                            ' integers.
                            If ValueChecker.IsValidIsoDate(itemA.IsoDate) And ValueChecker.IsValidIsoDate(itemB.IsoDate) Then
                                nRetVal = Integer.Parse(itemA.IsoDate) - Integer.Parse(itemB.IsoDate)
                            End If
                        Case Else
                            'Just skip this sort type
                    End Select
                    ' A zero stays zero, so the multiplier only affects a result that decides the
                    ' order.
                    nRetVal = nRetVal * m_arSortOrders(nFld)
                    nFld += 1
                End While
            Catch ex As Exception
                ' The failure is logged at level 1 with both ids, and the comparison returns the
                ' value reached before it, which is 0 when a key computation throws.
                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342512733), itemA.Id.ToString, itemB.Id.ToString, ex.ToString)
            End Try

            Return nRetVal
        End Function
    End Class
End Class
