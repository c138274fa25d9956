' Drives a native PDF engine to extract per-page text content from PDFs and to draw highlight
' rectangles around search matches. ProcessDocument starts the native extraction, which calls
' RequestCoordinates once per page. That callback sends the page to PDFProgress on the thread that
' started the run, where the page is appended to RetrievedPDF, a percentage is reported to
' listeners and their cancel flag is carried back. Highlighting goes from a keyword string through
' ExtractWords to HighlightToFile and HighlightMatches, then saves the drawn PDF over the input.
' The engine is set up once in the constructor and reused by every highlight call.
Imports System.Runtime.CompilerServices
Imports TelvoTra

Friend NotInheritable Class PdfOcrProcessor
    Private m_Assignment As AdapterSource
    Private RsOcr As PdfEngine
    ''' <summary>
    ''' Reset to False at the start of each ProcessDocument run.
    ''' </summary>
    Dim Cancel As Boolean = False
    ''' <summary>
    ''' Managed thread id of the most recent ProcessDocument call.
    ''' </summary>
    Dim LastActiveThread As Integer = 0
    Private m_Parser As New TextLineParser
    ''' <summary>
    ''' Filled page by page by PDFProgress during extraction and replaced from the content file on
    ''' success; ProcessDocumentWithKeywords then highlights using it.
    ''' </summary>
    Dim RetrievedPDF As FTR.PDFContent
    Private m_AsyncOperation As System.ComponentModel.AsyncOperation
    ''' <summary>
    ''' A single delegate reused for every Send in RequestCoordinates.
    ''' </summary>
    Private m_ProgressCallback As New Threading.SendOrPostCallback(AddressOf PDFProgress)
    Private PageProgress As ProgressHandler

    ''' <summary>
    ''' Native exports called directly, alongside PdfEngine. Ansi marshals strings as single-byte
    ''' characters, and ExtractPDFCoords calls back into RequestCoordinates for each page.
    ''' </summary>
    Private Declare Ansi Function ExtractPDFCoords Lib "rsocr.dll" (ByRef pdfPath As String, ByVal callback As CoordinateCallback) As Integer
    Private Declare Ansi Function FTRHighlightPDF Lib "rsocr.dll" (ByRef pdfPath As String, ByVal content As Object, ByVal firstValue As Integer, ByVal secondValue As Integer) As Integer
    Private Declare Ansi Sub LogFile Lib "rsocr.dll" (ByRef logPath As String)

    ''' <summary>
    ''' An engine start-up failure is caught and logged here. The object is still created, but RsOcr
    ''' may stay Nothing, which HighlightToFile reports as -2.
    ''' </summary>
    Public Sub New(ByVal emAssignment As AdapterSource)
        Try
            m_Assignment = emAssignment
            StartupShadowLibrary()
        Catch ex As Exception
            AppContext.Log.LogMessage(1, "An exception occured during the startup of the RS Shadow library: {0}", ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Synchronized locks on this instance. Combine returns a new delegate, so a PDFProgress call
    ''' already holding the old list is not affected.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub AddProgressListener(ByVal handler As ProgressHandler)
        PageProgress = CType([Delegate].Combine(PageProgress, handler), ProgressHandler)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub RemoveProgressListener(ByVal handler As ProgressHandler)
        PageProgress = CType([Delegate].Remove(PageProgress, handler), ProgressHandler)
    End Sub

#Region " Shadow Methods "
    ''' <summary>
    ''' rsocrPath is only logged; the engine is built from the adapter's base path combined with a
    ''' table entry. A LogFile result other than 1 throws, and the constructor catches it.
    ''' </summary>
    Private Sub StartupShadowLibrary()
        Dim rsocrPath As String = String.Empty
        Try
            rsocrPath = System.IO.Path.GetDirectoryName(System.Reflection. _
                Assembly.GetExecutingAssembly().Location)
        Catch ex As Exception
            AppContext.Log.LogMessage(1, "DLL Find exception: {0}", ex.ToString)
        End Try

        AppContext.Log.LogMessage(2, "Shadow Path: {0}", System.IO.Path.Combine(m_Assignment.GetBasePath(), StringTable.GetString(1423579835)))

        AppContext.Log.LogMessage(2, "RSOCR Path: {0}", rsocrPath)
        RsOcr = New PdfEngine(System.IO.Path.Combine(m_Assignment.GetBasePath(), StringTable.GetString(1423579835)))
        If RsOcr.LogFile(StringTable.GetString(1423650919)) <> 1 Then
            AppContext.Log.LogMessage(1, "DLL Initialization Failed.")
            Throw New SystemException("RS Shadow is not initialized properly")
        End If
        RsOcr.TextCase(5, StringTable.GetString(1423650843))
        RsOcr.TextCase(6, StringTable.GetString(1423650843))

    End Sub

    ''' <summary>
    ''' Returns 0 when every page with matches was drawn, and -2 on a page-count mismatch or the
    ''' first failing engine call. Engine pages are 1-based and GetPageContent is 0-based.
    ''' </summary>
    Public Shared Function HighlightMatches(ByVal emRsOCR As PdfEngine, ByVal searchtext As List(Of String), ByVal emPDF As FTR.PDFContent) As Integer
        Dim PageCount As Integer
        Dim ndx As Integer

        PageCount = emRsOCR.PDFGetPageCount

        ' verify the shadow data with PDF
        If emPDF.GetPageContent().Count <> PageCount Then
            AppContext.Log.LogMessage(1, "The FTR has {0} page(s), but the shadow has {1} page(s).", _
                                 emPDF.GetPageContent().Count, PageCount)
            Return -2
        End If

        If emRsOCR.PDFForward(1) = 0 Then
            AppContext.Log.LogMessage(1, "Initialisation of the PDF page failed")
            Return -2
        End If


        For ndx = 1 To PageCount

            Dim Indexer As Integer = ndx - 1 ' 0-based index
            Dim thisPDFContent As FTR.OCRContent = emPDF.GetPageContent()(Indexer)
            Dim MyRect As New List(Of Rectangle)

            ' Rectangles for each term are appended in term order, so overlapping terms can add
            ' the same area more than once.
            If searchtext.Count > 0 Then
                For thisIndex As Integer = 0 To searchtext.Count - 1
                    MyRect.AddRange(thisPDFContent.FindRectangles(searchtext(thisIndex)))
                Next
            Else
                MyRect = thisPDFContent.FindRectangles(String.Join(StringTable.GetString(1423652405), searchtext.ToArray).Trim)
            End If


            AppContext.Log.LogMessage(2, "Finding on Page {0}. Words found: {1} Number of OCRContent Objects: {2}", _
                                 ndx, MyRect.Count, thisPDFContent.GetWords().Count)

            ' Per-rectangle lines are written only when the log level is above 2.
            If AppContext.Log.LogLevel > 2 Then
                For lp As Integer = 0 To MyRect.Count - 1
                    AppContext.Log.LogMessage(3, "Coordinate {0}: {1}", lp, MyRect(lp).ToString)
                Next
            End If

            ' Pages with no matches skip all drawing calls. A matching page runs a fixed sequence:
            ' select the page, start graphics, find the outline item, set color, image type, pen
            ' size and pen color, draw, finish and close. Any failure other than a coordinate or
            ' close call ends the method with -2 and leaves later pages untouched.
            If MyRect.Count > 0 Then

                If emRsOCR.PDFSetPage(ndx) = 0 Then
                    AppContext.Log.LogMessage(1, "Page selection failed")
                    Return -2
                End If

                If emRsOCR.GfxStart() = 0 Then
                    AppContext.Log.LogMessage(1, "Initializing graphics failed (in SetPDFCoords)")
                    Return -2
                End If
                ' The outline key is a table prefix followed by the 1-based page number, so page 3
                ' uses the prefix plus "3"; finding no item returns -2.
                Dim outLine As Integer = emRsOCR.PDFOutlineFindItem(StringTable.GetString(1423576506) & ndx.ToString)
                If outLine = 0 Then
                    AppContext.Log.LogMessage(1, StringTable.GetString(1423576494))
                    Return -2
                End If
                ' convert to default color
                Dim mycolor As Integer = emRsOCR.GetFormColor
                If mycolor = 0 Then
                    AppContext.Log.LogMessage(1, "GetFormColor returns the color for the form as an int with numbers in this order <red><green><blue> for a RGB case")
                    Return -2
                End If

                ' set default image type
                If emRsOCR.GetFormImageType(mycolor) = 0 Then
                    AppContext.Log.LogMessage(1, "Either no form is loaded or the image is unknown, the return value should not be 0")
                    Return -2
                End If

                'set graphic pen sizes
                If emRsOCR.GfxSetSize(1, 1, 0) = 0 Then
                    AppContext.Log.LogMessage(1, "Failed to set graphic pen sizes")
                    Return -2
                End If


                'set graphic pen color

                If emRsOCR.GfxSetRGBColor(60) = 0 Then
                    AppContext.Log.LogMessage(1, "Failed to set graphic color")
                    Return -2
                End If


                'draw rectangles using pdfpagegetcoords
                For Each mRect In MyRect

                    ' A rectangle that fails is only logged, and the remaining rectangles on the
                    ' page are still drawn.
                    If emRsOCR.PDFGetCoords(mRect.Left, mRect.Top, mRect.Width, mRect.Height, 1) = 0 Then
                        AppContext.Log.LogMessage(1, "Get PDF Coordinates failed.")
                    End If

                Next

                If emRsOCR.GfxFinish(outLine) = 0 Then
                    AppContext.Log.LogMessage(1, "Finishing Graphics Failed.")
                    Return -2
                End If

                ' close PDF
                If emRsOCR.PDFClose(outLine, 0) = 0 Then
                    AppContext.Log.LogMessage(1, "Closing PDF file failed.")
                End If
            End If

        Next ndx

        Return 0
    End Function

    ''' <summary>
    ''' Opens the PDF in the shared engine, draws highlights through HighlightMatches and writes the
    ''' result back to PDFFilePath. Returns 0 on success and -2 on any failure or exception.
    ''' </summary>
    Public Function HighlightToFile(ByVal PDFFilePath As String, ByVal searchtext As List(Of String), ByVal emPDF As FTR.PDFContent) As Integer
        Dim ret As Integer = -2
        Dim Stopper As Stopwatch = Stopwatch.StartNew

        AppContext.Log.LogMessage(2, "Extracting Coordinates: {0} Search: {1}", PDFFilePath, _
                             String.Join(StringTable.GetString(1423652405), searchtext.ToArray))

        Try
            If RsOcr Is Nothing Then
                AppContext.Log.LogMessage(1, "Unable to open the allocated RsOCR instance")
                Return -2
            End If

            ' PDFOpen must return exactly 1 for highlighting to proceed.
            If RsOcr.PDFOpen(PDFFilePath, String.Empty) <> 1 Then
                AppContext.Log.LogMessage(1, "Failed to call PDFOpen. Return: {0}", RsOcr.PDFGetThumbCount)
                Return -2
            Else
                ' we successfully loaded the PDF to RSOCR

                ' set coordinates for the pages
                If HighlightMatches(RsOcr, searchtext, emPDF) <> 0 Then
                    Return -2
                End If

                AppContext.Log.LogMessage(2, "Getting PDF Thumb and set in PDF Content")

                ' The input path is overwritten with the highlighted PDF; the original is only
                ' replaced once PDFSave has written the new file beside it.
                Dim savePath As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(PDFFilePath), System.IO.Path.GetRandomFileName())

                If RsOcr.PDFSave(savePath) = 0 Then
                    AppContext.Log.LogMessage(1, "PDF File Save Failed")
                    Return -2
                End If

                If System.IO.File.Exists(PDFFilePath) Then
                    System.IO.File.Delete(PDFFilePath)
                End If
                System.IO.File.Move(savePath, PDFFilePath)
            End If

            Return 0

        Catch ex As Exception
            AppContext.Log.LogMessage(1, "Something's wrong: {0}", ex)
        End Try

        Return -2
    End Function

    ''' <summary>
    ''' The bytes are parsed only to get content for matching; the drawing is done on the file at
    ''' PDFFilePath. PDFByteStream must be a Byte array; otherwise the cast throws, which is logged,
    ''' and -2 is returned.
    ''' </summary>
    Public Function HighlightFromBytes(ByVal PDFFilePath As String, ByVal searchtext As List(Of String), ByVal PDFByteStream As Object) As Integer
        Dim ret As Integer = -2
        Dim myStream As IO.MemoryStream = Nothing

        Try
            Dim sw As Stopwatch = Stopwatch.StartNew

            AppContext.Log.LogMessage(2, "Setting Stream.")

            myStream = New IO.MemoryStream(CType(PDFByteStream, Byte()))

            AppContext.Log.LogMessage(2, "Getting the PDFContent Object. Stream Size: {0} {1}", myStream.Length, sw.ElapsedMilliseconds)
            AppContext.Log.LogMessage(2, "Stream is created.")
            Dim emPDF As FTR.PDFContent = FTR.PDFContent.FromStream(myStream, True)
            AppContext.Log.LogMessage(2, "PDFContent loaded {0}", sw.ElapsedMilliseconds)
            ret = HighlightToFile(PDFFilePath, searchtext, emPDF)
        Catch ex As Exception
            AppContext.Log.LogMessage(1, "Exception: {0}", ex)
        Finally
            If myStream IsNot Nothing Then
                myStream.Close()
                myStream.Dispose()
            End If
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Splits the query with ExtractWords, so quoted phrases stay as single search terms, then
    ''' highlights the file using content that was already parsed.
    ''' </summary>
    Public Function HighlightWithKeywords(ByVal pdfPath As String, ByVal SearchString As String, ByVal emPDFContent As FTR.PDFContent) As Integer
        Dim ListOfSearch As New List(Of String)
        ListOfSearch.AddRange(ExtractWords(SearchString))
        Return HighlightToFile(pdfPath, ListOfSearch, emPDFContent)
    End Function

    ''' <summary>
    ''' Byte-array counterpart of HighlightWithKeywords.
    ''' </summary>
    Public Function HighlightBytesWithKeywords(ByVal pdfPath As String, ByVal SearchString As String, ByVal PDFByteStream As Object) As Integer
        Dim ListOfSearch As New List(Of String)
        ListOfSearch.AddRange(ExtractWords(SearchString))
        Return HighlightFromBytes(pdfPath, ListOfSearch, PDFByteStream)
    End Function

    ''' <summary>
    ''' Appends each page's text followed by a table-formatted marker carrying the 1-based page
    ''' number; the argument must be a Byte array.
    ''' </summary>
    Public Function ExtractText(ByVal PDFStream As Object) As String
        Dim str As New System.Text.StringBuilder
        Dim localPage As Integer = 0

        Using aStream As New IO.MemoryStream(CType(PDFStream, Byte()))
            Dim emPDF As FTR.PDFContent = FTR.PDFContent.FromStream(aStream, True)
            For Each Page As FTR.OCRContent In emPDF.GetPageContent()
                localPage += 1
                str.AppendLine(Page.GetText())
                str.AppendFormat(StringTable.GetString(1423575698), localPage)
                str.AppendLine()
            Next
            aStream.Close()
        End Using

        Return str.ToString
    End Function

#End Region

#Region " Members (Private) "

    ''' <summary>
    ''' Runs on the context captured in ProcessDocument, through Send. The state array holds, in
    ''' order: page text, zero-based page number, total page count and cancel flag.
    ''' </summary>
    Private Sub PDFProgress(ByVal state As Object)
        Dim Parameter() As Object = CType(state, Object())
        Dim ThisProgressString As String = Parameter(0).ToString()
        Dim CurrentPage As Integer = Convert.ToInt32(Parameter(1)) 'Convert to int
        Dim TotalPages As Integer = Convert.ToInt32(Parameter(2)) 'Convert to int
        ' This local hides the class field Cancel; only slot 3 of the array carries a listener's
        ' answer back to RequestCoordinates.
        Dim Cancel As Boolean = Convert.ToBoolean(Parameter(3)) 'Convert to bool

        AppContext.Log.LogMessage(2, "Page {0}/{1}. on thread {2} ", CurrentPage + 1, TotalPages, Threading.Thread.CurrentThread.ManagedThreadId.ToString)

        ' Every page's text is appended, even when no listener is attached.
        RetrievedPDF.AddPage(ThisProgressString)

        ' Copying the delegate first keeps a concurrent Add or Remove call from changing the
        ' listener list during this invocation.
        Dim handler As ProgressHandler = PageProgress
        If handler IsNot Nothing Then
            ' The percentage is 100 times pages done over total: zero-based page 0 of 4 gives 25,
            ' page 3 of 4 gives 100, and page 0 of 3 rounds 33.3 to 33. A total of zero makes the
            ' quotient infinite, which Convert.ToInt32 rejects with an OverflowException.
            handler.Invoke(Convert.ToInt32(2 * 50 * ((CurrentPage + 1) / TotalPages)), Cancel)
            Parameter(3) = Cancel
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Native callback, called once per page. Returns 0 to let extraction continue, or -2 once a
    ''' listener has set cancel. It relies on m_AsyncOperation, which ProcessDocument creates before
    ''' starting the native call.
    ''' </summary>
    Friend Function RequestCoordinates(ByVal progressText As String, ByVal currentPage As Integer, ByVal totalPages As Integer) As Integer
        Dim ret As Integer = 0
        Dim isCancelled As Boolean = False

        AppContext.Log.LogMessage(2, StringTable.GetString(1423575561))
        ' Send runs PDFProgress and waits for it, so the cancel flag a listener sets is read back
        ' before returning to the native code.
        Dim progressState As Object() = New Object() {progressText, currentPage, totalPages, isCancelled}
        ' If the creating thread had no context, the operation uses the default one, whose Send
        ' runs PDFProgress inline on this thread.
        m_AsyncOperation.SynchronizationContext.Send(m_ProgressCallback, progressState)
        isCancelled = Convert.ToBoolean(progressState(3))
        AppContext.Log.LogMessage(2, StringTable.GetString(1423575548))

        If isCancelled Then
            ret = -2
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Runs native extraction of PDFFile and collects pages in RetrievedPDF through the callback.
    ''' Returns the native result (0 on success), or -2 if an exception occurs.
    ''' </summary>
    Friend Function ProcessDocument(ByVal PDFFile As String, ByVal ContentFile As String) As Integer
        Dim ret As Integer = -2
        Dim timer As Stopwatch = Stopwatch.StartNew

        ' Each run starts with fresh content, so pages from an earlier document do not carry over.
        RetrievedPDF = New FTR.PDFContent

        Try
            AppContext.Log.LogMessage(2, StringTable.GetString(1423575525), PDFFile, Threading.Thread.CurrentThread.ManagedThreadId)

            LastActiveThread = Threading.Thread.CurrentThread.ManagedThreadId

            ' Clears any cancel state left from an earlier run before extraction starts.
            m_Parser.CancelRequested(False)
            Cancel = False

            ' Native logging is directed to the application log file only when logging is enabled.
            If AppContext.Log.LogLevel > 0 Then
                LogFile(AppContext.Log.LogFile)
            End If

            ' Captures the calling thread's context so that PDFProgress runs there during the
            ' native call.
            m_AsyncOperation = System.ComponentModel.AsyncOperationManager.CreateOperation(Nothing)
            ret = ExtractPDFCoords(PDFFile, New CoordinateCallback(AddressOf RequestCoordinates))
            ' On success, the content gathered through the callbacks is replaced by the content
            ' read from ContentFile.
            If ret = 0 Then
                RetrievedPDF = FTR.PDFContent.LoadFile(ContentFile, True)
            End If

        Catch ex As Exception
            AppContext.Log.LogMessage(1, "Exception occured in pdf to ftr: {0}", ex)
        Finally
            AppContext.Log.LogMessage(2, "ExtractCoordinates {0}. Spent: {1} {2}", PDFFile, timer.ElapsedMilliseconds, Threading.Thread.CurrentThread.ManagedThreadId)
        End Try

        'Return correct value.
        Return ret
    End Function

    ''' <summary>
    ''' Highlights only when extraction returned 0; highlighting rewrites PDFFile itself using the
    ''' content just loaded.
    ''' </summary>
    Friend Function ProcessDocumentWithKeywords(ByVal PDFFile As String, ByVal ContentFile As String, ByVal Keywords As String) As Integer
        Dim ret As Integer = ProcessDocument(PDFFile, ContentFile)

        If ret = 0 Then
            ret = HighlightWithKeywords(PDFFile, Keywords, RetrievedPDF)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Parses the characters from position 33 of the file name (without extension) as an integer,
    ''' so a 33-character prefix followed by 42 gives 42. A shorter name logs and returns -1. A
    ''' failed parse also logs, but TryParse has already set retVal to 0, so 0 is returned, as it is
    ''' for a name of exactly 33 characters.
    ''' </summary>
    Private Function ExtractRowIdentFromPath(ByVal pdfPath As String) As Integer
        Dim retVal As Integer = -1
        Dim imageName As String = System.IO.Path.GetFileNameWithoutExtension(pdfPath)

        If imageName.Length < 33 Then
            AppContext.Log.LogMessage(1, StringTable.GetString(1423575348), imageName)
        Else
            Dim thisIdentifier As String = imageName.Substring(33)

            If Not Integer.TryParse(thisIdentifier, retVal) Then
                AppContext.Log.LogMessage(1, StringTable.GetString(1423575348), imageName)
            End If
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Splits on spaces but keeps double-quoted text as one word: red "big car" x gives red, big
    ''' car and x. Runs of spaces and empty quotes add nothing, an unclosed quote still yields its
    ''' text at the end, and an empty input returns an empty array.
    ''' </summary>
    Private Function ExtractWords(ByVal rowText As String) As String()
        Dim retValue As Integer = 0
        Dim retWords() As String = {}
        Dim quoteStarted As Boolean = False
        Dim qString As String = String.Empty
        Dim takeNextWord As Boolean

        For lp As Integer = 0 To rowText.Length - 1
            ' The last character always closes the current word, so a trailing word needs no space
            ' after it.
            takeNextWord = If(lp = rowText.Length - 1, True, False) ' last word condition

            If quoteStarted Then
                If rowText(lp) = """"c Then
                    takeNextWord = True  ' expect to clear the last character
                    quoteStarted = Not quoteStarted
                Else
                    qString &= rowText(lp) 'Gather all chars 
                End If
            Else
                ' A quote also ends the word in progress, so ab"cd yields ab and then cd.
                If rowText(lp) = """"c Then
                    takeNextWord = True
                    quoteStarted = Not quoteStarted
                ElseIf rowText(lp) = " "c Then
                    takeNextWord = True 'End of one word here
                Else
                    qString &= rowText(lp) 'Gather all chars 
                End If
            End If

            If takeNextWord And qString.Trim.Length > 0 Then
                ' The array grows by one slot for each word kept.
                ReDim Preserve retWords(retValue)
                retWords(retValue) = qString.Trim

                retValue += 1
                qString = String.Empty
            End If
        Next

        AppContext.Log.LogMessage(2, StringTable.GetString(1423575326), rowText, String.Join(StringTable.GetString(1423575273), retWords))

        Return retWords
    End Function

    ''' <summary>
    ''' Matches RequestCoordinates, which ProcessDocument passes to ExtractPDFCoords.
    ''' </summary>
    Private Delegate Function CoordinateCallback(ByVal progressText As String, ByVal currentPage As Integer, ByVal totalPages As Integer) As Integer

    ''' <summary>
    ''' cancel is ByRef so a listener can set it to True and stop the extraction.
    ''' </summary>
    Public Delegate Sub ProgressHandler(ByVal percent As Integer, ByRef cancel As Boolean)
End Class
