' Provides image utilities: quarter-turn and arbitrary-angle rotation, automatic deskewing through
' SkewDetector, and an aspect-preserving resizer behind the IImageProcessor interface. The other
' nested types hold state for a conversion controller and its session, multi-page image writing,
' and conversion event data, plus interop declarations for native image routines and Win32 memory
' and GDI calls. ImageResizer expects a fixed order of calls: load a source with LoadBitmap or
' LoadFromFile, call ResizeTo or ResizeIntoRect, then read the output with GetResult or
' DrawResult. ImageSession can process its queue either on the caller's thread or on a dedicated
' STA thread that it starts itself.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Public NotInheritable Class ImageTools

    ''' <summary>
    ''' Native conversion entry point. Besides the Boolean return, it hands back the converted
    ''' buffer pointer, that buffer's byte size and a status code through the ByRef arguments.
    ''' </summary>
    <DllImport("RsAxWrapperC.ocx", EntryPoint:="ConvertImg", CharSet:=CharSet.Auto)>
    Private Shared Function ConvertImage(ByVal source As IntPtr, ByVal format As Integer, ByRef result As IntPtr, ByRef size As Integer, ByRef status As Short) As Boolean
    End Function

    ''' <summary>
    ''' Passes the log file name marshalled as an ANSI string, because of CharSet.Ansi, unlike the
    ''' Auto marshalling used by the other imports.
    ''' </summary>
    <DllImport("RsAxWrapperC.ocx", EntryPoint:="SetLogFile", CharSet:=CharSet.Ansi)>
    Private Shared Sub SetLogFile(ByVal fileName As String)
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Always returns a new image and never modifies the input. Select Case on a Single tests exact
    ''' equality, so only 90, 180 and 270 take the lossless RotateFlip path. Any other value,
    ''' including -90 or 450, goes through the drawn rotation. RotateFlip by 90 or 270 swaps width
    ''' and height, whereas the drawn path keeps the original canvas size.
    ''' </summary>
    Public Shared Function RotateImage(ByVal image As Image, ByVal amount As Single) As Image
        Dim format As ImageFormat = image.RawFormat
        Dim result As Image
        Select Case amount
            Case 90.0F
                ' Each branch clones first so that RotateFlip acts on the copy and not on the
                ' caller's image.
                result = CType(image.Clone(), Image)
                result.RotateFlip(RotateFlipType.Rotate90FlipNone)
            Case 180.0F
                result = CType(image.Clone(), Image)
                result.RotateFlip(RotateFlipType.Rotate180FlipNone)
            Case 270.0F
                result = CType(image.Clone(), Image)
                result.RotateFlip(RotateFlipType.Rotate270FlipNone)
            ' For an arbitrary angle the canvas keeps the source dimensions, so the rotated
            ' corners fall outside it and are clipped.
            Case Else
                result = CType(image.Clone(), Image)
                Using g As Graphics = Graphics.FromImage(result)
                    ' If any drawing step throws, the exception is dropped and the partly painted
                    ' clone is still returned.
                    Try
                        ' Fills the canvas with white first, so areas the rotated image no longer
                        ' covers show white rather than the clone's original pixels.
                        g.FillRectangle(Brushes.White, 0, 0, image.Width, image.Height)
                        ' GDI+ prepends these transforms, so each point is first shifted by minus
                        ' the centre, then rotated, then shifted back. The result is a rotation
                        ' about the image centre; for a 200×100 image the pivot is (100, 50).
                        g.TranslateTransform(image.Width / 2.0F, image.Height / 2.0F)
                        g.RotateTransform(amount)
                        g.TranslateTransform(-image.Width / 2.0F, -image.Height / 2.0F)
                        g.DrawImage(image, 0, 0, image.Width, image.Height)
                    Catch ex As Exception
                    End Try
                End Using
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Measures skew on a Bitmap copy of the input, logs it, and counter-rotates by that angle.
    ''' When the skew is exactly 0, the same instance is returned and not a copy, so callers cannot
    ''' assume they receive a new image.
    ''' </summary>
    Public Shared Function AutoRotateImage(ByVal image As Image) As Image
        Dim format As ImageFormat = image.RawFormat
        Dim skew As Double = 0
        ' The detector works on a fresh Bitmap copy, and the Using block disposes the detector
        ' once the angle has been read.
        Using detector As New SkewDetector(New Bitmap(image))
            skew = detector.GetSkewAngle()
        End Using
        AppContext.Log.LogMessage(2, String.Format(StringTable.GetString(1423674118), skew))
        ' Exact comparison: any non-zero value, however small, triggers a redraw.
        If skew <> 0 Then
            Dim rotated As Image = CType(image.Clone(), Image)
            Using g As Graphics = Graphics.FromImage(rotated)
                g.FillRectangle(Brushes.White, 0, 0, image.Width, image.Height)
                g.TranslateTransform(image.Width / 2.0F, image.Height / 2.0F)
                ' Rotates by the negated skew to straighten the page; a measured skew of 1.5
                ' rotates by -1.5 degrees.
                g.RotateTransform(Convert.ToSingle(-skew))
                g.TranslateTransform(-image.Width / 2.0F, -image.Height / 2.0F)
                g.DrawImage(image, 0, 0, image.Width, image.Height)
            End Using
            Return rotated
        End If
        Return image
    End Function

    ''' <summary>
    ''' Carries the bounds, size, dpi, angle and format of a conversion as public, freely writable
    ''' fields.
    ''' </summary>
    Public NotInheritable Class ConversionEventArgs
        Inherits EventArgs

        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
        Public Width As Integer
        Public Height As Integer
        Public Dpi As Integer
        Public Angle As Integer
        Public Format As ImageFormat2

        Friend Sub New(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer, ByVal width As Integer, ByVal height As Integer, ByVal dpi As Integer, ByVal angle As Integer, ByVal format As ImageFormat2)
            Me.Left = left
            Me.Top = top
            Me.Right = right
            Me.Bottom = bottom
            Me.Width = width
            Me.Height = height
            Me.Dpi = dpi
            Me.Angle = angle
            Me.Format = format
        End Sub

        ''' <summary>
        ''' Defaults every numeric field to 0 and the format to ImageFormat2.None.
        ''' </summary>
        Friend Sub New()
            Me.New(0, 0, 0, 0, 0, 0, 0, 0, ImageFormat2.None)
        End Sub
    End Class

    Partial Private NotInheritable Class SkewDetector
        Implements IDisposable

        ' Fields
        Private source As Bitmap
        ''' <summary>
        ''' Angle sweep parameters, set in the constructor.
        ''' </summary>
        Private alphaStart As Double
        Private alphaStep As Double
        Private steps As Integer
        Private sinTable As Double()
        Private cosTable As Double()
        ''' <summary>
        ''' distanceMin and distanceCount are not assigned in the constructor and therefore start at
        ''' 0.
        ''' </summary>
        Private distanceMin As Double
        Private distanceStep As Double
        Private distanceCount As Integer
        ''' <summary>
        ''' The sine, cosine and accumulator arrays are not allocated by the constructor and remain
        ''' Nothing until assigned.
        ''' </summary>
        Private accumulator As Integer()
        Private disposedValue As Boolean

        Public Sub New(ByVal image As Bitmap)
            ' Starting at -20 and advancing 0.2 for 200 steps gives a last value of -20 + 199 ×
            ' 0.2 = 19.8.
            Me.alphaStart = -20
            Me.alphaStep = 0.2
            Me.steps = 200
            Me.distanceStep = 1
            ' Keeps a reference to the bitmap it is given; AutoRotateImage passes in a copy made
            ' just for the detector.
            Me.source = image
        End Sub

        ''' <summary>
        ''' Standard dispose pattern: runs the Boolean Dispose overload with True, then suppresses
        ''' finalization because cleanup has already happened.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ' Nested Types
        Friend NotInheritable Class LineCandidate

            ' Fields
            Public StartIndex As Integer
            ''' <summary>
            ''' Plain data holder; StartIndex and EndIndex bound a candidate range, which is scored
            ''' and tagged with a skew value.
            ''' </summary>
            Public EndIndex As Integer
            Public Score As Double
            Public Skew As Double

            ' Methods
            Public Sub New()
            End Sub

        End Class
    End Class

    Partial Public NotInheritable Class MultiPageTiffWriter
        Implements IDisposable

        Private image As Image
        Private pageCount As Integer
        Private fileName As String
        Private codec As ImageCodecInfo
        Private disposedValue As Boolean

        ''' <summary>
        ''' VB requires Me.New() as the first statement. It sets the codec and empty defaults, which
        ''' the following lines then overwrite with the image, its page-dimension frame count and
        ''' the file name.
        ''' </summary>
        Private Sub New(ByVal image As Image, ByVal file As String)
            Me.New()
            Me.pageCount = image.GetFrameCount(FrameDimension.Page)
            Me.image = image
            Me.fileName = file
        End Sub

        Public Sub New()
            ' Looks up the encoder by a MIME type string read from the string table. image,
            ' fileName and pageCount start empty until the private constructor fills them.
            Me.codec = ImageHelper.FindCodecByMime(StringTable.GetString(1423653140))
            Me.image = Nothing
            Me.fileName = String.Empty
            Me.pageCount = 0
        End Sub

        ''' <summary>
        ''' Same dispose pattern: runs the Boolean overload with True, then suppresses finalization.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class

    Partial Public NotInheritable Class ConversionController
        Private source As AdapterSource
        Private session As ImageSession
        Private isBusy As Boolean
        Private mode As ProcessingMode

        ''' <summary>
        ''' Main class constructor.
        ''' </summary>
        Public Sub New(ByVal adapter As AdapterSource)
            ' The session starts as Nothing, and Initialize is then called in Direct mode. Its
            ' exceptions are dropped, so construction succeeds even if initialization fails.
            Me.source = adapter
            Me.session = Nothing
            Try
                Initialize(ProcessingMode.Direct)
            Catch ex As Exception
            End Try
        End Sub

        Partial Friend NotInheritable Class ImageSession
            Implements IDisposable

            ''' <summary>
            ''' Fields not assigned in the constructor keep their defaults: image is Nothing, page
            ''' counts and quality are 0, and busy is False.
            ''' </summary>
            Private sourceData As Byte()
            Private sourceSize As Integer
            Private destData As Byte()
            Private destSize As Integer
            Private image As Image
            Private sourceFormat As ImageFormat2
            Private pageCount As Integer
            Private destFormat As ImageFormat2
            Private lastError As String
            Private pageIndex As Integer
            Private syncRoot As Object
            Private busy As Boolean
            Private quality As Integer
            Private grayscale As Boolean
            Private useThread As Boolean
            Private inverted As Boolean
            Private loadPath As String
            Private savePath As String
            Private interpolation As InterpolationMode
            Private freeImage As Boolean
            Private threadName As String
            Private disposedValue As Boolean = False

            Public Sub New(ByVal loadFilePath As String, ByVal saveFilePath As String, ByVal mode As ProcessingMode)
                Me.sourceData = Nothing
                Me.destData = Nothing
                Me.sourceSize = 0
                Me.destSize = 0
                Me.lastError = String.Empty
                ' The source format defaults to Bmp until set otherwise.
                Me.sourceFormat = ImageFormat2.Bmp
                Me.syncRoot = New Object
                Me.grayscale = False
                Me.threadName = String.Empty
                Me.loadPath = loadFilePath
                Me.savePath = saveFilePath
                Me.inverted = False
                ' Threaded mode alone starts a worker thread; every other mode processes on the
                ' caller's thread.
                Me.useThread = (mode = ProcessingMode.Threaded)
                Me.interpolation = InterpolationMode.Default
                Me.freeImage = False
                AppContext.Log.LogMessage(2, StringTable.GetString(1423674683), Me.useThread.ToString())
                If Me.useThread Then
                    Dim oThread As New Thread(AddressOf ProcessQueue)
                    ' The apartment state must be set before Start, because it cannot be changed
                    ' once the thread is running.
                    oThread.SetApartmentState(ApartmentState.STA)
                    oThread.Start()
                    ' Spins until the runtime reports the worker alive, so the next log line and
                    ' any later use of the session come after the thread has started.
                    Do
                    Loop While Not oThread.IsAlive
                    AppContext.Log.LogMessage(1, StringTable.GetString(1423674648))
                Else
                    AppContext.Log.LogMessage(2, StringTable.GetString(1423674637))
                    ' Without a worker thread, the session's hash code string stands in as the
                    ' thread name.
                    Me.threadName = Me.GetHashCode().ToString()
                End If
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                Me.Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub
        End Class
    End Class

    Partial Public NotInheritable Class NativeImageLib
        Implements IImageProcessor

        ''' <summary>
        ''' IntPtr.Zero means no native instance is held.
        ''' </summary>
        Private instance As IntPtr
        Private sourceWidth As Integer
        Private sourceHeight As Integer
        Private destWidth As Integer
        Private destHeight As Integer

        <DllImport("RsImgLib.dll", EntryPoint:="SetImageSource", CharSet:=CharSet.Auto)>
        Private Shared Function SetImageSource(ByVal handle As IntPtr, ByVal source As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' Data, size and format are all passed as raw pointers.
        ''' </summary>
        <DllImport("RsImgLib.dll", EntryPoint:="SetImageSourceFromData", CharSet:=CharSet.Auto)>
        Private Shared Function SetImageSourceFromData(ByVal handle As IntPtr, ByVal data As IntPtr, ByVal size As IntPtr, ByVal format As IntPtr) As Integer
        End Function

        <DllImport("RsImgLib.dll", EntryPoint:="GetImageDest", CharSet:=CharSet.Auto)>
        Private Shared Function GetImageDest(ByVal handle As IntPtr) As IntPtr
        End Function

        <DllImport("RsImgLib.dll", EntryPoint:="SizeImage", CharSet:=CharSet.Auto)>
        Private Shared Function SizeImage(ByVal handle As IntPtr, ByVal width As Integer, ByVal height As Integer) As IntPtr
        End Function

        <DllImport("RsImgLib.dll", EntryPoint:="ScaleImage", CharSet:=CharSet.Auto)>
        Private Shared Function ScaleImage(ByVal handle As IntPtr, ByVal width As Integer, ByVal height As Integer) As IntPtr
        End Function

        ''' <summary>
        ''' The clip bounds are VB Long, so they are marshalled as 64-bit integers.
        ''' </summary>
        <DllImport("RsImgLib.dll", EntryPoint:="ScaleImageClipped", CharSet:=CharSet.Auto)>
        Private Shared Function ScaleImageClipped(ByVal handle As IntPtr, ByVal width As Integer, ByVal height As Integer, ByVal clipLeft As Long, ByVal clipTop As Long, ByVal clipRight As Long, ByVal clipBottom As Long) As IntPtr
        End Function

        <DllImport("RsImgLib.dll", EntryPoint:="PaintImageDest", CharSet:=CharSet.Auto)>
        Private Shared Function PaintImageDest(ByVal handle As IntPtr, ByVal hdc As IntPtr) As Integer
        End Function

        <DllImport("RsImgLib.dll", EntryPoint:="RequestInstance", CharSet:=CharSet.Auto)>
        Private Shared Function RequestInstance() As IntPtr
        End Function

        <DllImport("RsImgLib.dll", EntryPoint:="ReleaseInstance", CharSet:=CharSet.Auto)>
        Private Shared Function ReleaseInstance(ByVal handle As IntPtr) As IntPtr
        End Function

        <DllImport("RsImgLib.dll", EntryPoint:="FixMonochromeImage", CharSet:=CharSet.Auto)>
        Private Shared Function FixMonochromeImage(ByVal handle As IntPtr) As IntPtr
        End Function

        ''' <summary>
        ''' Win32 global memory calls: GlobalLock maps a handle to a pointer, GlobalUnlock must
        ''' balance each lock, GlobalSize returns the block's byte size, and GlobalFree releases it.
        ''' ExactSpelling stops the runtime from searching for A or W variants.
        ''' </summary>
        <DllImport("kernel32.dll", EntryPoint:="GlobalFree", ExactSpelling:=True)>
        Private Shared Function GlobalFree(ByVal hMem As IntPtr) As IntPtr
        End Function

        <DllImport("kernel32.dll", EntryPoint:="GlobalLock", ExactSpelling:=True)>
        Friend Shared Function GlobalLock(ByVal hMem As IntPtr) As IntPtr
        End Function

        <DllImport("kernel32.dll", EntryPoint:="GlobalUnlock", ExactSpelling:=True)>
        Friend Shared Function GlobalUnlock(ByVal hMem As IntPtr) As Boolean
        End Function

        <DllImport("kernel32.dll", EntryPoint:="GlobalSize", ExactSpelling:=True, CharSet:=CharSet.Auto)>
        Public Shared Function GlobalSize(ByVal hMem As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' Releases a GDI object handle, such as an HBITMAP.
        ''' </summary>
        <DllImport("gdi32.dll", EntryPoint:="DeleteObject", ExactSpelling:=True, CharSet:=CharSet.Auto)>
        Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Integer
        End Function

        Public Sub New()
            Me.instance = IntPtr.Zero
        End Sub

        ''' <summary>
        ''' Pack=1 keeps the layout at the BMP file header's 14 bytes (2+4+2+2+4). Natural alignment
        ''' would place FileSize at offset 4 and make the struct 16 bytes.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)>
        Friend Structure BitmapFileHeader
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
            Public Signature As Byte()
            Public FileSize As Integer
            Public Reserved1 As Short
            Public Reserved2 As Short
            Public DataOffset As Integer
        End Structure

        ''' <summary>
        ''' Field sizes add up to 40 bytes (3×4 + 2×2 + 6×4), the size of the standard
        ''' BITMAPINFOHEADER.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=2)>
        Friend Structure ImageInfoHeader
            Public HeaderSize As Integer
            Public Width As Integer
            Public Height As Integer
            Public Planes As Short
            Public BitCount As Short
            Public Compression As Integer
            Public ImageSize As Integer
            Public XPelsPerMeter As Integer
            Public YPelsPerMeter As Integer
            Public ClrUsed As Integer
            Public ClrImportant As Integer
        End Structure
    End Class

    Public NotInheritable Class ImageResizer
        Implements IImageProcessor

        ' Fields
        Private sourceImage As Image
        ''' <summary>
        ''' resultImage stays Nothing until a resize method runs.
        ''' </summary>
        Private resultImage As Image
        Private interpolationSetting As InterpolationMode

        ' Methods
        Public Sub New()
            Me.sourceImage = Nothing
            Me.resultImage = Nothing
            Me.interpolationSetting = InterpolationMode.Default
        End Sub

        ''' <summary>
        ''' The getter and the setter are two overloads sharing one name.
        ''' </summary>
        Public Function Interpolation() As InterpolationMode
            Return Me.interpolationSetting
        End Function

        Public Sub Interpolation(ByVal intMode As InterpolationMode)
            Me.interpolationSetting = intMode
        End Sub

        ''' <summary>
        ''' Draws at the origin at native size; the resultImage field must already hold a result.
        ''' </summary>
        Public Sub DrawResult(ByVal graphic As Graphics) Implements IImageProcessor.DrawResult
            graphic.DrawImage(Me.resultImage, 0, 0)
        End Sub

        Public Function GetResult() As Image Implements IImageProcessor.GetResult
            Return Me.resultImage
        End Function

        ''' <summary>
        ''' Chooses the axis that needs the most shrinking. For example, a 400×200 source with
        ''' limits of 100×100 gives rateX 4 and rateY 2, so the width becomes 100 and the height
        ''' 100/2 = 50. A zero limit leaves its rate at 0, so the other axis decides. Ties,
        ''' including both limits being 0, take the height branch.
        ''' </summary>
        Public Sub ResizeIntoRect(ByVal finalMaxWidth As Integer, ByVal finalMaxHeight As Integer, ByVal destiny As Rectangle) Implements IImageProcessor.ResizeIntoRect
            Dim nRateX As Single = 0

            Dim nRateY As Single = 0
            If finalMaxWidth > 0 Then
                nRateX = CType(Me.sourceImage.Width / finalMaxWidth, Single)
            End If
            If finalMaxHeight > 0 Then
                nRateY = CType(Me.sourceImage.Height / finalMaxHeight, Single)
            End If

            ' VB's / operator always divides in floating point, so integer sizes still give a
            ' fractional aspect ratio.
            Dim nRateImage As Double = Me.sourceImage.Width / Me.sourceImage.Height
            Dim newSize As Size = New Size
            If nRateX > nRateY Then
                newSize.Width = finalMaxWidth
                ' CType to Integer rounds to the nearest value, with halves going to even: 100 /
                ' 1.5 = 66.67 becomes 67.
                newSize.Height = CType(finalMaxWidth / nRateImage, Integer)
            Else
                newSize.Height = finalMaxHeight
                newSize.Width = CType(finalMaxHeight * nRateImage, Integer)
            End If

            ' The result is exactly the size of destiny, and the source is drawn at its top-left
            ' corner with the aspect-preserving size computed above.
            Me.resultImage = New Bitmap(destiny.Width, destiny.Height, If((Me.sourceImage.PixelFormat And PixelFormat.Indexed) <> 0, PixelFormat.Format32bppArgb, Me.sourceImage.PixelFormat))
            Using g As Graphics = Graphics.FromImage(Me.resultImage)
                g.InterpolationMode = Me.interpolationSetting
                ' Drawing beyond destiny's width or height is clipped.
                g.DrawImage(Me.sourceImage, 0, 0, newSize.Width, newSize.Height)
            End Using
        End Sub

        ''' <summary>
        ''' Uses the same sizing rule as ResizeIntoRect, but the output bitmap is exactly the
        ''' computed size. It also enlarges: a 50×50 image with limits of 200×100 gives rates 0.25
        ''' and 0.5, which take the height branch and produce 100×100.
        ''' </summary>
        Public Shared Function ResizeImage(ByVal image As Image, ByVal finalMaxWidth As Integer, ByVal finalMaxHeight As Integer, ByVal intMode As InterpolationMode) As Image
            Dim nRateX As Single = 0
            Dim nRateY As Single = 0
            If finalMaxWidth > 0 Then
                nRateX = CType(image.Width / finalMaxWidth, Single)
            End If
            If finalMaxHeight > 0 Then
                nRateY = CType(image.Height / finalMaxHeight, Single)
            End If

            Dim nRateImage As Double = image.Width / image.Height
            Dim newSize As Size = New Size
            If nRateX > nRateY Then
                newSize.Width = finalMaxWidth
                newSize.Height = CType(finalMaxWidth / nRateImage, Integer)
            Else
                newSize.Height = finalMaxHeight
                newSize.Width = CType(finalMaxHeight * nRateImage, Integer)
            End If

            ' The new bitmap keeps the source pixel format, except that an indexed format becomes
            ' 32bpp ARGB, since Graphics.FromImage below cannot draw into an indexed bitmap.
            Dim result As Image = New Bitmap(newSize.Width, newSize.Height, If((image.PixelFormat And PixelFormat.Indexed) <> 0, PixelFormat.Format32bppArgb, image.PixelFormat))
            Using g As Graphics = Graphics.FromImage(result)
                g.InterpolationMode = intMode
                g.DrawImage(image, 0, 0, newSize.Width, newSize.Height)
            End Using
            Return result
        End Function

        Public Sub ResizeTo(ByVal finalMaxWidth As Integer, ByVal finalMaxHeight As Integer) Implements IImageProcessor.ResizeTo
            ' Requires a source loaded first, and uses the stored interpolation mode.
            Me.resultImage = ResizeImage(Me.sourceImage, finalMaxWidth, finalMaxHeight, Me.interpolationSetting)
        End Sub

        Public Sub LoadFromFile(ByVal str As String) Implements IImageProcessor.LoadFromFile
            ' GDI+ keeps the file open for as long as this Bitmap lives.
            Me.sourceImage = New Bitmap(str)
        End Sub

        Public Sub LoadBitmap(ByVal img As Bitmap) Implements IImageProcessor.LoadBitmap
            ' A bitmap whose palette has entries is copied with New Bitmap(Image), which yields a
            ' 32bpp ARGB copy. Any other bitmap is stored by reference, so disposing it later also
            ' affects the resizer.
            If Not img.Palette Is Nothing AndAlso img.Palette.Entries.Length > 0 Then
                Me.sourceImage = New Bitmap(CType(img, Image))
            Else
                Me.sourceImage = img
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Implementers expect a load call before resizing, and a resize before GetResult or
    ''' DrawResult.
    ''' </summary>
    Public Interface IImageProcessor
        Sub ResizeTo(ByVal finalMaxWidth As Integer, ByVal finalMaxHeight As Integer)
        Sub ResizeIntoRect(ByVal finalMaxWidth As Integer, ByVal finalMaxHeight As Integer, ByVal destiny As Rectangle)
        Sub DrawResult(ByVal graphic As Graphics)
        Sub LoadBitmap(ByVal img As Bitmap)
        Sub LoadFromFile(ByVal str As String)
        Function GetResult() As Image
    End Interface

End Class
