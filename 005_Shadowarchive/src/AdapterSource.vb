Imports System.IO

''' <summary>
''' The archive an export works on: its settings and folders, the session on one database
''' (Connect with the gateway of that database) and, through the session's image service, its
''' folders, documents, pages and files.
''' </summary>
Public NotInheritable Class AdapterSource

    ''' <summary>
    ''' Raised for each page while a document is exported; a handler may cancel the export.
    ''' </summary>
    Public Event Progress(ByVal sender As Object, ByVal e As ProgressEventArgs)

    Private m_applicationPath As String = String.Empty
    Private m_tempFolder As String = String.Empty
    Private m_options As New ArchiveOptions
    Private m_gateway As IQueryGateway
    Private m_service As WebSessionClient

    Public Sub SetApplicationPath(ByVal path As String)
        m_applicationPath = path
    End Sub

    ''' <summary>
    ''' The folder of the program and of the native libraries it loads.
    ''' </summary>
    Public Function GetBasePath() As String
        Return m_applicationPath
    End Function

    Public Sub SetTempFolder(ByVal path As String)
        m_tempFolder = path
    End Sub

    ''' <summary>
    ''' The folder that takes the files read from the database; made when first asked for.
    ''' </summary>
    Public Function GetTempFolder() As String
        Directory.CreateDirectory(m_tempFolder)
        Return m_tempFolder
    End Function

    ''' <summary>
    ''' The folder that takes the page images rendered from a PDF.
    ''' </summary>
    Public Function GetImagePageDir() As String
        Return GetTempFolder()
    End Function

    Public Function GetLogOptions() As ArchiveOptions
        Return m_options
    End Function

    Public ReadOnly Property AppConfig() As ArchiveOptions
        Get
            Return m_options
        End Get
    End Property

    ''' <summary>
    ''' Logs in on the database of the gateway: a database file (OleDb) as a shadow archive, any
    ''' other database through a session client. The session's own checks (licence, user rights)
    ''' decide the result; only Connected keeps the session and its gateway.
    ''' </summary>
    Public Function Connect(ByVal gateway As IQueryGateway) As LoginResult
        Disconnect()
        m_gateway = gateway
        If TypeOf gateway Is OleDbDataAccess Then
            m_service = New ShadowFSDocManager(Me, gateway)
        Else
            m_service = New WebSessionClient(Me, gateway)
        End If
        Dim result As LoginResult = m_service.Login()
        If result <> LoginResult.Connected Then Disconnect()
        Return result
    End Function

    Public Sub Disconnect()
        If m_service IsNot Nothing Then m_service.ClearImageCache()
        m_service = Nothing
        m_gateway = Nothing
    End Sub

    Friend Function GetImageService() As WebSessionClient
        Return m_service
    End Function

    Public Function GetQueryGateway() As IQueryGateway
        Return m_gateway
    End Function

    ''' <summary>
    ''' The counts of the archive (documents and folders) and its storage file.
    ''' </summary>
    Public ReadOnly Property CurrentDisk() As ArchiveDisk
        Get
            Dim documents, folders, infoFolders As Integer
            m_service.LoadCounts(documents, folders, infoFolders)
            Dim storage As String
            If TypeOf m_gateway Is OleDbDataAccess Then
                storage = m_gateway.GetConnectionString()
            Else
                storage = m_gateway.GetDatabaseName()
            End If
            Return New ArchiveDisk(documents, folders, storage)
        End Get
    End Property

    ''' <summary>
    ''' The path of a folder in the archive, from the root down; ids receives the folder ids of the
    ''' path.
    ''' </summary>
    Public Function BuildFolderPath(ByVal folderId As Integer, ByRef ids As List(Of Integer), ByRef depth As Integer) As String
        Return m_service.GetChildIds(folderId, ids, depth)
    End Function

    ''' <summary>
    ''' The icon of a file type (text holds its extension), as the session's image service loads it.
    ''' </summary>
    Public Function GetIcon(ByVal kind As ImageSourceKind, ByVal mode As ImageLoadMode, ByVal text As String) As Image
        Return m_service.LoadImageFile(text, mode)
    End Function

    ''' <summary>
    ''' Where the thumbnail of a document comes from: its stored file (with that file's
    ''' extension), its page images, or, for a document that is not found, an icon.
    ''' </summary>
    Public Sub GetIcon(ByVal documentId As Integer, ByRef kind As ImageSourceKind, ByRef extension As String)
        Dim descriptor As FileDescriptor = m_service.DocFolderlistGet(documentId)
        If descriptor Is Nothing Then
            kind = ImageSourceKind.Icon
            extension = String.Empty
        Else
            extension = descriptor.GetExtension()
            kind = If(String.IsNullOrEmpty(extension), ImageSourceKind.Page, ImageSourceKind.File)
        End If
    End Sub

    Public Function GetFolder(ByVal folderId As Integer) As Category
        Return m_service.PageFolderlistGet(folderId)
    End Function

    Public Function GetSubfolderList(ByVal folderId As Integer) As CategoryList
        Return m_service.DocPagelistGet(folderId)
    End Function

    Public Function GetFileList(ByVal folderId As Integer) As ItemList
        Return m_service.DocFolderListasabm(folderId)
    End Function

    ''' <summary>
    ''' 0 when the document has no such page.
    ''' </summary>
    Public Function GetPageId(ByVal documentId As Integer, ByVal pageNr As Integer) As Integer
        Using reader As IDataReader = m_gateway.ExecuteQueryReader(QueryId.GetPageIdQuery, documentId.ToString, pageNr.ToString)
            If reader IsNot Nothing AndAlso reader.Read Then Return DataReaderHelper.ReadIntColumn(0, reader)
        End Using
        Return 0
    End Function

    Public Function GetPageContent(ByVal pageId As Integer) As String
        Using reader As IDataReader = m_gateway.ExecuteQueryReader(QueryId.GetPageContentQuery01, pageId.ToString)
            If reader IsNot Nothing AndAlso reader.Read Then Return DataReaderHelper.ReadStringColumn(0, reader)
        End Using
        Return String.Empty
    End Function

    Public Function GetPageBarcodes(ByVal pageId As Integer) As List(Of String)
        Dim barcodes As New List(Of String)
        Using reader As IDataReader = m_gateway.ExecuteQueryReader(QueryId.GetPageContentQuery02, pageId.ToString)
            While reader IsNot Nothing AndAlso reader.Read
                barcodes.Add(DataReaderHelper.ReadStringColumn(0, reader))
            End While
        End Using
        Return barcodes
    End Function

    Public Function GetPageMetaData(ByVal pageId As Integer) As Annotation
        Using reader As IDataReader = m_gateway.ExecuteQueryReader(QueryId.GetPageMetaData, pageId.ToString)
            If reader IsNot Nothing AndAlso reader.Read Then
                Return New Annotation(pageId, DataReaderHelper.ReadStringColumn(0, reader), DataReaderHelper.ReadStringColumn(1, reader), DataReaderHelper.ReadStringColumn(2, reader), DataReaderHelper.ReadStringColumn(3, reader), DataReaderHelper.ReadStringColumn(4, reader), DataReaderHelper.ReadStringColumn(5, reader), DataReaderHelper.ReadStringColumn(6, reader), DataReaderHelper.ReadStringColumn(7, reader), DataReaderHelper.ReadStringColumn(8, reader), DataReaderHelper.ReadStringColumn(9, reader))
            End If
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the document's stored file to path; True when the file is there afterwards.
    ''' </summary>
    Public Function ExtractFile(ByVal documentId As Integer, ByVal path As String) As Boolean
        Return m_service.SavePageText(documentId, path)
    End Function

    ''' <summary>
    ''' Writes the document to path plus the extension of the format: as a PDF of its page images,
    ''' or (any other format) as its stored file. Returns the path written to; the file is missing
    ''' there when the export failed or was cancelled.
    ''' </summary>
    Public Function ExportDocument(ByVal documentId As Integer, ByVal path As String, ByVal format As OutputFormat) As String
        Dim descriptor As FileDescriptor = m_service.DocFolderlistGet(documentId)
        If descriptor Is Nothing Then Return path
        If format <> OutputFormat.PDFImageOnly Then
            Dim target As String = path & descriptor.GetExtension()
            ExtractFile(documentId, target)
            Return target
        End If
        Dim pdfPath As String = path & StringTable.GetString(1423653462)
        Dim builder As New PdfBuilder(Me)
        builder.BeginDocument(False)
        Dim pageCount As Integer = descriptor.GetPageCount()
        For pageNr As Integer = 1 To pageCount
            Dim e As New ProgressEventArgs(pageNr, pageCount)
            RaiseEvent Progress(Me, e)
            If e.IsCancelled() Then Return pdfPath
            Using page As Image = m_service.GetPageImage(GetPageId(documentId, pageNr), ImageFormat2.None)
                If page IsNot Nothing Then builder.AddImage(page)
            End Using
        Next
        builder.SaveFile(pdfPath)
        Return pdfPath
    End Function

    ''' <summary>
    ''' The position of an export (page n of total) and the caller's wish to cancel it.
    ''' </summary>
    Public NotInheritable Class ProgressEventArgs
        Inherits EventArgs

        Private m_position As Integer
        Private m_total As Integer
        Private m_cancel As Boolean

        Friend Sub New(ByVal position As Integer, ByVal total As Integer)
            m_position = position
            m_total = total
        End Sub

        Public Function GetPosition() As Integer
            Return m_position
        End Function

        Public Function GetTotal() As Integer
            Return m_total
        End Function

        Public Sub SetCancel(ByVal cancel As Boolean)
            m_cancel = cancel
        End Sub

        Public Function IsCancelled() As Boolean
            Return m_cancel
        End Function
    End Class

    ''' <summary>
    ''' The document and folder counts of the archive and the name of its storage file.
    ''' </summary>
    Public NotInheritable Class ArchiveDisk
        Private m_documents As Integer
        Private m_folders As Integer
        Private m_storage As String

        Friend Sub New(ByVal documents As Integer, ByVal folders As Integer, ByVal storage As String)
            m_documents = documents
            m_folders = folders
            m_storage = storage
        End Sub

        Public Function GetLastUsedID() As Integer
            Return m_documents
        End Function

        Public Function GetFreeSpace() As Integer
            Return m_folders
        End Function

        Public Function GetStgFile() As String
            Return m_storage
        End Function
    End Class

    ''' <summary>
    ''' The log settings of the archive's session and its image settings (thumbnail threads, deep
    ''' scaling), read from the program's settings.
    ''' </summary>
    Public NotInheritable Class ArchiveOptions
        Private m_loggingEnabled As Boolean
        Private m_logFile As String = String.Empty
        Private m_logLevel As Integer
        Private m_logPrefix As String = String.Empty
        Private m_append As Boolean

        Public Sub SetLoggingEnabled(ByVal value As Boolean)
            m_loggingEnabled = value
        End Sub

        Public Sub SetLogFile(ByVal value As String)
            m_logFile = value
        End Sub

        Public Sub SetLogLevel(ByVal value As Integer)
            m_logLevel = value
        End Sub

        Public Sub SetLogPrefix(ByVal value As String)
            m_logPrefix = value
        End Sub

        Public Sub SetAppend(ByVal value As Boolean)
            m_append = value
        End Sub

        Public ReadOnly Property LogPrefix() As String
            Get
                Return m_logPrefix
            End Get
        End Property

        ''' <summary>
        ''' Empty while logging is not enabled, so nothing is written.
        ''' </summary>
        Public ReadOnly Property LogFile() As String
            Get
                If Not m_loggingEnabled Then Return String.Empty
                Return m_logFile
            End Get
        End Property

        Public ReadOnly Property LogLevel() As Integer
            Get
                If Not m_loggingEnabled Then Return 0
                Return m_logLevel
            End Get
        End Property

        Public ReadOnly Property MaxThumbnailThreads() As Integer
            Get
                Return DatabasePaths.ReadValue("MaxThumbnailThreads", 1)
            End Get
        End Property

        Public ReadOnly Property DeepAdd() As Boolean
            Get
                Return DatabasePaths.ReadValue("DeepAdd", 0) <> 0
            End Get
        End Property

        ''' <summary>
        ''' No session validation is cached on this side: the default stands, and each session is
        ''' validated with the licence manager.
        ''' </summary>
        Public Function ValCache(ByVal key As String, ByVal defaultValue As Boolean, ByVal section As String) As Boolean
            Return defaultValue
        End Function
    End Class

    ''' <summary>
    ''' One hit of a search: the same as TelvoTra.Archive.SearchResult, found in this archive.
    ''' </summary>
    Public NotInheritable Class CacheRow
        Inherits TelvoTra.Archive.SearchResult

        Friend Sub New(ByVal owner As AdapterSource, ByVal itemId As Integer, ByVal pageNr As Integer, ByVal parentId As Integer, ByVal isDocument As Boolean,
                       ByVal name As String, ByVal isoDate As String, ByVal folderId As Integer, ByVal fileType As String)
            MyBase.New(Nothing, itemId, pageNr, parentId, isDocument, name, isoDate, folderId, fileType)
        End Sub
    End Class

End Class
