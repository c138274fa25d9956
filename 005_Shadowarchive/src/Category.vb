#Region "Class Category"

''' <summary>
''' Represents a category of the archive, part of a tree of categories.
''' </summary>
Public NotInheritable Class Category

#Region "Member Definitions"

    ''' <summary>
    ''' Flag indicating if the category is locked.
    ''' A locked category rejects changes of its id, parent, name and description.
    ''' </summary>
    Private m_Locked As Boolean

    ''' <summary>
    ''' Member definition; see GetId below
    ''' </summary>
    Private m_Id As Integer

    ''' <summary>
    ''' Member definition; see GetName below
    ''' </summary>
    Private m_Name As String

    ''' <summary>
    ''' Member definition; see GetDate below
    ''' </summary>
    Private m_Date As String

    ''' <summary>
    ''' Member definition; see GetDescription below
    ''' </summary>
    Private m_Description As String

    ''' <summary>
    ''' Member definition; see GetParentId below
    ''' </summary>
    Private m_ParentId As Integer

    ''' <summary>
    ''' Member definition; see GetParent below
    ''' </summary>
    Private m_Parent As Category

    ''' <summary>
    ''' Member definition; see GetStore below
    ''' </summary>
    Private m_Store As AdapterSource

    ''' <summary>
    ''' Member definition; see GetChildren below
    ''' </summary>
    Private m_Children As CategoryList

    ''' <summary>
    ''' Member definition; see GetItems below
    ''' </summary>
    Private m_Items As ItemList

#End Region

#Region "Constructor(s) and Creators"

    ''' <summary>
    ''' Instantiates a new category object.
    ''' </summary>
    ''' <param name="a_store">Store that contains this category.</param>
    ''' <param name="a_id">Unique identifier for this category.</param>
    ''' <param name="a_parent_id">Id of the parent category.</param>
    ''' <param name="a_name">Category name.</param>
    ''' <param name="a_date">Category date.</param>
    ''' <param name="a_description">Category description.</param>
    ''' <param name="a_is_locked">Tells if the category is locked.</param>
    Friend Sub New(ByVal a_store As AdapterSource, ByVal a_id As Integer, ByVal a_parent_id As Integer, ByVal a_name As String, ByVal a_date As String, ByVal a_description As String, ByVal a_is_locked As Boolean)
        ' The constructor and Refresh share this initialization, so both set the same fields and
        ' both leave the child and item caches empty.
        InternalNew(a_store, a_id, a_parent_id, a_name, a_date, a_description, a_is_locked)
    End Sub

    ''' <summary>
    ''' Returns the store
    ''' </summary>
    ''' <returns>store</returns>
    Friend Function GetStore() As AdapterSource
        Return m_Store
    End Function

#End Region

#Region "Loading of the collections"

    ''' <summary>
    ''' Loads the child categories.
    ''' </summary>
    ''' <returns>Count of child categories</returns>
    Private Function LoadChildren() As Integer
        m_Children = m_Store.GetImageService().DocPagelistGet(m_Id)
        Return m_Children.Count()
    End Function

    ''' <summary>
    ''' Loads the items of the category.
    ''' </summary>
    ''' <returns>Count of items</returns>
    Private Function LoadItems() As Integer
        m_Items = m_Store.GetImageService().DocFolderListasabm(m_Id)
        Return m_Items.Count()
    End Function
#End Region

#Region "Accessors"

    ''' <summary>
    ''' Unique ID of the category.
    ''' </summary>
    Public Function GetId() As Integer
        Return m_Id
    End Function

    ''' <summary>
    ''' Sets the ID of the category.
    ''' </summary>
    Public Sub SetId(ByVal a_id As Integer)
        ' The lock covers the id, name, description and parent setters; SetDate has no lock check,
        ' so the date can still change while the category is locked.
        If m_Locked Then Throw New ApplicationException(StringTable.GetString(1423679358))
        m_Id = a_id
    End Sub

    ''' <summary>
    ''' ID of the parent category.
    ''' </summary>
    Public Function GetParentId() As Integer
        Return m_ParentId
    End Function

    ''' <summary>
    ''' Sets the ID of the parent category.
    ''' </summary>
    Public Sub SetParentId(ByVal a_parent_id As Integer)
        If m_Locked Then Throw New ApplicationException(StringTable.GetString(1423679358))
        m_ParentId = a_parent_id
        m_Parent = Nothing
    End Sub

    ''' <summary>
    ''' Reference to the parent category.
    ''' </summary>
    Public Function GetParent() As Category
        ' Only a parent that was found, or one given through SetParent, is cached; if the store
        ' returns Nothing, the lookup runs again on the next call.
        If m_Parent Is Nothing Then
            m_Parent = m_Store.GetFolder(m_ParentId)
        End If
        Return m_Parent
    End Function

    ''' <summary>
    ''' Sets the parent category.
    ''' </summary>
    Public Sub SetParent(ByVal a_parent As Category)
        If m_Locked Then Throw New ApplicationException(StringTable.GetString(1423679358))
        m_Parent = a_parent
    End Sub

    ''' <summary>
    ''' Child categories of the category.
    ''' </summary>
    Public Function GetChildren() As CategoryList
        ' Children load on first access and stay cached until Refresh or InternalNew sets the
        ' cache back to Nothing.
        If m_Children Is Nothing Then
            LoadChildren()
        End If
        Return m_Children
    End Function

    ''' <summary>
    ''' Items of the category.
    ''' </summary>
    Public Function GetItems() As ItemList
        ' Items load on first access and stay cached until Refresh or InternalNew sets the cache
        ' back to Nothing.
        If m_Items Is Nothing Then
            LoadItems()
        End If
        Return m_Items
    End Function

    ''' <summary>
    ''' Name of the category.
    ''' </summary>
    Public Function GetName() As String
        Return m_Name
    End Function

    ''' <summary>
    ''' Sets the name of the category.
    ''' </summary>
    Public Sub SetName(ByVal a_name As String)
        If m_Locked Then Throw New ApplicationException(StringTable.GetString(1423679358))
        m_Name = a_name
    End Sub

    ''' <summary>
    ''' Description of the category.
    ''' </summary>
    Public Function GetDescription() As String
        Return m_Description
    End Function

    ''' <summary>
    ''' Sets the description of the category.
    ''' </summary>
    Public Sub SetDescription(ByVal a_description As String)
        If m_Locked Then Throw New ApplicationException(StringTable.GetString(1423679358))
        m_Description = a_description
    End Sub

    ''' <summary>
    ''' Date of the category.
    ''' </summary>
    Public Function GetDate() As String
        Return m_Date
    End Function

    ''' <summary>
    ''' Sets the date of the category.
    ''' </summary>
    Public Sub SetDate(ByVal a_date As String)
        m_Date = a_date
    End Sub

    ''' <summary>
    ''' Locked flag.
    ''' </summary>
    Public Function IsLocked() As Boolean
        Return m_Locked
    End Function

    ''' <summary>
    ''' Sets the locked flag.
    ''' </summary>
    Friend Sub SetLocked(ByVal a_is_locked As Boolean)
        ' This is Friend, so only code in this assembly can lock or unlock; while the flag is set,
        ' the guarded setters throw ApplicationException.
        m_Locked = a_is_locked
    End Sub

#End Region

#Region "Static Functions"

    ''' <summary>
    ''' Returns a category determined by the given ID or 
    ''' Nothing in case of 0.
    ''' </summary>
    ''' <param name="a_store">Store that contains the category.</param>
    ''' <param name="a_id">Unique identifier of the category.</param>
    ''' <returns>Category object.</returns>
    Public Shared Function FromId(a_store As AdapterSource, a_id As Integer) As Category
        ' Id 0 stands for no category, so the store is not asked for it.
        If a_id = 0 Then
            Return Nothing
        Else
            Return a_store.GetFolder(a_id)
        End If
    End Function

    ''' <summary>
    ''' Reloads the state of the category from the store.
    ''' </summary>
    Friend Sub Refresh()
        ' Ids of 0 or below are never reloaded, and if the store has no category with this id, the
        ' current state is kept unchanged.
        If m_Id > 0 Then
            Dim stored_category = m_Store.GetFolder(m_Id)
            If stored_category IsNot Nothing Then
                ' Every field is rebuilt from the stored copy, including the lock flag, so a lock
                ' set in the store applies here after the refresh.
                InternalNew(m_Store, stored_category.GetId, stored_category.GetParentId, stored_category.GetName, stored_category.GetDate, stored_category.GetDescription, stored_category.IsLocked)
            End If
        End If
    End Sub

#End Region

#Region "Private Functions"

    Private Sub InternalNew(ByVal a_store As AdapterSource, ByVal a_id As Integer, ByVal a_parent_id As Integer, ByVal a_name As String, ByVal a_date As String, ByVal a_description As String, ByVal a_is_locked As Boolean)
        m_Id = a_id
        m_Store = a_store
        m_Locked = a_is_locked
        m_Name = a_name
        m_Description = a_description
        m_Date = a_date
        m_ParentId = a_parent_id
        ' Setting both caches to Nothing is what makes the next GetChildren or GetItems call
        ' reload from the store.
        m_Children = Nothing
        m_Items = Nothing
    End Sub
#End Region

End Class

#End Region
