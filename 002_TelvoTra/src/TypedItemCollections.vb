' Models a stored document and its pages, a snapshot of archive counters, and an integer id list
' used by the typed collections. Document keeps its metadata in fields and reaches page content,
' barcodes and metadata through DocumentPage objects, which resolve a page id from the archive on
' first need and then ask the archive for that page's data. ArchiveInfo reads its counters from
' the archive's DBProvider when built and on Refresh. Ids wraps a List of integers behind a
' read-only flag and offers sorting and a merge-style intersection of two lists.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports TelvoTra.Data
Imports TelvoTra.Utils
''' <summary>
''' On a read-only document only the Parent setter throws; Name, IsoDate and ParentId can be set
''' regardless of the flag.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class Document
    'A document can be moved from a folder to another one and, if this happens, 
    'the ParentId property is updated so that it references the new parent
    Private m_archive As Archive
    Private m_bIsReadOnly As Boolean
    Private m_sName As String
    Private m_sIsoDate As String
    Private m_nPageCount As Integer
    Private m_sFileExt As String
    Private m_bIsGraphical As Boolean
    Private m_nId As Integer
    Private m_nParentId As Integer
    ''' <summary>
    ''' Cached parent folder; Init sets it back to Nothing, so a Reload makes the next Parent read
    ''' query the archive again.
    ''' </summary>
    Private m_folder As Folder
    Friend Sub New(ByVal archive As Archive, ByVal nId As Integer, ByVal nParentId As Integer, ByVal sName As String, ByVal sIsoDate As String, ByVal nPageCount As Integer, ByVal bIsGraphical As Boolean, ByVal sFileExt As String, ByVal bIsReadOnly As Boolean)
        Init(archive, nId, nParentId, sName, sIsoDate, nPageCount, bIsGraphical, sFileExt, bIsReadOnly)
    End Sub
    Friend Function GetArchive() As Archive
        Return m_archive
    End Function
    Public ReadOnly Property Id() As Integer
        Get
            Id = m_nId
        End Get
    End Property

    Public Property ParentId() As Integer
        Get
            ParentId = m_nParentId
        End Get
        Set(ByVal value As Integer)
            m_nParentId = value

        End Set
    End Property

    <Web.Script.Serialization.ScriptIgnore()> _
Public Property Parent() As Folder
        Get
            ' Resolved once from m_nParentId through the archive; later reads reuse the cached
            ' folder.
            If m_folder Is Nothing Then
                m_folder = m_archive.GetFolder(m_nParentId)
            End If
            Parent = m_folder
        End Get
        Set(ByVal Value As Folder)
            If m_bIsReadOnly Then
                Throw New ApplicationException(StringResources.DecodeString(1342546776))
            End If
            m_folder = Value

        End Set
    End Property

    Public Property Name() As String
        Get
            Name = m_sName
        End Get
        Set(ByVal Value As String)
            m_sName = Value
        End Set
    End Property

    Public Property IsoDate() As String
        Get
            IsoDate = m_sIsoDate
        End Get
        Set(ByVal Value As String)
            m_sIsoDate = Value
        End Set
    End Property

    Public ReadOnly Property FileExt() As String
        Get
            FileExt = m_sFileExt
        End Get
    End Property

    Public ReadOnly Property IsGraphical() As Boolean
        Get
            IsGraphical = m_bIsGraphical
        End Get
    End Property

    Public ReadOnly Property PageCount() As Integer
        Get
            PageCount = m_nPageCount
        End Get
    End Property

    <Web.Script.Serialization.ScriptIgnore()> _
    Default Public ReadOnly Property Pages(ByVal nPageNr As Integer) As DocumentPage
        Get
            ' Pages are numbered from 1 to PageCount: with PageCount 3, indexes 1, 2 and 3 return
            ' a page and 0 or 4 throw. Each read builds a new DocumentPage, so its cached page id
            ' lives only as long as that object.
            If (nPageNr > 0 And nPageNr <= m_nPageCount) Then
                Pages = New DocumentPage(nPageNr, Me)
            Else
                Throw New ArgumentOutOfRangeException(StringResources.DecodeString(1342512720))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Changes only the stored count, which Pages uses at once as its new upper bound.
    ''' </summary>
    Friend Sub SetPageCount(ByVal nPageCount As Integer)
        m_nPageCount = nPageCount
    End Sub

    Public Function GetContent() As String
        Dim sContent As String = String.Empty
        ' Concatenates page texts in page order with nothing inserted between them; PageCount 0
        ' gives an empty string.
        For i As Integer = 1 To PageCount
            sContent += Pages(i).GetContent()
        Next
        Return sContent
    End Function

    Public Function GetBarcodes() As List(Of String)
        Dim arBarcodes As New List(Of String)
        For i As Integer = 1 To PageCount
            ' Barcodes from all pages are appended in page order, duplicates kept.
            arBarcodes.AddRange(Pages(i).GetBarcodes)
        Next
        Return arBarcodes
    End Function

    Public Function GetMetaData() As MetaData
        ' Metadata is taken from the first page only, so a document with PageCount 0 throws
        ' ArgumentOutOfRangeException here.
        GetMetaData = Pages(1).GetMetaData
    End Function

    Public Function GetAssociatedIcon(ByVal size As IconSizeEnum) As Image
        'Ask the archive for the icon best looking to represent this document into
        'the specified size
        If m_bIsGraphical Then
            ' The graphical flag picks the item type passed to the archive; the file extension is
            ' passed either way.
            GetAssociatedIcon = m_archive.GetAssociatedIcon(ItemTypeEnum.ItemTypeGraphical, size, m_sFileExt)
        Else
            GetAssociatedIcon = m_archive.GetAssociatedIcon(ItemTypeEnum.ItemTypeOther, size, m_sFileExt)
        End If
    End Function

    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            IsReadOnly = m_bIsReadOnly
        End Get
    End Property

    Public Shared Shadows Function Load(ByVal archive As Archive, ByVal nId As Integer) As Document
        ' Id 0 gives Nothing without an archive call; every other id is looked up with
        ' GetDocument.
        If nId = 0 Then
            Return Nothing
        Else
            Load = archive.GetDocument(nId)
        End If
    End Function

    ''' <summary>
    ''' Used by the constructor and Reload; it overwrites every field and clears the cached parent.
    ''' </summary>
    Private Sub Init(ByVal archive As Archive, ByVal nId As Integer, ByVal nParentId As Integer, ByVal sName As String, ByVal sIsoDate As String, ByVal nPageCount As Integer, ByVal bIsGraphical As Boolean, ByVal sFileExt As String, ByVal bIsReadOnly As Boolean)
        m_archive = archive
        m_nId = nId
        m_bIsReadOnly = bIsReadOnly
        m_sName = sName
        m_sIsoDate = sIsoDate
        m_nPageCount = nPageCount
        m_sFileExt = sFileExt
        m_bIsGraphical = bIsGraphical
        m_nParentId = nParentId
        m_folder = Nothing
    End Sub

    Friend Sub Reload()
        If m_nId > 0 Then
            Dim Doc As Document = m_archive.GetDocument(m_nId)
            If Not Doc Is Nothing Then
                ' Fields of the freshly loaded document are copied into this instance, so
                ' references held elsewhere see the new values; nothing changes when the id is not
                ' positive or the archive returns Nothing.
                Init(m_archive, Doc.m_nId, Doc.m_nParentId, Doc.m_sName, Doc.m_sIsoDate, Doc.m_nPageCount, Doc.m_bIsGraphical, Doc.m_sFileExt, Doc.IsReadOnly)
            End If
        End If
    End Sub

End Class

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class DocumentPage
    Private m_nPageNr As Integer
    Private m_nPageId As Integer
    Private m_nDiskSize As Integer
    Private m_document As Document
    Private m_imageInfo As ImageHandling.ImageInformation

    ''' <summary>
    ''' The page id and image information start empty and the disk size at 0; the page id is looked
    ''' up only when first needed.
    ''' </summary>
    Friend Sub New(ByVal nPageNr As Integer, ByVal document As Document)
        m_document = document
        m_nPageNr = nPageNr
        m_nPageId = 0
        m_nDiskSize = 0
        m_imageInfo = Nothing
    End Sub

    Public ReadOnly Property PageId() As Integer
        Get
            ' 0 means not yet looked up; the archive maps document id and page number to the page
            ' id, and a result of 0 makes the next read ask again.
            If m_nPageId = 0 Then
                m_nPageId = m_document.GetArchive().GetPageId(m_document.Id, m_nPageNr)
            End If
            Return m_nPageId
        End Get
    End Property

    Public ReadOnly Property DiskSize() As Integer
        Get
            Return m_nDiskSize
        End Get
    End Property

    Public Function GetContent() As String
        ' Content, barcodes and metadata are all fetched by PageId, so each of them triggers the
        ' page id lookup if it has not happened yet.
        Return m_document.GetArchive().GetPageContent(PageId)
    End Function

    Public Function GetBarcodes() As List(Of String)
        Return m_document.GetArchive().GetPageBarcodes(PageId)
    End Function

    Public Function GetMetaData() As MetaData
        Return m_document.GetArchive().GetPageMetaData(PageId)
    End Function
End Class


<System.Runtime.InteropServices.ComVisible(False)> _
Public Class ArchiveInfo
    Private m_archive As Archive
    Private m_nDocumentCount As Integer
    Private m_nPageCount As Integer
    Private m_nFolderCount As Integer

    Public Sub New(ByVal archive As Archive)
        m_archive = archive
        ' Failures while reading counters are swallowed, leaving all three counts at 0 until a
        ' later Refresh succeeds.
        Try
            Refresh()
        Catch excp As Exception
        End Try
    End Sub

    Public ReadOnly Property Name() As String
        Get
            ' Name and ProviderInfo are read from the provider on every access rather than cached.
            Name = m_archive.DBProvider.DBInfo.DatabaseName
        End Get
    End Property

    Public ReadOnly Property DocumentCount() As Integer
        Get
            Return m_nDocumentCount
        End Get
    End Property

    Public ReadOnly Property PageCount() As Integer
        Get
            Return m_nPageCount
        End Get
    End Property

    Public ReadOnly Property FolderCount() As Integer
        Get
            Return m_nFolderCount
        End Get
    End Property

    Public ReadOnly Property ProviderInfo() As String
        Get
            Return m_archive.DBProvider.DBInfo.ToString
        End Get
    End Property

    Public Sub Refresh()
        ' The three counter fields are handed to GetCounters, and the count properties only return
        ' what those fields hold afterwards.
        m_archive.DBProvider.DBInfo.GetCounters(m_nDocumentCount, m_nPageCount, m_nFolderCount)
    End Sub
End Class

Namespace Data
<System.Runtime.InteropServices.ComVisible(False)> _
Partial Public Class Ids
    Implements IList(Of Integer)

    ''' <summary>
    ''' Initialised inline, so the list exists before the constructor body runs.
    ''' </summary>
    Private m_items As New List(Of Integer)
    Private m_bIsReadOnly As Boolean
    Public Sub New()
        ' The parameterless form gives a writable list.
        Me.New(False)
    End Sub

    Public Sub New(ByVal bReadOnly As Boolean)
        m_bIsReadOnly = bReadOnly
        m_items.Clear()
    End Sub

    Friend Function GetItems() As List(Of Integer)
        ' Returns the inner list itself, so changes made through it skip the read-only check.
        Return m_items
    End Function

    Friend Sub SetItems(ByVal value As List(Of Integer))
        ' Adopts the given list as storage; later changes to that list show up here.
        m_items = value
    End Sub

    Friend Sub SetReadOnly(ByVal value As Boolean)
        m_bIsReadOnly = value
    End Sub

    Public Sub Add(ByVal item As Integer) Implements ICollection(Of Integer).Add
        ' Add, Clear, Remove, Insert, RemoveAt and the Item setter all throw when the flag is set.
        If m_bIsReadOnly Then
            Throw New Exception(StringResources.DecodeString(1342513449))
        Else
            m_items.Add(item)
        End If
    End Sub

    Public Sub Clear() Implements ICollection(Of Integer).Clear
        If m_bIsReadOnly Then
            Throw New Exception(StringResources.DecodeString(1342513449))
        Else
            m_items.Clear()
        End If
    End Sub

    Public Function Contains(ByVal item As Integer) As Boolean Implements ICollection(Of Integer).Contains
        Return m_items.Contains(item)
    End Function

    Public Sub CopyTo(ByVal array() As Integer, ByVal arrayIndex As Integer) Implements ICollection(Of Integer).CopyTo
        m_items.CopyTo(array, arrayIndex)
    End Sub


    Public Sub Sort(ByVal sortOrder As SortOrder)
        ' Sorts in place with an IdSortComparer built from the requested order.
        m_items.Sort(New IdSortComparer(sortOrder))
    End Sub

    Public ReadOnly Property Count() As Integer Implements ICollection(Of Integer).Count
        Get
            Return m_items.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements ICollection(Of Integer).IsReadOnly
        Get
            Return m_bIsReadOnly
        End Get
    End Property

    Public Function Remove(ByVal item As Integer) As Boolean Implements ICollection(Of Integer).Remove
        If m_bIsReadOnly Then
            Throw New Exception(StringResources.DecodeString(1342513449))
        Else
            Remove = m_items.Remove(item)
        End If
    End Function

    Public Function IndexOf(ByVal item As Integer) As Integer Implements IList(Of Integer).IndexOf
        Return m_items.IndexOf(item)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal item As Integer) Implements IList(Of Integer).Insert
        If m_bIsReadOnly Then
            Throw New Exception(StringResources.DecodeString(1342513449))
        End If
        m_items.Insert(index, item)
    End Sub

    Default Public Property Item(ByVal index As Integer) As Integer Implements IList(Of Integer).Item
        Get
            ' Indexes by position in the list, not by id value.
            Return m_items(index)
        End Get
        Set(ByVal value As Integer)
            If m_bIsReadOnly Then
                Throw New Exception(StringResources.DecodeString(1342513449))
            Else
                m_items(index) = value
            End If
        End Set
    End Property

    Public Sub RemoveAt(ByVal index As Integer) Implements IList(Of Integer).RemoveAt
        If m_bIsReadOnly Then
            Throw New Exception(StringResources.DecodeString(1342513449))
        Else
            m_items.RemoveAt(index)
        End If
    End Sub

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Integer) Implements System.Collections.Generic.IEnumerable(Of Integer).GetEnumerator
        Return m_items.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
        Return m_items.GetEnumerator
    End Function

    Overrides Function ToString() As String

        Dim sValue As String = String.Empty
        For i As Integer = 0 To Count - 1
            sValue &= Me.Item(i).ToString & StringResources.DecodeString(1342564168)
        Next
        ' Drops the last character of the text built after the final id; an empty list gives an
        ' empty string.
        If sValue.Length > 0 Then sValue = sValue.Substring(0, sValue.Length - 1)
        Return sValue
    End Function

    Shared Function FromArray(ByVal array() As Integer) As Ids
        Dim result As New Ids()

        ' Walks the array's own bounds, so items keep array order; an empty array gives an empty
        ' Ids.
        For i As Integer = array.GetLowerBound(0) To array.GetUpperBound(0)
            result.Add(array(i))
        Next
        Return result
    End Function

    Shared Function Intersect(ByVal a As Ids, ByVal b As Ids) As Ids
        ' Passing None makes the three-argument overload sort both inputs ascending first.
        Return Ids.Intersect(a, b, SortOrder.None)
    End Function

    Shared Function Intersect(ByVal a As Ids, ByVal b As Ids, ByVal currentSortOrder As SortOrder) As Ids
        Dim result As New Ids()
        Dim bInverted As Boolean = False

        ' With None, both inputs are sorted in place, so the callers' lists are reordered;
        ' Ascending or Descending means the inputs are expected in that order already.
        If currentSortOrder = SortOrder.None Then
            a.Sort(SortOrder.Ascending)
            b.Sort(SortOrder.Ascending)
        End If
        If currentSortOrder = SortOrder.Descending Then
            bInverted = True
        End If


        Dim pointerA As Integer = 0
        Dim pointerB As Integer = 0
        Dim nCntA As Integer = a.Count
        Dim nCntB As Integer = b.Count
        ' Merge walk: on a match the value is kept and both pointers move; otherwise the pointer
        ' at the value that cannot appear later in the other list moves. Ascending example: a = 1,
        ' 3, 5 and b = 3, 4, 5 yield 3 and 5. Duplicates pair off one to one, so 2, 2 against 2
        ' gives a single 2.
        While pointerA < nCntA And pointerB < nCntB
            If a(pointerA) = b(pointerB) Then
                result.Add(a(pointerA))
                pointerA += 1
                pointerB += 1
            Else
                If a(pointerA) < b(pointerB) Then
                    ' In descending order smaller values come later, so the list holding the
                    ' larger value advances instead.
                    If bInverted Then
                        pointerB += 1
                    Else
                        pointerA += 1
                    End If
                Else
                    If bInverted Then
                        pointerA += 1
                    Else
                        pointerB += 1
                    End If
                End If
            End If

        End While
        Return result
    End Function

    Partial Private NotInheritable Class IdSortComparer
        Implements IComparer(Of Integer)
        Private m_bInverted As Boolean
        Public Sub New()
            ' The parameterless form sorts ascending.
            Me.New(SortOrder.Ascending)
        End Sub
        Public Sub New(ByVal order As SortOrder)
            SetSortOrder(order)
        End Sub
        ''' <summary>
        ''' Compares the ids. Swapping the operands when m_bInverted is set puts larger ids first.
        ''' </summary>
        Public Function Compare(ByVal x As Integer, ByVal y As Integer) As Integer Implements System.Collections.Generic.IComparer(Of Integer).Compare
            If m_bInverted Then
                Return y.CompareTo(x)
            Else
                Return x.CompareTo(y)
            End If
        End Function
    End Class

End Class
End Namespace
