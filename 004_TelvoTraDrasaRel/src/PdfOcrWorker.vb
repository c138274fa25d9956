Imports System.ComponentModel
Imports System.IO
Imports TelvoTra.hk

Partial Friend NotInheritable Class PdfOcrWorker

    ''' <summary>
    ''' Reads the text of the PDF document strFile page by page, through the PDF engine, into a
    ''' PDFContent, and saves that beside the document, compressed, under the extension .ftr. The
    ''' engine gives a page's text, not where its words lie, so each word gets its page's box.
    ''' Cancel stops the reading after the current page, and nothing is saved then. Failures are
    ''' logged.
    ''' </summary>
    Public Sub Import(ByVal strFile As String)
        Dim objEngine As New DocumentHandle(String.Empty)
        Dim intHandle As Integer = 0
        SyncLock Lock
            m_blnStopThreads = False
            asyncOp = AsyncOperationManager.CreateOperation(Nothing)
            Try
                intHandle = objEngine.OpenDocument(strFile, String.Empty)
                If intHandle = 0 Then
                    Throw New IOException(objEngine.XFRGetLastError())
                End If
                Dim intPages As Integer = objEngine.GetPageCount(intHandle)
                m_objPDFContent = New PDFContent()
                m_objProgressTracker.Maximum = intPages
                For intPage As Integer = 1 To intPages
                    If m_blnStopThreads Then
                        Exit For
                    End If
                    For Each strWord As String In objEngine.GetPageText(intHandle, intPage, 4).Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                        m_objAnalysisContext.AddWord(strWord, 0, 0, objEngine.dvm(intHandle, intPage), objEngine.dvl(intHandle, intPage))
                    Next
                    m_objPDFContent.AddPage(m_objAnalysisContext.TakePageText())
                    m_objProgressTracker.ProgressStep()
                    asyncOp.Post(progressChanged, New Integer() {intPage, intPages})
                Next
                If Not m_blnStopThreads Then
                    m_strSuccessfulHighlightedFTR = Path.ChangeExtension(strFile, "ftr")
                    m_objPDFContent.SaveToFile(m_strSuccessfulHighlightedFTR, True)
                End If
            Catch ex As Exception
                m_objRsLogger.LogMessage(1, "Import of {0} failed: {1}", strFile, ex)
            Finally
                objEngine.CloseDocument(intHandle)
                asyncOp.PostOperationCompleted(operationCompleted, m_strSuccessfulHighlightedFTR)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stops a running Import after the page it reads.
    ''' </summary>
    Public Sub Cancel()
        m_blnStopThreads = True
    End Sub

    Private Sub OnProgressChanged(ByVal state As Object)
        Dim intValues() As Integer = DirectCast(state, Integer())
        If m_delProgressChanged IsNot Nothing Then
            m_delProgressChanged(intValues(0), intValues(1))
        End If
    End Sub

    Private Sub OnOperationCompleted(ByVal state As Object)
        m_objRsLogger.LogMessage(2, "Import done: {0}", state)
    End Sub

End Class
