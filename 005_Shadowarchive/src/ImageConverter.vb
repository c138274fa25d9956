' Turns image bytes into an Image or an image file through a ConversionWorker, which owns its own
' single-threaded-apartment thread. The converter builds one worker in its constructor and reuses
' it for every call. getGsW falls back to a temporary worker only when that field is Nothing, and
' callers dispose such a temporary after a reference comparison. Each conversion feeds the bytes
' in with InitWrapper, picks the output size, then fetches the image. Shutdown stops the shared
' worker's thread.
Imports System.Runtime.InteropServices
Imports System.Threading


Partial Public NotInheritable Class ImageConverter


    ''' <summary>
    ''' Shared by the converter and its nested worker class, which logs through ImageConverter.log.
    ''' </summary>
    Private Shared log As DiagnosticLogger = New DiagnosticLogger(StringTable.GetString(1423653636), DatabasePaths.LogPath)
#Region "Private member"
    Private gsThread, gsExtractionEngine As Object
    Private gsThreadMId As Integer
    Private aplicatieFilesPath As String
    Private gsResult As Integer
    Private worker As ConversionWorker
#End Region

    Private Declare Auto Function ConverImg Lib "RsAxWrapperC.ocx" Alias "ConvertImg" (ByVal imgData As IntPtr, ByVal imgDataLength As Int32, _
        ByRef smallImgData As IntPtr, ByRef smallImgDataLength As Int32, ByRef imgType As Short) As Boolean
    Private Declare Ansi Sub SetLogFile Lib "RsAxWrapperC.ocx" (ByVal logFileName As String)

    <DllImport("kernel32.dll", EntryPoint:="GlobalLock", ExactSpelling:=True)>
    Friend Shared Function GlobalLock(ByVal hMem As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GlobalUnlock", ExactSpelling:=True)>
    Friend Shared Function GlobalUnlock(ByVal hMem As IntPtr) As Boolean
    End Function

    Friend Sub New()
        worker = New ConversionWorker
    End Sub

    Friend Sub Shutdown()
        worker.StopThread()
    End Sub

    ''' <summary>
    ''' Returneaza gswrapper-ul sau un nou wrapper daca nu exista
    ''' </summary>
    Private Function getGsW() As ConversionWorker

        If worker Is Nothing Then
            getGsW = New ConversionWorker
        Else
            getGsW = worker
        End If
    End Function


    Friend Function ConvertToImage(ByVal document() As Byte, ByVal small_or_large_Image As OutputFormat) As Image

        ' Stays Nothing when InitWrapper rejects the input; a Nothing document throws at
        ' document.Length before any work is done.
        ConvertToImage = Nothing
        Dim gsp As ConversionWorker = getGsW()

        If gsp.InitWrapper(document, document.Length) Then
            gsp.SetSmallOrLarge(small_or_large_Image)
            ConvertToImage = gsp.getImage()
        End If

        ' Only a temporary worker is disposed; the shared one must stay alive for later calls.
        If Not gsp Is worker Then
            gsp.Dispose()
        End If
    End Function
    ''' <summary>
    ''' Converteste o imagine din baza de date intr-un fisier
    ''' </summary>
    Friend Function ConvertToFile(ByVal document() As Byte, ByVal fnOut As String) As Boolean
        Dim img As Image = Nothing
        Dim gsp As ConversionWorker = getGsW()
        Dim res As Boolean = False
        Try
            log.LogMessage(1, StringTable.GetString(1423653618), Thread.CurrentThread.ManagedThreadId)

            If gsp.InitWrapper(document, document.Length) Then
                ' File output always uses the large size, unlike ConvertToImage, where the caller
                ' chooses.
                gsp.SetSmallOrLarge(OutputFormat.Large)
                img = gsp.getImage()
                ' The inner Finally disposes the image even when Save throws; that exception then
                ' reaches the outer Catch, which logs it and leaves res False.
                Try
                    img.Save(fnOut)
                Finally
                    img.Dispose()
                End Try
                res = True
            End If

            If Not gsp Is worker Then
                gsp.Dispose()
            End If
        Catch ex As Exception
            log.LogMessage(1, StringTable.GetString(1423653588), ex)
        End Try

        Return res
    End Function

    Partial Private NotInheritable Class ConversionWorker
        Implements IDisposable

        Private inputData() As Byte
        Private inputLength As Integer
        Private outputData() As Byte
        Private outputLength As Integer
        Private resultImage As Image
        Private sizeMode As OutputFormat
        Private pendingRequest As Integer
        Private requestedFormat As OutputFormat
        Private lastError As String
        Private workerThreadId As Integer
        Private syncRoot As Object = New Object()
        Private hasWork As Boolean
        Private disposed As Boolean = False

        Friend Sub New()
            inputData = Nothing
            outputData = Nothing
            inputLength = 0
            outputLength = 0
            lastError = String.Empty
            sizeMode = OutputFormat.Small
            syncRoot = New Object()
            ' The apartment state has to be set before Start, since it cannot be changed once the
            ' thread runs; STA lets the thread host apartment-threaded COM objects.
            Dim workerThread As Thread = New Thread(AddressOf RunWorkerThread)
            workerThread.SetApartmentState(ApartmentState.STA)
            workerThread.Start()
            ' Spins until the new thread reports alive, so the constructor returns only after
            ' RunWorkerThread has started.
            Do
            Loop While Not workerThread.IsAlive
            ImageConverter.log.LogMessage(1, StringTable.GetString(1423653657), workerThread.ManagedThreadId)
        End Sub

        ''' <summary>
        ''' Runs the Dispose(Boolean) cleanup and then suppresses finalization, so the object is not
        ''' finalized again after explicit cleanup.
        ''' </summary>
        Friend Sub Dispose()
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' The interface member forwards to the Friend Dispose, so Using blocks and direct calls
        ''' run the same cleanup.
        ''' </summary>
        Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
            Me.Dispose()
        End Sub
    End Class

End Class
