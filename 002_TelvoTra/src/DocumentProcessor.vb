' Wraps a native PDF access library to render pages as scaled thumbnails and to classify a PDF as
' image-only, searchable or normal while writing its page images to a temporary folder. The
' constructor loads and licenses the library handle from the archive's working directory, and
' every later call goes through that handle. ExtractText drives ProcessPDF, which walks the pages,
' records each embedded image's corners in a shared layout object through ProcessBlocks, picks a
' type from image coverage and page text, then builds a page bitmap with GetBitMap and writes it
' with SaveImage. Progress callbacks are combined into one delegate that can cancel the work
' mid-document.
Imports System.Drawing.Drawing2D
Imports System.Runtime.CompilerServices
Imports TelvoTra.Utils
Imports TelvoTra.Data
Imports TelvoTra.ImageHandling

Friend NotInheritable Class DocumentProcessor

#Region "Private variables"

    ''' <summary>
    ''' Native library handle created in CreatePDFApplication; if its construction throws, it stays
    ''' Nothing, which Render and ExtractText check before doing any work.
    ''' </summary>
    Dim m_PDFClass As hk.DocumentHandle
    ''' <summary>
    ''' Supplies WorkingDirectory, where the native library is loaded from, and TempDirectory, where
    ''' extracted page images are written and later deleted.
    ''' </summary>
    Dim m_Archive As TelvoTra.Archive
    ''' <summary>
    ''' Shared across all pages of a ProcessPDF run: SetSize gives it each page's dimensions,
    ''' ProcessBlocks adds one zone per image, and AreHandlesCovered and GetScaleFactor are then
    ''' read from it to accept the page and size its bitmap.
    ''' </summary>
    Dim m_DetectionInfo As New ResizeHandleLayout
    Dim m_hadErrors As Boolean = False
    Dim m_canceled As Boolean = False
    ''' <summary>
    ''' Multicast delegate built by the two methods below; ProcessPDF copies it into a local before
    ''' each invoke, so a concurrent removal cannot null it between the check and the call.
    ''' </summary>
    Dim m_ProgressHandler As ProgressHandler
#End Region

#Region "Public events"

    ''' <summary>
    ''' Synchronized locks on this instance, so concurrent add and remove calls cannot lose each
    ''' other's read-modify-write of the delegate field.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub AddProgressHandler(ByVal handler As ProgressHandler)
        ' Delegate.Combine returns a new multicast delegate and accepts a Nothing field, so the
        ' first handler simply becomes the whole list.
        m_ProgressHandler = CType([Delegate].Combine(m_ProgressHandler, handler), ProgressHandler)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub RemoveProgressHandler(ByVal handler As ProgressHandler)
        ' Delegate.Remove returns Nothing once the last handler is removed, which the invoke sites
        ' in ProcessPDF test for.
        m_ProgressHandler = CType([Delegate].Remove(m_ProgressHandler, handler), ProgressHandler)
    End Sub

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Construction failures are only logged, so a caller always gets an instance; a failed library
    ''' load then surfaces later as an empty or zero result.
    ''' </summary>
    Public Sub New(ByVal pdfArchive As TelvoTra.Archive)

        Try
            m_Archive = pdfArchive
            CreatePDFApplication()

        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "Error in create PDF application {0}", ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Loads the native library from the archive's working directory, licenses it and sets two
    ''' engine options; any failure here is logged and swallowed by the constructor.
    ''' </summary>
    Private Sub CreatePDFApplication()

        Dim appPath As String = String.Empty

        Try
            ' The executing assembly's folder is only logged; the library path itself comes from
            ' m_Archive.WorkingDirectory.
            appPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "Can not find application path {0}", ex.ToString())
        End Try

        AppLogger.Logger.LogMessage(2, "PDF implementation : {0}", System.IO.Path.Combine(m_Archive.WorkingDirectory, "PDFAccess.dll"))
        AppLogger.Logger.LogMessage(2, "Application path : {0}", appPath)

        m_PDFClass = New hk.DocumentHandle(System.IO.Path.Combine(m_Archive.WorkingDirectory, "PDFAccess.dll"))

        ' Initialize must return 1; any other result is turned into an exception so the
        ' constructor logs it instead of carrying on with an unlicensed handle.
        If m_PDFClass.Initialize("Pdf.access.lic") <> 1 Then
            AppLogger.Logger.LogMessage(1, "Error in create PDF application")
            Throw New SystemException("PDF create error")
        End If

        m_PDFClass.SetOption(5, "MuPDF")
        m_PDFClass.SetOption(6, "MuPDF")

    End Sub

    ''' <summary>
    ''' Renders pages fromPage through toPage, 1-based and inclusive, into images scaled to
    ''' CellSize; a 0 for either bound means the first or last page, so (0, 0) renders the whole
    ''' document.
    ''' </summary>
    Private Function Render(ByVal file As String, ByVal CellSize As Drawing.Size, ByVal fromPage As Integer, ByVal toPage As Integer) As List(Of Drawing.Image)

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342520243), file)

        Dim res As New List(Of Drawing.Image)
        Dim pic As Drawing.Image = Nothing
        ' Without a library handle an empty list is returned rather than throwing, so
        ' RenderFirstPage then sees a count of 0 and returns Nothing.
        If m_PDFClass Is Nothing Then
            AppLogger.Logger.LogMessage(1, "PDF object not init")
            Return res
        End If
        ' The document is opened and counted before the Try; the Finally closes this handle
        ' however the page loop ends.
        Dim handle As Integer = m_PDFClass.OpenDocument(file, String.Empty)
        Dim pagecount As Integer = m_PDFClass.GetPageCount(handle)
        Dim ms As IO.MemoryStream = Nothing
        Dim w As Stopwatch = Stopwatch.StartNew
        Try

            If fromPage = 0 Then
                fromPage = 1
            End If

            If toPage = 0 Then
                toPage = pagecount
            End If

            ' For a 3-page file called with (0, 0), the bounds become 1 and 3 and three images are
            ' returned in page order.
            For i As Integer = fromPage To toPage

                Dim w1 As Stopwatch = Stopwatch.StartNew

                Dim page As Integer = m_PDFClass.GetPageId(handle, i)

                If page <> 0 Then

                    ' Arguments 5 and 150 are passed as given; the returned bytes are an encoded
                    ' image that Image.FromStream decodes below.
                    Dim encImage As Byte() = m_PDFClass.RenderPage(handle, page, 5, 150)
                    ' Time taken by the render call alone; the log line below reports it next to
                    ' the total time, which also includes decoding and scaling.
                    Dim ww1 As Long = w1.ElapsedMilliseconds
                    ms = New IO.MemoryStream(encImage)
                    Dim img As Drawing.Image = Drawing.Image.FromStream(ms)

                    ' Only the scaled copy is added to the result, so every list entry has the
                    ' cell size whatever the page's own size.
                    pic = GenericScaler.ScaleImage(img, CellSize.Width, CellSize.Height, InterpolationMode.HighQualityBicubic)

                    res.Add(pic)
                    ms = Nothing

                    AppLogger.Logger.LogMessage(2, "Render page {0} {1}ms, scale {2}ms", i, w1.ElapsedMilliseconds, ww1)
                Else

                    ' A page whose id comes back as 0 still gets a blank image of cell size, so
                    ' the list keeps one entry per requested page and stays index-aligned with
                    ' page numbers.
                    pic = New Drawing.Bitmap(CellSize.Width, CellSize.Height)
                    ms = New IO.MemoryStream
                    ' The blank bitmap is round-tripped through an in-memory PNG, so this entry is
                    ' a decoded stream image like the rendered pages.
                    pic.Save(ms, Drawing.Imaging.ImageFormat.Png)
                    ms.Position = 0
                    res.Add(Drawing.Image.FromStream(ms))

                    ms = Nothing

                    AppLogger.Logger.LogMessage(2, "Render page {0}, page is missing", i, w1.ElapsedMilliseconds)

                End If

            Next

        Finally
            m_PDFClass.CloseDocument(handle)
        End Try

        AppLogger.Logger.LogMessage(2, "Render pages {0} / {1}ms", pagecount, w.ElapsedMilliseconds)

        Return res

    End Function

    ''' <summary>
    ''' Passing 0 for both bounds makes Render cover every page.
    ''' </summary>
    Public Function RenderAllPages(ByVal file As String, ByVal CellSize As Drawing.Size) As List(Of Drawing.Image)
        Return Render(file, CellSize, 0, 0)
    End Function

    ''' <summary>
    ''' Returns Nothing unless exactly one image came back, so an unloaded library or an empty list
    ''' gives Nothing.
    ''' </summary>
    Public Function RenderFirstPage(ByVal file As String, ByVal CellSize As Drawing.Size) As Drawing.Image

        Dim res As List(Of Drawing.Image) = Render(file, CellSize, 1, 1)

        If res IsNot Nothing AndAlso res.Count = 1 Then
            Return res(0)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Runs ProcessPDF and, for image-only or searchable files, sets Result to the extracted temp
    ''' image file names joined by CRLF; for any other outcome the extracted files are deleted and
    ''' Result stays empty.
    ''' </summary>
    Public Function ExtractText(ByVal file As String, ByRef Result As String, ByRef PageCount As Integer) As Integer

        Dim PDFType As PDFTypesEnum
        Dim pages As Integer
        Dim docs As New List(Of String)

        Dim fileName = IO.Path.GetFileName(file)
        Dim t As Date = Date.Now

        Result = String.Empty

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342520341), file)

        If m_PDFClass Is Nothing Then
            AppLogger.Logger.LogMessage(1, "PDF object not init")
            Return 0

        End If

        Try

            ' ProcessPDF returns 0 when cancelled, on failure, or when the file cannot be opened,
            ' and fills docs with file names relative to the temp directory.
            pages = ProcessPDF(file, PDFType, m_Archive.TempDirectory, docs)
            If AppLogger.Logger.LogLevel > 2 Then
                AppLogger.Logger.LogMessage(3, "Processed page count {0}", pages.ToString)
            End If

            If PDFType = PDFTypesEnum.PDFTypeImageOnly Or PDFType = PDFTypesEnum.PDFTypeSearchable Then
                ' docs holds file names such as "scan1.jpg" and "scan2.jpg", so Result becomes
                ' those names one per line, not page text.
                Result = String.Join(Chr(13) & Chr(10), docs.ToArray)
            Else
                ' For a normal or unknown result the images already written for earlier pages are
                ' no longer needed and are removed here.
                CleanTemp(m_Archive.TempDirectory, docs)
            End If

        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "Process PDF exception {0}", ex.ToString)
            PDFType = PDFTypesEnum.PDFTypeUnknown
            ' ProcessPDF catches its own exceptions, so this guards the join and cleanup steps;
            ' files listed so far are still deleted.
            CleanTemp(m_Archive.TempDirectory, docs)

        End Try


        Dim dd As TimeSpan = Date.Now - t
        AppLogger.Logger.LogMessage(2, "Process PDF {0} ms, result {1}", dd.TotalMilliseconds.ToString, PDFType.ToString)

        ' The page count from ProcessPDF is returned, so callers can treat 0 as cancelled or
        ' failed.
        Return pages

    End Function

    ''' <summary>
    ''' Deletes each listed file after resolving it against the temp directory; File.Delete does not
    ''' throw when a file is already gone.
    ''' </summary>
    Private Sub CleanTemp(ByVal tempDirectory As String, ByVal temps As List(Of String))

        For Each s As String In temps

            Dim f As String = PathUtil.CombineRelativePath(tempDirectory, s)
            IO.File.Delete(f)
        Next

    End Sub

    ''' <summary>
    ''' Walks the pages, classifying each one and writing its image to TempDirectory, and returns
    ''' the page count with PDFType set by the last page handled; 0 and Unknown mean cancelled or
    ''' failed.
    ''' </summary>
    Private Function ProcessPDF(ByVal file As String, ByRef PDFType As PDFTypesEnum, ByVal TempDirectory As String, ByVal temps As List(Of String)) As Integer

        Dim pagecount As Integer = 0
        Dim hasPic As Boolean = False
        Dim canceled As Boolean = False
        Dim handle As Integer = 0
        PDFType = PDFTypesEnum.PDFTypeUnknown

        Dim handler As ProgressHandler

        Try
            AppLogger.Logger.LogMessage(3, "Process RenderPDF")

            handler = m_ProgressHandler
            If handler IsNot Nothing Then
                ' The first callback reports 0 percent and can cancel before the document is
                ' opened.
                handler.Invoke(0, canceled)
            End If

            If canceled Then
                Return 0
            End If

            Dim pagenum As Integer = 0

            ' pagecount starts at 0, so the first pass always runs, opens the document and reads
            ' the real count; pagenum is then raised before each page is handled.
            Do While pagenum <= pagecount

                ' The document is closed and reopened whenever pagenum is a multiple of 10 at the
                ' top of the loop, that is before pages 1, 11, 21 and so on, and the page count is
                ' read again each time.
                If handle = 0 Or pagenum Mod 10 = 0 Then

                    If handle <> 0 Then
                        m_PDFClass.CloseDocument(handle)
                    End If

                    handle = m_PDFClass.LoadDocument(file, String.Empty)
                    If handle = 0 Then
                        AppLogger.Logger.LogMessage(1, "Can not open file (handle 0)")
                        ' Returning inside the Try still runs the Finally, which closes only a
                        ' nonzero handle.
                        Return 0
                    End If

                    pagecount = m_PDFClass.GetPageCount(handle)
                End If

                pagenum += 1

                If AppLogger.Logger.LogLevel > 2 Then
                    AppLogger.Logger.LogMessage(3, "Process page {0}", pagenum.ToString)
                End If

                ' On the pass after the last page pagenum exceeds pagecount, nothing is processed
                ' and the loop condition then ends the loop.
                If pagenum <= pagecount Then

                    Dim page As Integer = m_PDFClass.GetPageId(handle, pagenum)
                    Dim isColor As Boolean = True
                    Dim isBW As Boolean = True

                    ' Page dimensions are read crosswise into the layout: the dvm value goes in as
                    ' the first argument of SetSize, and GetBitMap likewise uses it for the bitmap
                    ' width.
                    Dim x1 As Double = m_PDFClass.dvl(handle, page)
                    Dim y1 As Double = m_PDFClass.dvm(handle, page)


                    Dim pageorientation As Integer = 0

                    ' Attribute 1 is read only when the page reports it; values within 4 either
                    ' way are treated as 0, so small readings do not shift image positions.
                    If m_PDFClass.HasPageAttribute(handle, page, 1) = 1 Then
                        Dim sorientation As Double = m_PDFClass.GetPageAttributeValue(handle, page, 1, 5)

                        If Math.Abs(sorientation) > 4 Then
                            AppLogger.Logger.LogMessage(3, "Page is rotation {0}", sorientation.ToString)
                            ' This value is passed to ProcessBlocks and GetBitMap as TopOffset and
                            ' subtracted from every image Y coordinate.
                            pageorientation = Convert.ToInt32(sorientation)
                        End If
                    End If

                    m_DetectionInfo.SetSize(y1, x1)

                    Dim photoId As Integer = m_PDFClass.GetPageImageList(handle, page)
                    Dim imageCount As Integer = m_PDFClass.GetImageCount(handle, photoId)

                    If AppLogger.Logger.LogLevel > 2 Then
                        AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342520783), imageCount.ToString)
                    End If

                    ' A page with no images is queried a second time with the same calls before
                    ' being treated as image-free.
                    If imageCount = 0 Then

                        photoId = m_PDFClass.GetPageImageList(handle, page)
                        imageCount = m_PDFClass.GetImageCount(handle, photoId)

                        If AppLogger.Logger.LogLevel > 2 Then
                            AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342520748), imageCount.ToString)
                        End If
                    End If

                    ' Each image's zone is added to the layout, and its attribute 400 narrows the
                    ' output format: 1 clears isBW, 3 clears isColor, any other value clears both,
                    ' so a page is saved as JPEG only if every image returns 1.
                    For imageno As Integer = 1 To imageCount

                        ProcessBlocks(handle, photoId, imageno, pageorientation)

                        If m_PDFClass.GetImageIntValue(handle, photoId, imageno, 400) = 1 Then
                            isBW = False
                        ElseIf m_PDFClass.GetImageIntValue(handle, photoId, imageno, 400) = 3 Then
                            isColor = False
                        Else
                            isColor = False
                            isBW = False
                        End If

                        handler = m_ProgressHandler
                        If handler IsNot Nothing Then
                            ' Progress within a page is interpolated per image; on page 2 of 4
                            ' after image 1 of 2 it is (1 + 0.5) / 4 * 100 = 37.5, which
                            ' Convert.ToInt32 rounds to even, giving 38.
                            handler.Invoke(Convert.ToInt32((pagenum - 1 + imageno / imageCount) / pagecount * 100), canceled)
                        End If

                        If canceled Then
                            ' Exit Try leaves both loops at once; the Finally closes the document
                            ' and the cancel check after the Try resets the results.
                            Exit Try
                        End If

                    Next

                    If AppLogger.Logger.LogLevel > 2 Then
                        AppLogger.Logger.LogMessage(3, "Images count {0}", imageCount.ToString)
                    End If

                    ' A page is extracted only if it has images and the layout reports the page
                    ' handles covered; otherwise the whole file is classified Normal and
                    ' processing stops.
                    If imageCount > 0 AndAlso m_DetectionInfo.AreHandlesCovered() Then

                        If AppLogger.Logger.LogLevel > 2 Then
                            AppLogger.Logger.LogMessage(3, "Valid txt and bounding boxes")
                        End If

                        Dim fontInfo As String = m_PDFClass.GetPageText(handle, page, 4)
                        ' Any text returned for the page marks it as having text; an empty result
                        ' classifies the page as image-only.
                        hasPic = Not String.IsNullOrEmpty(fontInfo)

                        If AppLogger.Logger.LogLevel > 2 Then
                            If hasPic Then
                                AppLogger.Logger.LogMessage(3, "PDF has text")
                            Else
                                AppLogger.Logger.LogMessage(3, "PDF has not text")
                            End If
                        End If

                        If hasPic Then
                            Dim checkstr As String = Text.Encoding.ASCII.GetString(m_PDFClass.GetPageTextBytes(handle, page))

                            AppLogger.Logger.LogMessage(3, "Validate text")

                            ' Text bytes containing "Subset" count as searchable; otherwise
                            ' "Type1" must appear within the last 20 characters, and failing that
                            ' the file is Normal and the loop stops with images written so far
                            ' still listed.
                            If checkstr.IndexOf("Subset") >= 0 Then
                                AppLogger.Logger.LogMessage(3, "PDF has text and it is subset")
                                PDFType = PDFTypesEnum.PDFTypeSearchable
                            Else
                                AppLogger.Logger.LogMessage(3, "PDF has text and it is not subset")

                                If checkstr.Length > 20 AndAlso checkstr.IndexOf("Type1", checkstr.Length - 20) > 0 Then
                                    AppLogger.Logger.LogMessage(3, "PDF has text and it is type 1")
                                    PDFType = PDFTypesEnum.PDFTypeSearchable
                                Else
                                    PDFType = PDFTypesEnum.PDFTypeNormal
                                    Exit Do
                                End If
                            End If
                        Else
                            PDFType = PDFTypesEnum.PDFTypeImageOnly
                        End If


                        ' The layout's scale factor sets the bitmap resolution; a Nothing result,
                        ' such as two images placed identically, ends processing as Unknown.
                        Dim bm As Drawing.Bitmap = GetBitMap(handle, page, photoId, m_DetectionInfo.GetScaleFactor(), pageorientation)

                        If bm Is Nothing Then
                            AppLogger.Logger.LogMessage(3, "There is no image, error")
                            PDFType = PDFTypesEnum.PDFTypeUnknown
                            Exit Do

                        Else

                            Dim filen As String = String.Empty

                            ' Colour pages go to JPEG, black-and-white or 1-bit bitmaps to TIFF,
                            ' anything else to PNG; SaveImage still falls back to PNG for a TIFF
                            ' request whose bitmap is not 1 bit.
                            If isColor Then
                                filen = SaveImage(bm, file, TempDirectory, pagenum, Drawing.Imaging.ImageFormat.Jpeg)
                            Else
                                If isBW OrElse bm.PixelFormat = Drawing.Imaging.PixelFormat.Format1bppIndexed Then
                                    filen = SaveImage(bm, file, TempDirectory, pagenum, Drawing.Imaging.ImageFormat.Tiff)
                                Else
                                    filen = SaveImage(bm, file, TempDirectory, pagenum, Drawing.Imaging.ImageFormat.Png)
                                End If
                            End If

                            ' The file name is recorded before the bitmap is disposed, so
                            ' ExtractText can return or delete it later.
                            temps.Add(filen)
                            bm.Dispose()
                        End If


                    Else
                        AppLogger.Logger.LogMessage(3, "Normal pdf, non convertable")
                        PDFType = PDFTypesEnum.PDFTypeNormal

                        Exit Do
                    End If

                    handler = m_ProgressHandler
                    If handler IsNot Nothing Then
                        ' End-of-page progress, for example page 3 of 4 gives 75; the handler can
                        ' set canceled to stop before the next page.
                        handler.Invoke(Convert.ToInt32(pagenum / pagecount * 100), canceled)
                    End If

                    If canceled Then
                        Exit Do
                    End If

                End If

            Loop


        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "Error processing file {0}", ex.ToString)
            ' Any exception gives a page count of 0 and an Unknown type, which ExtractText treats
            ' as a failure and cleans up.
            pagecount = 0
            PDFType = PDFTypesEnum.PDFTypeUnknown
        Finally
            If handle <> 0 Then
                m_PDFClass.CloseDocument(handle)
            End If
        End Try

        ' A cancellation from any callback discards the result the same way, whatever type had
        ' been found.
        If canceled Then
            AppLogger.Logger.LogMessage(1, "Canceled, reset page count")
            PDFType = PDFTypesEnum.PDFTypeUnknown
            pagecount = 0
        End If

        Return pagecount

    End Function

    ''' <summary>
    ''' Reads the four corner points of one image, shifts their Y values by TopOffset and adds them
    ''' to the layout with the image's attributes 401 and 402.
    ''' </summary>
    Private Sub ProcessBlocks(ByVal pdfhandle As Integer, ByVal photoId As Integer, ByVal ImageNo As Integer, ByVal TopOffset As Integer)

        Dim nPosX1 As Double = m_PDFClass.GetImageValue(pdfhandle, photoId, ImageNo, 501)
        Dim nPosY1 As Double = m_PDFClass.GetImageValue(pdfhandle, photoId, ImageNo, 502)
        Dim nPosX2 As Double = m_PDFClass.GetImageValue(pdfhandle, photoId, ImageNo, 503)
        Dim nPosY2 As Double = m_PDFClass.GetImageValue(pdfhandle, photoId, ImageNo, 504)

        Dim nPosX4 As Double = m_PDFClass.GetImageValue(pdfhandle, photoId, ImageNo, 507)
        Dim nPosY4 As Double = m_PDFClass.GetImageValue(pdfhandle, photoId, ImageNo, 508)
        Dim nPosX3 As Double = m_PDFClass.GetImageValue(pdfhandle, photoId, ImageNo, 505)
        Dim nPosY3 As Double = m_PDFClass.GetImageValue(pdfhandle, photoId, ImageNo, 506)

        ' The same TopOffset subtraction is applied in GetBitMap, so layout zones and drawn
        ' positions stay in the same coordinate frame.
        nPosY1 -= TopOffset
        nPosY2 -= TopOffset
        nPosY4 -= TopOffset
        nPosY3 -= TopOffset

        Dim nEncode As Integer = m_PDFClass.GetImageIntValue(pdfhandle, photoId, ImageNo, 401)
        Dim nOrientation As Integer = m_PDFClass.GetImageIntValue(pdfhandle, photoId, ImageNo, 402)

        m_DetectionInfo.AddZone(nPosX1, nPosY1, nPosX2, nPosY2, nPosX4, nPosY4, nPosX3, nPosY3, nEncode, nOrientation)

    End Sub

    ''' <summary>
    ''' The stream is kept open on purpose: a GDI+ Bitmap built from a stream needs that stream for
    ''' its whole lifetime.
    ''' </summary>
    Private Function GetBitMap(ByVal Bytes As Byte()) As Drawing.Bitmap
        Dim st As New IO.MemoryStream(Bytes)
        Return New Drawing.Bitmap(st)

    End Function
    ''' <summary>
    ''' Writes bm to outfolder as the source file's base name followed by the page number, e.g.
    ''' "scan.pdf" page 3 as JPEG gives "scan3.jpg", and returns only that file name.
    ''' </summary>
    Private Function SaveImage(bm As Drawing.Bitmap, filename As String, outfolder As String, imageno As Integer, imageFormat As Drawing.Imaging.ImageFormat) As String

        Dim fileName1 As String = imageno.ToString
        Dim fileExt As String = String.Empty
        Dim fit As Drawing.Imaging.ImageCodecInfo = Nothing

        Dim bmiparam As New System.Drawing.Imaging.EncoderParameters(1)

        If imageFormat.Equals(Drawing.Imaging.ImageFormat.Png) Then
            fileExt = ".png"
        ElseIf imageFormat.Equals(Drawing.Imaging.ImageFormat.Jpeg) Then
            fileExt = ".jpg"
        ElseIf imageFormat.Equals(Drawing.Imaging.ImageFormat.Tiff) And bm.PixelFormat = Drawing.Imaging.PixelFormat.Format1bppIndexed Then
            fileExt = ".tif"
            fit = BitmapHelper.FindCodecByMime("image/tiff")
            bmiparam.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, Convert.ToInt64(4))
        Else
            fileExt = ".png"
            ' The format is changed as well as the extension, so the file content matches its .png
            ' name.
            imageFormat = Drawing.Imaging.ImageFormat.Png
        End If

        Dim fileName2 As String = IO.Path.Combine(outfolder, IO.Path.GetFileNameWithoutExtension(filename) & fileName1 & fileExt)
        ' Only the TIFF branch sets a codec; every other format uses the plain Save overload.
        If fit Is Nothing Then
            bm.Save(fileName2, imageFormat)
        Else
            bm.Save(fileName2, fit, bmiparam)

        End If
        Return IO.Path.GetFileName(fileName2)

    End Function

    ''' <summary>
    ''' Builds one bitmap for a page from its embedded images, scaled by ppm, then applies the page
    ''' rotation reported by the library.
    ''' </summary>
    Private Function GetBitMap(ByVal pdfhandle As Integer, ByVal page As Integer, ByVal photoId As Integer, ByVal ppm As Double, ByVal TopOffset As Integer) As Drawing.Bitmap

        Dim dx As Double = m_PDFClass.dvl(pdfhandle, page)
        Dim dy As Double = m_PDFClass.dvm(pdfhandle, page)
        Dim imageCount As Integer = m_PDFClass.GetImageCount(pdfhandle, photoId)

        ' The canvas width comes from the dvm value and its height from the dvl value, mirroring
        ' the SetSize call in ProcessPDF.
        Dim tgtW As Double = dy * ppm
        Dim tgtH As Double = dx * ppm
        Dim multipart As Boolean = False
        Dim imageNum As Integer = 1

        Dim nPosX1 As Double = m_PDFClass.GetImageValue(pdfhandle, photoId, imageNum, 501)
        Dim nPosY1 As Double = m_PDFClass.GetImageValue(pdfhandle, photoId, imageNum, 502)
        Dim nPosX2 As Double = m_PDFClass.GetImageValue(pdfhandle, photoId, imageNum, 503)
        Dim nPosY2 As Double = m_PDFClass.GetImageValue(pdfhandle, photoId, imageNum, 504)
        Dim nPosX3 As Double = m_PDFClass.GetImageValue(pdfhandle, photoId, imageNum, 505)
        Dim nPosY3 As Double = m_PDFClass.GetImageValue(pdfhandle, photoId, imageNum, 506)

        ' A page is drawn as multipart unless it has a single image whose corners lie within 4
        ' units of the page edges and no TopOffset applies; a single image that fails any check is
        ' also drawn on a white canvas.
        If imageCount > 1 Then
            AppLogger.Logger.LogMessage(2, "Valid multipart image: {0}", imageCount)
            multipart = True

        ElseIf nPosY1 <> nPosY2 Then
            AppLogger.Logger.LogMessage(3, "Y positions invalid: {0} {1}", nPosY1, nPosY2)
            multipart = True

        ElseIf TopOffset <> 0 Then
            AppLogger.Logger.LogMessage(3, "RotAngle not 0, is {0}", TopOffset)
            multipart = True

        ElseIf Math.Abs(nPosX1) > 4 Then
            AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342517265), nPosX1)
            multipart = True

        ElseIf Math.Abs(nPosY1 - dx) > 4 Then
            AppLogger.Logger.LogMessage(3, "Boundig DX not equal: {0} {1}", nPosY1, dx)
            multipart = True

        ElseIf Math.Abs(nPosX2 - dy) > 4 Then
            AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342517477), nPosX2, dy)
            multipart = True

        ElseIf Math.Abs(nPosX3 - dy) > 4 Then
            AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342517441), nPosY1, dx)
            multipart = True

        ElseIf Math.Abs(nPosY3) > 4 Then
            AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342517438), nPosY3, dy)
            multipart = True

        End If

        Dim bm As Drawing.Bitmap

        If multipart Then

            ' Images are composed on a white canvas so areas they do not cover stay white.
            Dim newPoint = New Drawing.Bitmap(Convert.ToInt32(tgtW), Convert.ToInt32(tgtH))
            Using d = Drawing.Graphics.FromImage(newPoint)

                d.InterpolationMode = InterpolationMode.Bilinear
                d.FillRectangle(Drawing.Brushes.White, New Drawing.Rectangle(0, 0, Convert.ToInt32(tgtW), Convert.ToInt32(tgtH)))
                Dim PrevPoint As Drawing.Point() = Nothing

                For imageNum = 1 To imageCount

                    Dim bytes = m_PDFClass.GetImageData(pdfhandle, photoId, imageNum)
                    Dim part = GetBitMap(bytes)

                    nPosX1 = m_PDFClass.GetImageValue(pdfhandle, photoId, imageNum, 501)
                    nPosY1 = m_PDFClass.GetImageValue(pdfhandle, photoId, imageNum, 502)
                    nPosX2 = m_PDFClass.GetImageValue(pdfhandle, photoId, imageNum, 503)
                    nPosY2 = m_PDFClass.GetImageValue(pdfhandle, photoId, imageNum, 504)
                    nPosX3 = m_PDFClass.GetImageValue(pdfhandle, photoId, imageNum, 505)
                    nPosY3 = m_PDFClass.GetImageValue(pdfhandle, photoId, imageNum, 506)

                    Dim nPosX4 As Double = m_PDFClass.GetImageValue(pdfhandle, photoId, imageNum, 507)
                    Dim nPosY4 As Double = m_PDFClass.GetImageValue(pdfhandle, photoId, imageNum, 508)

                    Dim bw As Double = nPosX3 - nPosX1
                    Dim bh As Double = nPosY1 - nPosY3

                    Dim dx1 As Integer = Convert.ToInt32(nPosX1 * ppm)
                    ' Y values are measured from the page bottom and flipped for the top-down
                    ' bitmap; with dvl = 792 and ppm = 2, tgtH is 1584 and a corner at Y = 792
                    ' with no offset lands at row 0.
                    Dim dy1 As Integer = Convert.ToInt32(tgtH - (nPosY1 - TopOffset) * ppm)

                    Dim dx2 As Integer = Convert.ToInt32(nPosX2 * ppm)
                    Dim dy2 As Integer = Convert.ToInt32(tgtH - (nPosY2 - TopOffset) * ppm)

                    Dim dx4 As Integer = Convert.ToInt32(nPosX4 * ppm)
                    Dim dy4 As Integer = Convert.ToInt32(tgtH - (nPosY4 - TopOffset) * ppm)

                    ' DrawImage with three points maps the source's upper-left, upper-right and
                    ' lower-left corners onto these positions, which lets scaled, flipped or
                    ' rotated placements be drawn.
                    Dim ImagePoint As Drawing.Point() = New Drawing.Point(2) {}

                    ImagePoint(0) = New Drawing.Point(dx1, dy1)
                    ImagePoint(1) = New Drawing.Point(dx2, dy2)
                    ImagePoint(2) = New Drawing.Point(dx4, dy4)

                    ' Two consecutive images with identical placement abandon the page and return
                    ' Nothing, which ProcessPDF turns into an Unknown result.
                    If PrevPoint IsNot Nothing AndAlso ImagePoint(0).Equals(PrevPoint(0)) AndAlso ImagePoint(1).Equals(PrevPoint(1)) AndAlso ImagePoint(2).Equals(PrevPoint(2)) Then
                        AppLogger.Logger.LogMessage(1, "Not draw 2 or more image in same place, continue")
                        part.Dispose()
                        d.Dispose()
                        newPoint.Dispose()
                        Return Nothing
                    End If

                    PrevPoint = ImagePoint

                    ' This mode replaces the Bilinear setting above before any image is drawn, so
                    ' all parts are drawn with nearest-neighbour sampling.
                    d.InterpolationMode = InterpolationMode.NearestNeighbor

                    d.DrawImage(part, ImagePoint)
                    part.Dispose()

                Next

            End Using
            bm = newPoint


        Else
            AppLogger.Logger.LogMessage(3, "Get bitmap, non multipart")

            ' A single full-page image is decoded directly at its own resolution without
            ' redrawing.
            Dim bytes = m_PDFClass.GetImageData(pdfhandle, photoId, 1)
            bm = GetBitMap(bytes)

            ' Reversed corner order means the image is stored mirrored; a horizontal flip or a
            ' 180-degree turn plus flip restores it.
            If nPosX1 > nPosX3 Then
                bm.RotateFlip(Drawing.RotateFlipType.RotateNoneFlipX)
                AppLogger.Logger.LogMessage(2, "Flip x")

            End If
            If nPosY1 < nPosY3 Then
                bm.RotateFlip(Drawing.RotateFlipType.Rotate180FlipX)
                AppLogger.Logger.LogMessage(2, "Flip 180")
            End If
        End If

        ' The conversion runs before rotation, so both paths reach the rotation step in the same
        ' pixel format.
        bm = BitmapHelper.ToTrueColor(bm)
        Dim offset As Integer = m_PDFClass.GetPageRotation(pdfhandle, page)

        ' Only 90, 180 and 270 are applied; any other nonzero value is logged and the bitmap is
        ' left as it is.
        If offset = 90 Then
            bm.RotateFlip(Drawing.RotateFlipType.Rotate90FlipNone)
            AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342517753), offset)
        ElseIf offset = 180 Then
            bm.RotateFlip(Drawing.RotateFlipType.Rotate180FlipNone)
            AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342517753), offset)
        ElseIf offset = 270 Then
            bm.RotateFlip(Drawing.RotateFlipType.Rotate270FlipNone)
            AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342517753), offset)
        ElseIf offset <> 0 Then
            AppLogger.Logger.LogMessage(2, "Rotation code {0}", offset)
        End If

        Return bm

    End Function

#End Region


    ''' <summary>
    ''' Called with a percentage from 0 to 100; setting canceled to True makes ProcessPDF stop and
    ''' report 0 pages with an Unknown type.
    ''' </summary>
    Public Delegate Sub ProgressHandler(ByVal percent As Integer, ByRef canceled As Boolean)

End Class
