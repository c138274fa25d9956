' Reads archive content through enumerated queries on an IDatabase: counts, metadata, image bytes,
' rendered images, documents, folders and folder paths. It also runs the login session that guards
' most of those reads. The constructor builds an access scope, a license checker, an image
' converter and a thumbnail renderer from the archive settings, and the methods below share them
' through fields. ReadImageBytes, GetImage, SaveImage and the document and folder readers first
' require EnsureSessionValid, which needs an earlier successful Connect or ConnectTo. The image
' readers also require a positive SetPageCount result for the item. GetNameList caches resolved
' folder paths per id until Reset clears them, and SetEnabled(False) turns that cache off.
Imports TelvoTra.Data

''' <summary>
''' Instance state includes the login flag, the web cache id and the path cache, so every caller of
''' one instance shares the same session and cache.
''' </summary>
Friend Class ArchiveRepository
    Implements IArchiveService

    ''' <summary>
    ''' The archive supplies the settings, the temp directory for image extraction, and the owner
    ''' passed into each Document and Folder built here.
    ''' </summary>
    Protected Archive As TelvoTra.Archive

    ''' <summary>
    ''' Database component made global to increase performance
    ''' </summary>
    Protected Database As IDatabase

    ''' <summary>
    ''' License checks used by Connect, ConnectTo, IsAvailable, HasActiveLicense, GetCredentials and
    ''' Logout, all keyed by Database.UserName.
    ''' </summary>
    Protected Access As LicenseChecker

    ''' <summary>
    ''' Decides which query variant the document and folder readers run, and supplies the access
    ''' mask behind SetPageCount.
    ''' </summary>
    Protected Scope As ItemAccessInfo

    ''' <summary>
    ''' Initialize instance to allow image conversion
    ''' </summary>
    Protected Converter As TelvoTra.ImageHandling.ImageConverter

    ''' <summary>
    ''' Set to True only by a fully successful Connect or ConnectTo; Logout sets it back to False.
    ''' </summary>
    Protected IsLoggedIn As Boolean
    ''' <summary>
    ''' Controls both the lookup and the insertion of entries in GetNameList, and is also the value
    ''' IsReady reports.
    ''' </summary>
    Private pathCacheEnabled As Boolean

    ''' <summary>
    ''' Each value holds the path text, then a separator string, then the ancestor-to-self ids
    ''' joined with the path delimiter. The ids let a cache hit rebuild the caller's id list.
    ''' </summary>
    Private pathCache As System.Collections.Generic.Dictionary(Of Integer, String)
    ''' <summary>
    ''' Counts successful cache reads in GetNameList; Reset logs it and sets it back to zero.
    ''' </summary>
    Private cacheHits As Integer
    ''' <summary>
    ''' Initialize instance for thumbnail image caching
    ''' </summary>
    Private thumbnails As ThumbnailRenderer
    ''' <summary>
    ''' Empty after Connect or Logout and set by ConnectTo. An empty value makes EnsureSessionValid
    ''' skip the availability check and makes Logout call ReleaseLock.
    ''' </summary>
    Private webCacheId As String
    ''' <summary>
    ''' When True, IsAvailable returns True before any login or key check is made.
    ''' </summary>
    Private licensingDisabled As Boolean

    ''' <summary>
    ''' This constructor makes no Connect call itself, so the instance starts logged out and needs
    ''' Connect or ConnectTo before session-guarded reads return data.
    ''' </summary>
    Public Sub New(ByVal currentArchive As TelvoTra.Archive, ByVal currentDatabase As IDatabase)

        AppLogger.Logger.Prefix = currentArchive.Settings.LogPrefix
        AppLogger.Logger.LogFile = currentArchive.Settings.LogFile
        AppLogger.Logger.LogLevel = currentArchive.Settings.LogLevel

        Me.Archive = currentArchive
        Me.Database = currentDatabase
        ' Scope and Access get the same Database instance, so their queries use the connection
        ' that Connect, ConnectTo and Logout open and close.
        Me.Scope = New ItemAccessInfo(Database)
        Me.Access = New LicenseChecker(Database)

        Me.Converter = New TelvoTra.ImageHandling.ImageConverter(Archive)
        Me.Converter.PreserveSourceFiles = Archive.Settings.PreserveSourceFiles
        ' The archive setting chooses between in-process threaded conversion and conversion
        ' through the external executable.
        If (Archive.Settings.ThreadedImageConversion) Then
            Me.Converter.ConversionMethod = TelvoTra.ImageHandling.ConversionMethodEnum.UseConversionThread
        Else
            Me.Converter.ConversionMethod = TelvoTra.ImageHandling.ConversionMethodEnum.UseConversionExe
        End If

        Me.thumbnails = New ThumbnailRenderer(currentArchive)
        Me.thumbnails.SetRenderEnabled(True)

        ' The path cache starts enabled; SetEnabled can switch it off without dropping entries
        ' already stored.
        Me.pathCacheEnabled = True

        Me.cacheHits = 0
        Me.pathCache = New System.Collections.Generic.Dictionary(Of Integer, String)

        Me.webCacheId = String.Empty
        Me.IsLoggedIn = False
        ' Read once here, so later changes to this setting do not affect an existing instance.
        Me.licensingDisabled = Archive.Settings.ReadBool(StringResources.DecodeString(1342558234), False, String.Empty)

    End Sub

    Friend Overridable Function GetDatabase() As IDatabase Implements IArchiveService.GetDatabase
        Return Database
    End Function

    Friend Overridable Function GetConnectionInfo() As ConnectionInfo Implements IArchiveService.GetConnectionInfo
        Return New ConnectionInfo(Database)
    End Function

    Friend Overridable Function GetScope() As ItemAccessInfo
        Return Scope
    End Function

    ''' <summary>
    ''' Reports the path cache flag, not connection or login state.
    ''' </summary>
    Public Function IsReady() As Boolean Implements IArchiveService.IsReady
        Return pathCacheEnabled
    End Function

    ''' <summary>
    ''' Only changes whether GetNameList reads and writes the cache; entries already stored stay
    ''' until Reset.
    ''' </summary>
    Public Sub SetEnabled(ByVal value As Boolean) Implements IArchiveService.SetEnabled
        pathCacheEnabled = value
    End Sub

    ''' <summary>
    ''' All three outputs are zeroed first, so a query that returns no row leaves its count at 0.
    ''' Each query runs and closes its own reader before the next one starts.
    ''' </summary>
    Friend Sub LoadCounts(ByRef documentCount As Integer, ByRef revisionCount As Integer, ByRef folderCount As Integer)

        documentCount = 0
        folderCount = 0
        revisionCount = 0

        ' New Object(0) {0} is a one-element array holding the value 0, passed as the single query
        ' parameter; the page count query gets the same parameter.
        Using reader As IDataReader = Database.RunQuery(GlobalQueryEnum.GetInfoDocumentCount, New Object(0) {0})
            If reader.Read Then
                documentCount = DataReaderHelper.AnyInt32(0, reader)
            End If
        End Using

        Using reader As IDataReader = Database.RunQuery(GlobalQueryEnum.GetInfoFolderCount)
            If reader.Read Then
                folderCount = DataReaderHelper.AnyInt32(0, reader)
            End If
        End Using

        Using reader As IDataReader = Database.RunQuery(GlobalQueryEnum.GetInfoPageCount, New Object(0) {0})
            If reader.Read Then
                revisionCount = DataReaderHelper.AnyInt32(0, reader)
            End If
        End Using

    End Sub

    ''' <summary>
    ''' No Read call is made here; AnyIds receives the open reader and builds the id list from
    ''' column 0 itself.
    ''' </summary>
    Public Overridable Function GetDocGroupIds(ByVal iDocGroup As Integer) As Ids Implements IArchiveService.GetDocGroupIds
        Dim iId As Integer = 0
        Dim docIds As Ids = Nothing

        Using reader As IDataReader = Database.RunQuery(GlobalQueryEnum.GetDocGroup, iDocGroup.ToString)
            docIds = DataReaderHelper.AnyIds(0, reader)
        End Using

        Return docIds
    End Function

    ''' <summary>
    ''' Returns column 0 of the first row, or 0 when the query returns no row; GetPageNumber and
    ''' SetRange follow the same pattern.
    ''' </summary>
    Public Overridable Function GetStatusCode(ByVal iFolderGroup As Integer) As Integer Implements IArchiveService.GetStatusCode
        Dim iReturn As Integer = 0

        Using reader As IDataReader = Database.RunQuery(GlobalQueryEnum.GetInfoFolderGroup, iFolderGroup.ToString)
            If reader.Read Then
                iReturn = DataReaderHelper.AnyInt32(0, reader)
            End If
        End Using

        Return iReturn
    End Function

    Public Overridable Function GetPageNumber(ByVal iAnnotationGroup As Integer) As Integer Implements IArchiveService.GetPageNumber
        Dim iReturn As Integer = 0

        Using reader As IDataReader = Database.RunQuery(GlobalQueryEnum.GetAnnotationGroup, iAnnotationGroup.ToString)
            If reader.Read Then
                iReturn = DataReaderHelper.AnyInt32(0, reader)
            End If
        End Using

        Return iReturn
    End Function

    ''' <summary>
    ''' Both ids are passed to the query as strings, in group-then-folder order.
    ''' </summary>
    Public Overridable Function SetRange(ByVal iDocGroup As Integer, ByVal iInfoFolder As Integer) As Integer Implements IArchiveService.SetRange
        Dim iReturn As Integer = 0

        Using reader As IDataReader = Database.RunQuery(GlobalQueryEnum.GetInfoFolder, iDocGroup.ToString, iInfoFolder.ToString)
            If reader.Read Then
                iReturn = DataReaderHelper.AnyInt32(0, reader)
            End If
        End Using

        Return iReturn
    End Function

    ''' <summary>
    ''' Returns Nothing when no row matches. The MetaData constructor takes columns 0 to 3 and 7 to
    ''' 13, so columns 4 to 6 of this query are not read.
    ''' </summary>
    Public Overridable Function GetMetaData(ByVal iId As Integer) As TelvoTra.MetaData Implements IArchiveService.GetMetaData
        Dim meta As TelvoTra.MetaData = Nothing
        Using reader As IDataReader = Database.RunQuery(GlobalQueryEnum.DocumentQuery01, iId.ToString)
            If reader.Read Then
                meta = New TelvoTra.MetaData(DataReaderHelper.AnyInt32(0, reader), DataReaderHelper.AnyString(1, reader), DataReaderHelper.AnyString(2, reader), DataReaderHelper.AnyString(3, reader),
                                    DataReaderHelper.AnyString(7, reader), DataReaderHelper.AnyString(8, reader), DataReaderHelper.AnyString(9, reader), DataReaderHelper.AnyString(10, reader),
                                    DataReaderHelper.AnyString(11, reader), DataReaderHelper.AnyString(12, reader), DataReaderHelper.AnyString(13, reader))
            End If
        End Using

        Return meta
    End Function

    ''' <summary>
    ''' Exceptions are logged and swallowed, so the caller gets Nothing, or an object whose size
    ''' backfill did not complete, instead of an error.
    ''' </summary>
    Public Overridable Function GetImageInfo(ByVal iId As Integer) As TelvoTra.ImageHandling.ImageInformation Implements IArchiveService.GetImageInfo
        Dim img As TelvoTra.ImageHandling.ImageInformation = Nothing

        Try
            Using reader As IDataReader = Database.RunQuery(GlobalQueryEnum.GetImageInfoQuery, iId.ToString)

                If Not reader Is Nothing AndAlso reader.Read Then
                    ' Column order feeds the constructor as 0, 6, a literal 0, 5, 3, 4, 1, 2, and
                    ' then column 7 cast to ImageTypeEnum; the constructor's argument order must
                    ' match.
                    img = New TelvoTra.ImageHandling.ImageInformation(DataReaderHelper.AnyInt32(0, reader), DataReaderHelper.AnyInt32(6, reader), 0, _
                        DataReaderHelper.AnyInt32(5, reader), DataReaderHelper.AnyInt32(3, reader), DataReaderHelper.AnyInt32(4, reader), DataReaderHelper.AnyInt32(1, reader), _
                        DataReaderHelper.AnyInt32(2, reader), CType(DataReaderHelper.AnyInt32(7, reader), ImageTypeEnum))
                    'update image width and height
                    If (img.Width = 0 And img.Height = 0) Then
                        ' A stored size of 0 by 0 is filled by rendering the full image through
                        ' GetThumbnail. That goes through GetImage, so it needs a valid session
                        ' and a positive access mask, or the size stays 0.
                        Dim bm As System.Drawing.Image = GetThumbnail(iId)
                        If (bm IsNot Nothing) Then
                            If (bm.Size.IsEmpty = False) Then
                                ' The in-memory width and height change only when the
                                ' UpdateWidthHeight statement reports at least one affected row,
                                ' so the object never shows a size the database did not accept.
                                If Database.ExecuteNonQuery(GlobalNonQueryEnum.UpdateWidthHeight, bm.Size.Width, bm.Size.Height, iId) > 0 Then
                                    img.Width = bm.Size.Width
                                    img.Height = bm.Size.Height
                                    AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342561175), img.Width, img.Height)
                                End If
                            End If
                        End If
                    End If

                End If
            End Using
        Catch oError As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561385), oError.ToString())
        End Try

        Return img
    End Function

    ''' <summary>
    ''' The type is read from column 1 of the first row; if there is no row the result is an empty
    ''' string.
    ''' </summary>
    Public Overridable Function GetFileType(ByVal iId As Integer) As String Implements IArchiveService.GetFileType
        Dim sReturn As String = String.Empty

        Using reader As IDataReader = Database.RunQuery(GlobalQueryEnum.ItemTypeQuery, iId.ToString)
            If reader.Read Then
                sReturn = DataReaderHelper.AnyString(1, reader)
            End If
        End Using

        Return sReturn
    End Function

    Public Overridable Function GetKeywords(ByVal iId As Integer) As System.Collections.Generic.List(Of String) Implements IArchiveService.GetKeywords
        Dim colKeywords As New System.Collections.Generic.List(Of String)

        Using reader As IDataReader = Database.RunQuery(GlobalQueryEnum.GetKeywords, iId.ToString)
            Dim sKeywords As String = DataReaderHelper.AnyString(0, reader)
            ' Splitting with RemoveEmptyEntries drops empty pieces, so an empty keyword field
            ' gives an empty list and doubled separators add no blank keywords.
            Dim arStringSplit() As String = sKeywords.Split(New String() {StringResources.DecodeString(1342540069)}, StringSplitOptions.RemoveEmptyEntries)

            For i As Integer = 0 To arStringSplit.GetUpperBound(0)
                colKeywords.Add(arStringSplit(i))
            Next
        End Using

        Return colKeywords
    End Function

    ''' <summary>
    ''' The result is 0 only when there is no row or an exception occurs. A row storing size 0 is
    ''' reported as 1, so any existing image gives a positive value.
    ''' </summary>
    Public Overridable Function GetFileSize(ByVal iId As Integer) As Integer Implements IArchiveService.GetFileSize
        Dim iReturn As Integer = 0

        Try
            Using reader As IDataReader = Database.RunQuery(GlobalQueryEnum.GetImageSize, iId.ToString)
                If reader.Read Then
                    iReturn = DataReaderHelper.AnyInt32(0, reader)

                    If iReturn = 0 Then iReturn = 1
                End If
            End Using
        Catch oError As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342560909), iId.ToString)
        End Try

        Return iReturn
    End Function

    ''' <summary>
    ''' Writes the item's image bytes to sFileName.
    ''' </summary>
    Public Overridable Function SetKeyword(ByVal iId As Integer, _
                                          ByVal sFileName As String) As Boolean Implements IArchiveService.SetKeyword

        ' An existing non-empty file is never overwritten; the method logs and returns False. A
        ' missing or zero-length file goes on to be written.
        If System.IO.File.Exists(sFileName) AndAlso New System.IO.FileInfo(sFileName).Length > 0 Then
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561118))
            Return False
        End If

        Dim arData() As Byte = New Byte(-1) {}
        ' The file is written only when ReadImageBytes returned at least one byte, so a failed
        ' read leaves the target untouched.
        If ReadImageBytes(iId, arData, True) > 0 Then
            System.IO.File.WriteAllBytes(sFileName, arData)
        End If

        ' The result is whether the file exists afterwards, so an existing empty file gives True
        ' even when no bytes were read.
        Return System.IO.File.Exists(sFileName)

    End Function

    ''' <summary>
    ''' Steps run in a fixed order: clear the buffer, check the session, check the access mask, then
    ''' query. arData therefore holds no stale bytes on any early exit, and data is only queried for
    ''' readable items.
    ''' </summary>
    Private Function ReadImageBytes(ByVal iId As Integer, ByRef arData() As Byte, ByVal delegateSequentialAccess As Boolean) As Integer
        'queries the image data, returns the number of bytes read 
        ' during the data query

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342560979), iId.ToString)
        ReDim arData(-1)

        If Not EnsureSessionValid() Then
            Return 0
        End If

        If Me.SetPageCount(iId) > 0 Then

            Try
                Dim reader As IDataReader

                ' The same flag picks the sequential-access query and is passed on to
                ' AnyByteArray, so the reader mode and the way the bytes are read always match.
                If delegateSequentialAccess Then
                    reader = Database.RunQuerySequentialAccess(GlobalQueryEnum.GetImageData, iId.ToString)
                Else
                    reader = Database.RunQuery(GlobalQueryEnum.GetImageData, iId.ToString)
                End If

                Try
                    If reader.Read Then
                        DataReaderHelper.AnyByteArray(reader, arData, delegateSequentialAccess, 0)
                    End If
                Finally
                    ' The reader is not in a Using block, so it is closed and disposed here even
                    ' when AnyByteArray throws.
                    reader.Close()
                    reader.Dispose()
                End Try

            Catch oError As Exception
                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342560909), iId.ToString)
            End Try

            ' Returned after the inner Try, so when an exception is logged the caller gets however
            ' many bytes were filled, possibly 0.
            Return arData.Length

        Else
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561357), iId)
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Always uses sequential access.
    ''' </summary>
    Public Overridable Function ReadImageData(ByVal iId As Integer, ByRef arData() As Byte) As Integer Implements IArchiveService.ReadImageData
        'queries the image data, returns the number of bytes read 
        ' during the data query
        Return ReadImageBytes(iId, arData, True)
    End Function

    ''' <summary>
    ''' Streams the stored image into a temp file and converts it to the requested type. An empty
    ''' sizeRequested returns the image at its own size. Returns Nothing on session, access,
    ''' missing-row or conversion failure.
    ''' </summary>
    Public Overridable Function GetImage(ByVal iId As Integer, ByVal sizeRequested As System.Drawing.Size, ByVal eRequestedImageType As ImageTypeEnum) As System.Drawing.Image Implements IArchiveService.GetImage

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342561081), iId.ToString)

        Dim oImage As System.Drawing.Image = Nothing

        If Not EnsureSessionValid() Then
            Return Nothing
        End If

        If Me.SetPageCount(iId) > 0 Then

            Try

                Using reader As IDataReader = Database.RunQuerySequentialAccess(GlobalQueryEnum.GetImageData, iId.ToString)
                    If reader.Read Then
                        ' The temp name is built from the archive temp directory, a fixed prefix
                        ' and the item id, with a timestamp that separates repeated requests for
                        ' the same id.
                        Dim sTempFile As String = PathUtil.CreateTimestampedFilePath(Archive.TempDirectory, StringResources.DecodeString(1342552899), iId.ToString)
                        ' The blob is copied to disk in 1024 * 128 = 131072 byte chunks through
                        ' the sequential-access reader, so the whole image is never held in one
                        ' array.
                        DataReaderHelper.AnyByteArray(0, reader, sTempFile, 1024 * 128)

                        ' SetImageSource and GetImageDest share state on the converter. The lock
                        ' object is reached through the type name, so conversions are serialized
                        ' across all instances of this class.
                        SyncLock TelvoTra.ImageHandling.ImageConverter.LockObject
                            Converter.SetImageSource(sTempFile)
                            If sizeRequested.IsEmpty Then
                                oImage = Converter.GetImageDest(eRequestedImageType)
                            Else
                                oImage = Converter.GetImageDest(sizeRequested, eRequestedImageType)
                            End If
                        End SyncLock

                    End If
                End Using
            Catch oError As Exception
                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561054), iId.ToString, oError.ToString())
            End Try
        Else
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561357), iId)
        End If

        Return oImage

    End Function

    Public Overridable Function GetImageOfType(ByVal iId As Integer, ByVal requestedImageType As ImageTypeEnum) As System.Drawing.Image Implements IArchiveService.GetImageOfType
        'default for requesting default size image    
        ' returns NULL if image does not exist
        Return GetImage(iId, System.Drawing.Size.Empty, requestedImageType)
    End Function

    ''' <summary>
    ''' Returns the full image at its own size with automatic type selection; it does not use the
    ''' thumbnail renderer.
    ''' </summary>
    Public Overridable Function GetThumbnail(ByVal iId As Integer) As System.Drawing.Image Implements IArchiveService.GetThumbnail
        'default for requesting default size image    
        ' returns NULL if image does not exist
        Return GetImage(iId, System.Drawing.Size.Empty, ImageTypeEnum.ImageTypeAuto)

    End Function

    ''' <summary>
    ''' Same path as GetImage, except the converter writes into the destination stream and the
    ''' result reports whether that succeeded. Any failure, including an exception, gives False.
    ''' </summary>
    Public Overridable Function SaveImage(ByVal iId As Integer, ByVal destination As System.IO.Stream, ByVal sizeRequested As System.Drawing.Size, ByVal eRequestedImageType As ImageTypeEnum) As Boolean Implements IArchiveService.SaveImage

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342561234), iId.ToString)
        If Not EnsureSessionValid() Then
            Return False
        End If

        If Me.SetPageCount(iId) > 0 Then
            Dim result As Boolean = False
            Try

                ' A row is required; when Read fails, result stays False and nothing is written to
                ' the destination stream.
                Dim reader As IDataReader = Database.RunQuerySequentialAccess(GlobalQueryEnum.GetImageData, iId.ToString)
                If reader.Read Then
                    Dim sTempFile As String = PathUtil.CreateTimestampedFilePath(Archive.TempDirectory, StringResources.DecodeString(1342552899), iId.ToString)
                    DataReaderHelper.AnyByteArray(0, reader, sTempFile, 1024 * 128)
                    SyncLock TelvoTra.ImageHandling.ImageConverter.LockObject
                        Converter.SetImageSource(sTempFile)
                        If sizeRequested.IsEmpty Then
                            result = Converter.GetImageDest(destination, eRequestedImageType)
                        Else
                            result = Converter.GetImageDest(destination, sizeRequested, eRequestedImageType)
                        End If
                    End SyncLock
                End If

                reader.Close()
                reader.Dispose()

            Catch oError As Exception
                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561054), iId.ToString, oError.ToString())
            End Try
            Return result
        Else
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561357), iId)
        End If

        Return False
    End Function

    Public Overridable Function SaveImageOfType(ByVal iId As Integer, ByVal destination As System.IO.Stream, ByVal eRequestedImageType As ImageTypeEnum) As Boolean Implements IArchiveService.SaveImageOfType
        'default function once we are sure that output stream can handle all user requested formats
        Return SaveImage(iId, destination, System.Drawing.Size.Empty, eRequestedImageType)
    End Function

    Public Overridable Function SaveToStream(ByVal iId As Integer, ByVal destination As System.IO.Stream) As Boolean Implements IArchiveService.SaveToStream
        'default function once we are sure that output stream can handle all user requested formats
        Return SaveImage(iId, destination, System.Drawing.Size.Empty, ImageTypeEnum.ImageTypeAuto)
    End Function

    ''' <summary>
    ''' On an exception this returns Nothing, which for the Size structure is Size.Empty, 0 by 0.
    ''' </summary>
    Public Overridable Function GetThumbSize(ByVal iSize As ThumbSizeEnum) As System.Drawing.Size Implements IArchiveService.GetThumbSize
        Try
            Return thumbnails.GetThumbSize(iSize)
        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the scope's read access mask for the item with -1 as the second argument. Callers
    ''' treat any value above 0 as permission to read the item's data.
    ''' </summary>
    Public Overridable Function SetPageCount(ByVal iId As Integer) As Integer Implements IArchiveService.SetPageCount

        Return Scope.ReadAccessMask(iId, -1)

    End Function

    ''' <summary>
    ''' Requires a positive access mask, then prefers the stored thumbnail of the requested size.
    ''' </summary>
    Public Overridable Function GetThumbnailOfSize(ByVal iId As Integer, ByVal iSize As ThumbSizeEnum, ByVal bAdvancedResize As Boolean) As System.Drawing.Image Implements IArchiveService.GetThumbnailOfSize

        If SetPageCount(iId) <= 0 Then
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561357), iId)
            Return Nothing
        End If

        Dim oImage As System.Drawing.Image = thumbnails.GetStoredThumbnail(iId, iSize)
        ' Without bAdvancedResize a missing stored thumbnail returns Nothing. With it, the
        ' renderer builds a single-item thumbnail and then falls back to the item icon, both at
        ' the pixel size for iSize.
        If (bAdvancedResize And oImage Is Nothing) Then
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561308))
            oImage = thumbnails.GetSingleItemThumbnail(iId, thumbnails.GetThumbSize(iSize))
            If (oImage Is Nothing) Then
                oImage = thumbnails.GetItemIcon(iId, thumbnails.GetThumbSize(iSize))
            End If
        End If
        Return oImage

    End Function

    ''' <summary>
    ''' Returns Nothing when the session is invalid, when neither scope condition picks a query, or
    ''' when the item has no row.
    ''' </summary>
    Public Overridable Function GetDocument(ByVal iId As Integer) As TelvoTra.Document Implements IArchiveService.GetDocument
        Dim doc As TelvoTra.Document = Nothing

        Dim bShowRedactions As Boolean = True
        Dim stringRedaction As String = String.Empty

        Dim dIMT As ContentKind = ContentKind.Bitmap
        Dim reader As IDataReader = Nothing

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342561505), iId.ToString)

        '-- security issue
        If Not EnsureSessionValid() Then
            Return Nothing
        End If

        ' A restricted scope runs the plain query. Otherwise, flag ids select the variant that
        ' also filters by the scope password and item id. With neither, reader stays Nothing and
        ' the else branch below logs it.
        If (Scope.IsRestricted()) Then
            'just repository
            reader = Database.RunQuery(GlobalQueryEnum.GetDocumentQuery01, iId.ToString)
        ElseIf ((Scope.GetFlagIds().Count > 0)) Then

            reader = Database.RunQuery(GlobalQueryEnum.GetDocumentQuery02,
                                    iId.ToString, _
                                    Scope.GetPassword(), _
                                    Scope.GetItemId().ToString)

        End If
        If (reader Is Nothing = False) Then
            If reader.Read() Then
                'this should return the document data 
                TryGetFile(DataReaderHelper.AnyString(4, reader), dIMT, stringRedaction)
                ' TryGetFile resets dIMT and stringRedaction before classifying column 4. The
                ' document is flagged when the kind is ClientLink, CoverPage or Blank, and gets
                ' group column 3, text columns 1 and 2, and column 12.
                doc = New TelvoTra.Document(Archive, iId, DataReaderHelper.AnyInt32(3, reader), DataReaderHelper.AnyString(1, reader), DataReaderHelper.AnyString(2, reader), DataReaderHelper.AnyInt32(12, reader), (dIMT = ContentKind.ClientLink Or dIMT = ContentKind.CoverPage Or dIMT = ContentKind.Blank), stringRedaction, bShowRedactions)
            End If

            reader.Close()
            reader.Dispose()

        Else
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561503))
        End If

        Return doc
    End Function

    ''' <summary>
    ''' Returns Nothing when the session is invalid but an empty collection when no query could be
    ''' chosen, so callers must handle both.
    ''' </summary>
    Public Overridable Function GetDocuments(ByVal iDocGroup As Integer) As TelvoTra.DocumentCollection Implements IArchiveService.GetDocuments
        Dim sDescription As String = StringResources.DecodeString(1342561486)
        Dim sType As String = StringResources.DecodeString(1342561465)
        Dim docs As New TelvoTra.DocumentCollection
        Dim bShowRedactions As Boolean = True
        Dim stringRedaction As String = String.Empty

        Dim dIMT As ContentKind = ContentKind.Bitmap
        Dim reader As IDataReader = Nothing

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342561444), iDocGroup.ToString)

        If Not EnsureSessionValid() Then
            Return Nothing
        End If

        Dim sDocGroup As String
        ' Group 0 uses a fixed root condition string. Any other group uses a prefix followed by
        ' its number, so group 42 becomes that prefix followed by "42".
        If (iDocGroup = 0) Then
            sDocGroup = StringResources.DecodeString(1342561416)
        Else
            sDocGroup = StringResources.DecodeString(1342561654) + iDocGroup.ToString()
        End If

        If (Scope.IsRestricted()) Then
            reader = Database.RunQuery(GlobalQueryEnum.GetDocumentsQuery01, sDocGroup, sDescription, sType)
        ElseIf ((Scope.GetFlagIds().Count > 0)) Then
            reader = Database.RunQuery(GlobalQueryEnum.GetDocumentsQuery02, sDocGroup, sDescription, sType, _
                                   Scope.GetPassword(), _
                                   Scope.GetItemId().ToString)
        End If
        If (reader Is Nothing = False) Then
            While reader.Read()
                Dim iRevision As Integer = DataReaderHelper.AnyInt32(0, reader)
                TryGetFile(DataReaderHelper.AnyString(4, reader), dIMT, stringRedaction)
                ' Column 0 becomes the document id and the requested iDocGroup is the group of
                ' every document. TryGetFile runs per row and resets both outputs, so no
                ' classification carries over from the previous row.
                docs.Add(New TelvoTra.Document(Archive, iRevision, iDocGroup, DataReaderHelper.AnyString(1, reader), DataReaderHelper.AnyString(2, reader), DataReaderHelper.AnyInt32(12, reader), (dIMT = ContentKind.ClientLink Or dIMT = ContentKind.CoverPage Or dIMT = ContentKind.Blank), stringRedaction, bShowRedactions))
            End While
            reader.Close()
            reader.Dispose()
        Else
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561503))
        End If

        Return docs
    End Function

    ''' <summary>
    ''' Same query choice as GetDocument; the folder gets column 3 as its group, columns 1 and 2 as
    ''' text, and column 4 passed through as a string.
    ''' </summary>
    Public Overridable Function GetFolder(ByVal iId As Integer) As TelvoTra.Folder Implements IArchiveService.GetFolder
        Dim oFolder As TelvoTra.Folder = Nothing

        Dim bShowRedactions As Boolean = True

        Dim redactionMasktype As ContentKind = ContentKind.Annotated
        Dim reader As IDataReader = Nothing

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342561663), iId.ToString)

        If Not EnsureSessionValid() Then
            Return Nothing
        End If

        If (Scope.IsRestricted()) Then
            'just repository
            reader = Database.RunQuery(GlobalQueryEnum.GetFolderQuery01, iId.ToString)
        ElseIf (Scope.GetFlagIds().Count > 0) Then

            reader = Database.RunQuery(GlobalQueryEnum.GetFolderQuery02, iId.ToString, _
                                    Scope.GetPassword(), _
                                    Scope.GetItemId().ToString)

        End If
        If (reader Is Nothing = False) Then
            If reader.Read() Then
                oFolder = New TelvoTra.Folder(Archive, iId, DataReaderHelper.AnyInt32(3, reader), DataReaderHelper.AnyString(1, reader), DataReaderHelper.AnyString(2, reader), DataReaderHelper.AnyString(4, reader), bShowRedactions)
            End If

            reader.Close()
            reader.Dispose()
        Else
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561503))
        End If

        Return oFolder

    End Function

    Public Overridable Function GetFolders(ByVal iFolderGroup As Integer) As TelvoTra.FolderCollection Implements IArchiveService.GetFolders
        Dim folders As New TelvoTra.FolderCollection
        Dim bShowRedactions As Boolean = True

        Dim redactionMasktype As ContentKind = ContentKind.Annotated
        Dim reader As IDataReader = Nothing
        Dim sDescription As String = StringResources.DecodeString(1342561486)
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342561627), iFolderGroup.ToString)
        If Not EnsureSessionValid() Then
            Return Nothing
        End If
        Dim sFolderGroup As String
        If (iFolderGroup = 0) Then
            sFolderGroup = StringResources.DecodeString(1342561416)
        Else
            sFolderGroup = StringResources.DecodeString(1342561654) + iFolderGroup.ToString()
        End If

        ' Group text and description are built as in GetDocuments. When neither scope condition
        ' holds, the problem is logged here and again below because reader stays Nothing.
        If (Scope.IsRestricted()) Then
            reader = Database.RunQuery(GlobalQueryEnum.GetFoldersQuery01, sFolderGroup, sDescription)

        ElseIf (Scope.GetFlagIds().Count > 0) Then
            reader = Database.RunQuery(GlobalQueryEnum.GetFoldersQuery02, sFolderGroup, sDescription, _
                                       Scope.GetPassword(), _
                                       Scope.GetItemId().ToString)

        Else
            '-- DB error!
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561597))
        End If
        If (reader Is Nothing = False) Then
            While reader.Read()
                Dim iFolder As Integer = DataReaderHelper.AnyInt32(0, reader)
                folders.Add(New TelvoTra.Folder(Archive, iFolder, iFolderGroup, DataReaderHelper.AnyString(1, reader), DataReaderHelper.AnyString(2, reader), DataReaderHelper.AnyString(4, reader), bShowRedactions))
            End While
            reader.Close()
            reader.Dispose()
        Else
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561503))
        End If
        Return folders
    End Function

    ''' <summary>
    ''' Appends child ids to aiChildren after whatever it already holds and returns its final
    ''' length. bDocuments takes precedence over bFolders; with neither set, the third query is
    ''' used.
    ''' </summary>
    Friend Overridable Function LoadChildIds(ByVal iFolder As Integer, ByRef aiChildren() As Integer, ByVal bDocuments As Boolean, ByVal bFolders As Boolean) As Integer Implements IArchiveService.GetChildrenItems
        Dim iParents As Integer = 0
        Dim aiParents(-1) As Integer
        Dim reader As IDataReader = Nothing

        Try

            Dim sDocGroup As String
            If (iFolder = 0) Then
                sDocGroup = StringResources.DecodeString(1342561416)
            Else
                sDocGroup = StringResources.DecodeString(1342561654) & iFolder
            End If

            If (bDocuments) Then
                reader = Database.RunQuery(GlobalQueryEnum.GetInfoFolderDocs, sDocGroup)
            ElseIf (bFolders) Then
                reader = Database.RunQuery(GlobalQueryEnum.GetInfoFolderGroups, sDocGroup)
            Else
                reader = Database.RunQuery(GlobalQueryEnum.GetChildIdsQuery01, sDocGroup)
            End If

            Dim iCurrent As Integer
            Dim iMax As Integer

            Try
                ' Appending starts at the current length. An array that already holds 3 ids gets
                ' the first new id at index 3.
                iMax = aiChildren.Length
                iCurrent = iMax

                While reader.Read
                    ' ReDim Preserve with upper bound iCurrent grows the array by one element per
                    ' row while keeping earlier entries.
                    ReDim Preserve aiChildren(iCurrent)
                    aiChildren(iCurrent) = DataReaderHelper.AnyInt32(0, reader)

                    ' Column 1 is a count or flag; any nonzero value converts to True and marks
                    ' the row's id for a recursive load of its own children.
                    If DataReaderHelper.AnyInt32(1, reader) Then

                        ReDim Preserve aiParents(iParents)
                        aiParents(iParents) = aiChildren(iCurrent)
                        iParents += 1

                    End If
                    iCurrent += 1
                End While
            Catch oError As Exception
                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561540), oError.ToString)
            Finally
                ' The reader is closed before any recursion, so at most one reader from this
                ' method is open at a time.
                reader.Close()
            End Try

            ' Parents are expanded only after their whole level has been read. If folder 5 returns
            ' rows (10, 1) and (11, 0), the array becomes {10, 11} and then folder 10's children
            ' are appended after 11.
            For iCurrent = 0 To iParents - 1
                LoadChildIds(aiParents(iCurrent), aiChildren, bDocuments, bFolders)
            Next

        Catch oError As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561540), oError.ToString)

        End Try

        Return aiChildren.Length
    End Function

    Public Overridable Function GetIcon(ByVal sPath As String, _
                                    ByVal iSize As IconSizeEnum) As System.Drawing.Image Implements IArchiveService.GetIcon
        Dim oReturn As System.Drawing.Image = Nothing

        Return oReturn

    End Function

    ''' <summary>
    ''' Returns Annotated when column 0 of the query is nonzero. Otherwise column 1 is classified
    ''' through TryGetFile.
    ''' </summary>
    Friend Overridable Sub LoadAccessLevel(ByVal iId As Integer, ByRef dIT As ContentKind, ByRef iRedactionString As String)

        Dim bReadAnnotation As Boolean = False
        Dim iAnnotationGroup As String = String.Empty

        iRedactionString = String.Empty
        dIT = ContentKind.Bitmap
        Using reader As IDataReader = Database.RunQuery(GlobalQueryEnum.GetImageAnnotationInfo, iId.ToString)
            If (reader.Read) Then
                bReadAnnotation = Convert.ToBoolean(DataReaderHelper.AnyInt32(0, reader))
                If (bReadAnnotation = False) Then
                    iAnnotationGroup = DataReaderHelper.AnyString(1, reader)
                End If
            End If
        End Using
        ' With no row, bReadAnnotation stays False and the group stays empty, so TryGetFile sets
        ' the kind to Blank rather than the default Bitmap.
        If (bReadAnnotation) Then
            dIT = ContentKind.Annotated
        Else
            TryGetFile(iAnnotationGroup, dIT, iRedactionString)
        End If
    End Sub

    ''' <summary>
    ''' Classifies an annotation group string into a content kind and a lower-cased redaction
    ''' string. Returns False only when a non-empty group matches neither a known name nor a known
    ''' prefix.
    ''' </summary>
    Public Overridable Function TryGetFile(ByVal sAnnotationGroup As String, _
                                           ByRef dIT As ContentKind, _
                                           ByRef iRedactionString As String) As Boolean Implements IArchiveService.TryGetFile
        Dim bReturn As Boolean = True
        iRedactionString = String.Empty
        ' Trimming first means a whitespace-only group counts as empty and is reported as Blank
        ' with a True result.
        sAnnotationGroup = sAnnotationGroup.Trim()
        If sAnnotationGroup.Length = 0 Then
            dIT = ContentKind.Blank
        Else
            dIT = ContentKind.Bitmap

            '-- redaction type is defined with group mask

            Select Case sAnnotationGroup
                Case StringResources.DecodeString(1342561775) : iRedactionString = StringResources.DecodeString(1342552227)
                Case StringResources.DecodeString(1342561759) : iRedactionString = StringResources.DecodeString(1342561743)
                Case StringResources.DecodeString(1342561722) : iRedactionString = StringResources.DecodeString(1342561706)
                Case StringResources.DecodeString(1342561686) : iRedactionString = StringResources.DecodeString(1342561670)
                Case StringResources.DecodeString(1342561906) : iRedactionString = StringResources.DecodeString(1342561890)
                Case StringResources.DecodeString(1342561901) : iRedactionString = StringResources.DecodeString(1342561885)
                Case StringResources.DecodeString(1342561865) : iRedactionString = StringResources.DecodeString(1342561849)
                Case StringResources.DecodeString(1342561829) : iRedactionString = StringResources.DecodeString(1342552438)
                Case StringResources.DecodeString(1342561813) : iRedactionString = StringResources.DecodeString(1342561797)
                Case StringResources.DecodeString(1342562032) : iRedactionString = StringResources.DecodeString(1342562016)
                ' The prefix tests run in order, so a group matching more than one prefix takes
                ' the first branch; each compares the leading characters of the group with the
                ' whole prefix.
                Case Else
                    If (Left(sAnnotationGroup, Len(StringResources.DecodeString(1342562028))) = StringResources.DecodeString(1342562028)) Then
                        dIT = ContentKind.ClientLink
                    ElseIf (Left(sAnnotationGroup, Len(StringResources.DecodeString(1342562005))) = StringResources.DecodeString(1342562005)) Then
                        dIT = ContentKind.CoverPage
                    ElseIf (Left(sAnnotationGroup, Len(StringResources.DecodeString(1342562014))) = StringResources.DecodeString(1342562014)) Then
                        ' The redaction string is what follows the prefix: a 10-character group
                        ' with a 4-character prefix keeps its last 6 characters.
                        iRedactionString = Right(sAnnotationGroup, Len(sAnnotationGroup) - Len(StringResources.DecodeString(1342562014)))

                        '-- redaction string is not simple image file type but enumerators encoded as string
                        If (Left(iRedactionString, 1) = StringResources.DecodeString(1342550311)) And (Right(iRedactionString, 1) = StringResources.DecodeString(1342561998)) Then
                            ' When the remainder begins and ends with the two delimiter
                            ' characters, Mid drops one from each end, so 6 characters become the
                            ' inner 4.
                            iRedactionString = Mid(iRedactionString, 2, Len(iRedactionString) - 2)
                        End If
                    Else

                        ' Unknown groups keep the Bitmap kind set above and an empty redaction
                        ' string, and are logged below.
                        bReturn = False
                    End If

            End Select

        End If

        If bReturn = False Then
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561974), sAnnotationGroup)

        End If
        'case insensitive
        iRedactionString = iRedactionString.ToLower
        ' The redaction string is already lower-cased at this point on every path, including the
        ' fixed mappings.
        Return bReturn
    End Function

    ''' <summary>
    ''' Logs the cache size and hit count, then empties the cache. Exceptions are swallowed, and
    ''' pathCacheEnabled is left unchanged.
    ''' </summary>
    Public Overridable Sub Reset() Implements IArchiveService.Reset
        Try
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561926), pathCache.Count.ToString, Me.cacheHits.ToString)
            cacheHits = 0
            pathCache.Clear()
        Catch e As Exception

        End Try
    End Sub

    ''' <summary>
    '''   Create Path from ID list 
    ''' </summary>
    ''' <returns>Path string or empty</returns>
    Public Overridable Function GetNameList( _
                            ByVal iId As Integer, _
                            Optional ByRef aiPathIds As System.Collections.Generic.List(Of Integer) = Nothing, _
                            Optional ByRef iDepth As Integer = Nothing) As String Implements IArchiveService.GetNameList

        'Initialize local variable
        Dim sPath As String = String.Empty
        ' Walks up the folder parents to build a root-first path, filling aiPathIds from root to
        ' iId on the way.
        Dim iParent As Integer = 0

        ' An omitted iDepth starts at 0, so the top call runs at depth 1. It is passed ByRef, so
        ' each nested call for a parent raises it by one more.
        iDepth = iDepth + 1
        If aiPathIds Is Nothing Then
            aiPathIds = New System.Collections.Generic.List(Of Integer)
        End If

        ' At depth 256 the walk stops and this fixed string is returned as the path. That bounds
        ' recursion through long or cyclic parent chains.
        If 256 = iDepth Then
            sPath = StringResources.DecodeString(1342562129)
            Return sPath
        End If

        ' A cache hit replaces aiPathIds entirely, so ids the caller passed in are dropped in
        ' favour of the cached chain.
        If pathCacheEnabled AndAlso pathCache.ContainsKey(iId) Then
            Dim cacheValue As String = pathCache.Item(iId)

            If (cacheValue IsNot Nothing AndAlso cacheValue.Length > 0) Then
                Try
                    ' Part 0 of the stored value is the path and part 1 the joined ids. A value
                    ' without the separator throws here and takes the catch branch.
                    sPath = cacheValue.Split(New String() {StringResources.DecodeString(1342540069)}, StringSplitOptions.None)(0)
                    Dim sIds As String = cacheValue.Split(New String() {StringResources.DecodeString(1342540069)}, StringSplitOptions.None)(1)

                    aiPathIds.Clear()

                    If Not String.IsNullOrEmpty(sIds) Then
                        ' Cached ids are split on the backslash and parsed with Convert.ToInt32,
                        ' so a non-numeric piece raises an exception and the entry is ignored.
                        aiPathIds.AddRange(Array.ConvertAll(sIds.Split("\"c), New System.Converter(Of String, Integer)(AddressOf Convert.ToInt32)))
                    End If

                    Me.cacheHits = Me.cacheHits + 1
                Catch oError As Exception
                    ' Clearing the path makes the code below resolve the folder from the database.
                    AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342562138), oError.ToString)
                    sPath = String.Empty
                End Try
            End If
        End If

        ' An empty path means a cache miss, a disabled cache or an unreadable entry.
        If (sPath.Length = 0) Then

            Using reader As IDataReader = Database.RunQuery(GlobalQueryEnum.GetInfoFolderParent, iId.ToString)
                If (reader.Read) Then
                    iParent = DataReaderHelper.AnyInt32(0, reader)
                    sPath = DataReaderHelper.AnyString(1, reader)
                End If
            End Using

            ' A parent id above 0 prefixes the parent's resolved path, so folder 7 "B" under
            ' folder 3 "A" under the root gives delimiter, "A", delimiter, "B", with ids 3 then 7.
            If iParent > 0 Then
                sPath = GetNameList(iParent, aiPathIds, iDepth) + StringResources.DecodeString(1342547527) + sPath
            Else
                ' A top-level folder, or an id with no row, gets just the delimiter prefix; an
                ' unknown id therefore yields the delimiter alone.
                sPath = StringResources.DecodeString(1342547527) + sPath
            End If

            'At end when we populate path successfully and not ignoring user input then we place in cache
            aiPathIds.Add(iId)
            ' The id is appended after the parents have been resolved, so the list and the stored
            ' entry run from the root down to this folder.
            If Me.pathCacheEnabled Then
                pathCache.Add(iId, sPath + StringResources.DecodeString(1342540069) + String.Join(StringResources.DecodeString(1342547527), Array.ConvertAll(aiPathIds.ToArray(), New System.Converter(Of Integer, String)(AddressOf Convert.ToString))))
            End If

        End If
        Return sPath
    End Function

    ''' <summary>
    ''' Resolves a path to a folder id one segment at a time. Each segment is looked up by name
    ''' inside the group of the previous match, starting from the root group.
    ''' </summary>
    Public Overridable Function GetIdByName(ByVal sPath As String) As Integer Implements IArchiveService.GetIdByName
        'input:  name of document group information
        '        name should be first path delimited with backslash
        'output: first nested document group matched

        Dim iNestedDocGroup As Integer
        Dim iReturn As Integer = 0
        Dim bContinue As Boolean = True
        Dim iCount As Integer = 0
        Dim sGroup As String
        Dim aNodes() As String

        ' Only one leading and one trailing delimiter are removed, so a path made only of
        ' delimiters can end up empty and return 0.
        If (sPath.StartsWith(StringResources.DecodeString(1342547527))) Then
            sPath = sPath.Substring(1, sPath.Length - 1)
        End If
        If (sPath.EndsWith(StringResources.DecodeString(1342547527))) Then
            sPath = sPath.Substring(0, sPath.Length - 1)
        End If

        If sPath.Length > 0 Then
            ' Segments are split on the backslash character.
            aNodes = sPath.Split("\"c)
            iNestedDocGroup = 0

            ' For "A\B", A is found in the root group, say as 3, and B is then looked up in the
            ' group for 3, say as 7, so the result is 7.
            While bContinue And iCount < aNodes.Length
                If iNestedDocGroup = 0 Then
                    sGroup = StringResources.DecodeString(1342561416)
                Else
                    sGroup = StringResources.DecodeString(1342561654) + iNestedDocGroup.ToString
                End If

                Using reader As IDataReader = Database.RunQuery(GlobalQueryEnum.GetInfoFolderByName, aNodes(iCount), sGroup)
                    If reader IsNot Nothing Then

                        If (reader.Read) Then
                            iNestedDocGroup = DataReaderHelper.AnyInt32(0, reader)
                        Else
                            bContinue = False
                        End If
                        reader.Close()

                    End If
                End Using
                iCount += 1
            End While
            ' A missing segment stops the loop and the method returns 0, even when earlier
            ' segments matched.
            If bContinue Then

                iReturn = iNestedDocGroup
            End If
        End If
        Return iReturn
    End Function

#Region " Session "

    ''' <summary>
    ''' All four outputs are cleared first, so a failed connect returns them empty.
    ''' </summary>
    Public Overridable Sub GetCredentials(ByRef sUserID As String, ByRef sPWD As String, ByRef sDomain As String, ByRef sLogonName As String) Implements IArchiveService.GetCredentials
        Dim bUsingConnectionPooling As Boolean = False

        sUserID = String.Empty
        sPWD = String.Empty
        sDomain = String.Empty
        sLogonName = String.Empty

        ' When pooling is off and no connection is open, this method connects on its own and
        ' disconnects after loading, so the connection state is as it was before the call.
        If Database.UseConnectionPooling = False AndAlso Database.Connected = False Then
            bUsingConnectionPooling = True
            If Database.Connect() <> ConnectResultEnum.Connected Then
                Return
            End If
        End If

        ' License details are looked up for Database.UserName and returned through the four ByRef
        ' outputs.
        Access.LoadLicenseInfo(Database.UserName, sUserID, sLogonName, sPWD, sDomain)
        If bUsingConnectionPooling Then Database.Disconnect()

    End Sub

    Friend Overridable Function HasActiveLicense() As Boolean
        Return Access.VerifyKey(Database.UserName)
    End Function

    ''' <summary>
    ''' Requires IsLoggedIn. Sessions from ConnectTo also need IsAvailable to pass for the stored
    ''' web cache id.
    ''' </summary>
    Friend Overridable Function EnsureSessionValid() As Boolean

        If IsLoggedIn Then
            If String.IsNullOrEmpty(webCacheId) Then
                'no web cache id configured: there is no idle check, all checks are skipped
                Return True
            End If

            ' After a passing availability check the license key is verified, and the session is
            ' then reported valid.
            If IsAvailable(webCacheId) Then
                HasActiveLicense()
                Return True

            End If

        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns True when licensing is disabled or when the license key is current for the user and
    ''' web cache id; otherwise logs which way the check failed and returns False.
    ''' </summary>
    Public Overridable Function IsAvailable(ByVal sWebcacheID As String) As Boolean Implements IArchiveService.IsAvailable

        Dim bIsInUse As Boolean = False
        ' This check comes before the login check, so with licensing disabled the method returns
        ' True even for a logged-out instance.
        If licensingDisabled Then
            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342562103))
            Return True
        End If
        If IsLoggedIn = False Then
            Return False
        End If
        ' IsKeyCurrent reports through bIsInUse whether the key is held elsewhere; that only
        ' selects which failure message is logged.
        If Access.IsKeyCurrent(Database.UserName, sWebcacheID, bIsInUse) Then
            Return True
        Else
            If (bIsInUse) Then
                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342562076), sWebcacheID, Database.UserName)
            Else
                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342562277), sWebcacheID, Database.UserName)
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' The result is set by assigning to the function name. Only the path through every check sets
    ''' webCacheId and IsLoggedIn; each failed step leaves the instance logged out.
    ''' </summary>
    Public Overridable Function ConnectTo(ByVal sWebcacheID As String) As ConnectResultEnum Implements IArchiveService.ConnectTo
        Dim sLogonName As String = String.Empty
        Dim bUsingPooling As Boolean = False

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342562235), Database.UserName)

        ' An empty web cache id is rejected before any database work.
        If String.IsNullOrEmpty(sWebcacheID) Then
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342562176))
            Return ConnectResultEnum.InvalidWebSession

        Else

            ' A second call while logged in changes nothing and does not replace the stored web
            ' cache id.
            If IsLoggedIn Then

                'user requested re-login,
                'if already connected return 
                Return ConnectResultEnum.AlreadyLoggedIn

            Else
                ' With pooling only a test connection is made; without it a real connection is
                ' opened and stays open for the session.
                If Database.UseConnectionPooling Then
                    ConnectTo = Database.TestConnection
                Else
                    '-- Fix connect if connection pooling
                    ConnectTo = Database.Connect()
                End If
                ' Any result other than Connected is returned unchanged, and no license or scope
                ' check runs.
                If ConnectTo = ConnectResultEnum.Connected Then

                    '-- SECURITY: must verify a valid license for this bID and lID
                    If Access.ValidateLicense = True Then

                        ' The scope must load the item for the database user before login rights
                        ' are checked.
                        If Scope.LoadItem(Database.UserName, sLogonName, bUsingPooling) Then

                            ' The license checker must set the secondary flag for the user, and
                            ' the activation must be stored for this web cache id, before the
                            ' session counts as logged in.
                            If Access.IsSecondaryFlagSet(Database.UserName) Then
                                If Access.StoreActivation(Database.UserName, sWebcacheID, False) Then
                                    AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342558304), Database.ToString)
                                    webCacheId = sWebcacheID

                                    IsLoggedIn = True
                                Else
                                    ConnectTo = ConnectResultEnum.InvalidWebSession
                                End If

                            Else
                                '-- security, event is logged with userlicense component
                                ConnectTo = ConnectResultEnum.NoLoginRights
                            End If

                        Else
                            ConnectTo = ConnectResultEnum.AccessDenied
                        End If
                        ' A failed check after a real connection closes it, but only when pooling
                        ' is off, since pooled sessions opened none.
                        If (ConnectTo <> ConnectResultEnum.Connected And Database.UseConnectionPooling = False) Then Database.Disconnect()
                    Else
                        ConnectTo = ConnectResultEnum.InvalidLicense
                    End If
                End If

            End If

        End If
    End Function

    ''' <summary>
    ''' Same sequence as ConnectTo but without a web cache id. It leaves webCacheId empty, so
    ''' EnsureSessionValid skips the availability check for this session.
    ''' </summary>
    Public Overridable Function Connect() As ConnectResultEnum Implements IArchiveService.Connect
        Dim sLogonName As String = String.Empty
        Dim bUsingConnectionPooling As Boolean = False

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342558296))
        If IsLoggedIn Then
            Return ConnectResultEnum.AlreadyLoggedIn
        Else

            If Database.UseConnectionPooling Then
                Connect = Database.TestConnection
            Else
                Connect = Database.Connect()
            End If

            If Connect = ConnectResultEnum.Connected Then

                '-- SECURITY: must verify a valid license for this bID and lID
                If Access.ValidateLicense = True Then

                    If Scope.LoadItem(Database.UserName, sLogonName, bUsingConnectionPooling) Then

                        If Access.IsEnabled(Database.UserName) Then
                            ' Login succeeds only when LoadLicenseInfo returns False; a True
                            ' result gives LicenseInUse.
                            If (Access.LoadLicenseInfo(Database.UserName, String.Empty, String.Empty, String.Empty, String.Empty) = False) Then

                                AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342558304), Database.ToString)
                                IsLoggedIn = True

                            Else
                                Connect = ConnectResultEnum.LicenseInUse

                            End If

                        Else
                            '-- security, event is logged with userlicense component
                            Connect = ConnectResultEnum.NoLoginRights
                        End If
                    Else
                        Connect = ConnectResultEnum.AccessDenied
                    End If
                    ' As in ConnectTo, a failed check closes the connection only when pooling is
                    ' off.
                    If (Connect <> ConnectResultEnum.Connected) And Database.UseConnectionPooling = False Then
                        Database.Disconnect()
                    End If

                Else
                    Connect = ConnectResultEnum.InvalidLicense
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Releases the user's lock only for sessions started through Connect, then disconnects if
    ''' logged in.
    ''' </summary>
    Public Overridable Sub Logout() Implements IArchiveService.Logout
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342558263))
        If IsLoggedIn Then
            ' An empty webCacheId marks a session started through Connect, which is why the lock
            ' is released only in that case.
            If String.IsNullOrEmpty(webCacheId) Then

                '-- security fix
                Access.ReleaseLock(Database.UserName)

            End If

            '-- release license on web session end
            Database.Disconnect()
            ' Logged after the disconnect, so it appears only when Disconnect did not throw.
            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342558247))

        End If
        ' Both fields are cleared whether or not a session was active, so Logout can be called
        ' repeatedly.
        webCacheId = String.Empty
        IsLoggedIn = False
    End Sub

#End Region
End Class
