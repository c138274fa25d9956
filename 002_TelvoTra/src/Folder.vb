' Represents one archive folder: it keeps the folder's id, parent id, name, date text, notes and a
' read-only flag, and fetches related objects only when they are asked for. The parent folder
' comes from the archive's GetFolder, while subfolders and documents come from the archive's
' DBProvider and stay cached in fields until Init empties them. Load and Reload both go through
' the archive, and Reload reuses Init so the child caches are dropped and fetched again on next
' access. Only some of the setters honour the read-only flag.
Imports TelvoTra.Data
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class Folder
    Private m_bIsReadOnly As Boolean 'Readonly folders cannot be modified
    Private m_nId As Integer
    Private m_sName As String
    Private m_sIsoDate As String
    Private m_sNotes As String
    Private m_nParentId As Integer
    ''' <summary>
    ''' Cached parent, filled on the first Parent read from m_nParentId or by the Parent setter;
    ''' Init does not clear it.
    ''' </summary>
    Private m_folder As Folder
    Private m_archive As Archive

    ''' <summary>
    ''' Lazy caches for the child lists, where Nothing means not yet fetched; Init sets both back to
    ''' Nothing.
    ''' </summary>
    Private m_folders As FolderCollection
    Private m_documents As DocumentCollection

    Friend Sub New(ByVal archive As Archive, ByVal nId As Integer, ByVal nParentId As Integer, ByVal sName As String, ByVal sIsoDate As String, ByVal sNotes As String, ByVal bIsReadOnly As Boolean)
        Init(archive, nId, nParentId, sName, sIsoDate, sNotes, bIsReadOnly)
    End Sub

    Friend Function GetArchive() As Archive
        Return m_archive
    End Function

    ''' <summary>
    ''' Replaces the subfolder cache with a fresh query by this folder's id and returns the count,
    ''' which the SubFolders getter ignores.
    ''' </summary>
    Private Function setSubFolders() As Integer

        m_folders = m_archive.DBProvider.GetFolders(m_nId)
        setSubFolders = m_folders.Count
    End Function

    Private Function setDocuments() As Integer

        m_documents = m_archive.DBProvider.GetDocumentsByFolder(m_nId)
        setDocuments = m_documents.Count
    End Function

    Public Property Id() As Integer
        Get
            Id = m_nId
        End Get
        Set(ByVal Value As Integer)
            ' Id, Parent, Name and Notes refuse changes on a read-only folder with an
            ' ApplicationException; ParentId and IsoDate have no such check.
            If m_bIsReadOnly Then
                Throw New ApplicationException(StringResources.DecodeString(1342546776))
            End If
            m_nId = Value
        End Set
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
            ' Only the first read asks the archive, using the ParentId held at that moment; later
            ' reads return the cached folder.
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

    <Web.Script.Serialization.ScriptIgnore()> _
Public ReadOnly Property SubFolders() As FolderCollection
        Get
            ' Queried once per cache lifetime; a Reload resets the cache, so the next read queries
            ' the provider again.
            If m_folders Is Nothing Then
                setSubFolders()
            End If
            Return m_folders

        End Get
    End Property

    <Web.Script.Serialization.ScriptIgnore()> _
Public ReadOnly Property Documents() As DocumentCollection
        Get
            If m_documents Is Nothing Then
                setDocuments()
            End If
            Return m_documents
        End Get
    End Property

    Public Property Name() As String
        Get
            Name = m_sName
        End Get
        Set(ByVal Value As String)
            If m_bIsReadOnly Then
                Throw New ApplicationException(StringResources.DecodeString(1342546776))
            End If
            m_sName = Value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Notes = m_sNotes
        End Get
        Set(ByVal Value As String)
            If m_bIsReadOnly Then
                Throw New ApplicationException(StringResources.DecodeString(1342546776))
            End If
            m_sNotes = Value
        End Set
    End Property


    Public Property IsoDate() As String
        Get
            Return m_sIsoDate
        End Get
        Set(ByVal Value As String)
            m_sIsoDate = Value
        End Set
    End Property


    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            Return m_bIsReadOnly
        End Get
    End Property

    Friend Sub SetReadOnly(ByVal value As Boolean)
        ' Changes the flag that the guarded setters check; it is reachable only from code in the
        ' same assembly.
        m_bIsReadOnly = value
    End Sub

    ''' <summary>
    ''' An id of 0 returns Nothing without touching the archive; any other id, negative ones
    ''' included, is passed to GetFolder.
    ''' </summary>
    Public Shared Shadows Function Load(ByVal archive As Archive, ByVal nId As Integer) As Folder
        If nId = 0 Then
            Return Nothing
        Else
            Load = archive.GetFolder(nId)
        End If
    End Function


    ''' <summary>
    ''' Refreshes only for positive ids, and keeps the current values if the archive returns
    ''' Nothing. The parent id is taken from the stored ParentId of the loaded folder.
    ''' </summary>
    Friend Sub Reload()
        If m_nId > 0 Then
            Dim Fld As Folder = m_archive.GetFolder(m_nId)
            If Not Fld Is Nothing Then
                Init(m_archive, Fld.Id, Fld.ParentId, Fld.Name, Fld.IsoDate, Fld.Notes, Fld.IsReadOnly)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Shared by the constructor and Reload; it overwrites every scalar field and empties the
    ''' subfolder and document caches, but leaves m_folder as it was.
    ''' </summary>
    Private Sub Init(ByVal archive As Archive, ByVal nId As Integer, ByVal nParentId As Integer, ByVal sName As String, ByVal sIsoDate As String, ByVal sNotes As String, ByVal bIsReadOnly As Boolean)
        m_nId = nId
        m_archive = archive
        m_bIsReadOnly = bIsReadOnly
        m_sName = sName
        m_sNotes = sNotes
        m_sIsoDate = sIsoDate
        m_nParentId = nParentId
        m_folders = Nothing
        m_documents = Nothing
    End Sub
End Class
