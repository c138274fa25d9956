' Adds translucent highlight rectangles to PDF pages wherever search terms occur, using per-page
' word positions held in a PDFContent, and can also collect those positions by running a native
' extractor from rsocr.dll. Search text is split into terms by MSOSearchKey. HighlightToFile then
' opens the PDF in the shared DocumentHandle, ApplyHighlights draws on each matching page, and the
' result is saved beside the input and swapped in. During native extraction, each page callback
' goes through RaiseProgress, which uses an AsyncOperation created in RunHighlight to run
' OnPageExtracted on the caller's context, adding the page and raising Progress. The highlighting
' methods return 0 on success and -2 on failure.
Imports TelvoTra.FTR

Friend Class PdfHighlighter

    Private archive As TelvoTra.Archive
    ''' <summary>
    ''' One handle serves every HighlightToFile call, and each call re-initializes it with its
    ''' target file, so each call replaces the document it holds.
    ''' </summary>
    Private extractor As hk.DocumentHandle
    Private stopRequested As Boolean = False

    Private mainThreadId As Integer = 0

    Private blockParser As TextBlockParser

#Region " Manage async thread is working. "

    ''' <summary>
    ''' RunHighlight replaces this with a new object at the start of each run, and OnPageExtracted
    ''' fills it page by page; HighlightDocument reads it afterwards.
    ''' </summary>
    Private ExtractPDFContentObj As TelvoTra.FTR.PDFContent

    ''' <summary>
    ''' Arguments are passed by position, so RaiseProgress receives the second as width and the
    ''' third as BytesReceived, and OnPageExtracted reads them as the zero-based page index and the
    ''' page total.
    ''' </summary>
    Private Delegate Function CoordinateCallback(ByVal filename As String, ByVal BytesReceived As Integer, ByVal width As Integer) As Integer

#Region " Import function from rsocr.dll "
    ''' <summary>
    ''' Strings are marshaled as ANSI. If RunHighlight's call returns anything but 0, the collected
    ''' pages are not saved.
    ''' </summary>
    Private Declare Ansi Function ExtractPDFCoords Lib "rsocr.dll" (ByVal filename As String, ByVal cb As CoordinateCallback) As Integer

    Private Declare Ansi Function FTRHighlightPDF Lib "rsocr.dll" (ByVal filename As String, ByVal callback As Object, ByVal StartCount As Integer, ByVal StopCount As Integer) As Integer

    Private Declare Ansi Sub LogFile Lib "rsocr.dll" (ByVal filename As String)
#End Region

#End Region

    Private aOperation As System.ComponentModel.AsyncOperation
    Private aEventCallback As System.Threading.SendOrPostCallback = AddressOf OnPageExtracted

    ''' <summary>
    ''' If initialization throws, the exception is only logged and the instance is still created;
    ''' HighlightToFile then checks extractor before use.
    ''' </summary>
    Sub New(ByVal a As TelvoTra.Archive)

        Try
            Me.archive = a
            InitializeExtractor()
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342520295), ex.ToString)
        End Try


    End Sub


    ''' <summary>
    ''' A handler may set cancel to True; RaiseProgress passes that back to the native extractor as
    ''' -2.
    ''' </summary>
    Public Delegate Sub ProgressCallback(ByVal percent As Integer, ByRef cancel As Boolean)

    Public Event Progress As ProgressCallback

    ''' <summary>
    ''' Builds the document handle from a path under the archive's working directory and requires
    ''' XFRInit to return exactly 1; any other result throws, which the constructor catches. The
    ''' assembly directory is read only for logging, so a failure there is logged and initialization
    ''' goes on.
    ''' </summary>
    Private Sub InitializeExtractor()
        Dim dg As String = String.Empty
        Try
            dg = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342520045), ex.ToString)
        End Try

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342518948), System.IO.Path.Combine(archive.WorkingDirectory, StringResources.DecodeString(1342519961)))
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342519943), dg)

        extractor = New hk.DocumentHandle( _
           System.IO.Path.Combine(archive.WorkingDirectory, StringResources.DecodeString(1342519961)))
        If extractor.XFRInit(StringResources.DecodeString(1342520169)) <> 1 Then
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342520137))
            Throw New System.SystemException(StringResources.DecodeString(1342520110))
        End If
        extractor.XFRSetExtOCRReg(5, StringResources.DecodeString(1342520310))
        extractor.XFRSetExtOCRReg(6, StringResources.DecodeString(1342520310))
    End Sub

    ''' <summary>
    ''' Draws highlight boxes from the positions in pcntObj rather than by searching odb's text. PDF
    ''' page i (1-based) is paired with element i-1 of the content list, so the two page counts must
    ''' match, or -2 is returned before anything is drawn. A failed setup step also returns -2,
    ''' possibly after earlier pages were already drawn. The method returns 0 once every page is
    ''' processed.
    ''' </summary>
    Public Shared Function ApplyHighlights(ByVal odb As hk.DocumentHandle, _
               ByVal words As List(Of String), _
               ByVal pcntObj As TelvoTra.FTR.PDFContent) As Integer

        Dim count As Integer = odb.XFRGetPageCount

        If pcntObj.GetPageContent().Count <> count Then
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342519154), pcntObj.GetPageContent().Count, count)
            Return -2
        End If

        ' A zero result here aborts before any page is changed.
        If odb.XFRGetSearchIterator(1) = 0 Then
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342519099))
            Return -2
        End If

        For index As Integer = 1 To count
            Dim pcnt As TelvoTra.FTR.OCRContent = pcntObj.GetPageContent()(index - 1)

            Dim matches As New Collections.Generic.List(Of Rectangle)

            ' Each term is located separately and all rectangles are pooled, so a term found twice
            ' yields two boxes. With an empty list, the joined and trimmed text is searched once
            ' as a single string.
            If words.Count > 0 Then
                For i As Integer = 0 To words.Count - 1
                    matches.AddRange(pcnt.FindRectangles(words(i)))
                Next
            Else
                matches = pcnt.FindRectangles(String.Join(StringResources.DecodeString(1342540520), words.ToArray).Trim)
            End If

            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342519049), index, matches.Count, pcnt.GetWords.Count)

            If AppLogger.Logger.LogLevel > 2 Then
                For r As Integer = 0 To matches.Count - 1
                    AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342519242), r, matches(r).ToString)
                Next
            End If

            ' Pages without matches are left untouched; only matching pages get the page, font and
            ' brush setup.
            If matches.Count > 0 Then
                If odb.XFRSetCurrentPage(index) = 0 Then
                    AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342519230))
                    Return -2
                End If

                If odb.XFRNewPDFPage = 0 Then
                    AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342519170))
                    Return -2
                End If

                ' The font name is made distinct per page by appending the page number, so page 3
                ' ends in "3".
                Dim fontId As Integer = odb.XFRNewFont(StringResources.DecodeString(1342523497) & index.ToString)
                If fontId = 0 Then
                    AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342523485))
                    Return -2
                End If

                Dim brushId As Integer = odb.XFRNewBrush
                If brushId = 0 Then
                    AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342523411))
                    Return -2
                End If

                If odb.XFRSelectBrush(brushId) = 0 Then
                    AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342523646))
                    Return -2
                End If

                ' Brush setup failures abort the whole document, not just this page.
                If odb.XFRSetBrush(1, 1, 0) = 0 Then
                    AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342523587))
                    Return -2
                End If

                If odb.XFRSetBrushFillAlpha(60) = 0 Then
                    AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342523538))
                    Return -2
                End If

                ' A failed rectangle is only logged, so the remaining boxes on the page are still
                ' drawn.
                For Each rect As Rectangle In matches
                    If odb.XFRDrawRectangle(rect.Left, rect.Top, rect.Width, rect.Height, 1) = 0 Then
                        AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342523771))
                    End If
                Next

                If odb.XFRSelectFont(fontId) = 0 Then
                    AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342523696))
                    Return -2
                End If

                ' This failure is also only logged, and the loop moves on to the next page.
                If odb.XFRPDFPutTextOnFontBrush(fontId, 0) = 0 Then
                    AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342523671))
                End If
            End If
        Next
        Return 0
    End Function


    ''' <summary>
    ''' Opens filename in the shared handle, applies the highlights and writes the result back to
    ''' the same path. It returns 0 on success and -2 on any failure or caught exception; failures
    ''' before the save leave the existing file unchanged.
    ''' </summary>
    Public Function HighlightToFile(ByVal filename As String, ByVal words As List(Of String), ByVal pcntObj As TelvoTra.FTR.PDFContent) As Integer

        Dim st_Rtn As Integer = -2

        Dim sw As Stopwatch = Stopwatch.StartNew
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342523880), filename, String.Join(StringResources.DecodeString(1342540520), words.ToArray))

        Try

            ' extractor is Nothing only if construction failed before the handle was created.
            If extractor Is Nothing Then
                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342523824))
                Return -2
            End If

            ' This two-argument XFRInit opens the PDF to be changed; any result other than 1
            ' counts as failure, and the handle's last error is logged.
            If extractor.XFRInit(filename, String.Empty) <> 1 Then
                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342523800), extractor.XFRGetLastError)
                Return -2
            End If

            If ApplyHighlights(extractor, words, pcntObj) <> 0 Then Return -2

            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342523984))

            ' The existing file is replaced only once the new one is saved beside it, so a failed
            ' save keeps it.
            Dim savePath As String = IO.Path.Combine(IO.Path.GetDirectoryName(filename), IO.Path.GetRandomFileName())
            If extractor.XFRSavePDF(savePath) = 0 Then
                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342523953))
                Return -2
            End If

            ' The old file is deleted first because File.Move throws when the destination already
            ' exists.
            If IO.File.Exists(filename) Then
                IO.File.Delete(filename)
            End If
            IO.File.Move(savePath, filename)

            Return 0

        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342523923), ex)
        Finally
        End Try
        Return -2
    End Function


    ''' <summary>
    ''' filecontent must be a Byte array that PDFContent.FromStream can read. Any other type makes
    ''' DirectCast throw, which is caught and gives -2. The parsed content is then applied to the
    ''' PDF at filename.
    ''' </summary>
    Public Function HighlightPdfBytes(ByVal filename As String, ByVal words As List(Of String), ByVal filecontent As Object) As Integer

        Dim st_Rtn As Integer = -2
        Dim ms As IO.MemoryStream = Nothing
        Try
            Dim sw As Stopwatch = Stopwatch.StartNew

            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342524155))

            ms = New IO.MemoryStream(DirectCast(filecontent, Byte()))
            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342524124), ms.Length, sw.ElapsedMilliseconds)
            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342524075))

            Dim pcnt As PDFContent = PDFContent.FromStream(ms, True)
            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342524035), sw.ElapsedMilliseconds)

            st_Rtn = HighlightToFile(filename, words, pcnt)

        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342524262), ex)
        Finally
            ' The stream is closed on both paths; HighlightToFile has already finished with the
            ' content by then.
            If Not ms Is Nothing Then
                ms.Close()
                ms.Dispose()
            End If
        End Try

        Return st_Rtn
    End Function

    ''' <summary>
    ''' Splits the raw search text with MSOSearchKey, so quoted phrases stay whole.
    ''' </summary>
    Public Function HighlightTerms(ByVal filename As String, ByVal words As String, ByVal pcntObj As TelvoTra.FTR.PDFContent) As Integer
        Dim wlst As New List(Of String)
        wlst.AddRange(MSOSearchKey(words))
        Return HighlightToFile(filename, wlst, pcntObj)
    End Function

    Public Function HighlightTermBytes(ByVal filename As String, ByVal words As String, ByVal filecontent As Object) As Integer
        Dim wlst As New List(Of String)
        wlst.AddRange(MSOSearchKey(words))
        Return HighlightPdfBytes(filename, wlst, filecontent)
    End Function

    ''' <summary>
    ''' Builds plain text from stored page content: each page's text followed by a formatted marker
    ''' line that carries the 1-based page number. Errors are not caught here and reach the caller.
    ''' </summary>
    Public Function ExtractTextFromBytes(ByVal filecontent As Object) As String
        Dim sb As New Text.StringBuilder

        Dim pg As Integer = 0
        Using ipcnt As IO.MemoryStream = New IO.MemoryStream(DirectCast(filecontent, Byte()))
            Dim pcnt As TelvoTra.FTR.PDFContent = TelvoTra.FTR.PDFContent.FromStream(ipcnt, True)

            For Each p As TelvoTra.FTR.OCRContent In pcnt.GetPageContent
                pg += 1
                sb.AppendLine(p.GetText)
                sb.AppendFormat(StringResources.DecodeString(1342524209), pg)
                sb.AppendLine()
            Next
            ipcnt.Close()
        End Using

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Runs through aOperation's synchronization context, so Progress handlers execute there rather
    ''' than on the native callback's thread. The args array is shared with RaiseProgress, and
    ''' writing cancel back into slot 3 is how a handler's answer gets back, because Send waits for
    ''' this method to finish.
    ''' </summary>
    Private Sub OnPageExtracted(ByVal args As Object)

        Dim arguments As Object() = CType(args, Object())
        Dim outfile As String = arguments(0).ToString
        Dim pgindex As Integer = CInt(arguments(1))
        Dim pgstoped As Integer = CInt(arguments(2))
        Dim cancel As Boolean = CBool(arguments(3))

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342524392), pgindex + 1, pgstoped, Threading.Thread.CurrentThread.ManagedThreadId.ToString)

        ' Pages are appended in the order the callbacks arrive. A page total of 0 makes the
        ' division below infinite, and CInt then throws OverflowException.
        ExtractPDFContentObj.AddPage(outfile)
        ' Percent is pgindex + 1 divided by pgstoped, using floating-point division and then CInt
        ' rounding. For example, 1 of 3 gives 33.33, which becomes 33, and 2 of 4 gives 50.
        RaiseEvent Progress(CInt(100 * ((pgindex + 1) / pgstoped)), cancel)
        arguments(3) = cancel

    End Sub

    ''' <summary>
    ''' Called by the native extractor for each page. Send is synchronous, so when it returns,
    ''' OnPageExtracted has run and the handlers' cancel flag sits in state(3). The method returns
    ''' -2 to ask the extractor to stop and 0 to continue. aOperation must already be set, which
    ''' RunHighlight does just before starting the extractor.
    ''' </summary>
    Friend Function RaiseProgress(ByVal filename As String, ByVal width As Integer, ByVal BytesReceived As Integer) As Integer
        Dim rtn As Integer = 0
        Dim cancel As Boolean = False
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342524348))

        Dim state As Object() = New Object() {filename, width, BytesReceived, cancel}
        aOperation.SynchronizationContext.Send(aEventCallback, state)
        cancel = CBool(state(3))

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342524335))

        If cancel Then rtn = -2

        Return rtn
    End Function

    ''' <summary>
    ''' Collects page content for infilename through the native extractor and saves the collected
    ''' pages to outfile only when the extractor returns 0. It returns the extractor's code, or -2
    ''' if an exception is thrown.
    ''' </summary>
    Friend Function RunHighlight(ByVal infilename As String, ByVal outfile As String) As Integer
        Dim rtn As Integer = -2

        Dim sw As Stopwatch = Stopwatch.StartNew

        ExtractPDFContentObj = New TelvoTra.FTR.PDFContent

        Try
            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342524296), infilename, Threading.Thread.CurrentThread.ManagedThreadId)

            mainThreadId = Threading.Thread.CurrentThread.ManagedThreadId

            blockParser.SetCancelled(False)

            stopRequested = False

            ' Native logging is pointed at the same log file only when logging is enabled.
            If AppLogger.Logger.LogLevel > 0 Then LogFile(AppLogger.Logger.LogFile)

            ' CreateOperation captures the current SynchronizationContext, or a default one when
            ' the thread has none; with the default, Send runs the callback directly on the
            ' calling thread.
            aOperation = System.ComponentModel.AsyncOperationManager.CreateOperation(Nothing)
            rtn = ExtractPDFCoords(infilename, AddressOf RaiseProgress)

            If rtn = 0 Then ExtractPDFContentObj.SaveFile(outfile, True)
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342524483), ex)
        Finally
            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342524436), infilename, sw.ElapsedMilliseconds, Threading.Thread.CurrentThread.ManagedThreadId)
        End Try

        Return rtn

    End Function

    ''' <summary>
    ''' Runs extraction first, then highlighting over the pages just collected in
    ''' ExtractPDFContentObj. The second step runs only when the first returns 0.
    ''' </summary>
    Friend Function HighlightDocument(ByVal infilename As String, ByVal words As String, ByVal outfile As String) As Integer

        Dim rtn As Integer = RunHighlight(infilename, words)
        If rtn = 0 Then rtn = HighlightTerms(infilename, outfile, ExtractPDFContentObj)
        Return rtn

    End Function

    ''' <summary>
    ''' Takes the file name without its extension, which must be at least 33 characters long, and
    ''' parses everything from index 33 on as an integer. A name that is too short returns -1. When
    ''' parsing fails, TryParse sets dc_val to 0, so 0 is returned. For example, a 33-character name
    ''' leaves an empty suffix and yields 0, while a 35-character name ending in "12" yields 12.
    ''' </summary>
    Private Function GetArchiveDocumentIDFromFilename(ByVal filename As String) As Integer
        Dim dc_val As Integer = -1

        Dim rfilename As String = IO.Path.GetFileNameWithoutExtension(filename)
        If rfilename.Length < 33 Then
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342524631), rfilename)
            Return dc_val
        End If

        Dim pages As String = rfilename.Substring(33)
        If Int32.TryParse(pages, dc_val) = False Then
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342524631), rfilename)
        End If
        Return dc_val
    End Function

    ''' <summary>
    ''' Splits search text into terms. Outside quotes, spaces separate terms; a quote mark toggles
    ''' quoted mode and ends the current term; text inside quotes keeps its spaces. Terms are
    ''' trimmed and empty ones dropped, so alpha "big cat" dog gives alpha, big cat and dog. An
    ''' unclosed quote collects the rest of the text as one term, and empty input gives an empty
    ''' array.
    ''' </summary>
    Private Function MSOSearchKey(ByVal frmVal As String) As String()
        Dim nullCount As Integer = 0
        Dim wd As String() = New String() {}

        Dim inQuo As Boolean = False
        Dim wd_core As String = String.Empty

        For i As Integer = 0 To frmVal.Length - 1
            ' The last character always flushes, so a trailing term with no space after it is
            ' kept.
            Dim needClean As Boolean = (i = frmVal.Length - 1)

            Dim c As Char = frmVal.Chars(i)
            If c = """"c Then
                needClean = True
                inQuo = Not inQuo
            ElseIf inQuo Then
                wd_core &= c
            ElseIf c = " "c Then
                needClean = True
            Else
                wd_core &= c
            End If

            If needClean And wd_core.Trim.Length > 0 Then
                ' The array grows by one slot per term; nullCount is the number of terms stored so
                ' far.
                ReDim Preserve wd(nullCount)
                wd(nullCount) = wd_core.Trim
                nullCount += 1
                wd_core = String.Empty
            End If
        Next

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342540166), frmVal, String.Join(StringResources.DecodeString(1342540373), wd))

        Return wd
    End Function


End Class
