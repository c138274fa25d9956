' Serves an archive of folders and page images from a query gateway, and handles logging in to
' that archive. Most lookups run one query through DataAccess and read columns by position through
' DataReaderHelper. The image methods first require EnsureLoggedIn and a positive DocCountGet.
' They then copy the image column to a temporary file, render it through the ConversionController
' shared under its lock, and delete the file. Listing methods ask LicenseChecker whether to run
' the unrestricted query or the property-filtered one. Connect or Login sets the session state
' that EnsureLoggedIn reads, and ClearImageCache resets it.
Imports System.Drawing
Imports System.IO

Partial Friend Class WebSessionClient
    Implements IImageService

#Region "Properties"
    Protected Host As AdapterSource
    Protected DataAccess As IQueryGateway
    Protected Authenticator As LicenseManager
    Protected LicenseChecker As ModuleLicense
    Protected ImageRenderer As ImageTools.ConversionController
    ''' <summary>
    ''' Set to True only by a successful Connect or Login and reset by ClearImageCache.
    ''' EnsureLoggedIn and ValidateSession read it before any page or listing work.
    ''' </summary>
    Protected IsLoggedIn As Boolean

    ''' <summary>
    ''' Exposed through UseFolderIdCache. When False, GetChildIds neither reads nor writes
    ''' _folderCache, so every path is rebuilt from the database.
    ''' </summary>
    Private _useFileCache As Boolean
    ''' <summary>
    ''' Keyed by folder id. Each value holds the built path, a table separator string, then the
    ''' ancestor-to-self id chain, in the layout written and parsed by GetChildIds.
    ''' </summary>
    Private _folderCache As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Counts cache entries that GetChildIds parsed successfully. It is only reported and reset by
    ''' DocFolderListGetEntitlement.
    ''' </summary>
    Private _folderCacheHits As Integer
    Private _thumbnailer As ImageUtilities
    ''' <summary>
    ''' Holds the web session id stored by Connect. It stays empty after Login, which makes
    ''' EnsureLoggedIn skip session validation and makes ClearImageCache call RemoveLock.
    ''' </summary>
    Private _sctSessionId As String
    ''' <summary>
    ''' Loaded once from configuration in the constructor. When True, ValidateSession returns True
    ''' at once, before it even checks IsLoggedIn.
    ''' </summary>
    Private _sctValidated As Boolean
#End Region

#Region "Construction"
    Public Sub New(ByVal source As AdapterSource, ByVal queryGateway As IQueryGateway)
        ' Logging is configured first, so every message written by the objects built below already
        ' uses the configured prefix, file and level.
        AppContext.Log.Prefix = source.AppConfig.LogPrefix
        AppContext.Log.LogFile = source.AppConfig.LogFile
        AppContext.Log.LogLevel = source.AppConfig.LogLevel

        Host = source
        DataAccess = queryGateway
        LicenseChecker = New ModuleLicense(DataAccess)
        Authenticator = New LicenseManager(DataAccess)

        ImageRenderer = New ImageTools.ConversionController(Me.Host)
        ' The renderer's thread limit and scale mode come from configuration: DeepAdd selects Deep
        ' scaling, anything else Standard.
        Me.ImageRenderer.SetMaxThreads(Me.Host.AppConfig.MaxThumbnailThreads)
        If Me.Host.AppConfig.DeepAdd Then
            Me.ImageRenderer.SetScaleMode(ImageTools.ScaleMode.Deep)
        Else
            Me.ImageRenderer.SetScaleMode(ImageTools.ScaleMode.Standard)
        End If

        Me._thumbnailer = New ImageUtilities(source)
        Me._thumbnailer.SetUseShellIcons(True)

        Me._useFileCache = True
        Me._folderCacheHits = 0
        Me._folderCache = New Dictionary(Of Integer, String)
        Me._sctSessionId = String.Empty

        Me.IsLoggedIn = False

        ' Reads a cached configuration value with False as the default, so a missing entry leaves
        ' session validation switched on.
        Me._sctValidated = Me.Host.AppConfig.ValCache(StringTable.GetString(1423684903), False, String.Empty)
    End Sub

#End Region

#Region "Folder Methods"

    Friend Overridable ReadOnly Property Gateway() As IQueryGateway
        Get
            Return DataAccess
        End Get
    End Property

    Friend Overridable ReadOnly Property License() As ModuleLicense
        Get
            Return LicenseChecker
        End Get
    End Property

    'toggle folder caching
    Public Property UseFolderIdCache() As Boolean Implements IImageService.UseFolderIdCache
        Get
            Return Me._useFileCache
        End Get
        Set(ByVal value As Boolean)
            Me._useFileCache = value
        End Set
    End Property

    'load info for documents, folders in database
    Friend Sub LoadCounts(ByRef aFiles As Integer, ByRef aFolders As Integer, ByRef aInfoFolders As Integer)
        ' Each output is zeroed first, so a count whose query returns no row is reported as 0
        ' rather than keeping the caller's old value.
        aFiles = 0
        aInfoFolders = 0
        aFolders = 0

        Using aRS As IDataReader = DataAccess.ExecuteQueryReader(QueryId.DocumentCount, 0)
            If aRS.Read Then
                aFiles = DataReaderHelper.ReadIntColumn(0, aRS)
            End If
        End Using

        ' Unlike the other two counts, this query is run with no parameter.
        Using aRS As IDataReader = Me.DataAccess.ExecuteQueryReader(QueryId.GetInfoFolderCount)
            If aRS.Read Then
                aInfoFolders = DataReaderHelper.ReadIntColumn(0, aRS)
            End If
        End Using

        ' The folder count is taken from the SearchTemplateCount query, which is run with
        ' parameter 0.
        Using aRS As IDataReader = DataAccess.ExecuteQueryReader(QueryId.SearchTemplateCount, 0)
            If aRS.Read Then
                aFolders = DataReaderHelper.ReadIntColumn(0, aRS)
            End If
        End Using
    End Sub

    'get info for one folder
    Public Overridable Function FolderGet(ByVal folderId As Integer) As IntList
        Dim aKey As Integer = 0
        Dim aFolder As IntList = Nothing

        ' The id is sent as a string. The whole reader is handed to ReadIntColumnAll for column 0,
        ' and its result is returned unchanged.
        Using aRS As IDataReader = DataAccess.ExecuteQueryReader(QueryId.SearchTemplatesGet, folderId.ToString())
            aFolder = DataReaderHelper.ReadIntColumnAll(0, aRS)
        End Using

        Return aFolder
    End Function

    'this gets the folder id for a docid
    Public Overridable Function FolderIdGet(ByVal documentId As Integer) As Integer Implements IImageService.GetDocumentId
        ' Returns column 0 of the first SearchTemplateGet row for the document. 0 means no row was
        ' found.
        Dim parentFolderId As Integer = 0

        Using _ds As IDataReader = Me.DataAccess.ExecuteQueryReader(QueryId.SearchTemplateGet, documentId.ToString())
            If _ds.Read() Then
                parentFolderId = DataReaderHelper.ReadIntColumn(0, _ds)
            End If
        End Using

        Return parentFolderId
    End Function

    'parent folder id specifically for subfolder
    Public Overridable Function GetPageCount(ByVal subFolderId As Integer) As Integer Implements IImageService.GetPageCount
        ' Whatever the interface name suggests, this returns the parent id from
        ' SearchTemplateParentIdGet for the sub folder, or 0 when no row comes back.
        Dim parentFolderId As Integer = 0

        Using _ds As IDataReader = DataAccess.ExecuteQueryReader(QueryId.SearchTemplateParentIdGet, subFolderId.ToString())
            If _ds.Read() Then
                parentFolderId = DataReaderHelper.ReadIntColumn(0, _ds)
            End If
        End Using

        Return parentFolderId
    End Function

    Public Overridable Function SetThumbnailSize(ByVal documentId As Integer, ByVal folderId As Integer) As Integer Implements IImageService.SetThumbnailSize
        ' Nothing is set or stored here. Both ids go as strings to FolderSubFolderParentIdGet, and
        ' column 0 of its first row is returned, or 0 without a row.
        Dim parentFolderId As Integer = 0

        Using _ds As IDataReader = Me.DataAccess.ExecuteQueryReader(QueryId.FolderSubFolderParentIdGet, New Object() {documentId.ToString, folderId.ToString})
            If _ds.Read() Then
                parentFolderId = DataReaderHelper.ReadIntColumn(0, _ds)
            End If
        End Using

        Return parentFolderId
    End Function

    'reads docinfo from the db given docid
    Public Overridable Function DocNodeGet(ByVal docid As Integer) As Annotation
        Dim n As Annotation = Nothing

        Using rs As IDataReader = Me.DataAccess.ExecuteQueryReader(QueryId.DocumentNodeGet, docid.ToString())
            If rs.Read() Then
                ' Columns 0 to 3 and 7 to 13 feed the Annotation, while columns 4 to 6 are
                ' skipped. Without a row the method returns Nothing.
                n = New Annotation(DataReaderHelper.ReadIntColumn(0, rs), DataReaderHelper.ReadStringColumn(1, rs), DataReaderHelper.ReadStringColumn(2, rs), DataReaderHelper.ReadStringColumn(3, rs), DataReaderHelper.ReadStringColumn(7, rs), DataReaderHelper.ReadStringColumn(8, rs), DataReaderHelper.ReadStringColumn(9, rs), DataReaderHelper.ReadStringColumn(10, rs), DataReaderHelper.ReadStringColumn(11, rs), DataReaderHelper.ReadStringColumn(12, rs), DataReaderHelper.ReadStringColumn(13, rs))
            End If
        End Using
        Return n
    End Function

    'note currently we concern ourself only with the first row of the resultset
    Public Overridable Function DocFileinfoGet(ByVal docid As Integer) As ImageTools.ConversionEventArgs

        Dim sFileInfo As ImageTools.ConversionEventArgs = Nothing
        Dim o() As Object

        Try
            Using rs As IDataReader = DataAccess.ExecuteQueryReader(QueryId.DocumentGet, docid.ToString())
                If rs IsNot Nothing AndAlso rs.Read Then
                    ' Arguments are taken in column order 0, 6, a literal 0, then 5, 3, 4, 1, 2,
                    ' with column 7 cast to ImageFormat2. Only the first row is read.
                    sFileInfo = New ImageTools.ConversionEventArgs(DataReaderHelper.ReadIntColumn(0, rs), DataReaderHelper.ReadIntColumn(6, rs), 0, DataReaderHelper.ReadIntColumn(5, rs), DataReaderHelper.ReadIntColumn(3, rs), DataReaderHelper.ReadIntColumn(4, rs), DataReaderHelper.ReadIntColumn(1, rs), DataReaderHelper.ReadIntColumn(2, rs), CType(DataReaderHelper.ReadIntColumn(7, rs), ImageFormat2))
                    ' kind of kludgey. we want to range check the resolutions here.
                    If sFileInfo.Dpi = 0 And sFileInfo.Angle = 0 Then
                        ' When both stored values are zero, the page is rendered through GetImage
                        ' and its pixel width and height are written back with
                        ' DocumentSetResolution. The returned object is updated only if the
                        ' command reports at least one affected row; for a 1700 by 2200 image, Dpi
                        ' becomes 1700 and Angle 2200. GetImage needs a login, so a logged-out
                        ' call leaves both zeros in place.
                        Dim sTmpImg As Image = GetImage(docid)
                        If sTmpImg IsNot Nothing Then
                            If Not sTmpImg.Size.IsEmpty Then
                                o = New Object() {sTmpImg.Size.Width, sTmpImg.Size.Height, docid}
                                If DataAccess.ExecuteCommand(SessionCommand.DocumentSetResolution, o) > 0 Then
                                    sFileInfo.Dpi = sTmpImg.Size.Width
                                    sFileInfo.Angle = sTmpImg.Size.Height
                                    AppContext.Log.LogMessage(2, StringTable.GetString(1423685760), New Object() {sFileInfo.Dpi, sFileInfo.Angle})
                                End If
                            End If
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            ' Any failure is logged, and sFileInfo is returned as it stood: Nothing, or built but
            ' with its zero values not filled in.
            AppContext.Log.LogMessage(1, StringTable.GetString(1423685718), ex.ToString)
        End Try

        Return sFileInfo
    End Function

    'Get Folder Caption
    Public Overridable Function FolderCaptionGet(ByVal folderId As Integer) As String
        ' Without a row the caption is an empty string. The caption itself is taken from column 1,
        ' not column 0.
        Dim folderCaption As String = String.Empty
        Using rs As IDataReader = Me.DataAccess.ExecuteQueryReader(QueryId.SearchTemplateNameGet, folderId.ToString())
            If rs.Read Then
                folderCaption = DataReaderHelper.ReadStringColumn(1, rs)
            End If
        End Using

        Return folderCaption
    End Function

    Public Overridable Function FolderNamesGet(ByVal folderId As Integer) As List(Of String)

        Dim names As New List(Of String)
        Using rs As IDataReader = Me.DataAccess.ExecuteQueryReader(QueryId.SearchTemplateNameGetPath, folderId.ToString)
            If rs.Read Then
                Dim raw As String = DataReaderHelper.ReadStringColumn(0, rs)
                Dim pathDelim() As String = {StringTable.GetString(1423685674)}
                ' RemoveEmptyEntries drops the blanks that leading, trailing or doubled separators
                ' would leave, so the list holds only real names. Without a row the list comes
                ' back empty.
                Dim foldNames() As String = raw.Split(pathDelim, StringSplitOptions.RemoveEmptyEntries)
                For foldi As Integer = 0 To foldNames.GetUpperBound(0)
                    names.Add(foldNames(foldi))
                Next
            End If
        End Using

        Return names
    End Function

    Public Overridable Function FolderdockeyGet(ByVal folderId As Integer) As Integer Implements IImageService.GetPageNumber
        Dim aFolder As Integer = 0

        Try
            Using aRS As IDataReader = DataAccess.ExecuteQueryReader(QueryId.SearchTemplateNameGetFolderParent, folderId.ToString)
                If aRS.Read Then
                    aFolder = DataReaderHelper.ReadIntColumn(0, aRS)
                    ' A stored 0 is returned as 1, so 0 reaches the caller only when no row was
                    ' found or the query threw.
                    If aFolder = 0 Then aFolder = 1
                End If
            End Using
        Catch ex As Exception
            ' The exception is logged with the folder id and swallowed, and whatever value was
            ' read so far is returned.
            AppContext.Log.LogMessage(1, StringTable.GetString(1423685994), folderId.ToString())
        End Try

        Return aFolder
    End Function
#End Region


#Region "Document Methods"

    'writes the thumbnail bytes of docid to a file
    Public Overridable Function SavePageText(ByVal dockey As Integer, ByVal filePath As String) As Boolean Implements IImageService.SavePageText
        Dim bThumb As Byte()

        ' A non-empty existing file is never overwritten and gives False. An empty existing file
        ' is treated as absent and overwritten.
        If File.Exists(filePath) AndAlso New FileInfo(filePath).Length > 0 Then
            AppContext.Log.LogMessage(1, StringTable.GetString(1423685947))
            Return False
        End If

        bThumb = New Byte() {}

        ' This uses thumbnail mode (a sequential reader). Zero bytes come back for no login, no
        ' pages, no row or a read error, and in each case no file is written.
        If ReadPageBytes(dockey, bThumb, True) > 0 Then
            File.WriteAllBytes(filePath, bThumb)
            ' After a write, success is judged by whether the file exists.
            Return File.Exists(filePath)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Deletes a page's temporary file, if one was made; a file that can't be deleted is left.
    ''' </summary>
    Protected Shared Sub DeleteTempFile(fileName As String)
        If fileName Is Nothing Then Return
        Try
            ' IOException and UnauthorizedAccessException are swallowed, so the cleanup in the
            ' callers' Finally blocks cannot replace their result or their original exception.
            If File.Exists(fileName) Then File.Delete(fileName)
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    'get the thumbnail bytes for docid
    Private Function ReadPageBytes(ByVal dockey As Integer, ByRef b() As Byte, ByVal isThumbNail As Boolean) As Integer
        AppContext.Log.LogMessage(2, StringTable.GetString(1423686092), dockey.ToString())
        ' b is replaced first, so every early return hands the caller an empty array and the
        ' result always equals b.Length.
        b = New Byte() {}

        If Not Me.EnsureLoggedIn() Then Return 0

        If DocCountGet(dockey) > 0 Then
            Dim rs As IDataReader = Nothing
            Try
                ' Both branches run the same query; only the kind of reader differs. The same flag
                ' is passed on to ReadBinaryColumn.
                If isThumbNail Then
                    rs = Me.DataAccess.ExecuteSequentialQueryReader(QueryId.ImagesGetThumbnail, dockey.ToString())
                Else
                    rs = Me.DataAccess.ExecuteQueryReader(QueryId.ImagesGetThumbnail, dockey.ToString())
                End If

                If rs.Read Then
                    DataReaderHelper.ReadBinaryColumn(rs, b, isThumbNail, 0)
                End If
            Catch ex As Exception
                ' The error is logged and b keeps what it held, often still empty, so the length
                ' returned below reflects the failure.
                AppContext.Log.LogMessage(1, StringTable.GetString(1423685994), dockey.ToString)
            Finally
                ' The reader is disposed here rather than in a Using block, because it stays
                ' Nothing when the query itself throws.
                If rs IsNot Nothing Then rs.Dispose()
            End Try
            Return b.Length
        Else
            AppContext.Log.LogMessage(1, StringTable.GetString(1423685667), dockey)
        End If

        Return 0
    End Function

    Public Overridable Function LoadPageBytes(ByVal dockey As Integer, ByRef b() As Byte) As Integer Implements IImageService.LoadPageBytes
        ' Always uses thumbnail mode, the same path SavePageText takes.
        Return ReadPageBytes(dockey, b, True)
    End Function

    ' get the thumbnail for docid at the specified resolution
    Public Overridable Function RenderPageImage(ByVal dockey As Integer, ByVal size As Size, ByVal resamp As ImageFormat2) As Image Implements IImageService.RenderPageImage
        ' The image column is copied to a timestamped file in the host's temp folder. The shared
        ' renderer then loads that file and returns an Image; the file is deleted whether
        ' rendering succeeded or not.
        AppContext.Log.LogMessage(2, StringTable.GetString(1423685926), dockey.ToString())
        Dim iml As Image = Nothing
        Dim aThumbFileString As String = Nothing

        If Not Me.EnsureLoggedIn() Then Return Nothing

        If DocCountGet(dockey) > 0 Then
            Try
                Using rs As IDataReader = Me.DataAccess.ExecuteSequentialQueryReader(QueryId.ImagesGetThumbnail, dockey.ToString())

                    If rs.Read Then

                        aThumbFileString = FilePathUtil.BuildTimestampedPath(Me.Host.GetTempFolder(), StringTable.GetString(1423677356), dockey.ToString())

                        DataReaderHelper.SaveColumnBytesToFile(0, rs, aThumbFileString, 1024 * 128)

                        ' SetFile and GetThumbnail must run as a pair, because the renderer keeps
                        ' the current file as state; another thread's SetFile between them would
                        ' render the wrong page. The lock object belongs to the
                        ' ConversionController class, so this section runs one at a time across
                        ' all instances.
                        SyncLock ImageTools.ConversionController.Lock
                            'prepare file and size. will load file and return it from cache on request.
                            Me.ImageRenderer.SetFile(aThumbFileString)

                            ' An empty size selects the renderer overload that takes no size; any
                            ' other size is passed through.
                            If size.IsEmpty Then
                                iml = Me.ImageRenderer.GetThumbnail(resamp)
                            Else
                                iml = Me.ImageRenderer.GetThumbnail(size, resamp)
                            End If
                        End SyncLock
                    End If
                End Using
            Catch ex As Exception
                AppContext.Log.LogMessage(1, StringTable.GetString(1423685883), dockey.ToString(), ex.ToString())
            Finally
                ' If Read found no row, aThumbFileString is still Nothing and DeleteTempFile
                ' returns at once.
                DeleteTempFile(aThumbFileString)
            End Try

            ' iml is Nothing after a missing row or a caught exception, so callers cannot tell
            ' those apart from the result.
            Return iml
        Else
            AppContext.Log.LogMessage(1, StringTable.GetString(1423685667), dockey)
        End If

        Return Nothing
    End Function

    ' get the thumbnail for docid at the specified resolution
    Public Overridable Function GetPageImage(ByVal dockey As Integer, ByVal resamp As ImageFormat2) As Image Implements IImageService.GetPageImage
        ' Size.Empty lets the renderer choose the output size.
        Return Me.RenderPageImage(dockey, Size.Empty, resamp)

    End Function

    Public Overridable Function GetImage(ByVal dockey As Integer) As Image
        ' Renders with ImageFormat2.Fastest and no size. DocFileinfoGet uses it to measure pages
        ' whose stored dimensions are zero.
        Return Me.RenderPageImage(dockey, Size.Empty, ImageFormat2.Fastest)
    End Function

    'stream thumbnail for a selected docid at specified resolution.
    Public Overridable Function ExportPageToStream(ByVal dockey As Integer, ByVal str As Stream, ByVal size As Size, ByVal resamp As ImageFormat2) As Boolean Implements IImageService.ExportPageToStream
        ' Follows the same steps as RenderPageImage, but the renderer writes into the caller's
        ' stream and its Boolean is returned. The stream is neither rewound nor closed here.
        AppContext.Log.LogMessage(2, StringTable.GetString(1423685839), dockey.ToString())
        If Not Me.EnsureLoggedIn() Then Return False

        If DocCountGet(dockey) > 0 Then
            Dim b As Boolean = False
            Dim rs As IDataReader = Nothing
            Dim aThumbFilePath As String = Nothing
            Try
                ' The reader is opened outside a Using block, so the Finally below disposes it and
                ' then deletes the temp file.
                rs = Me.DataAccess.ExecuteSequentialQueryReader(QueryId.ImagesGetThumbnail, dockey.ToString())

                If rs.Read Then
                    aThumbFilePath = FilePathUtil.BuildTimestampedPath(Me.Host.GetTempFolder(), StringTable.GetString(1423677356), dockey.ToString())

                    DataReaderHelper.SaveColumnBytesToFile(0, rs, aThumbFilePath, 1024 * 128)

                    SyncLock ImageTools.ConversionController.Lock
                        'prepare file and size. will load file and return it from cache on request.
                        Me.ImageRenderer.SetFile(aThumbFilePath)

                        If size.IsEmpty Then
                            b = Me.ImageRenderer.GetThumbnail(str, resamp)
                        Else
                            b = Me.ImageRenderer.GetThumbnail(str, size, resamp)
                        End If
                    End SyncLock
                End If
            Catch ex As Exception
                AppContext.Log.LogMessage(1, StringTable.GetString(1423685883), dockey.ToString(), ex.ToString())
            Finally
                If rs IsNot Nothing Then rs.Dispose()
                DeleteTempFile(aThumbFilePath)
            End Try

            ' b stays False when no row came back or an exception was caught.
            Return b
        Else
            AppContext.Log.LogMessage(1, StringTable.GetString(1423685667), dockey)
        End If

        Return False
    End Function

    Public Overridable Function ExportPage(ByVal dockey As Integer, ByVal str As Stream, ByVal resamp As ImageFormat2) As Boolean Implements IImageService.ExportPage
        Return Me.ExportPageToStream(dockey, str, Size.Empty, resamp)

    End Function

    Public Overridable Function WritePageToStream(ByVal dockey As Integer, ByVal str As Stream) As Boolean Implements IImageService.WritePageToStream
        ' Uses no size and ImageFormat2.Fastest, like GetImage.
        Return Me.ExportPageToStream(dockey, str, Size.Empty, ImageFormat2.Fastest)
    End Function

    Public Overridable Function GetImageSize(ByVal kind As IconSizeKind) As Size Implements IImageService.GetImageSize
        Dim sz As Size

        Try
            ' Any failure from the thumbnailer becomes Size.Empty instead of an exception.
            sz = Me._thumbnailer.GetIconSize(kind)
        Catch ex As Exception
            sz = Size.Empty
        End Try

        Return sz
    End Function

    'number of pages for a document
    Public Overridable Function DocCountGet(ByVal dockey As Integer) As Integer
        ' Returns LicenseChecker.ComputeFeatureByte for the key with -1L. The image and thumbnail
        ' methods proceed only when this is above 0 and log otherwise.
        Return Me.LicenseChecker.ComputeFeatureByte(dockey, -1L)
    End Function

    Public Overridable Function GetScaledImage(ByVal dockey As Integer, ByVal kind As IconSizeKind, ByVal rerender As Boolean) As Image Implements IImageService.GetScaledImage
        Dim octpy As Image

        If DocCountGet(dockey) > 0 Then
            ' A stored image is tried first. Only when rerender is True and nothing was stored
            ' does it try GetSingleImage and then GetIconByIndex at the icon size for kind. Unlike
            ' the render methods, this method does not call EnsureLoggedIn.
            octpy = Me._thumbnailer.LoadImageFromDatabase(dockey, kind)
            If rerender And octpy Is Nothing Then
                AppContext.Log.LogMessage(1, StringTable.GetString(1423685618))
                octpy = Me._thumbnailer.GetSingleImage(dockey, Me._thumbnailer.GetIconSize(kind))
                If octpy Is Nothing Then
                    octpy = Me._thumbnailer.GetIconByIndex(dockey, Me._thumbnailer.GetIconSize(kind))
                End If
            End If
            Return octpy
        Else
            AppContext.Log.LogMessage(1, StringTable.GetString(1423685667), dockey)
        End If

        Return Nothing
    End Function

    Public Overridable Function DocFolderlistGet(ByVal dockey As Integer) As FileDescriptor
        Dim n As FileDescriptor = Nothing
        Dim hide As Boolean = True
        Dim _lgd As String = String.Empty
        Dim m As ColumnKind = ColumnKind.Mutable
        Dim aRS As IDataReader = Nothing

        AppContext.Log.LogMessage(2, StringTable.GetString(1423685591), dockey.ToString())
        If Not Me.EnsureLoggedIn() Then Return Nothing

        ' An unlimited license runs the unrestricted query. Otherwise, if the license has bit
        ' indexes, the query is filtered by its bit string and license id. With neither, no query
        ' runs, aRS stays Nothing and the method returns Nothing.
        If Me.LicenseChecker.IsUnlimited() Then
            aRS = DataAccess.ExecuteQueryReader(QueryId.SearchTemplateGetByParents, dockey.ToString)
        ElseIf Me.LicenseChecker.GetBitIndexes.Count > 0 Then
            aRS = DataAccess.ExecuteQueryReader(QueryId.SearchTemplateGetByProperties, dockey.ToString, Me.LicenseChecker.GetBitString, Me.LicenseChecker.GetLicenseId.ToString)
        End If

        If aRS IsNot Nothing Then
            If aRS.Read Then
                ' Column 4 is parsed into the access state and date text, and TryGetImageInfo's
                ' Boolean result is ignored. TryGetImageInfo resets both outputs on each call, so
                ' nothing carries over.
                TryGetImageInfo(DataReaderHelper.ReadStringColumn(4, aRS), m, _lgd)

                ' The Boolean argument is True for Selective, Uneditable or Immutable and False
                ' only for Mutable; an empty column 4, for example, parses as Immutable and gives
                ' True. The parent id comes from column 3.
                n = New FileDescriptor(Me.Host, dockey, DataReaderHelper.ReadIntColumn(3, aRS), DataReaderHelper.ReadStringColumn(1, aRS), DataReaderHelper.ReadStringColumn(2, aRS), DataReaderHelper.ReadIntColumn(12, aRS),
                            m = ColumnKind.Selective Or m = ColumnKind.Uneditable Or m = ColumnKind.Immutable,
                            _lgd, hide)
            End If
            aRS.Close()
            aRS.Dispose()
        Else
            AppContext.Log.LogMessage(1, StringTable.GetString(1423685553))
        End If

        Return n
    End Function


    Public Overridable Function DocFolderListasabm(ByVal folderId As Integer) As ItemList
        Dim gsASADS As String = StringTable.GetString(1423651418)
        Dim asDels As String = StringTable.GetString(1423685536)

        Dim r As New ItemList
        Dim hide As Boolean = True
        Dim lastGoogledDate As String = String.Empty
        Dim immState As ColumnKind = ColumnKind.Mutable
        Dim aRS As IDataReader = Nothing

        AppContext.Log.LogMessage(2, StringTable.GetString(1423685535), folderId.ToString())
        ' Returns Nothing when not logged in, but an empty ItemList when the license allowed no
        ' query.
        If Not Me.EnsureLoggedIn() Then Return Nothing

        Dim folNodcParent As String
        ' Folder 0 uses a root criterion string; any other id uses a prefix string followed by the
        ' id. DocPagelistGet, CollectChildIds and FolderPathCacheToId build the same criterion
        ' this way.
        If folderId = 0 Then
            folNodcParent = StringTable.GetString(1423685491)
        Else
            folNodcParent = StringTable.GetString(1423685485) & folderId.ToString()
        End If

        If Me.LicenseChecker.IsUnlimited() Then
            aRS = DataAccess.ExecuteQueryReader(QueryId.SearchTemplatesGetByParents, folNodcParent, gsASADS, asDels)
        ElseIf Me.LicenseChecker.GetBitIndexes.Count > 0 Then
            aRS = DataAccess.ExecuteQueryReader(QueryId.SearchTemplatesGetByProperties, folNodcParent, gsASADS, asDels, Me.LicenseChecker.GetBitString, Me.LicenseChecker.GetLicenseId.ToString)
        End If

        If aRS IsNot Nothing Then
            ' immState and lastGoogledDate are reused for every row. That is harmless because
            ' TryGetImageInfo resets both each time.
            While aRS.Read()
                Dim docid As Integer = DataReaderHelper.ReadIntColumn(0, aRS)
                TryGetImageInfo(DataReaderHelper.ReadStringColumn(4, aRS), immState, lastGoogledDate)

                ' Each descriptor takes its own id from column 0 and the requested folderId as its
                ' parent, with the same Boolean rule as DocFolderlistGet.
                r.Add(New FileDescriptor(Me.Host, docid, folderId, DataReaderHelper.ReadStringColumn(1, aRS), DataReaderHelper.ReadStringColumn(2, aRS), DataReaderHelper.ReadIntColumn(12, aRS), immState = ColumnKind.Selective Or immState = ColumnKind.Uneditable Or immState = ColumnKind.Immutable,
                            lastGoogledDate, hide))
            End While
            aRS.Close()
            aRS.Dispose()
        Else
            AppContext.Log.LogMessage(1, StringTable.GetString(1423685553))
        End If
        Return r
    End Function

    Public Overridable Function PageFolderlistGet(ByVal pageKey As Integer) As Category
        Dim foldernodeitem As Category = Nothing
        Dim hidebit As Boolean = True
        Dim immState As ColumnKind = ColumnKind.Locked
        Dim aRS As IDataReader = Nothing

        AppContext.Log.LogMessage(2, StringTable.GetString(1423685466), pageKey.ToString())
        If Not Me.EnsureLoggedIn() Then Return Nothing

        ' Uses the same license branching as the other listing methods. Only the first row is
        ' used, and with no row Nothing is returned.
        If Me.LicenseChecker.IsUnlimited() Then
            aRS = DataAccess.ExecuteQueryReader(QueryId.ImagesGetParents, pageKey.ToString)
        ElseIf Me.LicenseChecker.GetBitIndexes.Count > 0 Then
            aRS = DataAccess.ExecuteQueryReader(QueryId.ImagesGetParentsByProperties, pageKey.ToString, Me.LicenseChecker.GetBitString, Me.LicenseChecker.GetLicenseId.ToString)
        End If

        If aRS IsNot Nothing Then
            If aRS.Read Then
                ' The parent id comes from column 3. Column 4 is passed through raw, not parsed as
                ' in the folder listings.
                foldernodeitem = New Category(Me.Host, pageKey, DataReaderHelper.ReadIntColumn(3, aRS), DataReaderHelper.ReadStringColumn(1, aRS), DataReaderHelper.ReadStringColumn(2, aRS), DataReaderHelper.ReadStringColumn(4, aRS), hidebit)
            End If
            aRS.Close()
            aRS.Dispose()
        Else
            AppContext.Log.LogMessage(1, StringTable.GetString(1423685553))
        End If

        Return foldernodeitem
    End Function

    Public Overridable Function DocPagelistGet(ByVal dockey As Integer) As CategoryList
        Dim foldernodeitemlist As New CategoryList
        Dim hidebit As Boolean = True
        Dim immState As ColumnKind = ColumnKind.Locked
        Dim aRS As IDataReader = Nothing
        Dim agSCopeST As String = StringTable.GetString(1423651418)

        AppContext.Log.LogMessage(2, StringTable.GetString(1423685446), dockey.ToString())
        ' Returns Nothing when not logged in. Otherwise it returns a list that is possibly empty,
        ' never Nothing.
        If Not Me.EnsureLoggedIn() Then Return Nothing

        Dim folparent As String
        If dockey = 0 Then
            folparent = StringTable.GetString(1423685491)
        Else
            folparent = StringTable.GetString(1423685485) & dockey.ToString()
        End If

        If Me.LicenseChecker.IsUnlimited() Then
            aRS = DataAccess.ExecuteQueryReader(QueryId.ImagesGetByParents, folparent, agSCopeST)
        ElseIf Me.LicenseChecker.GetBitIndexes.Count > 0 Then
            ' Unlike the sibling methods, this one also logs when the license allows neither
            ' query, and then logs again below because aRS stays Nothing.
            aRS = DataAccess.ExecuteQueryReader(QueryId.ImagesGetByProperties, folparent, agSCopeST, Me.LicenseChecker.GetBitString, Me.LicenseChecker.GetLicenseId.ToString)
        Else
            AppContext.Log.LogMessage(1, StringTable.GetString(1423685412))
        End If

        If aRS IsNot Nothing Then
            While aRS.Read
                Dim docid As Integer = DataReaderHelper.ReadIntColumn(0, aRS)
                ' Every Category built here records dockey as its parent, whatever its own id in
                ' column 0.
                foldernodeitemlist.Add(New Category(Me.Host, docid, dockey, DataReaderHelper.ReadStringColumn(1, aRS), DataReaderHelper.ReadStringColumn(2, aRS), DataReaderHelper.ReadStringColumn(4, aRS), hidebit))
            End While
            aRS.Close()
            aRS.Dispose()
        Else
            AppContext.Log.LogMessage(1, StringTable.GetString(1423685553))
        End If
        Return foldernodeitemlist
    End Function

#End Region

#Region "Convenience Functions Up High Because I Am Lazy"

    'appends the ids of all children of docid to pageIds, descending into the children that have children of their own
    Friend Overridable Function CollectChildIds(ByVal docid As Integer, ByRef pageIds() As Integer, ByVal fileSystem As Boolean, ByVal isSearchTemplate As Boolean) As Integer Implements IImageService.FindNumbers
        ' Walks the tree depth first. The flags pick the query: fileSystem takes
        ' ImagesGetByParent, else isSearchTemplate takes sub folders, else sub files. Rows are
        ' appended from the array's current length, so earlier entries are kept. The return value
        ' is the array's total length, not the number added; with 2 entries on entry and 3 rows,
        ' one of them flagged, this level leaves 5 and the flagged child's descendants follow.
        Dim nParents As Integer = 0
        Dim parentIds() As Integer = New Integer() {}
        Dim folPrnt As String

        Try
            If docid = 0 Then
                folPrnt = StringTable.GetString(1423685491)
            Else
                folPrnt = StringTable.GetString(1423685485) & CStr(docid)
            End If

            Dim rs As IDataReader
            If fileSystem Then
                rs = Me.DataAccess.ExecuteQueryReader(QueryId.ImagesGetByParent, folPrnt)
            ElseIf isSearchTemplate Then
                rs = Me.DataAccess.ExecuteQueryReader(QueryId.SearchTemplatesGetSubFolders, folPrnt)
            Else
                rs = Me.DataAccess.ExecuteQueryReader(QueryId.SearchTemplatesGetSubFiles, folPrnt)
            End If

            Dim nStart As Integer
            Dim nPages As Integer
            Try
                nStart = pageIds.Length
                nPages = nStart
                While rs.Read()
                    ReDim Preserve pageIds(nPages)
                    pageIds(nPages) = DataReaderHelper.ReadIntColumn(0, rs)
                    ' A nonzero column 1 marks a row with children of its own. Its id is queued
                    ' and expanded only after this reader is closed, so each level holds just one
                    ' open reader.
                    If DataReaderHelper.ReadIntColumn(1, rs) <> 0 Then
                        ReDim Preserve parentIds(nParents)
                        parentIds(nParents) = pageIds(nPages)
                        nParents += 1
                    End If
                    nPages += 1
                End While
            Catch ex As Exception
                ' A read error is logged and the rows gathered so far are kept; the flagged ones
                ' are still expanded below.
                AppContext.Log.LogMessage(1, StringTable.GetString(1423685375), ex.ToString)
            Finally
                rs.Close()
            End Try

            For nPages = 0 To nParents - 1
                ' pageIds is passed ByRef, so each recursive call extends the same array. The
                ' count it returns is not used here.
                CollectChildIds(parentIds(nPages), pageIds, fileSystem, isSearchTemplate)
            Next
        Catch ex As Exception
            AppContext.Log.LogMessage(1, StringTable.GetString(1423685375), ex.ToString)
        End Try

        Return pageIds.Length
    End Function

    Public Overridable Function LoadImageFile(ByVal sEncodedString As String, ByVal m_DefMagicStr As ImageLoadMode) As Image Implements IImageService.LoadImageFile
        Dim iImage As Image = Nothing

        Return iImage
    End Function


    Friend Overridable Sub ResolveAccessLevel(ByVal folderId As Integer, ByRef mutable As ColumnKind, ByRef lastgoogled As String)
        Dim immutable As Boolean = False
        Dim modstr As String = String.Empty

        ' Both outputs are set first. With no row at all, modstr stays empty, and TryGetImageInfo
        ' turns that into Immutable rather than Mutable.
        lastgoogled = String.Empty
        mutable = ColumnKind.Mutable

        Using rs As IDataReader = Me.DataAccess.ExecuteQueryReader(QueryId.MenuMutableGet, folderId.ToString())
            If rs.Read Then
                ' A nonzero column 0 means Locked, and the filter string in column 1 is then not
                ' read.
                immutable = Convert.ToBoolean(DataReaderHelper.ReadIntColumn(0, rs))
                If immutable = False Then
                    modstr = DataReaderHelper.ReadStringColumn(1, rs)
                End If
            End If
        End Using

        If immutable Then
            mutable = ColumnKind.Locked
        Else
            TryGetImageInfo(modstr, mutable, lastgoogled)
        End If
    End Sub

    'this parses the filter string and creates a filter for the caller.
    Public Overridable Function TryGetImageInfo(ByVal filterStr As String, ByRef immutableState As ColumnKind, ByRef lastgoogled As String) As Boolean Implements IImageService.TryGetImageInfo
        ' Returns False only when a non-empty filter matches none of the known forms; the state is
        ' then left Mutable and the filter is logged.
        Dim mutableFolder As Boolean = True

        lastgoogled = String.Empty

        ' filterStr must not be Nothing, because Trim is called on it directly.
        filterStr = filterStr.Trim()

        If filterStr.Length = 0 Then
            immutableState = ColumnKind.Immutable
        Else
            immutableState = ColumnKind.Mutable

            ' An exact match against one of ten table strings keeps the state Mutable and sets the
            ' date text to the paired table string.
            Select Case filterStr
                Case StringTable.GetString(1423653478) : lastgoogled = StringTable.GetString(1423653462)
                Case StringTable.GetString(1423653453) : lastgoogled = StringTable.GetString(1423653437)
                Case StringTable.GetString(1423653416) : lastgoogled = StringTable.GetString(1423653400)
                Case StringTable.GetString(1423653396) : lastgoogled = StringTable.GetString(1423653380)
                Case StringTable.GetString(1423653360) : lastgoogled = StringTable.GetString(1423653344)
                Case StringTable.GetString(1423653343) : lastgoogled = StringTable.GetString(1423653327)
                Case StringTable.GetString(1423653307) : lastgoogled = StringTable.GetString(1423653291)
                Case StringTable.GetString(1423653287) : lastgoogled = StringTable.GetString(1423653271)
                Case StringTable.GetString(1423653250) : lastgoogled = StringTable.GetString(1423653234)
                Case StringTable.GetString(1423653225) : lastgoogled = StringTable.GetString(1423653209)
                Case Else
                    ' Otherwise, prefixes are tested in order: the first gives Selective, the
                    ' second Uneditable. The third makes the rest of the filter the date text.
                    ' With a 3-character prefix and a 10-character filter, Right keeps 7
                    ' characters; if those begin and end with the two delimiter strings, Mid keeps
                    ' the inner 5.
                    If Left(filterStr, Len(StringTable.GetString(1423653205))) = StringTable.GetString(1423653205) Then
                        immutableState = ColumnKind.Selective
                    ElseIf Left(filterStr, Len(StringTable.GetString(1423685322))) = StringTable.GetString(1423685322) Then
                        immutableState = ColumnKind.Uneditable
                    ElseIf Left(filterStr, Len(StringTable.GetString(1423653177))) = StringTable.GetString(1423653177) Then
                        lastgoogled = Right(filterStr, Len(filterStr) - Len(StringTable.GetString(1423653177)))

                        If Left(lastgoogled, 1) = StringTable.GetString(1423653161) And Right(lastgoogled, 1) = StringTable.GetString(1423653153) Then
                            lastgoogled = Mid(lastgoogled, 2, Len(lastgoogled) - 2)
                        End If
                    Else
                        mutableFolder = False
                    End If
            End Select
        End If

        If Not mutableFolder Then
            AppContext.Log.LogMessage(1, StringTable.GetString(1423685315), filterStr)
        End If

        ' Lower-cases the date text on every path, including the exact-match results.
        lastgoogled = lastgoogled.ToLower()
        Return mutableFolder
    End Function

    'logs the folder cache statistics and empties the cache
    Public Overridable Sub DocFolderListGetEntitlement()
        ' Logs the cache size and the hit count, then resets both. Any exception is swallowed so
        ' the caller is never interrupted.
        Try
            AppContext.Log.LogMessage(1, StringTable.GetString(1423685267),
                                   _folderCache.Count.ToString(), _folderCacheHits.ToString())
            _folderCacheHits = 0
            _folderCache.Clear()
        Catch ex As Exception
        End Try
    End Sub

    'builds the full path of a folder recursively and caches it.
    'the recursion stops at a depth of 256, which suggests a circular parent dependency in the tables.
    Public Overridable Function GetChildIds(ByVal folderId As Integer, Optional ByRef iterations As List(Of Integer) = Nothing, Optional ByRef _loopbreaker As Integer = 0) As String Implements IImageService.GetChildIds
        ' Builds the path root first: it recurses to the parent before appending the separator and
        ' its own name. iterations collects ids from the root down to this folder, and the result
        ' is cached under this folder's id. Both optional arguments are ByRef and shared by the
        ' whole recursion.
        Dim cacheName As String = String.Empty
        Dim parentFolderID As Integer = 0

        ' _loopbreaker is never decremented, so it counts every call under one top-level call. At
        ' 256 a table string stands in for the path and no further parent is followed.
        _loopbreaker += 1
        If iterations Is Nothing Then
            iterations = New List(Of Integer)
        End If

        If 256 = _loopbreaker Then
            cacheName = StringTable.GetString(1423685230)
        Else
            ' On a hit the entry is split on the table separator. Part 0 becomes the path, and
            ' part 1 is split on backslashes and parsed into iterations, replacing what it held. A
            ' chain of ids 3 then 7 comes back as [3, 7].
            If Me._useFileCache AndAlso Me._folderCache.ContainsKey(folderId) Then
                Dim cachedEntry As String = Me._folderCache(folderId)

                If cachedEntry IsNot Nothing AndAlso cachedEntry.Length > 0 Then
                    Try
                        Dim parsum As String = cachedEntry
                        Dim aSeparator() As String = {StringTable.GetString(1423685674)}
                        cacheName = parsum.Split(aSeparator, StringSplitOptions.None)(0)

                        Dim parinter As String = cachedEntry
                        Dim deone() As String = {StringTable.GetString(1423685674)}
                        Dim fullparentkeydate As String = parinter.Split(deone, StringSplitOptions.None)(1)

                        iterations.Clear()
                        If Not String.IsNullOrEmpty(fullparentkeydate) Then
                            iterations.AddRange(Array.ConvertAll(Of String, Integer)(fullparentkeydate.Split(New Char() {"\"c}), New Converter(Of String, Integer)(AddressOf Convert.ToInt32)))
                        End If

                        Me._folderCacheHits += 1
                    Catch qse As Exception
                        AppContext.Log.LogMessage(1, StringTable.GetString(1423685223), qse.ToString())
                        cacheName = String.Empty
                    End Try
                End If
            End If

            If cacheName.Length = 0 Then
                ' MenuParentGet gives the parent id and this folder's name. Without a row the
                ' parent stays 0 and the name empty.
                Using adr As IDataReader = Me.DataAccess.ExecuteQueryReader(QueryId.MenuParentGet, folderId.ToString())
                    If adr.Read Then
                        parentFolderID = DataReaderHelper.ReadIntColumn(0, adr)
                        cacheName = DataReaderHelper.ReadStringColumn(1, adr)
                    End If
                End Using

                ' A positive parent is resolved first, so its path and ids come before this
                ' folder's. A parent of 0 marks the root, and the path then starts with the
                ' separator alone.
                If parentFolderID > 0 Then
                    cacheName = GetChildIds(parentFolderID, iterations, _loopbreaker) + StringTable.GetString(1423696480) + cacheName
                Else
                    cacheName = StringTable.GetString(1423696480) + cacheName
                End If

                'finally, we add it to the stack of folders we've cached
                iterations.Add(folderId)

                ' By this point iterations ends with this folder's own id, so each cached chain
                ' runs from the root down to itself.
                If Me._useFileCache Then
                    ' The stored value is path, separator, then the joined chain. This is the
                    ' layout the hit branch above splits apart, so both must change together. It
                    ' replaces a cached entry that was empty or did not parse.
                    Me._folderCache(folderId) = cacheName + StringTable.GetString(1423685674) + String.Join(StringTable.GetString(1423696480), Array.ConvertAll(Of Integer, String)(iterations.ToArray, New Converter(Of Integer, String)(AddressOf Convert.ToString)))
                End If
            End If
        End If

        Return cacheName
    End Function

    Public Overridable Function FolderPathCacheToId(ByVal path As String) As Integer
        ' Exactly one character is removed from each end when the path starts or ends with the
        ' table separator string.
        If path.StartsWith(StringTable.GetString(1423696480)) Then
            path = path.Substring(1, path.Length - 1)
        End If

        If path.EndsWith(StringTable.GetString(1423696480)) Then
            path = path.Substring(0, path.Length - 1)
        End If

        Dim docid As Integer = 0
        If path.Length > 0 Then
            ' An empty path, after trimming, skips the walk and returns 0.
            Dim folderNames() As String = path.Split(New Char() {"\"c})
            Dim parentID As Integer = 0
            Dim iPath As Integer = 0
            Dim success As Boolean = True
            ' Resolves names from the root down: each one is looked up with MenuChildGet under the
            ' current parent criterion. For a path of two names, the first might resolve to 12 and
            ' the second, under 12, to 40, giving 40; the first name not found stops the walk and
            ' returns 0.
            While success And iPath < folderNames.Length
                Dim folderCriteria As String
                If parentID = 0 Then
                    folderCriteria = StringTable.GetString(1423685491)
                Else
                    folderCriteria = StringTable.GetString(1423685485) & parentID.ToString
                End If
                Using rs As IDataReader = Me.DataAccess.ExecuteQueryReader(QueryId.MenuChildGet, folderNames(iPath), folderCriteria)
                    If rs IsNot Nothing Then
                        If rs.Read Then
                            parentID = DataReaderHelper.ReadIntColumn(0, rs)
                        Else
                            success = False
                        End If
                        rs.Close()
                    End If
                End Using
                iPath += 1
            End While

            If success Then
                docid = parentID
            End If
        End If

        Return docid
    End Function

#End Region

#Region "Logon Sequence"
    ''' <summary>
    ''' Whatever the name suggests, this fills the four outputs from Authenticator.GetLicenseRecord,
    ''' which takes them in the order part1, part4, part2, part3. All four start empty and stay
    ''' empty on the early return.
    ''' </summary>
    Public Overridable Sub SplitPathParts(ByRef part1 As String, ByRef part2 As String, ByRef part3 As String, ByRef part4 As String) Implements IImageService.SplitPathParts
        Dim reopened As Boolean = False

        part1 = String.Empty
        part2 = String.Empty
        part3 = String.Empty
        part4 = String.Empty

        ' When the gateway is open and not busy, a status other than Connected returns at once;
        ' otherwise the record is read and the gateway is closed afterwards. When it is closed or
        ' busy, the record is read with no status check and the connection is left as it is.
        If Not Me.DataAccess.IsClosed() AndAlso Not Me.DataAccess.IsBusy() Then
            reopened = True
            If Me.DataAccess.GetStatus() <> LoginResult.Connected Then
                Return
            End If
        End If

        Me.Authenticator.GetLicenseRecord(Me.DataAccess.GetSessionToken(), part1, part4, part2, part3)

        If reopened Then
            Me.DataAccess.Close()
        End If
    End Sub

    ' Checks the registration of the license
    Friend Overridable Function HasValidLicense() As Boolean
        ' Passes the gateway's current session token to CheckRegistration.
        Return Me.Authenticator.CheckRegistration(Me.DataAccess.GetSessionToken())
    End Function

    Friend Overridable Function EnsureLoggedIn() As Boolean
        ' Returns False when not logged in. A Login session (empty session id) passes without
        ' checks. A Connect session is revalidated on every call, and HasValidLicense is called
        ' before returning True, though its result is not used.
        If Me.IsLoggedIn Then
            If String.IsNullOrEmpty(Me._sctSessionId) Then
                Return True
            End If

            If Me.ValidateSession(Me._sctSessionId) Then
                Me.HasValidLicense()
                Return True
            End If
        End If

        Return False
    End Function

    'validate creds
    Public Overridable Function ValidateSession(ByVal SctId As String) As Boolean
        Dim bAuthorized As Boolean = False

        ' This configuration shortcut is checked before IsLoggedIn, so it returns True even with
        ' no login.
        If Me._sctValidated Then
            AppContext.Log.LogMessage(2, StringTable.GetString(1423685184))
            Return True
        End If

        If Not Me.IsLoggedIn Then
            Return False
        End If

        ' bAuthorized is filled by IsLicenseCurrent. On failure it only chooses which of the two
        ' messages below is logged; the result is False either way.
        If Me.Authenticator.IsLicenseCurrent(Me.DataAccess.GetSessionToken(), SctId, bAuthorized) Then
            Return True
        End If

        If bAuthorized Then
            AppContext.Log.LogMessage(1, StringTable.GetString(1423685157), SctId, Me.DataAccess.GetSessionToken())
            Return False
        End If

        AppContext.Log.LogMessage(1, StringTable.GetString(1423685106), SctId, Me.DataAccess.GetSessionToken())
        Return False
    End Function

    'only call this if using a datasource that provides login functionality.
    Public Overridable Function Connect(ByVal sctId As String) As LoginResult
        ' errate and bString only receive outputs from LoadLicense and are not used afterwards.
        Dim errate As String = String.Empty
        Dim bString As Boolean = False
        AppContext.Log.LogMessage(2, StringTable.GetString(1423685060), Me.DataAccess.GetSessionToken())

        Dim sAccess As LoginResult
        ' An empty session id is rejected before the gateway is touched, and an existing login
        ' gives AlreadyLoggedIn without changing any state.
        If String.IsNullOrEmpty(sctId) Then
            AppContext.Log.LogMessage(1, StringTable.GetString(1423685017))
            sAccess = LoginResult.InvalidWebSession
        ElseIf Me.IsLoggedIn Then
            sAccess = LoginResult.AlreadyLoggedIn
        Else
            If Me.DataAccess.IsClosed() Then
                sAccess = Me.DataAccess.Open()
            Else
                sAccess = Me.DataAccess.GetStatus()
            End If

            ' The checks run as a chain: ValidateLicense, LoadLicense, HasRestriction, then
            ' RegisterLicenseChecked with the session id. Only a full pass keeps Connected and
            ' sets _sctSessionId and IsLoggedIn, and each failure maps to its own result.
            If sAccess = LoginResult.Connected Then
                If Me.Authenticator.ValidateLicense() Then
                    If Me.LicenseChecker.LoadLicense(Me.DataAccess.GetSessionToken(), errate, bString) Then
                        If Me.Authenticator.HasRestriction(Me.DataAccess.GetSessionToken()) Then
                            If Me.Authenticator.RegisterLicenseChecked(Me.DataAccess.GetSessionToken(), sctId, False) Then
                                AppContext.Log.LogMessage(2, StringTable.GetString(1423684985), Me.DataAccess.ToString())
                                Me._sctSessionId = sctId
                                Me.IsLoggedIn = True
                            Else
                                sAccess = LoginResult.InvalidWebSession
                            End If
                        Else
                            sAccess = LoginResult.NoLoginRights
                        End If
                    Else
                        sAccess = LoginResult.AccessDenied
                    End If

                    ' A failure after ValidateLicense closes the gateway. This close sits inside
                    ' that branch, so an InvalidLicense result leaves the gateway as it was.
                    If Not (sAccess = LoginResult.Connected) And Not Me.DataAccess.IsClosed() Then
                        Me.DataAccess.Close()
                    End If
                Else
                    sAccess = LoginResult.InvalidLicense
                End If
            End If
        End If

        Return sAccess
    End Function

    'this is the original logon function that does not account for a web session
    Public Overridable Function Login() As LoginResult
        Dim errate As String = String.Empty
        Dim bString As Boolean = False
        AppContext.Log.LogMessage(2, StringTable.GetString(1423684961))

        Dim sAccess As LoginResult
        ' Follows the same chain as Connect, but it uses IsLicenseActive instead of
        ' HasRestriction. The login then succeeds only when GetLicenseRecord returns False, while
        ' True gives LicenseInUse. No session id is stored, so EnsureLoggedIn accepts this login
        ' without revalidating.
        If Me.IsLoggedIn Then
            sAccess = LoginResult.AlreadyLoggedIn
        Else
            If Me.DataAccess.IsClosed() Then
                sAccess = Me.DataAccess.Open()
            Else
                sAccess = Me.DataAccess.GetStatus()
            End If

            If sAccess = LoginResult.Connected Then
                If Me.Authenticator.ValidateLicense() Then
                    If Me.LicenseChecker.LoadLicense(Me.DataAccess.GetSessionToken(), errate, bString) Then
                        If Me.Authenticator.IsLicenseActive(Me.DataAccess.GetSessionToken()) Then
                            If Not Me.Authenticator.GetLicenseRecord(Me.DataAccess.GetSessionToken(), String.Empty, String.Empty, String.Empty, String.Empty) Then
                                AppContext.Log.LogMessage(2, StringTable.GetString(1423684985), Me.DataAccess.ToString())
                                Me.IsLoggedIn = True
                            Else
                                sAccess = LoginResult.LicenseInUse
                            End If
                        Else
                            sAccess = LoginResult.NoLoginRights
                        End If
                    Else
                        sAccess = LoginResult.AccessDenied
                    End If

                    ' The gateway is closed on the same conditions as in Connect.
                    If Not (sAccess = LoginResult.Connected) And Not Me.DataAccess.IsClosed() Then
                        Me.DataAccess.Close()
                    End If
                Else
                    sAccess = LoginResult.InvalidLicense
                End If
            End If
        End If

        Return sAccess
    End Function

    Public Overridable Sub ClearImageCache() Implements IImageService.ClearImageCache
        AppContext.Log.LogMessage(2, StringTable.GetString(1423684928))
        ' Only for an active login: a Login session (empty session id) has RemoveLock called, then
        ' the gateway is closed. The session id and the login flag are cleared in every case,
        ' while _folderCache is not touched here.
        If Me.IsLoggedIn Then
            If String.IsNullOrEmpty(Me._sctSessionId) Then
                Me.Authenticator.RemoveLock(Me.DataAccess.GetSessionToken())
            End If
            Me.DataAccess.Close()
            AppContext.Log.LogMessage(2, StringTable.GetString(1423684912))
        End If

        Me._sctSessionId = String.Empty

        ' After this, EnsureLoggedIn returns False, so the image and listing methods stop until
        ' Connect or Login succeeds again.
        Me.IsLoggedIn = False
    End Sub
#End Region

End Class
