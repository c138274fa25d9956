' Renders document pages into GDI+ images and sorts a document into one of several PdfDocumentType
' values by looking at how each page is built. The PdfEngine is created once in the constructor,
' from a path under the AdapterSource base directory. If that step fails, rsdVolumeSource is left
' as Nothing, and ConvertDocument then returns 0 at once. ConvertDocument calls
' GetImageViewInfo_OnPage, which walks the pages in order. For each page it records where each
' strip sits, through ReadPageNorm and the shared RegionGrid. If the grid reports full coverage,
' it builds the page bitmap with GetPDFBitmap and writes it out with SavePreViewBmp. MyProgress is
' raised between strips and pages, and a handler can stop the walk through its ByRef flag; the
' page files that were written are deleted unless the result is image-only or searchable.
Imports System.IO
Imports System.Collections.Generic
Imports System.Text
Imports System.Drawing.Imaging
Imports System.Reflection
Imports System.Drawing

''' <summary>
''' 文档查看器
''' </summary>
Friend NotInheritable Class PdfImageExporter
    ''' <summary>
    ''' Engine handle shared by every method here. It is set to Nothing when construction fails, and
    ''' only ConvertDocument checks it for Nothing before use.
    ''' </summary>
    Private rsdVolumeSource As PdfEngine
    Private m_AdapterSource As AdapterSource
    ''' <summary>
    ''' One grid reused for every page. For each page the order is SetDimensions, then
    ''' AddRegionScaled once per strip (through ReadPageNorm), then AllPointsCovered and GetMaxRatio
    ''' for that page.
    ''' </summary>
    Private m_DocScanner As RegionGrid = New RegionGrid()
    Private m_bReady As Boolean = False
    Private m_bBusy As Boolean = False

    ''' <summary>
    ''' nPercent is derived from the page and strip position, and runs from 0 to 100 over the walk.
    ''' A handler stops the walk by setting bCancel to True; because the argument is passed ByRef,
    ''' that value reaches GetImageViewInfo_OnPage.
    ''' </summary>
    Public Delegate Sub ProgressCallback(ByVal nPercent As Integer, ByRef bCancel As Boolean)
    Public Event MyProgress As ProgressCallback

    ''' <summary>
    ''' Any exception from InitEngine is logged and swallowed, so the object is always constructed.
    ''' After a failure rsdVolumeSource is Nothing.
    ''' </summary>
    Public Sub New(ByVal rsSource As AdapterSource)
        Try
            m_AdapterSource = rsSource
            InitEngine()
        Catch ex As Exception
            rsdVolumeSource = Nothing
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423579716), ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the engine from the base path joined with a fixed name. It requires Initialize to
    ''' return exactly 1, and then sets options 5 and 6 to the same string. The application
    ''' directory is used only for a log line.
    ''' </summary>
    Private Sub InitEngine()
        Dim szAppPath As String = String.Empty
        Try
            ' If the assembly location cannot be read, szAppPath stays empty, and only the logged
            ' value shows this.
            szAppPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423579919), ex.ToString)
        End Try
        AppContext.Logger.LogMessage(2, StringTable.GetString(1423579884), Path.Combine(m_AdapterSource.GetBasePath(), StringTable.GetString(1423579835)))
        AppContext.Logger.LogMessage(2, StringTable.GetString(1423579829), szAppPath)
        rsdVolumeSource = New PdfEngine(Path.Combine(m_AdapterSource.GetBasePath(), StringTable.GetString(1423579835)))
        ' Any result other than 1 counts as failure. The SystemException thrown here reaches the
        ' constructor's Catch, which then clears the engine that was just assigned.
        If rsdVolumeSource.Initialize(StringTable.GetString(1423650919)) <> 1 Then
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423579787))
            Throw New SystemException(StringTable.GetString(1423579756))
        End If
        rsdVolumeSource.SetOption(5, StringTable.GetString(1423650843))
        rsdVolumeSource.SetOption(6, StringTable.GetString(1423650843))
    End Sub

#Region "显示参数相关函数"
#Region "显示函数"
    ''' <summary>
    ''' 获取指定页指定分辨率的图象
    ''' </summary>
    ''' <param name="szImagePath">图象路径</param>
    ''' <param name="szDPI">要生成的图象的分辨率</param>
    ''' <param name="nStartPageNo">起始页号,0表示第一页</param>
    ''' <param name="nEndPageNo">结束页号,0表示最后一页</param>
    ''' <returns>图象</returns>
    ''' <remarks></remarks>
    Private Function RenderPageImages(ByVal szImagePath As String, ByVal szDPI As Size, ByVal nStartPageNo As Integer, ByVal nEndPageNo As Integer) As List(Of Image)
        ' Opens the document, decodes each requested page from RenderPage bytes and resizes it to
        ' szDPI.Width by szDPI.Height pixels. A page whose id is 0 gets a blank bitmap of that
        ' size, so the list has one entry per page in the range. CloseDocument runs in Finally,
        ' even if decoding throws.
        AppContext.Logger.LogMessage(2, StringTable.GetString(1423579664), szImagePath)

        Dim rsDoumentImages As New List(Of Image)
        Dim rsPageImages As Image = Nothing

        ' The handle returned here is not checked. The call sits outside the Try, so if it throws,
        ' CloseDocument is not reached.
        Dim nImagePageID As Integer = rsdVolumeSource.OpenDocument(szImagePath, String.Empty)
        Dim nPageArray As Integer
        Dim nPageNo As Integer

        Dim imageStream As MemoryStream = Nothing
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Try
            nPageArray = rsdVolumeSource.GetPageCount(nImagePageID)

        ' Pages are 1-based, as passed to GetPageId. A start of 0 means page 1.
        If (nStartPageNo = 0) Then
            nStartPageNo = 1
        End If

        ' An end of 0 means the last page, so (0, 0) on a 12-page document renders pages 1 to 12.
        ' If the end is below the start, the loop does not run and the list is empty.
        If (nEndPageNo = 0) Then
            nEndPageNo = nPageArray
        End If

        For nPageNo = nStartPageNo To nEndPageNo
            Dim sw2 As Stopwatch = Stopwatch.StartNew()
            Dim nPageID As Integer = rsdVolumeSource.GetPageId(nImagePageID, nPageNo)
            If nPageID <> 0 Then
                Dim bytes() As Byte = rsdVolumeSource.RenderPage(nImagePageID, nPageID, 5, 150)
                ' p holds the engine render time only, before decoding and resizing. It is logged
                ' next to the full per-page time.
                Dim p As Long = sw2.ElapsedMilliseconds
                imageStream = New MemoryStream(bytes)
                Dim srcBmp As Image = Image.FromStream(imageStream)
                ' The resized copy is the one kept in the list; the decoded source is disposed on
                ' the next line.
                rsPageImages = ImageTools.ImageResizer.ResizeImage(srcBmp, szDPI.Width, szDPI.Height, Drawing2D.InterpolationMode.HighQualityBicubic)
                srcBmp.Dispose()
                rsDoumentImages.Add(rsPageImages)
                imageStream = Nothing
                AppContext.Logger.LogMessage(2, StringTable.GetString(1423579625), sw2.ElapsedMilliseconds, nPageNo, p)
            Else
                ' The blank page is round-tripped through PNG into a MemoryStream, so the list
                ' entry is a stream-backed Image like the rendered pages. The stream is left open,
                ' as Image.FromStream needs it for the image's lifetime.
                rsPageImages = New System.Drawing.Bitmap(szDPI.Width, szDPI.Height)
                imageStream = New MemoryStream()
                rsPageImages.Save(imageStream, System.Drawing.Imaging.ImageFormat.Png)
                rsPageImages.Dispose()
                imageStream.Position = 0
                rsDoumentImages.Add(Image.FromStream(imageStream))
                imageStream = Nothing
                AppContext.Logger.LogMessage(2, StringTable.GetString(1423579582), sw2.ElapsedMilliseconds, nPageNo)
            End If
        Next
        Finally
            rsdVolumeSource.CloseDocument(nImagePageID)
        End Try

        ' nPageArray is the document's page count, not the number of images returned, so it
        ' differs from the list size when a sub-range was requested.
        AppContext.Logger.LogMessage(2, StringTable.GetString(1423579539), nPageArray, sw.ElapsedMilliseconds)
        Return rsDoumentImages
    End Function

    ''' <summary>
    ''' 获取指定页指定分辨率的图象
    ''' </summary>
    ''' <param name="szImageFullPathName">图象路径</param>
    ''' <param name="szDPI">要生成的图象的分辨率</param>
    ''' <returns>图象</returns>
    ''' <remarks></remarks>
    Public Function RenderPageImages(ByVal szImageFullPathName As String, ByVal szDPI As Size) As List(Of Image)
        ' Passes 0 for both ends, which renders every page of the document.
        Return RenderPageImages(szImageFullPathName, szDPI, 0, 0)
    End Function

    ''' <summary>
    ''' 获取第一页的图象
    ''' </summary>
    ''' <param name="szImageFullPathName">图象路径</param>
    ''' <param name="szDPI">分辨率</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RenderFirstPage(ByVal szImageFullPathName As String, ByVal szDPI As System.Drawing.Size) As System.Drawing.Image
        ' Renders only page 1. Any list whose length is not exactly one gives Nothing.
        Dim lst As List(Of Image) = RenderPageImages(szImageFullPathName, szDPI, 1, 1)
        If Not lst Is Nothing AndAlso lst.Count = 1 Then
            Return lst(0)
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region "显示参数"
    ''' <summary>
    ''' Returns the page count from GetImageViewInfo_OnPage, or 0 when the engine is missing, on
    ''' failure, or on cancel. For image-only and searchable documents, szAllPageText receives the
    ''' saved page file names joined by a separator; otherwise those files are deleted.
    ''' </summary>
    Public Function ConvertDocument(ByVal szImageFullPathName As String, ByRef szAllPageText As String, _
                                                                  ByRef nResult As Integer) As Integer
        Dim rsImagePDFType As PdfDocumentType
        Dim nRet As Integer
        Dim rsPageNoList As New List(Of String)
        Dim szFileName = Path.GetFileName(szImageFullPathName)

        Dim starttime = DateTime.Now

        szAllPageText = String.Empty

        AppContext.Logger.LogMessage(2, StringTable.GetString(1423579510), szImageFullPathName)
        If rsdVolumeSource Is Nothing Then
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423579475))
            Return 0
        End If
        Try
            nRet = GetImageViewInfo_OnPage(szImageFullPathName, rsImagePDFType, m_AdapterSource.GetImagePageDir(), rsPageNoList)
            If AppContext.Logger.LogLevel > 2 Then
                AppContext.Logger.LogMessage(3, StringTable.GetString(1423579447), nRet.ToString)
            End If
            ' Only these two types keep the files that were generated. Normal and Unknown (which
            ' also covers cancel and errors) remove them, so a document whose walk stopped partway
            ' leaves no page files behind.
            If rsImagePDFType = PdfDocumentType.PDFTypeImageOnly Or rsImagePDFType = PdfDocumentType.PDFTypeSearchable Then
                szAllPageText = String.Join(StringTable.GetString(1423649735), rsPageNoList.ToArray)
            Else
                DelInOutPutFiles(m_AdapterSource.GetImagePageDir(), rsPageNoList)
            End If
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423579421), ex.ToString)
            rsImagePDFType = PdfDocumentType.PDFTypeUnknown
            ' rsPageNoList holds only the names saved before the exception, so only those files
            ' are removed.
            DelInOutPutFiles(m_AdapterSource.GetImagePageDir(), rsPageNoList)
        End Try
        Dim endtime = DateTime.Now - starttime
        AppContext.Logger.LogMessage(2, StringTable.GetString(1423579382), CLng(endtime.TotalMilliseconds).ToString, rsImagePDFType.ToString)

        Return nRet
    End Function

    ''' <summary>
    ''' The names are relative to szImagePageDir and are joined by FilePathUtil before deletion.
    ''' File.Delete does nothing for a file that is already gone.
    ''' </summary>
    Private Sub DelInOutPutFiles(ByVal szImagePageDir As String, ByVal rsPageList As List(Of String))
        For Each pageName In rsPageList
            Dim fullPath = FilePathUtil.CombineRelativePath(szImagePageDir, pageName)
            File.Delete(fullPath)
        Next
    End Sub

    ''' <summary>
    ''' 取图象的参数：主要用于页列表，图象显示控件等的显示
    ''' </summary>
    ''' <param name="szImageFullPathName">pdf或者tif图象的路径</param>
    ''' <param name="rsImagePDFType">pdf类型，非pdf文件情况没有意义</param>
    ''' <param name="szImagePageDir">页图象的保存目录</param>
    ''' <param name="rsPageNoList">文件中所有页列表</param>
    ''' <returns>项数</returns>
    ''' <remarks></remarks>
    Private Function GetImageViewInfo_OnPage(ByVal szImageFullPathName As String, ByRef rsImagePDFType As PdfDocumentType, ByVal szImagePageDir As String, _
    ByVal rsPageNoList As List(Of String)) As Integer

        ' nRet starts at 0, so the condition 0 <= 0 lets the first pass in, which loads the
        ' document and sets nRet to the page count. The type is overwritten on every page, so the
        ' result is the last processed page's type. The first page that is not fully covered, or
        ' that has ordinary text, stops the walk as Normal.
        Dim nRet As Integer = 0
        Dim bFindText As Boolean = False
        Dim bCancel As Boolean = False
        Dim nFilePageID As Integer = 0
        rsImagePDFType = PdfDocumentType.PDFTypeUnknown
        Try
            AppContext.Logger.LogMessage(3, StringTable.GetString(1423579343))
            ' A cancel here returns 0 before anything is opened. This skips the cancel handling
            ' after the Try, and the type stays Unknown.
            RaiseEvent MyProgress(0, bCancel)
            If bCancel Then
                Return 0
            End If

            Dim nPageIndex As Integer = 0
            Do While nPageIndex <= nRet
                ' The document is reopened before pages 1, 11, 21 and so on, because nPageIndex is
                ' 0, 10, 20 at that point. For 25 pages that gives three loads, and only one
                ' handle is open at a time; nRet is refreshed from each load.
                If nFilePageID = 0 Or nPageIndex Mod 10 = 0 Then
                    If nFilePageID <> 0 Then
                        rsdVolumeSource.CloseDocument(nFilePageID)
                    End If
                    nFilePageID = rsdVolumeSource.LoadDocument(szImageFullPathName, String.Empty)
                    ' A handle of 0 means the load failed. The method returns 0 with the type
                    ' still Unknown, and the Finally has nothing to close.
                    If nFilePageID = 0 Then
                        AppContext.Logger.LogMessage(1, StringTable.GetString(1423579316))
                        Return 0
                    End If
                    nRet = rsdVolumeSource.GetPageCount(nFilePageID)
                End If

                ' The index is raised before use, so it is the 1-based page number passed to
                ' GetPageId and used in file names. For 3 pages, the loop makes one extra pass
                ' where the index becomes 4; the check below skips it and the loop then ends. For
                ' 0 pages it returns 0.
                nPageIndex += 1 '序号从1开始

                If (AppContext.Logger.LogLevel > 2) Then
                    AppContext.Logger.LogMessage(3, StringTable.GetString(1423579282), nPageIndex.ToString)
                End If

                If nPageIndex <= nRet Then
                    Dim nPageNo As Integer = rsdVolumeSource.GetPageId(nFilePageID, nPageIndex)
                    ' Both flags start True, and each strip can only clear them. The page stays
                    ' color only if every strip reports 1 for value 400, and black-and-white only
                    ' if every strip reports 3. Any other value clears both.
                    Dim bIsColorPage As Boolean = True, bIsBWPage As Boolean = True
                    Dim dblPageWidth As Double = rsdVolumeSource.GetPageWidth(nFilePageID, nPageNo)
                    Dim dblPageHeight As Double = rsdVolumeSource.GetPageHeight(nFilePageID, nPageNo)

                    Dim nAutoFillDegree As Integer = 0, dblAutoFillPageDegree As Double
                    ' A value is kept only when its magnitude exceeds 4.0. Convert.ToInt32 rounds
                    ' half to even, so 4.5 gives 4, 5.5 gives 6, and 3.9 is ignored as 0. The kept
                    ' value is later subtracted from the vertical coordinates in ReadPageNorm and
                    ' GetPDFBitmap.
                    If rsdVolumeSource.HasPageAttribute(nFilePageID, nPageNo, 1) = 1 Then
                        dblAutoFillPageDegree = rsdVolumeSource.GetPageAttributeValue(nFilePageID, nPageNo, 1, 5)
                        If Math.Abs(dblAutoFillPageDegree) > 4.0 Then
                            AppContext.Logger.LogMessage(3, StringTable.GetString(1423579256), dblAutoFillPageDegree.ToString)
                            nAutoFillDegree = Convert.ToInt32(dblAutoFillPageDegree)
                        End If
                    End If

                    ' Height is passed first and width second, matching the swapped axes
                    ' GetPDFBitmap uses for its canvas.
                    m_DocScanner.SetDimensions(dblPageHeight, dblPageWidth)

                    Dim nPageStripID As Integer = rsdVolumeSource.GetPageImageList(nFilePageID, nPageNo)
                    Dim nStripCount As Integer = rsdVolumeSource.GetImageCount(nFilePageID, nPageStripID)

                    If (AppContext.Logger.LogLevel > 2) Then
                        AppContext.Logger.LogMessage(3, StringTable.GetString(1423579164), nStripCount.ToString)
                    End If

                    ' A zero strip count is queried once more with the same calls. If it is still
                    ' zero, the strip loop does not run and the page falls into the Normal branch
                    ' below.
                    If (nStripCount = 0) Then
                        nPageStripID = rsdVolumeSource.GetPageImageList(nFilePageID, nPageNo)
                        nStripCount = rsdVolumeSource.GetImageCount(nFilePageID, nPageStripID)
                        If (AppContext.Logger.LogLevel > 2) Then
                            AppContext.Logger.LogMessage(3, StringTable.GetString(1423579129), nStripCount.ToString)
                        End If
                    End If

                    '第2个循环,根据本页条带数,依次处理每个条带
                    Dim nStripIndex As Integer
                    ' Each strip is registered in the grid before its color value is read. Exit
                    ' Try on cancel leaves both loops at once, and the Finally and the cancel
                    ' check after it take over.
                    For nStripIndex = 1 To nStripCount
                        ReadPageNorm(nFilePageID, nPageStripID, nStripIndex, nAutoFillDegree)

                        '黑白色图像判断
                        If rsdVolumeSource.GetImageIntValue(nFilePageID, nPageStripID, nStripIndex, 400) = 1 Then
                            bIsBWPage = False
                        ElseIf rsdVolumeSource.GetImageIntValue(nFilePageID, nPageStripID, nStripIndex, 400) = 3 Then
                            bIsColorPage = False
                        Else
                            bIsColorPage = False
                            bIsBWPage = False
                        End If

                        ' VB's / divides in floating point, so strips advance the percentage in
                        ' fractions of a page. For page 2 of 4, strip 1 of 2, this is (1 + 0.5) /
                        ' 4 * 100 = 37.5, which Convert.ToInt32 rounds to even, giving 38.
                        RaiseEvent MyProgress(Convert.ToInt32(((nPageIndex - 1 + (nStripIndex / nStripCount)) / (nRet)) * 100.0), bCancel)

                        If bCancel Then
                            Exit Try
                        End If
                    Next

                    If (AppContext.Logger.LogLevel > 2) Then
                        AppContext.Logger.LogMessage(3, StringTable.GetString(1423579098), nStripCount.ToString)
                    End If

                    ' A page that had no strips, or whose strips leave the grid uncovered, makes
                    ' the whole document Normal, and no later page is examined.
                    If nStripCount > 0 AndAlso m_DocScanner.AllPointsCovered() Then
                        '完成该页数据的合成
                        If (AppContext.Logger.LogLevel > 2) Then
                            AppContext.Logger.LogMessage(3, StringTable.GetString(1423579051))
                        End If

                        ' This call only decides whether the page has any text. The bytes that are
                        ' actually inspected come from GetPageTextBytes.
                        Dim szText As String = rsdVolumeSource.GetPageText(nFilePageID, nPageNo, 4)
                        bFindText = Not String.IsNullOrEmpty(szText)

                        If (AppContext.Logger.LogLevel > 2) Then
                            If bFindText Then
                                AppContext.Logger.LogMessage(3, StringTable.GetString(1423579016))
                            Else
                                AppContext.Logger.LogMessage(3, StringTable.GetString(1423578968))
                            End If
                        End If

                        Dim PreViewBmp As Bitmap
                        Dim nFileName As String

                        ' A page with text is searchable only if a marker is found as described
                        ' below; otherwise it is Normal and the walk stops. A page without text is
                        ' image-only.
                        If bFindText Then
                            Dim szData As Byte() = rsdVolumeSource.GetPageTextBytes(nFilePageID, nPageNo)

                            Dim strContent As String = Encoding.ASCII.GetString(szData)

                            AppContext.Logger.LogMessage(3, StringTable.GetString(1423578927))

                            ' The raw text bytes are read as ASCII, so any byte above 127 becomes
                            ' '?' and only ASCII markers can match. A match at any index,
                            ' including 0, is counted.
                            If strContent.IndexOf(StringTable.GetString(1423578894)) >= 0 Then
                                AppContext.Logger.LogMessage(3, StringTable.GetString(1423578885))
                                rsImagePDFType = PdfDocumentType.PDFTypeSearchable
                            Else
                                AppContext.Logger.LogMessage(3, StringTable.GetString(1423578841))
                                If strContent.Length > 20 Then
                                    ' IndexOf with a start index searches only the last 20
                                    ' characters and returns an absolute position. For a length of
                                    ' 100 it searches positions 80 to 99, so any match is at least
                                    ' 80 and passes the test. Text of 20 characters or fewer is
                                    ' Normal.
                                    If strContent.IndexOf(StringTable.GetString(1423578800), strContent.Length - 20) > 0 Then
                                        AppContext.Logger.LogMessage(3, StringTable.GetString(1423578799))
                                        rsImagePDFType = PdfDocumentType.PDFTypeSearchable
                                    Else
                                        rsImagePDFType = PdfDocumentType.PDFTypeNormal
                                        Exit Try
                                    End If
                                Else
                                    rsImagePDFType = PdfDocumentType.PDFTypeNormal
                                    Exit Try
                                End If
                            End If
                        Else
                            rsImagePDFType = PdfDocumentType.PDFTypeImageOnly
                        End If

                        ' GetMaxRatio reads the grid as filled by this page's strips, and it sets
                        ' the pixel scale of the composed bitmap.
                        PreViewBmp = GetPDFBitmap(nFilePageID, nPageNo, nPageStripID, _
                        m_DocScanner.GetMaxRatio(), nAutoFillDegree)

                        ' GetPDFBitmap returns Nothing when two consecutive strips map to the same
                        ' corners. The whole document then becomes Unknown, and ConvertDocument
                        ' deletes the pages saved so far.
                        If PreViewBmp Is Nothing Then
                            AppContext.Logger.LogMessage(3, StringTable.GetString(1423578758))
                            rsImagePDFType = PdfDocumentType.PDFTypeUnknown
                            Exit Try
                        End If

                        ' SavePreViewBmp writes TIFF only for a 1bpp bitmap and otherwise falls
                        ' back to PNG. A black-and-white page whose bitmap is not 1bpp therefore
                        ' still ends up as PNG.
                        If bIsColorPage Then
                            nFileName = SavePreViewBmp(PreViewBmp, szImageFullPathName, szImagePageDir, nPageIndex, ImageFormat.Jpeg)
                        ElseIf bIsBWPage OrElse PreViewBmp.PixelFormat = PixelFormat.Format1bppIndexed Then
                            nFileName = SavePreViewBmp(PreViewBmp, szImageFullPathName, szImagePageDir, nPageIndex, ImageFormat.Tiff)
                        Else
                            nFileName = SavePreViewBmp(PreViewBmp, szImageFullPathName, szImagePageDir, nPageIndex, ImageFormat.Png)
                        End If

                        ' Only the bare file name is stored, which is why DelInOutPutFiles joins
                        ' it back to the directory.
                        rsPageNoList.Add(nFileName)
                        PreViewBmp.Dispose()
                        PreViewBmp = Nothing
                    Else
                        AppContext.Logger.LogMessage(3, StringTable.GetString(1423578703))
                        rsImagePDFType = PdfDocumentType.PDFTypeNormal
                        Exit Try
                    End If

                    ' End-of-page progress. Page 3 of 4 gives 3 / 4 * 100 = 75.
                    RaiseEvent MyProgress(Convert.ToInt32(nPageIndex / nRet * 100.0), bCancel)

                    If bCancel Then
                        Exit Try
                    End If
                End If
            Loop
        Catch ex As Exception
            ' Any exception ends the walk with 0 and Unknown. The caller then deletes the files
            ' already listed.
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423578671), ex.ToString)
            nRet = 0
            rsImagePDFType = PdfDocumentType.PDFTypeUnknown
        Finally
            ' Closes whichever handle the last reopen produced. Earlier handles were closed at
            ' each reopen.
            If nFilePageID <> 0 Then
                rsdVolumeSource.CloseDocument(nFilePageID)
            End If
        End Try
        ' Reached after Exit Try on cancel. The type is forced to Unknown, which makes
        ' ConvertDocument delete the saved pages.
        If bCancel Then
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423578618))
            rsImagePDFType = PdfDocumentType.PDFTypeUnknown
            Return 0
        End If
        ' nRet is the page count from the last load. It is returned even when the walk stopped
        ' early as Normal, so it is not the number of pages saved.
        Return nRet
    End Function

    ''' <summary>
    ''' The file name is the source name without its extension, then the page index, then the
    ''' extension. For "scan.pdf" page 3 this gives "scan3" plus the extension, so running again on
    ''' the same source overwrites the same files.
    ''' </summary>
    Private Function SavePreViewBmp(ByVal rsBmp As Bitmap, ByVal szImagePath As String, _
        ByVal szImagePageDir As String, ByVal nPageIndex As Integer, ByVal rsImageFormat As ImageFormat) As String
        Dim szPageIndex As String = nPageIndex.ToString
        Dim szExtension As String = String.Empty
        Dim rsCodec As ImageCodecInfo = Nothing
        ' The encoder parameters are used only on the CCITT4 TIFF path; the other formats save
        ' without them.
        Dim rsParams As New EncoderParameters(1)
        If rsImageFormat.Equals(ImageFormat.Png) Then
            szExtension = StringTable.GetString(1423653053)
        ElseIf rsImageFormat.Equals(ImageFormat.Jpeg) Then
            szExtension = StringTable.GetString(1423675565)
        ElseIf rsImageFormat.Equals(ImageFormat.Tiff) And rsBmp.PixelFormat = PixelFormat.Format1bppIndexed Then
            szExtension = StringTable.GetString(1423653186)
            rsCodec = ImageHelper.FindCodecByMime(StringTable.GetString(1423653140))
            rsParams.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, Convert.ToInt64(EncoderValue.CompressionCCITT4))
        Else
            szExtension = StringTable.GetString(1423653053)
            rsImageFormat = ImageFormat.Png
        End If

        Dim szFullPath As String = Path.Combine(szImagePageDir, Path.GetFileNameWithoutExtension(szImagePath) & szPageIndex & szExtension)
        ' Without a codec the plain format overload is used. If FindCodecByMime returns Nothing,
        ' the 1bpp bitmap is saved in TIFF format without CCITT4 compression.
        If rsCodec Is Nothing Then
            rsBmp.Save(szFullPath, rsImageFormat)
        Else
            rsBmp.Save(szFullPath, rsCodec, rsParams)
        End If
        Return Path.GetFileName(szFullPath)
    End Function


#Region "根据定位信息生成完整页bitmap"

#Region "组合图象"

    ''' <summary>
    ''' Builds one page bitmap. When the first strip's placement does not match the page edges, or
    ''' there are several strips, it draws all strips onto a white canvas; otherwise it decodes the
    ''' single strip and flips it. Either way the result is converted to true color and turned by
    ''' the page rotation.
    ''' </summary>
    Private Function GetPDFBitmap(ByVal nFilePageID As Integer, ByVal nPageNo As Integer, ByVal nStripID As Integer,
                                                                             ByVal dblRate As Double, ByVal nAutoFillDegree As Integer) As Bitmap

        Dim dblWidth As Double = rsdVolumeSource.GetPageWidth(nFilePageID, nPageNo)
        Dim dblHeight As Double = rsdVolumeSource.GetPageHeight(nFilePageID, nPageNo)
        Dim nStripCount As Integer = rsdVolumeSource.GetImageCount(nFilePageID, nStripID)

        ' The axes are swapped: width comes from the page height. A 612 x 792 page with ratio 2
        ' gives a 1584 x 1224 canvas.
        Dim nNewWidth As Double = dblHeight * dblRate
        Dim nNewHeight As Double = dblWidth * dblRate


        Dim bSctCount As Boolean = False
        Dim nStripIndex As Integer = 1
        Dim nStripTop As Double = rsdVolumeSource.GetImageValue(nFilePageID, nStripID, nStripIndex, 501)
        Dim nStripBottom As Double = rsdVolumeSource.GetImageValue(nFilePageID, nStripID, nStripIndex, 502)
        Dim nStripLeft As Double = rsdVolumeSource.GetImageValue(nFilePageID, nStripID, nStripIndex, 503)
        Dim nStripRight As Double = rsdVolumeSource.GetImageValue(nFilePageID, nStripID, nStripIndex, 504)

        Dim nStripLTX As Double = rsdVolumeSource.GetImageValue(nFilePageID, nStripID, nStripIndex, 505)
        Dim nStripLTY As Double = rsdVolumeSource.GetImageValue(nFilePageID, nStripID, nStripIndex, 506)

        ' Compositing is forced by more than one strip, by 502 differing from 504, or by a nonzero
        ' fill value. It is also forced when the first strip's 501 or 506 is more than 4.0 from 0,
        ' or its 502, 503 or 505 is more than 4.0 from the page width, height or height. For
        ' example, 502 = 600 against a width of 612 differs by 12, which forces compositing.
        If nStripCount > 1 Then
            AppContext.Logger.LogMessage(2, StringTable.GetString(1423578577), nStripCount)
            bSctCount = True
        ElseIf nStripBottom <> nStripRight Then
            AppContext.Logger.LogMessage(3, StringTable.GetString(1423578551), nStripBottom, nStripRight)
            bSctCount = True
        ElseIf nAutoFillDegree <> 0 Then
            AppContext.Logger.LogMessage(3, StringTable.GetString(1423578513), nAutoFillDegree)
            bSctCount = True
        ElseIf Math.Abs(nStripTop) > 4.0 Then
            AppContext.Logger.LogMessage(3, StringTable.GetString(1423578482), nStripTop)
            bSctCount = True
        ElseIf Math.Abs(nStripBottom - dblWidth) > 4.0 Then
            AppContext.Logger.LogMessage(3, StringTable.GetString(1423578459), nStripBottom, dblWidth)
            bSctCount = True
        ElseIf Math.Abs(nStripLeft - dblHeight) > 4.0 Then
            AppContext.Logger.LogMessage(3, StringTable.GetString(1423578438), nStripLeft, dblHeight)
            bSctCount = True
        ElseIf Math.Abs(nStripLTX - dblHeight) > 4.0 Then
            AppContext.Logger.LogMessage(3, StringTable.GetString(1423578402),
                nStripBottom, dblWidth)
            bSctCount = True
        ElseIf Math.Abs(nStripLTY) > 4.0 Then
            AppContext.Logger.LogMessage(3, StringTable.GetString(1423578383), nStripLTY, dblHeight)
            bSctCount = True
        End If

        Dim rsResultMap As Bitmap
        If bSctCount Then
            ' The canvas is filled white first, so any area no strip covers stays white.
            Dim rsPageMap As New Bitmap(Convert.ToInt32(nNewWidth), Convert.ToInt32(nNewHeight))
            Using rsList As Graphics = Graphics.FromImage(rsPageMap)
                rsList.InterpolationMode = Drawing2D.InterpolationMode.Bilinear
                rsList.FillRectangle(System.Drawing.Brushes.White, New Rectangle(0, 0, Convert.ToInt32(nNewWidth), _
                            Convert.ToInt32(nNewHeight)))
                Dim pnPreStrip As Point() = Nothing
                For nStripIndex = 1 To nStripCount
                    Dim bytes() As Byte = rsdVolumeSource.GetImageData(nFilePageID, nStripID, nStripIndex)
                    Dim StripBitmap As Bitmap = GetBmpByByteArray(bytes)
                    nStripTop = rsdVolumeSource.GetImageValue(nFilePageID, nStripID, nStripIndex, 501)
                    nStripBottom = rsdVolumeSource.GetImageValue(nFilePageID, nStripID, nStripIndex, 502)
                    nStripLeft = rsdVolumeSource.GetImageValue(nFilePageID, nStripID, nStripIndex, 503)
                    nStripRight = rsdVolumeSource.GetImageValue(nFilePageID, nStripID, nStripIndex, 504)
                    nStripLTX = rsdVolumeSource.GetImageValue(nFilePageID, nStripID, nStripIndex, 505)
                    nStripLTY = rsdVolumeSource.GetImageValue(nFilePageID, nStripID, nStripIndex, 506)
                    Dim nStripRBX As Double = rsdVolumeSource.GetImageValue(nFilePageID, nStripID, nStripIndex, 507)
                    Dim nStripRBY As Double = rsdVolumeSource.GetImageValue(nFilePageID, nStripID, nStripIndex, 508)

                    ' DrawImage with three points maps the source's upper-left, upper-right and
                    ' lower-left corners. x comes from 501, 503 and 507 scaled by the ratio. y is
                    ' flipped as nNewHeight minus (value minus fill) times the ratio; with ratio
                    ' 2, height 1224, 502 = 600 and fill 0, y is 1224 - 1200 = 24.
                    Dim dstPts As Point() = New Point(2) {New Point(Convert.ToInt32(nStripTop * dblRate), Convert.ToInt32(nNewHeight - (nStripBottom - nAutoFillDegree) * dblRate)), _
                        New Point(Convert.ToInt32(nStripLeft * dblRate), Convert.ToInt32(nNewHeight - (nStripRight - nAutoFillDegree) * dblRate)), _
                        New Point(Convert.ToInt32(nStripRBX * dblRate), Convert.ToInt32(nNewHeight - (nStripRBY - nAutoFillDegree) * dblRate))}
                    ' Only the previous strip is compared. An exact repeat of all three points
                    ' disposes everything and returns Nothing.
                    If pnPreStrip IsNot Nothing Then
                        If (dstPts(0).Equals(pnPreStrip(0)) AndAlso dstPts(1).Equals(pnPreStrip(1)) AndAlso dstPts(2).Equals(pnPreStrip(2))) Then
                            AppContext.Logger.LogMessage(1, StringTable.GetString(1423578344))
                            StripBitmap.Dispose()
                            rsList.Dispose()
                            rsPageMap.Dispose()
                            Return Nothing
                        End If
                    End If
                    pnPreStrip = dstPts
                    ' This is set before each draw and replaces the Bilinear mode set earlier, so
                    ' Bilinear only applies to FillRectangle.
                    rsList.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                    rsList.DrawImage(StripBitmap, dstPts)
                    StripBitmap.Dispose()
                Next
            End Using
            rsResultMap = rsPageMap
        Else
            ' The first strip is used as decoded. It is mirrored horizontally when 501 exceeds 505
            ' and vertically when 502 is below 506, using the first-strip values read above.
            AppContext.Logger.LogMessage(3, StringTable.GetString(1423578265))
            Dim bytes() As Byte = rsdVolumeSource.GetImageData(nFilePageID, nStripID, 1)
            rsResultMap = GetBmpByByteArray(bytes)
            If nStripTop > nStripLTX Then
                rsResultMap.RotateFlip(RotateFlipType.RotateNoneFlipX)
                AppContext.Logger.LogMessage(2, StringTable.GetString(1423578226))
            End If

            If nStripBottom < nStripLTY Then
                rsResultMap.RotateFlip(RotateFlipType.RotateNoneFlipY)
                AppContext.Logger.LogMessage(2, StringTable.GetString(1423578214))
            End If
        End If

        ' The true-color copy replaces the reference before rotating. Only 90, 180 and 270 are
        ' applied; other nonzero values are logged and ignored.
        rsResultMap = ImageHelper.ToTrueColor(rsResultMap)
        Dim nRotation As Integer = rsdVolumeSource.GetPageRotation(nFilePageID, nPageNo)
        If nRotation = 90 Then
            rsResultMap.RotateFlip(RotateFlipType.Rotate90FlipNone)
            AppContext.Logger.LogMessage(3, StringTable.GetString(1423578186), nRotation)
        ElseIf nRotation = 180 Then
            rsResultMap.RotateFlip(RotateFlipType.Rotate180FlipNone)
            AppContext.Logger.LogMessage(3, StringTable.GetString(1423578186), nRotation)
        ElseIf nRotation = 270 Then
            rsResultMap.RotateFlip(RotateFlipType.Rotate270FlipNone)
            AppContext.Logger.LogMessage(3, StringTable.GetString(1423578186), nRotation)
        ElseIf nRotation <> 0 Then
            AppContext.Logger.LogMessage(2, StringTable.GetString(1423578167), nRotation)
        End If

        Return rsResultMap
    End Function

#End Region
    ''' <summary>
    ''' The stream is not disposed, because a GDI+ Bitmap built from a stream needs it open for the
    ''' bitmap's lifetime.
    ''' </summary>
    Private Function GetBmpByByteArray(ByVal szByte() As Byte) As Bitmap
        Dim imageStream As New MemoryStream(szByte)
        Return New Bitmap(imageStream)
    End Function

#End Region
#Region "图象规范化参数：即校正参数"
    ''' <summary>
    ''' nPageID here receives the strip list handle from the caller. The method reads the strip's
    ''' eight placement values and its pixel size from 401 and 402, and adds them to the page grid.
    ''' </summary>
    Private Sub ReadPageNorm(ByVal nFilePageID As Integer, ByVal nPageID As Integer, ByVal nStripIndex As Integer, ByVal dblFixed As Integer)

        Dim nTop As Double = rsdVolumeSource.GetImageValue(nFilePageID, nPageID, nStripIndex, 501)
        Dim nBottom As Double = rsdVolumeSource.GetImageValue(nFilePageID, nPageID, nStripIndex, 502)
        Dim nLeft As Double = rsdVolumeSource.GetImageValue(nFilePageID, nPageID, nStripIndex, 503)
        Dim nRight As Double = rsdVolumeSource.GetImageValue(nFilePageID, nPageID, nStripIndex, 504)
        Dim nRBX As Double = rsdVolumeSource.GetImageValue(nFilePageID, nPageID, nStripIndex, 507)
        Dim nRBY As Double = rsdVolumeSource.GetImageValue(nFilePageID, nPageID, nStripIndex, 508)
        Dim nLTX As Double = rsdVolumeSource.GetImageValue(nFilePageID, nPageID, nStripIndex, 505)
        Dim nLTY As Double = rsdVolumeSource.GetImageValue(nFilePageID, nPageID, nStripIndex, 506)

        ' The same fill value is subtracted from these four vertical values as GetPDFBitmap
        ' subtracts from 502, 504 and 508. This keeps the grid's coverage in line with where the
        ' strips are drawn.
        nBottom -= dblFixed
        nRight -= dblFixed
        nRBY -= dblFixed
        nLTY -= dblFixed

        ' These pixel dimensions come from the engine, not from decoding the strip bytes, so the
        ' grid can be filled before any image data is read.
        Dim nImageWidth As Integer = rsdVolumeSource.GetImageIntValue(nFilePageID, nPageID, nStripIndex, 401)
        Dim nImageheight As Integer = rsdVolumeSource.GetImageIntValue(nFilePageID, nPageID, nStripIndex, 402)

        m_DocScanner.AddRegionScaled(nTop, nBottom, nLeft, nRight, nRBX, nRBY, nLTX, nLTY, nImageWidth, nImageheight)
    End Sub


#End Region
#End Region

#End Region
End Class
