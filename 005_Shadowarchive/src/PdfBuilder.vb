Imports TelvoTra.FTR
Imports System.IO
Imports System.Drawing.Imaging

''' <summary>
''' Collects pages into an FTR document through PdfEngine. BeginDocument or BeginFileDocument must
''' run once before pages, text blocks or page labels are added.
''' </summary>
Public NotInheritable Class PdfBuilder
    Private mSource As AdapterSource
    Private mEngine As PdfEngine
    Private mExtensions As List(Of String)
    Private Initialized As Boolean
    Private mIsLocked As Boolean
    Private FTRFilename As String
    Private NewPageIndex As Integer
    Private mOCRText As PDFContent
    Private _Formats As List(Of String)
    Private mUserPassword As String
    Private mOwnerPassword As String

    ''' <summary>
    ''' LoadEngine runs first and throws when the engine cannot be verified, so no instance exists
    ''' without a loaded engine.
    ''' </summary>
    Friend Sub New(source As AdapterSource)
        mSource = source
        LoadEngine()
        mExtensions = New List(Of String)
        ' Entries are compared with the lowercased result of Path.GetExtension, which keeps the
        ' leading dot, so they must be stored the same way.
        mExtensions.AddRange(StringTable.GetString(1423577017).Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries))
        NewPageIndex = 0
        Initialized = False
        mIsLocked = False
        FTRFilename = String.Empty
        OwnerPassword(StringTable.GetString(1423576975))
        UserPassword(StringTable.GetString(1423650843))
    End Sub

    ''' <summary>
    ''' Returns the live list, so changes made by callers affect AddFile.
    ''' </summary>
    Friend Function SupportedExtensions() As List(Of String)
        Return mExtensions
    End Function

    Friend Function UserPassword() As String
        Return mUserPassword
    End Function

    Friend Sub UserPassword(value As String)
        mUserPassword = value
    End Sub

    Friend Function OwnerPassword() As String
        Return mOwnerPassword
    End Function

    Friend Sub OwnerPassword(value As String)
        mOwnerPassword = value
    End Sub

    Friend Function IsLocked() As Boolean
        Return mIsLocked
    End Function

    Friend Sub IsLocked(value As Boolean)
        mIsLocked = value
    End Sub

    Friend Function BeginDocument(locked As Boolean) As Boolean
        If AppContext.Log.LogLevel > 1 Then
            AppContext.Log.LogMessage(2, StringTable.GetString(1423577774))
            AppContext.Log.LogMessage(2, StringTable.GetString(1423577757), locked.ToString)
        End If
        ' The lock flag is taken even when the call is rejected below.
        mIsLocked = locked
        ' A second call does not reset the document and returns False.
        If Initialized Then
            AppContext.Log.LogMessage(1, StringTable.GetString(1423577735), FTRFilename)
            If mEngine.eDocumentCount() > 1 Then
                mEngine.eRemoveDocument(mEngine.eGetDocumentID(1))
            End If
            Return False
        End If
        mEngine.eRemoveAll()
        mEngine.eSelectDocument(1)
        mEngine.eNewPage(1)
        mOCRText = New PDFContent()
        Initialized = True
        Return True
    End Function

    Friend Function BeginFileDocument(fName As String) As Boolean
        If Initialized Then
            AppContext.Log.LogMessage(1, StringTable.GetString(1423577694), FTRFilename)
            Return False
        End If
        mEngine.eimport(fName, String.Empty)
        mEngine.eSelectDocument(1)
        mEngine.eNewPage(1)
        FTRFilename = fName
        mOCRText = New PDFContent()
        Initialized = True
        Return True
    End Function

    Friend Function AddFileWithoutOcr(fName As String) As Boolean
        Return AddFile(fName, Nothing)
    End Function

    Friend Function AddFile(fName As String, ocrText As OCRContent) As Boolean
        If Not Initialized Then
            AppContext.Log.LogMessage(1, StringTable.GetString(1423577653))
            Return False
        End If
        Dim ext As String = Path.GetExtension(fName).ToLower()
        If ext.Equals(StringTable.GetString(1423653462)) Then
            ' The CheckFile result is only logged, and the file is still merged.
            If mIsLocked AndAlso CheckFile(fName) Then
                AppContext.Log.LogMessage(1, StringTable.GetString(1423577603))
            End If
            If NewPageIndex = 0 Then
                If mEngine.eimport(fName, String.Empty) = 1 Then
                    ' The page counter follows the engine's page count, so pages added later are
                    ' numbered after the merged ones.
                    NewPageIndex = mEngine.ePageCount()
                    Return True
                End If
                AppContext.Log.LogMessage(1, StringTable.GetString(1423577570))
            Else
                If mEngine.eInsertPDF(mEngine.eimport(fName, String.Empty)) = 1 Then
                    NewPageIndex = mEngine.ePageCount()
                    Return True
                End If
                AppContext.Log.LogMessage(1, StringTable.GetString(1423577549))
            End If
        ElseIf SupportedExtensions().Contains(ext) Then
            If AddImageFile(fName, ocrText) Then
                Return True
            End If
        ElseIf ext.Equals(StringTable.GetString(1423577506)) Then
            If mEngine.eLoadFontData(fName, 0, 0) <> 0 Then
                Return True
            End If
            AppContext.Log.LogMessage(1, StringTable.GetString(1423577497))
        End If
        Return False
    End Function

    Friend Function AddImage(pImage As Image) As Boolean
        Return AddImage(pImage, Nothing)
    End Function

    Friend Function AddImage(pImage As Image, ocrText As OCRContent) As Boolean
        Return AddImageData(pImage, ocrText)
    End Function

    Private Function AddImageFile(fName As String, ocrText As OCRContent) As Boolean
        ' A zero result from eLoadFromFile still goes through AddPage, which then returns False.
        Dim mRet As Integer = mEngine.eLoadFromFile(fName, 0)
        Return AddPage(mRet, ocrText)
    End Function

    Private Function AddImageData(pImage As Image, ocrText As OCRContent) As Boolean
        Dim iRet As Integer = 0
        Dim imgBuffer As Byte() = New Byte() {}

        If pImage IsNot Nothing Then
            ' Convert the image to a byte stream
            Using msResized As MemoryStream = New MemoryStream()
                ' Need to use RawFormat to maintain the quality of the original image; in-memory bitmaps have no encoder for it, so a lossless format is used instead
                pImage.Save(msResized, If(pImage.RawFormat.Equals(ImageFormat.MemoryBmp), ImageFormat.Png, pImage.RawFormat))
                imgBuffer = msResized.ToArray
            End Using
            AppContext.Log.LogMessage(2, StringTable.GetString(1423577467))
            If imgBuffer.Length > 0 Then
                iRet = mEngine.eLoadFromMemory(imgBuffer, 0)
            Else
                AppContext.Log.LogMessage(1, "Error - No Information to add to FTR document")
            End If
        End If
        AppContext.Log.LogMessage(2, "Returning PageId {0}", iRet)
        ' AndAlso keeps AddPage from running when no page id was obtained, including when pImage
        ' is Nothing.
        Return iRet > 0 AndAlso AddPage(iRet, ocrText)
    End Function

    Private Function AddPage(ipageId As Integer, ocrText As OCRContent) As Boolean
        ' eRemovePage runs only from the second page on.
        If NewPageIndex > 0 Then
            mEngine.eRemovePage()
        End If
        NewPageIndex += 1
        mEngine.eSelectPage(NewPageIndex)
        mEngine.eSelectImage(ipageId)
        Dim dpiX As Integer = mEngine.eImageResolutionX()
        Dim dpiY As Integer = mEngine.eImageResolutionY()
        Dim fW As Integer
        Dim fH As Integer
        If dpiX = 0 Or dpiY = 0 Then
            ' Without resolution data the raw size is used unchanged and OCR word boxes are not
            ' rescaled.
            fW = mEngine.eImageWidth()
            fH = mEngine.eImageHeight()
        Else
            ' Converts pixels to whole millimetres: size / dpi gives inches, times 2.54 gives
            ' centimetres, which are rounded and multiplied by 10. Example: 2480 px at 300 dpi is
            ' 20.997 cm, rounded to 21, giving 210. Convert.ToInt32 rounds halves to even.
            fW = Convert.ToInt32(mEngine.eImageWidth() / dpiX * 2.54) * 10
            fH = Convert.ToInt32(mEngine.eImageHeight() / dpiY * 2.54) * 10
            ' Process OCRTextInfo
            If ocrText IsNot Nothing Then
                ' Example: 210 / 2480 is about 0.0847 per pixel. Origins round down and sizes
                ' round up.
                Dim widthFactor As Double = fW / mEngine.eImageWidth()
                Dim heightFactor As Double = fH / mEngine.eImageHeight()
                For Each mWord As OCRContent.WordInfo In ocrText.GetWords()
                    ' Linear conversion for position and size
                    mWord.SetBounds(New Rectangle(Convert.ToInt32(Math.Floor(mWord.GetBounds().X * widthFactor)), _
                        Convert.ToInt32(Math.Floor(mWord.GetBounds().Y * heightFactor)), Convert.ToInt32(Math.Ceiling(mWord.GetBounds().Width * widthFactor)), _
                        Convert.ToInt32(Math.Ceiling(mWord.GetBounds().Height * heightFactor))))
                Next
            End If
        End If
        mEngine.eSetPageSize(CDbl(fW), CDbl(fH))
        mEngine.eAddImageToPage(0.0, 0.0, CDbl(fW), CDbl(fH))
        AppContext.Log.LogMessage(2, StringTable.GetString(1423577391), fW, fH)
        ' Add OCR MetaData
        If ocrText IsNot Nothing Then mOCRText.GetPageContent().Add(ocrText)
        Return ipageId <> 0
    End Function

    Friend Function DrawTextBlock(IdFPage As Integer, fText As String, r As TextRun, lColor As Color) As Boolean
        If Not Initialized Then
            AppContext.Log.LogMessage(1, "Error - Annotation line object is not initialized")
            Return False
        End If
        mEngine.eSelectPage(IdFPage)
        ' Only the RGB channels are passed, so the alpha value of lColor is not used. Any non-zero
        ' result counts as success.
        Return (mEngine.eAddTextToPage(r.GetLeft() / 1700, r.GetTop() / 1023, 0, r.GetTop() / 1023, r.GetTop() / 1023, r.GetWidth(), _
                               r.GetHeight(), fText, r.GetText(), _
                    Convert.ToDouble(lColor.R), Convert.ToDouble(lColor.G), Convert.ToDouble(lColor.B), 1) <> 0)
    End Function

    ''' <summary>
    ''' Creates and writes an annotation line entry to the document
    ''' </summary>
    ''' <remarks>Default color is used to make the texts stand out</remarks>
    Friend Function DrawTextBlock(fPageId As Integer, ftext As String, r As TextRun) As Boolean
        ' This is an opaque colour with red 122, green 0 and blue 122.
        Return DrawTextBlock(fPageId, ftext, r, Color.FromArgb(255, 122, 0, 122))
    End Function

    Friend Function AddAnnotation(annotation As Annotation) As Boolean
        Return False
    End Function

    Friend Sub SetPageLabels(value As List(Of String))
        ' Throws unless at least one page was added with OCR text. Before BeginDocument or
        ' BeginFileDocument, mOCRText is Nothing and this line throws NullReferenceException.
        If mOCRText.GetPageContent().Count = 0 Then
            Throw New InvalidOperationException("SetOCRText can only follow support WriteImage")
        End If
        _Formats = value
    End Sub

    Friend Function ToBytes() As Byte()
        AppContext.Log.LogMessage(2, "Current Full Page Count: {0}", mEngine.ePageCount().ToString)
        Try
            If mIsLocked AndAlso mEngine.ePreferences(2) = 0 Then
                AppContext.Log.LogMessage(1, "Warning - Metadata is empty")
            End If
            ' Passwords are applied right before output, so changes made after adding pages still
            ' take effect.
            mEngine.eSetInfo(5, OwnerPassword())
            mEngine.eSetInfo(6, UserPassword())
            If mOCRText.GetPageContent().Count > 0 Then PdfOcrProcessor.HighlightMatches(mEngine, _Formats, mOCRText)
            Return mEngine.eSaveToMemory()

        Catch ex As Exception
            ' On any failure the builder is marked uninitialised and an empty array is returned.
            ' The exception is not logged.
            Initialized = False
        End Try
        Return New Byte() {}
    End Function

    Friend Function SaveFile(ftrFileName As String) As Boolean
        Return SaveFileWithOverwrite(ftrFileName, False)
    End Function

    Friend Function SaveFileWithOverwrite(ftrFileName As String, overwrite As Boolean) As Boolean
        SaveFileWithOverwrite = False
        ' An existing file is deleted before saving, so if the save fails the previous file is
        ' already gone.
        If File.Exists(ftrFileName) Then                        ' Remove the file if there is a preexisting one
            If Not overwrite Then
                AppContext.Log.LogMessage(1, "Error {0} already exists", ftrFileName)
                Return False
            End If
            AppContext.Log.LogMessage(2, "Deleting previous FTR {0}", ftrFileName)
            File.Delete(ftrFileName)
        End If
        AppContext.Log.LogMessage(2, "Saving FTR {0} - total pages = {1}", ftrFileName, mEngine.ePageCount().ToString)
        Try
            If mIsLocked AndAlso mEngine.ePreferences(2) = 0 Then
                AppContext.Log.LogMessage(1, "Warning - Metadata is empty")
            End If
            mEngine.eSetInfo(5, OwnerPassword())
            mEngine.eSetInfo(6, UserPassword())
            ' And evaluates both sides. If mOCRText is Nothing this throws and is handled by the
            ' Catch.
            If mOCRText.GetPageContent().Count > 0 And (_Formats IsNot Nothing AndAlso _Formats.Count > 0) Then
                PdfOcrProcessor.HighlightMatches(mEngine, _Formats, mOCRText)
            End If
            ' The result is True only when eSavePDF returns 1. An exception leaves False and marks the
            ' builder uninitialised.
            SaveFileWithOverwrite = mEngine.eSavePDF(ftrFileName) = 1
        Catch ex As Exception
            Initialized = False
        End Try
    End Function

    Private Sub LoadEngine()
        ' tmpP is only logged; the library is loaded from the folder given by mSource.
        Dim tmpP As String = String.Empty
        Try
            tmpP = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Catch ex As Exception
            AppContext.Log.LogMessage(1, "Exception in GetDirectoryName {0}", ex.ToString)
        End Try
        AppContext.Log.LogMessage(2, "Loading object FTR ExApi at Path {0}", Path.Combine(mSource.GetBasePath(), "ftrExApi.dll"))
        AppContext.Log.LogMessage(2, "Using provided path = {0}", tmpP)
        mEngine = New PdfEngine(Path.Combine(mSource.GetBasePath(), "ftrExApi.dll"))
        ' eGetModuleHandle must return 1, otherwise construction fails with SystemException.
        If mEngine.eGetModuleHandle("FTRVIEW") <> 1 Then
            AppContext.Log.LogMessage(1, "Error Finding Verify object")
            Throw New SystemException("AnnotateImagesException: Could not load the FTR Verify object")
        End If
    End Sub

    Private Function CheckFile(fName As String) As Boolean
        ' True means eLoad returned 0. Any other value is logged when logging is enabled.
        Dim iRet As Integer = mEngine.eLoad(fName, String.Empty, 1, 0)
        If iRet = 0 Then
            Return True
        End If
        If AppContext.Log.LogLevel > 0 Then
            AppContext.Log.LogMessage(1, StringTable.GetString(1423576899), fName)
        End If
        Return False
    End Function

End Class
