Partial Public NotInheritable Class ImageTools

    Partial Public NotInheritable Class NativeImageLib

        ''' <summary>
        ''' The native image library (RsImgLib.dll) is driven as 006's BinaryScaler, the fuller twin
        ''' of this class, drives it.
        ''' </summary>
        Private scaler As New TelvoTra.BinaryScaler

        Public Sub LoadBitmap(ByVal img As Bitmap) Implements IImageProcessor.LoadBitmap
            scaler.SetSourceImage(img)
            sourceWidth = img.Width
            sourceHeight = img.Height
        End Sub

        Public Sub LoadFromFile(ByVal str As String) Implements IImageProcessor.LoadFromFile
            Using img As New Bitmap(str)
                LoadBitmap(img)
            End Using
        End Sub

        Public Sub ResizeTo(ByVal finalMaxWidth As Integer, ByVal finalMaxHeight As Integer) Implements IImageProcessor.ResizeTo
            scaler.ScaleImage(finalMaxWidth, finalMaxHeight)
            destWidth = finalMaxWidth
            destHeight = finalMaxHeight
        End Sub

        ''' <summary>
        ''' The result takes the size of destiny.
        ''' </summary>
        Public Sub ResizeIntoRect(ByVal finalMaxWidth As Integer, ByVal finalMaxHeight As Integer, ByVal destiny As Rectangle) Implements IImageProcessor.ResizeIntoRect
            ResizeTo(destiny.Width, destiny.Height)
        End Sub

        Public Sub DrawResult(ByVal graphic As Graphics) Implements IImageProcessor.DrawResult
            scaler.DrawScaledImage(graphic)
        End Sub

        Public Function GetResult() As Image Implements IImageProcessor.GetResult
            Return scaler.GetScaledImage()
        End Function

        ''' <summary>
        ''' The image as the native library repairs it; Nothing when the library can't.
        ''' </summary>
        Friend Shared Function ConvertToTrueColor(ByVal bm As Bitmap) As Bitmap
            Return TelvoTra.BinaryScaler.FixMonochromeImage(bm)
        End Function

    End Class

End Class
