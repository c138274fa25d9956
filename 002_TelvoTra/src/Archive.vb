Imports System.IO
Imports TelvoTra.Data

''' <summary>
''' The archive a host opens: its settings, its working and temp folders, and the session on one
''' database. Folders, documents, pages, search and user administration are reached through it.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class Archive

    Private m_settings As ArchiveSettings
    Private m_workingDirectory As String
    Private m_tempDirectory As String
    Private m_connection As DataConnection
    Private m_access As ArchiveRepository

    ''' <summary>
    ''' The working folder holds the program's own files; the temp folder, created here when
    ''' missing, takes the image files read from the database.
    ''' </summary>
    Public Sub New(ByVal settings As ArchiveSettings, ByVal workingDirectory As String, ByVal tempDirectory As String)
        m_settings = settings
        m_workingDirectory = workingDirectory
        m_tempDirectory = tempDirectory
        Directory.CreateDirectory(tempDirectory)
    End Sub

    Public ReadOnly Property Settings() As ArchiveSettings
        Get
            Return m_settings
        End Get
    End Property

    Public ReadOnly Property WorkingDirectory() As String
        Get
            Return m_workingDirectory
        End Get
    End Property

    Public ReadOnly Property TempDirectory() As String
        Get
            Return m_tempDirectory
        End Get
    End Property

    ''' <summary>
    ''' Logs in on the database. An Access archive is opened as a split archive (AccessDataSource),
    ''' any other database through the licence-checked ArchiveRepository. The result is the
    ''' repository's own; only Connected keeps the session.
    ''' </summary>
    Public Function Connect(ByVal database As IDatabase) As ConnectResultEnum
        Logout()
        If TypeOf database Is AccessData Then
            m_access = New AccessDataSource(Me, database)
        Else
            m_access = New ArchiveRepository(Me, database)
        End If
        m_connection = New DataConnection(database, New Admin.UserDetails(Me, 0, database.UserName, String.Empty, False, False, String.Empty, String.Empty, String.Empty, String.Empty, False, New List(Of Admin.UserGroup), False, True))
        Dim result As ConnectResultEnum = m_access.Connect()
        If result = ConnectResultEnum.Connected Then
            Dim user As Admin.UserDetails = Admin.GetUserDetails(database.UserName)
            If user IsNot Nothing Then m_connection.User = user
        Else
            m_access = Nothing
            m_connection = Nothing
        End If
        Return result
    End Function

    Public Sub Logout()
        If m_access IsNot Nothing Then m_access.Logout()
        m_access = Nothing
        m_connection = Nothing
    End Sub

    ''' <summary>
    ''' The database and the user of the open session; Nothing while not connected.
    ''' </summary>
    Public ReadOnly Property CurrentDataConnection() As DataConnection
        Get
            Return m_connection
        End Get
    End Property

    Friend ReadOnly Property InternalAccess() As IArchiveService
        Get
            Return m_access
        End Get
    End Property

    Friend ReadOnly Property DBProvider() As DatabaseProvider
        Get
            Return New DatabaseProvider(m_access)
        End Get
    End Property

    Public ReadOnly Property Admin() As Admin
        Get
            Return New Admin(Me)
        End Get
    End Property

    ''' <summary>
    ''' The search that the database hands out for this archive.
    ''' </summary>
    Public Function GetSearch() As ISearchPanel
        Return CType(m_connection.Database.RequestSearchInstance(Me), ISearchPanel)
    End Function

    Public Function GetFolder(ByVal nId As Integer) As Folder
        Return m_access.GetFolder(nId)
    End Function

    Public Function GetDocument(ByVal nId As Integer) As Document
        Return m_access.GetDocument(nId)
    End Function

    Public Function GetAssociatedIcon(ByVal itemType As ItemTypeEnum, ByVal size As IconSizeEnum, ByVal sFileExt As String) As Image
        Return m_access.GetIcon(sFileExt, size)
    End Function

    ''' <summary>
    ''' 0 when the document has no such page.
    ''' </summary>
    Public Function GetPageId(ByVal nDocumentId As Integer, ByVal nPageNr As Integer) As Integer
        Using reader As IDataReader = m_connection.Database.RunQuery(GlobalQueryEnum.GetPageIdQuery, nDocumentId.ToString, nPageNr.ToString)
            If reader IsNot Nothing AndAlso reader.Read Then Return DataReaderHelper.AnyInt32(0, reader)
        End Using
        Return 0
    End Function

    Public Function GetPageContent(ByVal nPageId As Integer) As String
        Using reader As IDataReader = m_connection.Database.RunQuery(GlobalQueryEnum.GetPageContentQuery01, nPageId.ToString)
            If reader IsNot Nothing AndAlso reader.Read Then Return DataReaderHelper.AnyString(0, reader)
        End Using
        Return String.Empty
    End Function

    Public Function GetPageBarcodes(ByVal nPageId As Integer) As List(Of String)
        Dim barcodes As New List(Of String)
        Using reader As IDataReader = m_connection.Database.RunQuery(GlobalQueryEnum.GetPageContentQuery02, nPageId.ToString)
            While reader IsNot Nothing AndAlso reader.Read
                barcodes.Add(DataReaderHelper.AnyString(0, reader))
            End While
        End Using
        Return barcodes
    End Function

    Public Function GetPageMetaData(ByVal nPageId As Integer) As MetaData
        Return m_access.GetMetaData(nPageId)
    End Function

    ''' <summary>
    ''' Plain settings file: "key=value" lines under "[section]" headers; keys before any header
    ''' belong to the empty section, where the log and image settings stand.
    ''' </summary>
    Public Class ArchiveSettings
        Private m_values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A missing file leaves every setting at its default.
        ''' </summary>
        Public Sub New(ByVal sFileName As String)
            If Not File.Exists(sFileName) Then Return
            Dim section As String = String.Empty
            For Each line As String In File.ReadAllLines(sFileName)
                line = line.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2).Trim()
                ElseIf line.Contains("=") AndAlso Not line.StartsWith(";") Then
                    Dim pos As Integer = line.IndexOf("="c)
                    m_values(section & "|" & line.Substring(0, pos).Trim()) = line.Substring(pos + 1).Trim()
                End If
            Next
        End Sub

        Public Function ReadString(ByVal key As String, ByVal defaultValue As String, ByVal section As String) As String
            Dim value As String = Nothing
            If m_values.TryGetValue(section & "|" & key, value) Then Return value
            Return defaultValue
        End Function

        Public Function ReadInteger(ByVal key As String, ByVal defaultValue As Integer, ByVal section As String) As Integer
            Dim value As Integer
            If Integer.TryParse(ReadString(key, String.Empty, section), value) Then Return value
            Return defaultValue
        End Function

        ''' <summary>
        ''' True, 1 and yes count as set, False, 0 and no as not set; anything else gives the default.
        ''' </summary>
        Public Function ReadBool(ByVal key As String, ByVal defaultValue As Boolean, ByVal section As String) As Boolean
            Select Case ReadString(key, String.Empty, section).ToLowerInvariant()
                Case "true", "1", "yes"
                    Return True
                Case "false", "0", "no"
                    Return False
            End Select
            Return defaultValue
        End Function

        Public ReadOnly Property LogPrefix() As String
            Get
                Return ReadString("LogPrefix", "TelvoTra", String.Empty)
            End Get
        End Property

        Public ReadOnly Property LogFile() As String
            Get
                Return ReadString("LogFile", String.Empty, String.Empty)
            End Get
        End Property

        ''' <summary>
        ''' 0 writes no log, 1 errors, 2 adds info, 3 adds debug.
        ''' </summary>
        Public ReadOnly Property LogLevel() As Integer
            Get
                Return ReadInteger("LogLevel", 0, String.Empty)
            End Get
        End Property

        Public ReadOnly Property PreserveSourceFiles() As Boolean
            Get
                Return ReadBool("PreserveSourceFiles", False, String.Empty)
            End Get
        End Property

        Public ReadOnly Property ThreadedImageConversion() As Boolean
            Get
                Return ReadBool("ThreadedImageConversion", False, String.Empty)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The database of the session and the user logged in on it.
    ''' </summary>
    Public NotInheritable Class DataConnection
        Private m_database As IDatabase
        Private m_user As Admin.UserDetails

        Friend Sub New(ByVal database As IDatabase, ByVal user As Admin.UserDetails)
            m_database = database
            m_user = user
        End Sub

        Public ReadOnly Property Database() As IDatabase
            Get
                Return m_database
            End Get
        End Property

        ''' <summary>
        ''' Until the user's own row is read after login, a read-only user without groups.
        ''' </summary>
        Public Property User() As Admin.UserDetails
            Get
                Return m_user
            End Get
            Friend Set(ByVal value As Admin.UserDetails)
                m_user = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Folder and document lists of the open session, and its database facts (DBInfo).
    ''' </summary>
    Friend NotInheritable Class DatabaseProvider
        Private m_access As ArchiveRepository

        Friend Sub New(ByVal access As ArchiveRepository)
            m_access = access
        End Sub

        Public Function GetFolders(ByVal nId As Integer) As FolderCollection
            Return m_access.GetFolders(nId)
        End Function

        Public Function GetDocumentsByFolder(ByVal nId As Integer) As DocumentCollection
            Return m_access.GetDocuments(nId)
        End Function

        Public ReadOnly Property DBInfo() As DatabaseProvider
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property DatabaseName() As String
            Get
                Return m_access.GetDatabase().DatabaseName
            End Get
        End Property

        Public Sub GetCounters(ByRef nDocumentCount As Integer, ByRef nPageCount As Integer, ByRef nFolderCount As Integer)
            m_access.LoadCounts(nDocumentCount, nPageCount, nFolderCount)
        End Sub

        Public Overrides Function ToString() As String
            Return m_access.GetDatabase().ToString()
        End Function
    End Class

    ''' <summary>
    ''' One hit of a search: the item, the page it was found on, the document it belongs to, and
    ''' the texts of the row. Hits past page 1 get their relation text read afterwards.
    ''' </summary>
    Public Class SearchResult
        Private m_archive As Archive
        Private m_itemId As Integer
        Private m_pageNr As Integer
        Private m_parentId As Integer
        Private m_isDocument As Boolean
        Private m_name As String
        Private m_date As String
        Private m_folderId As Integer
        Private m_fileType As String
        Private m_relation As String = String.Empty

        Friend Sub New(ByVal archive As Archive, ByVal nItemId As Integer, ByVal nPageNr As Integer, ByVal nParentId As Integer, ByVal bIsDocument As Boolean,
                       ByVal sName As String, ByVal sDate As String, ByVal nFolderId As Integer, ByVal sFileType As String)
            m_archive = archive
            m_itemId = nItemId
            m_pageNr = nPageNr
            m_parentId = nParentId
            m_isDocument = bIsDocument
            m_name = sName
            m_date = sDate
            m_folderId = nFolderId
            m_fileType = sFileType
        End Sub

        Public ReadOnly Property ItemId() As Integer
            Get
                Return m_itemId
            End Get
        End Property

        Public ReadOnly Property PageNr() As Integer
            Get
                Return m_pageNr
            End Get
        End Property

        Public ReadOnly Property ParentId() As Integer
            Get
                Return m_parentId
            End Get
        End Property

        Public ReadOnly Property IsDocument() As Boolean
            Get
                Return m_isDocument
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property IsoDate() As String
            Get
                Return m_date
            End Get
        End Property

        Public ReadOnly Property FolderId() As Integer
            Get
                Return m_folderId
            End Get
        End Property

        Public ReadOnly Property FileType() As String
            Get
                Return m_fileType
            End Get
        End Property

        Public ReadOnly Property Relation() As String
            Get
                Return m_relation
            End Get
        End Property

        Friend Sub FromRelationString(ByVal sRelation As String)
            m_relation = sRelation
        End Sub
    End Class
End Class
