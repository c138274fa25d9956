' Builds a PDF through a DocumentHandle that wraps a native library loaded from the session
' archive's working directory. A session starts with BeginPage or BeginFromFile, which set
' PDFCreated and create a fresh PDFContent. AddFileWithOcr, AddImageWithOcr and AddMemo then add
' pages, fonts or text. ToBytes or SaveToFileWithOverwrite finish by writing the author and
' keywords info, applying highlights from the gathered OCR content and producing the output.
' fPages counts filled pages so that image pages land in order, and the FTR flag is reported by
' IsDirty and otherwise only triggers log warnings.
Imports System.Drawing.Imaging
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO

Namespace PDF
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class PDFCreator

        ''' <summary>
        ''' Its WorkingDirectory is where the native library is loaded from, in SetCurrentDirectory.
        ''' </summary>
        Private fSessionAr As Archive

        ''' <summary>
        ''' Created during construction; every PDF operation in this class goes through it, so it
        ''' must exist before any other member is called.
        ''' </summary>
        Private fHtm As DocumentHandle

        ''' <summary>
        ''' Compared against a lowercased extension that includes the dot, so entries only match
        ''' when written like ".jpg".
        ''' </summary>
        Private fPDFImages As List(Of String)

        ''' <summary>
        ''' Set by a successful begin call; AddFileWithOcr and AddMemo refuse to work while it is
        ''' False, and a second begin is rejected while it is True.
        ''' </summary>
        Private PDFCreated As Boolean

        Private fFTR As Boolean

        Private fFileName As String

        ''' <summary>
        ''' Pages filled so far. Zero means the next PDF becomes the base document and the next
        ''' image fills the page made at begin time.
        ''' </summary>
        Private fPages As Integer

        ''' <summary>
        ''' Holds one OCR entry per image page, in page order; it is recreated by each successful
        ''' begin.
        ''' </summary>
        Private fContent As TelvoTra.FTR.PDFContent

        ''' <summary>
        ''' Filter handed to the highlighter; it is only set through SetFileList.
        ''' </summary>
        Private fSaveOCROptions As List(Of String)

        Private fKeywords As String

        Private fAuthor As String

        ''' <summary>
        ''' SetCurrentDirectory must run first because it creates fHtm; it throws if the module
        ''' check fails, which aborts construction.
        ''' </summary>
        Friend Sub New(ByVal sessionArchive As Archive)
            fSessionAr = sessionArchive
            SetCurrentDirectory()

            fPDFImages = New List(Of String)

            ' The resource is a pipe-separated list, and RemoveEmptyEntries drops blanks left by
            ' doubled or trailing separators.
            fPDFImages.AddRange(StringResources.DecodeString(1342518892).Split(New [Char]() {"|"c}, StringSplitOptions.RemoveEmptyEntries))
            fPages = 0
            PDFCreated = False
            fFTR = False
            fFileName = [String].Empty

            ' Resource defaults that the save methods later write into the PDF info fields.
            SetAuthor(StringResources.DecodeString(1342518846))
            SetKeywords(StringResources.DecodeString(1342520310))

        End Sub

        Friend Function GetImageExtensions() As List(Of String)
            Return fPDFImages
        End Function

        Friend Function GetKeywords() As String
            Return fKeywords
        End Function

        Friend Sub SetKeywords(ByVal value As String)
            fKeywords = value
        End Sub

        Friend Function GetAuthor() As String
            Return fAuthor
        End Function

        Friend Sub SetAuthor(ByVal value As String)
            fAuthor = value
        End Sub

        Friend Function IsDirty() As Boolean
            Return fFTR
        End Function

        Friend Sub SetDirty(ByVal value As Boolean)
            fFTR = value
        End Sub

        Friend Function BeginPage(ByVal FTR As Boolean) As Boolean

            If AppLogger.Logger.LogLevel > 1 Then
                AppLogger.Logger.LogMessage(2, "Begin new file")
                AppLogger.Logger.LogMessage(2, "IsFTR: {0}", FTR.ToString())
            End If
            ' The flag is stored even when the call is rejected below.
            fFTR = FTR

            If PDFCreated Then
                AppLogger.Logger.LogMessage(1, "Duplicate BeginFile before EndFile call for: {0}", fFileName)
                ' On a repeated begin, a second loaded document is dropped and the current session
                ' keeps going unchanged.
                If fHtm.eDocumentCount() > 1 Then
                    fHtm.eRemoveDocument(fHtm.eGetDocumentID(1))
                End If
                Return False
            Else
                ' Clearing everything, selecting document 1 and adding page 1 gives the blank page
                ' that the first image fills while fPages is 0.
                fHtm.eRemoveAll()
                fHtm.eSelectDocument(1)
                fHtm.eNewPage(1)
                fContent = New TelvoTra.FTR.PDFContent
                PDFCreated = True
            End If
            Return True
        End Function


        ''' <summary>
        ''' Uses an existing PDF as the base document and records its name for later log messages.
        ''' fFTR and fPages are left as they are.
        ''' </summary>
        Friend Function BeginFromFile(ByVal PDFName As String) As Boolean


            If PDFCreated Then
                AppLogger.Logger.LogMessage(1, "Duplicate BeginFile before EndFile call for: {0}", fFileName)
                Return False
            Else
                fHtm.eimport(PDFName, [String].Empty)
                fHtm.eSelectDocument(1)
                fHtm.eNewPage(1)
                fFileName = PDFName
                fContent = New TelvoTra.FTR.PDFContent
                PDFCreated = True
            End If
            Return True
        End Function

        Friend Function AddFile(ByVal FileToConvert As String) As Boolean
            Return AddFileWithOcr(FileToConvert, Nothing)
        End Function

        ''' <summary>
        ''' Dispatches on the lowercased extension. PDFs are imported or inserted, listed image
        ''' types become a new page, and .ttf loads a font. Unknown extensions return False.
        ''' </summary>
        Friend Function AddFileWithOcr(ByVal FileToConvert As String, ByVal FTREntities As TelvoTra.FTR.OCRContent) As Boolean

            If Not PDFCreated Then
                AppLogger.Logger.LogMessage(1, "Call BeginFile before AddPage")
                Return False
            End If

            ' GetExtension keeps the dot, and ToLower lets ".PDF" match. A name with no extension
            ' gives an empty string, which falls through to False.
            Dim extension As String = Path.GetExtension(FileToConvert).ToLower()

            If extension.Equals(".pdf") Then
                ' This is a warning only; the import still proceeds.
                If fFTR AndAlso Not IsPDFOCRed(FileToConvert) Then
                    AppLogger.Logger.LogMessage(1, "FTR Mode enabled for a not OCRed doc")
                End If
                ' The first PDF is imported as the base. Later ones pass the import result to
                ' eInsertPDF, and the page count is then re-read. For example, after a 3-page
                ' import fPages is 3, so the next image goes to page 4.
                If fPages = 0 Then
                    If fHtm.eimport(FileToConvert, String.Empty) = 1 Then
                        fPages = fHtm.ePageCount()
                        Return True
                    Else
                        AppLogger.Logger.LogMessage(1, "Failed to import PDF")
                    End If
                Else
                    If fHtm.eInsertPDF(fHtm.eimport(FileToConvert, String.Empty)) = 1 Then
                        fPages = fHtm.ePageCount()
                        Return True
                    Else
                        AppLogger.Logger.LogMessage(1, "Failed to insert PDF")
                    End If
                End If
            ElseIf GetImageExtensions().Contains(extension) Then 'other extensions
                If AddPageFromFile(FileToConvert, FTREntities) Then
                    Return True
                End If
            ElseIf extension.Equals(".ttf") Then
                ' A non-zero return means the font loaded.
                If fHtm.eLoadFontData(FileToConvert, 0, 0) <> 0 Then
                    Return True
                End If
                AppLogger.Logger.LogMessage(1, "Failed to load TrueType font")
            End If
            Return False
        End Function


        Friend Function AddImage(ByVal image As Image) As Boolean
            Return AddImageWithOcr(image, Nothing)
        End Function


        Friend Function AddImageWithOcr(ByVal image As Image, ByVal FTREntities As TelvoTra.FTR.OCRContent) As Boolean

            Return AddPageFromEncodedImage(image, FTREntities)

        End Function


        ''' <summary>
        ''' AndAlso skips the page work entirely when the library returns no positive image handle.
        ''' </summary>
        Private Function AddPageFromFile(ByVal FileToConvert As String, ByVal FTREntities As TelvoTra.FTR.OCRContent) As Boolean

            Dim iHandle As Integer = fHtm.eLoadFromFile(FileToConvert, 0)
            Return iHandle > 0 AndAlso AddPageFromEncodedImage(iHandle, FTREntities)

        End Function


        ''' <summary>
        ''' Encodes the Image in its own format. In-memory bitmaps report MemoryBmp and are saved as
        ''' BMP instead. A Nothing or empty image leaves the handle at 0, so the method returns
        ''' False without touching any page.
        ''' </summary>
        Private Function AddPageFromEncodedImage(ByVal image As Image, ByVal FTREntities As TelvoTra.FTR.OCRContent) As Boolean
            Dim iImgHandle As Integer = 0
            Dim ImageStream As Byte() = New Byte(-1) {}
            If Not image Is Nothing Then
                Using memStream As New MemoryStream()

                    Dim format As ImageFormat = image.RawFormat
                    If format.Guid = ImageFormat.MemoryBmp.Guid Then
                        format = ImageFormat.Bmp
                    End If
                    image.Save(memStream, format)
                    ImageStream = memStream.ToArray()
                End Using
                AppLogger.Logger.LogMessage(2, "Got image data from image")

                If ImageStream.Length > 0 Then
                    iImgHandle = fHtm.eLoadFromMemory(ImageStream, 0)
                Else
                    AppLogger.Logger.LogMessage(1, "Empty image")
                End If
            End If
            AppLogger.Logger.LogMessage(2, "Add Image, handle: {0}", iImgHandle)
            Return iImgHandle > 0 AndAlso AddPageFromEncodedImage(iImgHandle, FTREntities)
        End Function

        ''' <summary>
        ''' Selects the next page and sizes it to the image. With a known resolution, pixels are
        ''' turned into whole centimetres and then multiplied by 10. For example, 2480 px at 300 dpi
        ''' gives 8.27 in × 2.54 = 21.0, which rounds to 21 and becomes 210.
        ''' </summary>
        Private Function AddPageFromEncodedImage(ByVal iImgHandle As Integer, ByVal FTREntities As TelvoTra.FTR.OCRContent) As Boolean
            If fPages > 0 Then
                fHtm.eRemovePage()
            End If
            fPages += 1
            fHtm.eSelectPage(fPages)
            fHtm.eSelectImage(iImgHandle)

            Dim w = fHtm.eImageResolutionX()
            Dim h = fHtm.eImageResolutionY()
            Dim wd As Integer
            Dim hg As Integer

            ' If either resolution is missing, the page is sized in raw pixels, so OCR bounds are
            ' kept unchanged.
            If w = 0 Or h = 0 Then
                wd = fHtm.eImageWidth()
                hg = fHtm.eImageHeight()
            Else
                wd = Convert.ToInt32(CDbl(fHtm.eImageWidth()) / CDbl(w) * 2.54) * 10
                hg = Convert.ToInt32(CDbl(fHtm.eImageHeight()) / CDbl(h) * 2.54) * 10
                If FTREntities IsNot Nothing Then
                    ' This maps pixel coordinates onto the page units. For example, 210 / 2480 ≈
                    ' 0.0847, so a word at X 1240 moves to 105.
                    Dim scaleFactorX As Double = CDbl(wd) / CDbl(fHtm.eImageWidth())
                    Dim scaleFactorY As Double = CDbl(hg) / CDbl(fHtm.eImageHeight())
                    For Each word In FTREntities.GetWords()
                        ' The origin is floored and the size is ceiled, so the rescaled box never
                        ' shrinks inside the original word area.
                        word.SetBounds(New Rectangle(Convert.ToInt32(System.Math.Floor((word.GetBounds().X * scaleFactorX))), Convert.ToInt32(System.Math.Floor((word.GetBounds().Y * scaleFactorY))), Convert.ToInt32(System.Math.Ceiling((word.GetBounds().Width * scaleFactorX))), Convert.ToInt32(System.Math.Ceiling((word.GetBounds().Height * scaleFactorY)))))
                    Next
                End If
            End If
            fHtm.eSetPageSize(wd, hg)

            ' The image is stretched to cover the whole page from its origin.
            fHtm.eAddImageToPage(0, 0, wd, hg)

            AppLogger.Logger.LogMessage(2, "Add Image to page with the width: {0} and height: {1}", wd, hg)

            If FTREntities IsNot Nothing Then
                ' Appended in page order; the save methods pass this list to the highlighter.
                fContent.GetPageContent().Add(FTREntities)
            End If
            Return iImgHandle <> 0
        End Function


        ''' <summary>
        ''' Requires a begun session. X and Y are scaled by fixed divisors, and the scaled Y is
        ''' passed in three argument positions. Colour components go in as 0–255 doubles, and a
        ''' non-zero return means the text was added.
        ''' </summary>
        Friend Function AddMemo(ByVal PageNo As Integer, ByVal Text As String, ByVal TextBox As Memo, ByVal color As Color) As Boolean
            If Not PDFCreated Then
                AppLogger.Logger.LogMessage(1, "Call BeginFile before AddText")
                Return False
            End If

            fHtm.eSelectPage(PageNo)

            Dim iText As Integer = fHtm.eAddTextToPage(TextBox.X / 1700.0, TextBox.Y / 1023.0, 0, TextBox.Y / 1023.0, TextBox.Y / 1023.0, TextBox.Width, TextBox.Height, Text, TextBox.Memotext, Convert.ToDouble(color.R), Convert.ToDouble(color.G), Convert.ToDouble(color.B), 1)

            Return iText <> 0
        End Function


        Friend Function AddMemoWithDefaultColor(ByVal PageNo As Integer, ByVal Text As String, ByVal TextBox As Memo) As Boolean
            ' Only R, G and B are passed on, so the alpha value has no effect.
            Return AddMemo(PageNo, Text, TextBox, Color.FromArgb(255, 122, 0, 122))
        End Function

        Friend Function ApplyMetaData(ByVal metaData As MetaData) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Requires a begun session and at least one OCR page already collected; otherwise it
        ''' throws before the filter is stored.
        ''' </summary>
        Friend Sub SetFileList(ByVal Filter As List(Of String))
            If fContent.GetPageContent().Count = 0 Then
                Throw New InvalidOperationException("Content values are empty. Use OCRToFTR method to initialize this storage.")
            End If
            fSaveOCROptions = Filter
        End Sub

        ''' <summary>
        ''' Unlike the file save, it highlights whenever OCR content exists, even if no filter was
        ''' set. Any exception gives an empty array and clears PDFCreated.
        ''' </summary>
        Friend Function ToBytes() As Byte()
            Dim result As Byte() = New Byte(-1) {}
            AppLogger.Logger.LogMessage(2, "Number of pages in the PDF doc: {0}", fHtm.ePageCount().ToString())

            Try
                ' A zero preference value is treated as having no OCR text; it only triggers a log
                ' warning.
                If fFTR AndAlso fHtm.ePreferences(2) = 0 Then
                    AppLogger.Logger.LogMessage(1, "FTR Mode enabled for a not OCRed doc")
                End If

                ' Info fields 5 and 6 receive the author and the keywords.
                fHtm.eSetInfo(5, GetAuthor())
                fHtm.eSetInfo(6, GetKeywords())

                If fContent.GetPageContent().Count > 0 Then
                    PdfHighlighter.ApplyHighlights(fHtm, fSaveOCROptions, fContent)
                End If


                result = fHtm.eSaveToMemory()
            Catch exx As Exception
                PDFCreated = False
            End Try
            Return result
        End Function

        Friend Function SaveToFile(ByVal FileName As String) As Boolean
            Return SaveToFileWithOverwrite(FileName, False)
        End Function

        ''' <summary>
        ''' An existing target is refused unless overwrite is requested, in which case it is deleted
        ''' first. A library result of 1 means success, and an exception returns False and clears
        ''' PDFCreated.
        ''' </summary>
        Friend Function SaveToFileWithOverwrite(ByVal FileName As String, ByVal isOverwrite As Boolean) As Boolean

            Dim fResult As Boolean = False

            If System.IO.File.Exists(FileName) Then
                If Not isOverwrite Then
                    AppLogger.Logger.LogMessage(1, "File to convert already exist: {0}", FileName)
                    Return False
                Else
                    AppLogger.Logger.LogMessage(2, "File to convert already exist, will be overwritten: {0}", FileName)
                    System.IO.File.Delete(FileName)
                End If
            End If

            AppLogger.Logger.LogMessage(2, "Saving the PDF result file: {0}, number of pages in the PDF doc: {1}", FileName, fHtm.ePageCount().ToString())

            Try
                If fFTR AndAlso fHtm.ePreferences(2) = 0 Then
                    AppLogger.Logger.LogMessage(1, "FTR Mode enabled for a not OCRed doc")
                End If

                fHtm.eSetInfo(5, GetAuthor())
                fHtm.eSetInfo(6, GetKeywords())

                ' Highlighting needs both collected OCR content and a non-empty filter from
                ' SetFileList.
                If fContent.GetPageContent().Count > 0 And (fSaveOCROptions IsNot Nothing AndAlso fSaveOCROptions.Count > 0) Then
                    PdfHighlighter.ApplyHighlights(fHtm, fSaveOCROptions, fContent)
                End If


                fResult = fHtm.eSavePDF(FileName) = 1
            Catch exx As Exception
                PDFCreated = False
            End Try
            Return fResult
        End Function

        ''' <summary>
        ''' The assembly directory is only logged. The library is opened from the session's working
        ''' directory, and a failed check of the required module throws.
        ''' </summary>
        Private Sub SetCurrentDirectory()
            Dim Dir As String = [String].Empty
            Try
                Dir = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            Catch ex As Exception
                AppLogger.Logger.LogMessage(1, "Can`t get assembly directory: {0}", ex.ToString())
            End Try

            AppLogger.Logger.LogMessage(2, "About to load common dll from {0}", System.IO.Path.Combine(fSessionAr.WorkingDirectory, "vc10elib.dll"))
            AppLogger.Logger.LogMessage(2, "Current assembly directory: {0}", Dir)

            fHtm = New DocumentHandle(System.IO.Path.Combine(fSessionAr.WorkingDirectory, "vc10elib.dll"))

            If fHtm.eGetModuleHandle("SAXP.dll") <> 1 Then
                AppLogger.Logger.LogMessage(1, "Failed to get module handle to SAXP.dll")
                Throw New SystemException("Failed to get module handle to SAXP.dll")
            End If
        End Sub

        ''' <summary>
        ''' Opens the file with read option 1; a zero result is taken to mean the PDF already
        ''' carries OCR text. Callers use it only to decide whether to warn.
        ''' </summary>
        Private Function IsPDFOCRed(ByVal FileName As String) As Boolean
            Dim iReadOption As Integer = fHtm.eLoad(FileName, [String].Empty, 1, 0)
            If iReadOption = 0 Then
                Return True
            End If

            If AppLogger.Logger.LogLevel > 0 Then
                AppLogger.Logger.LogMessage(1, "Not OCRed pdf file: {0}", FileName)
            End If

            Return False
        End Function
    End Class
End Namespace
