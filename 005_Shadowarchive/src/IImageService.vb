' Declares the page, image and folder operations that callers reach through an interface, with
' pages, documents and folders all identified by integer ids. A page can be read as raw bytes,
' rendered or scaled to an Image, or written to a Stream in a chosen ImageFormat2; folder ids
' expand into the ids of their children. System.IO is imported for the Stream parameters.
Imports System.IO

Friend Interface IImageService
    Property UseFolderIdCache() As Boolean
    Function GetPageCount(ByVal documentId As Integer) As Integer
    Function SetThumbnailSize(ByVal width As Integer, ByVal height As Integer) As Integer
    Function GetDocumentId(ByVal pageId As Integer) As Integer
    Function GetPageNumber(ByVal pageId As Integer) As Integer
    Function SavePageText(ByVal pageId As Integer, ByVal text As String) As Boolean
    ''' <summary>
    ''' The bytes come back through the ByRef array, so an implementation may replace the caller's
    ''' array; the Integer return is a separate result.
    ''' </summary>
    Function LoadPageBytes(ByVal pageId As Integer, ByRef data() As Byte) As Integer
    Function RenderPageImage(ByVal pageId As Integer, ByVal targetSize As Size, ByVal imageFormat As ImageFormat2) As Image
    Function GetPageImage(ByVal pageId As Integer, ByVal imageFormat As ImageFormat2) As Image
    Function ExportPageToStream(ByVal pageId As Integer, ByVal output As Stream, ByVal targetSize As Size, ByVal imageFormat As ImageFormat2) As Boolean
    Function ExportPage(ByVal pageId As Integer, ByVal output As Stream, ByVal imageFormat As ImageFormat2) As Boolean
    Function WritePageToStream(ByVal pageId As Integer, ByVal output As Stream) As Boolean
    Function GetImageSize(ByVal iconSize As IconSizeKind) As Size
    Function GetScaledImage(ByVal pageId As Integer, ByVal iconSize As IconSizeKind, ByVal keepAspectRatio As Boolean) As Image
    Function LoadImageFile(ByVal fileName As String, ByVal mode As ImageLoadMode) As Image
    Function TryGetImageInfo(ByVal fileName As String, ByRef kind As ColumnKind, ByRef info As String) As Boolean
    ''' <summary>
    ''' Both ByRef parameters are Optional, so a caller may omit the list and count and use only the
    ''' String; when they are passed, they can carry extra results.
    ''' </summary>
    Function GetChildIds(ByVal parentId As Integer, Optional ByRef childIds As List(Of Integer) = Nothing, Optional ByRef childCount As Integer = 0) As String
    ''' <summary>
    ''' All four parameters are ByRef, so an implementation can write back the parts and may also
    ''' change fullPath itself.
    ''' </summary>
    Sub SplitPathParts(ByRef fullPath As String, ByRef drive As String, ByRef folder As String, ByRef fileName As String)
    Sub ClearImageCache()
    ''' <summary>
    ''' Appends the ids of the folder's children, and of their children in turn, to ids.
    ''' </summary>
    Function FindNumbers(ByVal folderId As Integer, ByRef ids() As Integer, ByVal fileSystem As Boolean, ByVal isSearchTemplate As Boolean) As Integer
    Function GetDatabase() As WebSessionClient.ArchiveDatabase
End Interface
