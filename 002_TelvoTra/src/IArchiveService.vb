Imports TelvoTra.Data

''' <summary>
''' The session an Archive works through: ArchiveRepository (and AccessDataSource) implement it, and
''' the searchers reach the database, child ids and connection facts through it.
''' </summary>
Friend Interface IArchiveService
    Function IsReady() As Boolean
    Sub SetEnabled(ByVal value As Boolean)
    Function GetDocGroupIds(ByVal iDocGroup As Integer) As Ids
    Function GetStatusCode(ByVal iFolderGroup As Integer) As Integer
    Function GetPageNumber(ByVal iAnnotationGroup As Integer) As Integer
    Function SetRange(ByVal iDocGroup As Integer, ByVal iInfoFolder As Integer) As Integer
    Function GetMetaData(ByVal iId As Integer) As MetaData
    Function GetImageInfo(ByVal iId As Integer) As ImageHandling.ImageInformation
    Function GetFileType(ByVal iId As Integer) As String
    Function GetKeywords(ByVal iId As Integer) As List(Of String)
    Function GetFileSize(ByVal iId As Integer) As Integer
    Function SetKeyword(ByVal iId As Integer, ByVal sFileName As String) As Boolean
    Function ReadImageData(ByVal iId As Integer, ByRef arData() As Byte) As Integer
    Function GetImage(ByVal iId As Integer, ByVal sizeRequested As Size, ByVal eRequestedImageType As ImageTypeEnum) As Image
    Function GetImageOfType(ByVal iId As Integer, ByVal requestedImageType As ImageTypeEnum) As Image
    Function GetThumbnail(ByVal iId As Integer) As Image
    Function SaveImage(ByVal iId As Integer, ByVal destination As System.IO.Stream, ByVal sizeRequested As Size, ByVal eRequestedImageType As ImageTypeEnum) As Boolean
    Function SaveImageOfType(ByVal iId As Integer, ByVal destination As System.IO.Stream, ByVal eRequestedImageType As ImageTypeEnum) As Boolean
    Function SaveToStream(ByVal iId As Integer, ByVal destination As System.IO.Stream) As Boolean
    Function GetThumbSize(ByVal iSize As ThumbSizeEnum) As Size
    Function SetPageCount(ByVal iId As Integer) As Integer
    Function GetThumbnailOfSize(ByVal iId As Integer, ByVal iSize As ThumbSizeEnum, ByVal bAdvancedResize As Boolean) As Image
    Function GetDocument(ByVal iId As Integer) As Document
    Function GetDocuments(ByVal iDocGroup As Integer) As DocumentCollection
    Function GetFolder(ByVal iId As Integer) As Folder
    Function GetFolders(ByVal iFolderGroup As Integer) As FolderCollection
    Function GetIcon(ByVal sPath As String, ByVal iSize As IconSizeEnum) As Image
    Function TryGetFile(ByVal sAnnotationGroup As String, ByRef dIT As ContentKind, ByRef iRedactionString As String) As Boolean
    Sub Reset()
    Function GetNameList(ByVal iId As Integer, Optional ByRef aiPathIds As List(Of Integer) = Nothing, Optional ByRef iDepth As Integer = Nothing) As String
    Function GetIdByName(ByVal sPath As String) As Integer
    Sub GetCredentials(ByRef sUserID As String, ByRef sPWD As String, ByRef sDomain As String, ByRef sLogonName As String)
    Function IsAvailable(ByVal sWebcacheID As String) As Boolean
    Function ConnectTo(ByVal sWebcacheID As String) As ConnectResultEnum
    Function Connect() As ConnectResultEnum
    Sub Logout()
    Function GetChildrenItems(ByVal iFolder As Integer, ByRef aiChildren() As Integer, ByVal bDocuments As Boolean, ByVal bFolders As Boolean) As Integer
    Function GetDatabase() As IDatabase
    Function GetConnectionInfo() As ConnectionInfo
End Interface

''' <summary>
''' What the searchers need to know of the connection: an embedded database (no server name) takes
''' the short query template, a server one also gets the database name and port.
''' </summary>
Friend NotInheritable Class ConnectionInfo
    Private ReadOnly m_database As IDatabase

    Friend Sub New(ByVal database As IDatabase)
        m_database = database
    End Sub

    Public Function IsEmbedded() As Boolean
        Return String.IsNullOrEmpty(m_database.ServerName)
    End Function

    Public Function GetDatabaseName() As String
        Return m_database.DatabaseName
    End Function

    Public Function GetServerPort() As Integer
        Return m_database.Port
    End Function
End Class
