Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Loads page thumbnails in three sizes from the database, gets shell thumbnails of archived files,
''' and draws framed icon placeholders. The ConversionController uses the same adapter that is
''' passed to the constructor.
''' </summary>
Friend NotInheritable Class ImageUtilities

#Region "Variables"
    ''' <summary>
    ''' These are indexed by IconSizeKind converted to Int32, so only values 0 to 2 are valid. Any
    ''' other value throws in GetIconSize and SetIconSize. SetIconSize changes this instance's array
    ''' only.
    ''' </summary>
    Private _dimThumbs As Size() = {New Size(72, 72), New Size(96, 96), New Size(120, 120)}
    Private _thumbs As ImageTools.ConversionController
    Private _nativeDB As AdapterSource
    ''' <summary>
    ''' When this is False, GetImagesForSizes leaves file entries as Nothing and does not call
    ''' GetFileThumbnail. It starts as False.
    ''' </summary>
    Private _blnThumbsColorFilterDefault As Boolean
    Private _colThumbBrdInbox As Color
    Private _colThumbBrdOutbox As Color
    Private _blnThumbBrdDraw As Boolean
#End Region

#Region "Constructor"

    Friend Sub New(ByVal nativeDB As AdapterSource)
        _nativeDB = nativeDB
        _thumbs = New ImageTools.ConversionController(_nativeDB)
        ' Defaults: transparent background, mid-gray border (127,127,127), and borders drawn on
        ' database thumbnails.
        _colThumbBrdInbox = Color.Transparent
        _colThumbBrdOutbox = Color.FromArgb(&H7F, &H7F, &H7F)
        _blnThumbBrdDraw = True
    End Sub

#End Region

#Region "Properties"

    Public Function GetDrawBorder() As Boolean
        Return _blnThumbBrdDraw
    End Function

    Public Sub SetDrawBorder(ByVal value As Boolean)
        _blnThumbBrdDraw = value
    End Sub

    Public Function GetBackgroundColor() As Color
        Return _colThumbBrdInbox
    End Function

    Public Sub SetBackgroundColor(ByVal value As Color)
        _colThumbBrdInbox = value
    End Sub

    Public Function GetBorderColor() As Color
        Return _colThumbBrdOutbox
    End Function

    Public Sub SetBorderColor(ByVal value As Color)
        _colThumbBrdOutbox = value
    End Sub

    Public Function GetUseShellIcons() As Boolean
        Return _blnThumbsColorFilterDefault
    End Function

    Public Sub SetUseShellIcons(ByVal value As Boolean)
        _blnThumbsColorFilterDefault = value
    End Sub

    Public Function GetIconSize(ByVal value As IconSizeKind) As Size
        Return _dimThumbs(Convert.ToInt32(value))
    End Function

    Public Sub SetIconSize(ByVal value As IconSizeKind, ByVal value2 As Size)
        _dimThumbs(Convert.ToInt32(value)) = value2
    End Sub

#End Region

#Region "Methods"

#Region "Thumbnails"

    ' Creates a colored placeholder thumbnail.
    Public Function CreateFramedBitmap(ByVal blobFormat As ImageSourceKind, _
                                       ByVal txt As String, _
                                       ByVal dim_thumb As Size) As Image

        ' The icon lookup falls back twice, first to the extracted icon at index 1 and then to the
        ' system exclamation icon, so imgTmp is never Nothing when it is drawn.
        Dim imgTmp As Image = Nothing
        imgTmp = _nativeDB.GetIcon(blobFormat, ImageLoadMode.Extension, txt)
        If imgTmp Is Nothing Then
            AppContext.Log.LogMessage(1, "Icon is nothing for: {0}", txt)                           'easiest to assume error at this point
            imgTmp = IconExtractor.GetShellIcon(1, TelvoTra.API.IconTypes.Large)
        End If
        If imgTmp Is Nothing Then
            imgTmp = System.Drawing.SystemIcons.Exclamation.ToBitmap
        End If

        Dim reduction As Integer
        Dim bmpTmp As New Bitmap(dim_thumb.Width, dim_thumb.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Dim rcPage As Rectangle
        ' The page outline is at most 71% of the height wide. Example for 96x96: Min(96, 68.16) is
        ' 68.16, CInt gives 68, and minus 1 gives 67.
        reduction = CInt(Math.Min(dim_thumb.Width, dim_thumb.Height * 0.71)) - 1
        ' DrawRectangle paints one pixel past width and height, so the -1 and -3 keep the outline
        ' inside the bitmap. For 96x96 this gives X 14, width 66, height 93, and the bottom edge
        ' lands at 94.
        rcPage = New Rectangle((dim_thumb.Width - reduction) / 2, 1, reduction - 1, dim_thumb.Height - 3)

        ' Drawing order matters: background, white page, outline, then the icon on top. The icon
        ' is centered at its own pixel size and is not scaled, so an icon larger than the
        ' thumbnail gets clipped.
        Using g As Graphics = Graphics.FromImage(bmpTmp)
            Using BgBrush As New SolidBrush(_colThumbBrdInbox)
                g.FillRectangle(BgBrush, New Rectangle(0, 0, dim_thumb.Width - 1, dim_thumb.Height - 1))
                g.FillRectangle(Brushes.White, rcPage)
                Using pn As New Pen(_colThumbBrdOutbox)
                    g.DrawRectangle(pn, rcPage)
                End Using
                g.DrawImage(imgTmp, New Point((dim_thumb.Width - imgTmp.Width) / 2, (dim_thumb.Height - imgTmp.Height) / 2))
            End Using
        End Using
        Return bmpTmp
    End Function

    Public Function GetIconByIndex(ByVal blobFormatOrExtensionID As Integer, ByVal dimThumb As System.Drawing.Size) As Image
        Dim blobFormatEx As ImageSourceKind = ImageSourceKind.File
        Dim extension As String = String.Empty
        Dim icoOrSmallIco As Icon = Nothing
        _nativeDB.GetIcon(blobFormatOrExtensionID, blobFormatEx, extension)

        Return CreateFramedBitmap(blobFormatEx, extension, dimThumb)

    End Function

    Public Function GetFileThumbnail(ByVal ext As String, ByVal size As System.Drawing.Size) As Image
        Dim desktopFolder As ShellNative.IShellFolder = Nothing
        Dim parentFolder As ShellNative.IShellFolder = Nothing
        Dim ei As ShellNative.IExtractImage = Nothing
        Dim pidlParent As IntPtr = IntPtr.Zero
        Dim pidlImage As IntPtr = IntPtr.Zero

        ' ext is a full file path, and the Select keys on its lower-cased extension including the
        ' dot. A listed extension falls through to the code below. Any other extension returns
        ' Nothing before the shell is touched.
        Select Case Path.GetExtension(ext).ToLower()
            Case StringTable.GetString(1423653344), StringTable.GetString(1423653327), StringTable.GetString(1423653437), StringTable.GetString(1423653400), StringTable.GetString(1423653271), StringTable.GetString(1423574937), StringTable.GetString(1423574932), StringTable.GetString(1423653462), StringTable.GetString(1423653209), StringTable.GetString(1423574912)
            Case Else
                AppContext.Log.LogMessage(1, "No supported file found on Windows Shell")
                Return Nothing
        End Select

        ' Quick hack: Use ThumbExtractor code instead of buggy IExtractImage/ISharedBitmap code
        Dim useThumbExtractor As Boolean = True

        If useThumbExtractor Then
            AppContext.Log.LogMessage(2, "Getting Image (real thumbnail) by Thumb Extractor")

            Dim ico As Bitmap
            Dim bmpTmp As Image = Nothing
            ' The result is copied into a new Bitmap while the extractor is still alive. The
            ' method returns Nothing when the extractor gives no image.
            Using te As New TelvoTra.ThumbExtractor()    'from TelvoTraRsThumbCreater
                te.DesiredSize = size
                ico = te.GetThumbnail(ext)
                If ico IsNot Nothing Then
                    bmpTmp = New Bitmap(ico)
                End If
            End Using

            Return bmpTmp

        End If

        If Not System.IO.File.Exists(ext) Then
            AppContext.Log.LogMessage(1, "Warning: Extension doesn't exist (GetImage)!")
            Return Nothing
        End If

        Try
            Dim ImageGuid As Guid = New Guid("bb2e617c-0920-11d1-9a0b-00c04fc2d6c1")
            Dim ShellItem2Guid As Guid = New Guid("7e9fb0d3-919f-4307-ab2e-9b1860310c93")

            Dim filename As String = System.IO.Path.GetDirectoryName(ext)
            Dim fileInfo As String = System.IO.Path.GetFileName(ext)

            ' Retrieve the desktop shell interface.
            ShellNative.SHGetDesktopFolder(desktopFolder)

            ' Initialize an ITEMIDLIST that identifies the folder indicated by
            ' the filename variable.
            desktopFolder.ParseDisplayName(IntPtr.Zero, IntPtr.Zero, filename, 0, pidlParent, 0)
            desktopFolder.BindToObject(pidlParent, IntPtr.Zero, ImageGuid, parentFolder)

            ' Initialize an ITEMIDLIST that identifies the file relative to
            ' pidlParent.
            parentFolder.ParseDisplayName(IntPtr.Zero, _
                IntPtr.Zero, _
                fileInfo, _
                0, _
                pidlImage, _
                0)

            ' Get an object that implements the IExtractImage interface.
            parentFolder.GetUIObjectOf(IntPtr.Zero, _
                1, _
                pidlImage, _
                ShellItem2Guid, _
                0, ei)
            ' Now extract the bitmap from the image.
            Dim ptrHBmp As IntPtr = IntPtr.Zero
            Dim ptrName As IntPtr = IntPtr.Zero


            Try
                Dim iefiFlags As NativeMethods.ExtractFlags = NativeMethods.ExtractFlags.OrigSize Or NativeMethods.ExtractFlags.Quality

                ' The 256 bytes allocated here must match the buffer length passed to GetLocation.
                ptrName = Marshal.AllocHGlobal(256)
                Dim prgSize As ShellNative.SizeInfo
                prgSize.Width = size.Width
                prgSize.Height = size.Height

                Try
                    ei.GetLocation(ptrName, 256, 0, prgSize, 24, Convert.ToInt32(iefiFlags))
                Catch ex As System.Exception
                    AppContext.Log.LogMessage(1, "Error getting location while extracting: {0}", ex.ToString)

                End Try

                Try
                    ei.Extract(ptrHBmp)
                Catch ex As System.Exception
                    AppContext.Log.LogMessage(1, "Error occurred while extracting thumb image: {0}", ex.ToString)
                End Try

            Catch ex As System.Exception
                AppContext.Log.LogMessage(1, "Error occurred in getLocation function of Extract Image: {0}", ex.ToString)

            Finally
                If Not ptrName.Equals(IntPtr.Zero) Then
                    Marshal.FreeHGlobal(ptrName)
                End If

            End Try

            If Not ptrHBmp.Equals(IntPtr.Zero) Then
                Return System.Drawing.Bitmap.FromHbitmap(ptrHBmp)
            End If

        Catch ex As System.Exception
            AppContext.Log.LogMessage(1, "Error occurred during GetImage for Format: {0}", ex.ToString)

        Finally
            ' ParseDisplayName allocates PIDLs with the COM task allocator, so they are freed with
            ' FreeCoTaskMem.
            If Not pidlParent.Equals(IntPtr.Zero) Then
                Marshal.FreeCoTaskMem(pidlParent)
            End If
            If Not pidlImage.Equals(IntPtr.Zero) Then
                Marshal.FreeCoTaskMem(pidlImage)
            End If
        End Try
        Return Nothing
    End Function

    'get the "real" thumbnail for the file, use Windows shell
    'Make sure you dispose of the image that is returned!
    Public Function GetImagesForSizes(ByVal count As Integer, ByVal sizes() As System.Drawing.Size) As Image()
        ' Returns one entry per size, in the same order as sizes. Any entry can be Nothing. count
        ' is the id used for GetIcon, DownloadFile and the thumbnail query.
        Dim tries As Integer = sizes.Length
        ' This is a zero-length array, returned as-is when sizes is empty.
        Dim imgs(-1) As Image
        If tries > 0 Then
            Try
                Dim img As Image = Nothing
                ' The array is sized up front, so a failure in any branch leaves Nothing entries
                ' rather than a short array.
                ReDim imgs(tries - 1)
                Dim type As ImageSourceKind = ImageSourceKind.File
                Dim ext As String = String.Empty
                _nativeDB.GetIcon(count, type, ext)

                If type = ImageSourceKind.Icon Then
                    For i As Integer = 0 To tries - 1
                        imgs(i) = CreateFramedBitmap(type, String.Empty, sizes(i))
                    Next
                    ' Exit Try leaves the outer Try and goes straight to Return.
                    Exit Try
                End If

                If type = ImageSourceKind.File Then
                    Try
                        ' The temp name keeps the original extension because GetFileThumbnail
                        ' picks files by extension.
                        Dim ex As String = FilePathUtil.BuildTimestampedPath(_nativeDB.GetTempFolder(), String.Format("~extract{0}", count), ext)
                        If _nativeDB.ExtractFile(count, ex) Then
                            ' .msg files are rendered as a first page only when the mail database
                            ' reports support. Otherwise they go through the shell path.
                            If ext.ToLower.Equals(".msg") AndAlso MailMessage.IsMailSupported() Then
                                Dim utilMail As New PdfImageExporter(_nativeDB)
                                For i As Integer = 0 To tries - 1
                                    imgs(i) = utilMail.RenderFirstPage(ex, sizes(i))
                                Next
                            Else
                                For i As Integer = 0 To tries - 1
                                    If _blnThumbsColorFilterDefault Then
                                        img = GetFileThumbnail(ex, sizes(i))
                                        If img Is Nothing Then
                                            AppContext.Log.LogMessage(1, "Error retrieving image, trying again.")    'this fixed a weird thumbnail not showing
                                        End If
                                        imgs(i) = img

                                    Else
                                        AppContext.Log.LogMessage(1, "Core system thumbnail filter off, skipping thumb image get")  'use eco icon instead, much faster
                                        imgs(i) = Nothing
                                    End If
                                Next
                            End If

                            ' The temp file is deleted only on OS major versions below 6. On later
                            ' versions it stays in the temp directory.
                            If Environment.OSVersion.Version.Major < 6 Then
                                FilePathUtil.TryDeleteFile(ex) 'for some reason on Vista this is throwing an exception
                            End If
                        Else
                            AppContext.Log.LogMessage(1, "Could not extract thumbnail, probably too small.")       'seems to occur on very small files
                        End If
                    Catch ex As System.Exception
                        AppContext.Log.LogMessage(1, "Error in GetImages() while getting temp file or thumbnail: {0}", ex.ToString)   'sometimes occurs on vista if thumbs clicked too fast
                    End Try
                    ' This stops the File branch from falling into the stored-thumbnail code
                    ' below, even after a failed download.
                    Exit Try
                End If


                ' Every type other than Icon and File reaches this point.
                AppContext.Log.LogMessage(2, "Loading existing page image to temp directory - {0}", count.ToString)
                Dim currImg As System.Drawing.Image = Nothing

                Try
                    Using reader As IDataReader = _nativeDB.GetQueryGateway().ExecuteQueryReader(QueryId.PageImageThumbsDB, count.ToString)
                        If reader.Read Then
                            ' The blob in column 0 is written to a file because ConnectDB takes a
                            ' path.
                            Dim tmpPath As String = FilePathUtil.BuildTimestampedPath(_nativeDB.GetTempFolder(), String.Format("~extract{0}", count), String.Empty)
                            DataReaderHelper.SaveColumnBytesToFile(0, reader, tmpPath, 131072)

                            ' The lock comes from the class, not from this instance. It serializes
                            ' connect-and-read across threads.
                            SyncLock ImageTools.ConversionController.GetThumbsLock()
                                _thumbs.ConnectDB(tmpPath)

                                For i As Integer = 0 To tries - 1
                                    img = _thumbs.GetThumb(sizes(i), ImageFormat2.LargestByPercentMultiplied)

                                    If img Is Nothing Then
                                        AppContext.Log.LogMessage(1, "Error retrieving image, trying again.")    'this fixed a weird thumbnail not showing
                                    ElseIf _blnThumbBrdDraw Then
                                        Using g As Graphics = Graphics.FromImage(img)
                                            Using pn As New Pen(_colThumbBrdOutbox)
                                                g.DrawRectangle(pn, New Rectangle(0, 0, img.Width - 1, img.Height - 1))
                                            End Using
                                        End Using
                                    End If
                                    imgs(i) = img
                                Next
                            End SyncLock
                        End If
                    End Using
                Catch ex As System.Exception
                    AppContext.Log.LogMessage(1, "Error in GetImages() while getting {0}: {1}", count.ToString(), ex.ToString)
                Finally
                    ' This runs on every path through this block, including when no row was read
                    ' and ConnectDB never ran.
                    _thumbs.DisconnectDB()
                End Try
            Catch ex As System.Exception

                AppContext.Log.LogMessage(1, "Error getting real thumbnail: {0}", ex.ToString)
            End Try
        End If
        Return imgs
    End Function

    Public Function GetSingleImage(ByVal count As Integer, ByVal size As System.Drawing.Size) As Image
        ' Index 0 always exists because a one-element array is passed in.
        Return GetImagesForSizes(count, New System.Drawing.Size() {size})(0)
    End Function

    Public Function LoadImageFromDatabase(ByVal fileId As Integer, ByVal size As IconSizeKind) As System.Drawing.Image
        Dim data(-1) As Byte
        Dim img As Image = Nothing
        Dim cntr As Integer = 0
        ' The query expects sizes numbered from 1, so IconSizeKind 0 is sent as "1".
        Dim index As Integer = Convert.ToInt32(size) + 1

        Using reader As IDataReader = _nativeDB.GetQueryGateway().ExecuteQueryReader(QueryId.PageImageSingleSize, fileId.ToString, index.ToString)
            If reader.Read Then
                DataReaderHelper.ReadBinaryColumn(reader, data, True, 1)
            End If
        End Using

        If data.Length > 0 Then
            Try
                ' The stream is left open because GDI+ reads from it for the lifetime of the
                ' image. Disposing it here would break the image.
                Dim ms As New System.IO.MemoryStream(data)
                img = Image.FromStream(ms)
                If Not img Is Nothing Then
                    AppContext.Log.LogMessage(2, "Thumb: {0} - {1}", fileId.ToString, img.Size.ToString)
                Else
                    AppContext.Log.LogMessage(2, "Image is null on thumb: {0}", fileId.ToString)
                End If
            Catch ex As System.Exception
                AppContext.Log.LogMessage(1, "Problem getting image: {0} - {1}", fileId.ToString, ex.ToString)
            End Try
        Else
            AppContext.Log.LogMessage(1, "No data retrieved for thumb: {0} - {1}", fileId.ToString, index.ToString)
        End If
        Return img
    End Function

    Public Function LoadAllImagesFromDatabase(ByVal fileId As Integer) As System.Drawing.Image()
        ' This holds three entries, 0 to 2, one per size. It comes back all Nothing when there is
        ' no row.
        Dim retImages(2) As System.Drawing.Image
        Dim data(-1) As Byte
        Dim img As Image = Nothing
        Dim cntr As Integer = 0

        Using reader As IDataReader = _nativeDB.GetQueryGateway().ExecuteQueryReader(QueryId.PageImageAllSizes, fileId.ToString)
            If reader.Read Then
                For i As Integer = 0 To 2
                    img = Nothing
                    DataReaderHelper.ReadBinaryColumn(reader, data, True, 0)

                    If data.Length > 0 Then
                        Try
                            Dim ms As New System.IO.MemoryStream(data)
                            img = Image.FromStream(ms)
                            If Not img Is Nothing Then
                                AppContext.Log.LogMessage(2, "Thumb: {0} - {1}", fileId.ToString, img.Size.ToString)
                            Else
                                AppContext.Log.LogMessage(2, "Image is null on thumb: {0}", fileId.ToString)
                            End If
                        Catch ex As System.Exception
                            AppContext.Log.LogMessage(1, "Problem getting image: {0} - {1}", fileId.ToString, ex.ToString)
                        End Try
                    End If
                    retImages(i) = img
                Next
            Else
                AppContext.Log.LogMessage(1, "No rows for page image")
            End If
        End Using
        Return retImages
    End Function

#End Region

#End Region

End Class
