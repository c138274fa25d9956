Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Public NotInheritable Class ImageConverter

    ''' <summary>
    ''' What a conversion gives: a thumbnail (Small), or the whole image as it is stored (Large, and
    ''' Bitmap for an Image object to work on).
    ''' </summary>
    Friend Enum OutputFormat
        Small
        Large
        Bitmap
    End Enum

    ''' <summary>
    ''' The edge of a Small conversion, the largest thumbnail size of ImageUtilities.
    ''' </summary>
    Private Const SmallEdge As Integer = 120

    Partial Private NotInheritable Class ConversionWorker

        ''' <summary>
        ''' Takes the image data of the next conversion; False when there is none.
        ''' </summary>
        Friend Function InitWrapper(ByVal data() As Byte, ByVal length As Integer) As Boolean
            SyncLock syncRoot
                inputData = data
                inputLength = length
                resultImage = Nothing
                lastError = String.Empty
            End SyncLock
            Return data IsNot Nothing AndAlso length > 0
        End Function

        Friend Sub SetSmallOrLarge(ByVal format As OutputFormat)
            requestedFormat = format
        End Sub

        ''' <summary>
        ''' Converts the data on the worker thread and waits for the image; Nothing when the data is
        ''' no image.
        ''' </summary>
        Friend Function getImage() As Image
            SyncLock syncRoot
                sizeMode = requestedFormat
                pendingRequest += 1
                hasWork = True
                Monitor.PulseAll(syncRoot)
                While hasWork AndAlso Not disposed
                    Monitor.Wait(syncRoot)
                End While
                If lastError.Length > 0 Then ImageConverter.log.LogMessage(1, "Image conversion: {0}", lastError)
                Return resultImage
            End SyncLock
        End Function

        Friend Sub StopThread()
            Dispose()
        End Sub

        Private Sub RunWorkerThread()
            workerThreadId = Thread.CurrentThread.ManagedThreadId
            SyncLock syncRoot
                While Not disposed
                    If hasWork Then
                        ConvertData()
                        hasWork = False
                        Monitor.PulseAll(syncRoot)
                    End If
                    Monitor.Wait(syncRoot, 100)
                End While
            End SyncLock
        End Sub

        ''' <summary>
        ''' The native converter (RsAxWrapperC.ocx) reads the archive's page data; where it is
        ''' missing, System.Drawing reads the image formats it knows.
        ''' </summary>
        Private Sub ConvertData()
            Dim data() As Byte = inputData
            Dim handle As GCHandle = GCHandle.Alloc(inputData, GCHandleType.Pinned)
            Try
                Dim result As IntPtr = IntPtr.Zero
                Dim imageType As Short
                If ConverImg(handle.AddrOfPinnedObject(), inputLength, result, outputLength, imageType) AndAlso result <> IntPtr.Zero Then
                    outputData = New Byte(outputLength - 1) {}
                    Marshal.Copy(GlobalLock(result), outputData, 0, outputLength)
                    GlobalUnlock(result)
                    data = outputData
                End If
            Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Finally
                handle.Free()
            End Try
            Try
                ' The whole image keeps its own format and pixel format (a one-bit TIFF stays one).
                ' Its stream stays open, as GDI+ reads from it for the lifetime of the image.
                Dim source As Image = Image.FromStream(New MemoryStream(data, 0, If(data Is inputData, inputLength, data.Length)))
                If sizeMode = OutputFormat.Small Then
                    resultImage = ImageTools.ImageResizer.ResizeImage(New Bitmap(source), SmallEdge, SmallEdge, Drawing2D.InterpolationMode.HighQualityBicubic)
                    source.Dispose()
                Else
                    resultImage = source
                End If
            Catch ex As ArgumentException
                lastError = ex.Message
                resultImage = Nothing
            End Try
        End Sub

        Private Sub Dispose(ByVal disposing As Boolean)
            SyncLock syncRoot
                If Not disposed Then
                    disposed = True
                    Monitor.PulseAll(syncRoot)
                End If
            End SyncLock
        End Sub

    End Class

End Class
