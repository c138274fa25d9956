Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Threading

Partial Public NotInheritable Class ImageTools

    ''' <summary>
    ''' How a page image is scaled to a thumbnail: Deep at the best interpolation, Standard at the
    ''' default one.
    ''' </summary>
    Public Enum ScaleMode
        Standard
        Deep
    End Enum

    Partial Private NotInheritable Class SkewDetector

        ''' <summary>
        ''' The skew of the text lines in degrees, found by a Hough transform over the lower edges of
        ''' dark pixels: every angle of the range votes for the distance of each edge pixel, and the
        ''' angles of the twenty strongest lines are averaged.
        ''' </summary>
        Public Function GetSkewAngle() As Double
            Dim width As Integer = source.Width
            Dim height As Integer = source.Height
            sinTable = New Double(steps - 1) {}
            cosTable = New Double(steps - 1) {}
            For i As Integer = 0 To steps - 1
                Dim angle As Double = (alphaStart + i * alphaStep) * Math.PI / 180.0
                sinTable(i) = Math.Sin(angle)
                cosTable(i) = Math.Cos(angle)
            Next
            distanceMin = -Math.Max(width, height)
            distanceCount = CInt(2 * (width + height) / distanceStep)
            accumulator = New Integer(distanceCount * steps - 1) {}

            Dim dark(width - 1, height - 1) As Boolean
            For y As Integer = 0 To height - 1
                For x As Integer = 0 To width - 1
                    dark(x, y) = source.GetPixel(x, y).GetBrightness() < 0.55F
                Next
            Next
            For y As Integer = 1 To height - 2
                For x As Integer = 1 To width - 2
                    If dark(x, y) AndAlso Not dark(x, y + 1) Then
                        For i As Integer = 0 To steps - 1
                            Dim distance As Double = y * cosTable(i) - x * sinTable(i)
                            Dim index As Integer = CInt((distance - distanceMin) / distanceStep)
                            If index >= 0 AndAlso index < distanceCount Then accumulator(index * steps + i) += 1
                        Next
                    End If
                Next
            Next

            Dim best As New List(Of LineCandidate)
            For index As Integer = 0 To accumulator.Length - 1
                If accumulator(index) > 0 AndAlso (best.Count < 20 OrElse accumulator(index) > best(best.Count - 1).Score) Then
                    Dim line As New LineCandidate
                    line.Score = accumulator(index)
                    line.StartIndex = index \ steps
                    line.EndIndex = index Mod steps
                    line.Skew = alphaStart + line.EndIndex * alphaStep
                    best.Add(line)
                    best.Sort(Function(a, b) b.Score.CompareTo(a.Score))
                    If best.Count > 20 Then best.RemoveAt(20)
                End If
            Next
            If best.Count = 0 Then Return 0
            Dim sum As Double = 0
            For Each line As LineCandidate In best
                sum += line.Skew
            Next
            Return sum / best.Count
        End Function

        Private Sub Dispose(ByVal disposing As Boolean)
            If Not disposedValue Then
                If disposing AndAlso source IsNot Nothing Then source.Dispose()
                disposedValue = True
            End If
        End Sub
    End Class

    Partial Public NotInheritable Class MultiPageTiffWriter
        Private Sub Dispose(ByVal disposing As Boolean)
            If Not disposedValue Then
                If disposing AndAlso image IsNot Nothing Then image.Dispose()
                disposedValue = True
            End If
        End Sub
    End Class

    Partial Public NotInheritable Class ConversionController

        ''' <summary>
        ''' A controller keeps the file it renders as state, so setting the file and rendering it run
        ''' under this lock, shared by all controllers.
        ''' </summary>
        Friend Shared ReadOnly Lock As New Object

        Private Shared ReadOnly thumbsLock As New Object
        Private maxThreads As Integer = 1
        Private scaling As ScaleMode = ScaleMode.Standard
        Private currentFile As String

        Friend Shared Function GetThumbsLock() As Object
            Return thumbsLock
        End Function

        Private Sub Initialize(ByVal processing As ProcessingMode)
            Me.mode = processing
            Me.session = New ImageSession(String.Empty, String.Empty, processing)
        End Sub

        Public Sub SetMaxThreads(ByVal count As Integer)
            maxThreads = Math.Max(1, count)
        End Sub

        Public Sub SetScaleMode(ByVal value As ScaleMode)
            scaling = value
        End Sub

        ''' <summary>
        ''' The image file that the next GetThumbnail renders.
        ''' </summary>
        Public Sub SetFile(ByVal fileName As String)
            currentFile = fileName
        End Sub

        ''' <summary>
        ''' The stored thumbnails of a page come as an image file too.
        ''' </summary>
        Public Sub ConnectDB(ByVal fileName As String)
            SetFile(fileName)
        End Sub

        Public Sub DisconnectDB()
            SetFile(Nothing)
        End Sub

        Public Function GetThumb(ByVal size As Size, ByVal format As ImageFormat2) As Image
            Return GetThumbnail(size, format)
        End Function

        ''' <summary>
        ''' The file's image at its own size; Nothing when there is no file or it is no image.
        ''' </summary>
        Public Function GetThumbnail(ByVal format As ImageFormat2) As Image
            Return GetThumbnail(Size.Empty, format)
        End Function

        ''' <summary>
        ''' The file's image fitted into size, its proportions kept (an empty size keeps its own).
        ''' Fastest scales at the lowest interpolation, any other format at the scale mode's.
        ''' </summary>
        Public Function GetThumbnail(ByVal size As Size, ByVal format As ImageFormat2) As Image
            If String.IsNullOrEmpty(currentFile) OrElse Not File.Exists(currentFile) Then Return Nothing
            isBusy = True
            Try
                Using source As Image = Image.FromStream(New MemoryStream(File.ReadAllBytes(currentFile)))
                    If size.IsEmpty Then Return New Bitmap(source)
                    Dim interpolation As InterpolationMode = InterpolationMode.Default
                    If format = ImageFormat2.Fastest Then
                        interpolation = InterpolationMode.NearestNeighbor
                    ElseIf scaling = ScaleMode.Deep Then
                        interpolation = InterpolationMode.HighQualityBicubic
                    End If
                    Using copy As New Bitmap(source)
                        Return ImageResizer.ResizeImage(copy, size.Width, size.Height, interpolation)
                    End Using
                End Using
            Catch ex As ArgumentException
                AppContext.Log.LogMessage(1, "No image in {0}: {1}", currentFile, ex.Message)
                Return Nothing
            Finally
                isBusy = False
            End Try
        End Function

        Public Function GetThumbnail(ByVal output As Stream, ByVal format As ImageFormat2) As Boolean
            Return GetThumbnail(output, Size.Empty, format)
        End Function

        ''' <summary>
        ''' Writes the image into output: as JPEG or BMP when asked for, else as PNG. False when there
        ''' is no image.
        ''' </summary>
        Public Function GetThumbnail(ByVal output As Stream, ByVal size As Size, ByVal format As ImageFormat2) As Boolean
            Using img As Image = GetThumbnail(size, format)
                If img Is Nothing Then Return False
                Select Case format
                    Case ImageFormat2.Jpeg
                        img.Save(output, ImageFormat.Jpeg)
                    Case ImageFormat2.Bmp
                        img.Save(output, ImageFormat.Bmp)
                    Case Else
                        img.Save(output, ImageFormat.Png)
                End Select
            End Using
            Return True
        End Function

        Partial Friend NotInheritable Class ImageSession

            ''' <summary>
            ''' The worker of a threaded session: it converts the image data handed to it
            ''' (sourceData) into the session's image, and ends when the session is disposed.
            ''' </summary>
            Private Sub ProcessQueue()
                threadName = Thread.CurrentThread.ManagedThreadId.ToString()
                SyncLock syncRoot
                    While Not disposedValue
                        If busy Then
                            Try
                                image = Image.FromStream(New MemoryStream(sourceData, 0, sourceSize))
                                pageCount = image.GetFrameCount(FrameDimension.Page)
                                lastError = String.Empty
                            Catch ex As ArgumentException
                                lastError = ex.Message
                            End Try
                            busy = False
                            Monitor.PulseAll(syncRoot)
                        End If
                        Monitor.Wait(syncRoot, 100)
                    End While
                End SyncLock
            End Sub

            Private Sub Dispose(ByVal disposing As Boolean)
                SyncLock syncRoot
                    If Not disposedValue Then
                        If disposing AndAlso image IsNot Nothing Then image.Dispose()
                        disposedValue = True
                        Monitor.PulseAll(syncRoot)
                    End If
                End SyncLock
            End Sub
        End Class
    End Class

End Class
