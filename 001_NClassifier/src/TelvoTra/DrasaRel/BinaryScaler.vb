' Wraps a native image library that keeps a source image behind an instance handle and can scale
' and paint it. It converts between GDI+ bitmaps and the packed device-independent bitmap layout
' the library exchanges. SetSourceImage must run first: it describes a locked 1-bpp bitmap with a
' BitmapInfoHeader and a palette, requests an instance on first use, and passes the pixels in. The
' handle is kept in _hImgSrc and reused by ScaleImage, DrawScaledImage and GetScaledImage.
' GetScaledImage turns the library's output block back into a Bitmap through MakeBitMap, while
' FixMonochromeImage round-trips a bitmap through BMP bytes and a GDI bitmap handle.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing.Imaging
Namespace TelvoTra.DrasaRel
Public Class BinaryScaler
    Implements IImageScaler

#Region "OCR Declarations"

    ''' <summary>
    ''' Pack 1 keeps the BMP file header at 2+4+2+2+4 = 14 bytes with no padding, so Marshal.SizeOf
    ''' returns 14 and the pixel offset math in MakeBitMap lines up.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure BitmapFileHeader
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public Signature() As Byte

        Public FileSize As Integer
        Public Reserved1 As Int16
        Public Reserved2 As Int16
        Public PixelDataOffset As Integer
    End Structure
    ''' <summary>
    ''' Laid out as the 40-byte BITMAPINFOHEADER (three Int32, two Int16, six Int32); SetSourceImage
    ''' stores Marshal.SizeOf of it in Size so readers recognize the header version.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=2)> _
    Private Structure BitmapInfoHeader
        Public Size As Integer
        Public Width As Integer
        Public Height As Integer
        Public Planes As Int16
        Public BitCount As Int16
        Public Compression As Integer
        Public SizeImage As Integer
        Public XPelsPerMeter As Integer
        Public YPelsPerMeter As Integer
        Public ColorsUsed As Integer
        Public ColorsImportant As Integer
    End Structure
    'Sets image source
    Private Declare Auto Function SetImageSource Lib "DravoTec.dll" (ByVal src As IntPtr, ByVal info As IntPtr) As Integer

    'Sets image source from data
    Private Declare Auto Function SetImageSourceFromData Lib "DravoTec.dll" (ByVal src As IntPtr, ByVal info As IntPtr, ByVal data As IntPtr, ByVal palCol As IntPtr) As Integer

    'Gets image dest
    Private Declare Auto Function GetImageDest Lib "DravoTec.dll" (ByVal src As IntPtr) As IntPtr

    Private Declare Auto Function SizeImage Lib "DravoTec.dll" (ByVal hSrcImg As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr

    ''' <summary>
    ''' The instance method ScaleImage calls this declaration, because overload resolution picks it
    ''' by the IntPtr first argument.
    ''' </summary>
    Private Declare Auto Function ScaleImage Lib "DravoTec.dll" (ByVal hSrcImg As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
    Private Declare Auto Function PaintImageDest Lib "DravoTec.dll" (ByVal imgsrc As IntPtr, ByVal m_hDC As IntPtr) As Integer

    Private Declare Auto Function RequestInstance Lib "DravoTec.dll" () As IntPtr

    Private Declare Auto Function ReleaseInstance Lib "DravoTec.dll" (ByVal hImgSrc As IntPtr) As IntPtr
    ''' <summary>
    ''' Takes a pointer to complete BMP file bytes; the result is treated by the caller as a GDI
    ''' bitmap handle (Bitmap.FromHbitmap, then DeleteObject).
    ''' </summary>
    Private Declare Auto Function FixMonochromeImage Lib "DravoTec.dll" (ByVal hBINImg As IntPtr) As IntPtr

    'Locks a global memory object and returns a pointer to the first byte of the object's memory block.
    Friend Declare Function GlobalLock Lib "kernel32.dll" (ByVal hMem As IntPtr) As IntPtr

    'Decrements the lock count associated with a memory object that was allocated with GMEM_MOVEABLE. 
    'This function has no effect on memory objects allocated with GMEM_FIXED.
    Friend Declare Function GlobalUnlock Lib "kernel32.dll" (ByVal hMem As IntPtr) As Boolean

    'Frees the specified global memory object and invalidates its handle.
    Private Declare Function GlobalFree Lib "kernel32.dll" (ByVal hMem As IntPtr) As IntPtr

    ''' <summary>
    ''' Pins the array so StructureToPtr can write the structure's bytes straight into its start;
    ''' MakeBitMap uses this to place the 14-byte file header at offset 0 of the file image.
    ''' </summary>
    Private Shared Sub MarshalStruct(ByVal g As Object, ByVal b As Byte())
        Dim iSize As Integer = Marshal.SizeOf(g)

        If iSize > b.Length Then
            b = New Byte(iSize) {}
        End If

        Dim h As GCHandle = GCHandle.Alloc(b, GCHandleType.Pinned)
        Dim pAddr As IntPtr = h.AddrOfPinnedObject()
        Marshal.StructureToPtr(g, pAddr, False)
        h.Free()
    End Sub 'MarshalStruct

    ''' <summary>
    ''' Expects a global memory handle whose block holds a packed DIB: info header, then color
    ''' table, then pixels. It prepends a file header so GDI+ can decode the bytes as a .bmp stream.
    ''' </summary>
    Private Shared Function MakeBitMap(ByVal bittd As IntPtr) As Bitmap
        Dim bf As New BitmapFileHeader()

        '--get the BITMAPINFO structure from the bitmap
        Dim _d As IntPtr = GlobalLock(bittd)
        Dim bmfh As BitmapInfoHeader = DirectCast(Marshal.PtrToStructure(_d, GetType(BitmapInfoHeader)), BitmapInfoHeader)

        If bmfh.SizeImage = 0 Then
            ' Rows are padded to 4-byte multiples: a 100-pixel 1-bpp row gives (100+31)\32 = 4
            ' DWORDs = 16 bytes, and a height of -50 gives 800 bytes; Abs handles top-down images.
            bmfh.SizeImage = Convert.ToInt32(Convert.ToInt64((bmfh.Width * bmfh.BitCount + 31) \ 32) << 2) * Math.Abs(bmfh.Height)
        End If
        '--if no colors are used then compute it anyway, unless it is a 16 bit or higher bitmap (has no color table)
        If bmfh.ColorsUsed = 0 And bmfh.BitCount < &H10 Then
            ' Paletted formats imply a full table when the count is zero: 1 bpp gives 2 entries, 8
            ' bpp gives 256.
            bmfh.ColorsUsed = 1 << bmfh.BitCount
        End If

        Dim p1 As Integer = Marshal.SizeOf(GetType(BitmapFileHeader))
        ' For the 100x50 1-bpp case: p2 = 40 + 2*4 + 800 = 848, FileSize = 14 + 848 = 862, and
        ' PixelDataOffset = 14 + 40 + 8 = 62.
        Dim p2 As Integer = bmfh.Size + bmfh.ColorsUsed * 4 + bmfh.SizeImage
        Dim btInfoBuff As Byte() = New Byte(1) {}
        btInfoBuff(0) = &H42
        btInfoBuff(1) = &H4D
        bf.Signature = btInfoBuff
        bf.FileSize = p1 + p2
        bf.PixelDataOffset = p1 + bmfh.Size + bmfh.ColorsUsed * 4                                         '--54+number_of_colors*4

        Dim Bits As Byte() = New Byte(bf.FileSize) {}
        MarshalStruct(bf, Bits)

        ' The header, palette and pixels are copied in one block right after the file header, so
        ' the locked memory must hold at least p2 bytes.
        Marshal.Copy(_d, Bits, p1, p2)
        Dim ms As MemoryStream = New MemoryStream(Bits)
        Dim bm As Bitmap = New Bitmap(ms)
        ' A stream-loaded Bitmap needs its stream to stay open, so a detached copy is made before
        ' the stream is closed and the first bitmap disposed.
        Dim bm2 As New Bitmap(bm)
        bm.Dispose()
        ms.Close()
        GlobalUnlock(_d)

        Return bm2
    End Function
    'Deletes a GDI object
    <DllImport("gdi32.dll", EntryPoint:="DeleteObject", ExactSpelling:=True, CharSet:=CharSet.Auto)> _
    Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Integer
    End Function
    'Gets the size of the memory block
    <DllImport("kernel32.dll", EntryPoint:="GlobalSize", ExactSpelling:=True, CharSet:=CharSet.Auto)> _
    Public Shared Function GlobalSize(ByVal handle As IntPtr) As Integer
    End Function

#End Region

    Private _hImgSrc As IntPtr = IntPtr.Zero
    Private _nWidth As Integer
    Private _nHeight As Integer

    Private Sub CleanUp()
        _hImgSrc = IntPtr.Zero
        _nHeight = 0
        _nWidth = 0
    End Sub

    ''' <summary>
    ''' Calls the native scaler only when the requested size differs from the cached
    ''' _nWidth/_nHeight.
    ''' </summary>
    Public Sub ScaleImage(ByVal nWidth As Integer, ByVal nHeight As Integer) Implements IImageScaler.ScaleImage
        If (_nWidth <> nWidth) Or (_nHeight <> nHeight) Then
            Dim hImgDest As IntPtr = ScaleImage(_hImgSrc, nWidth, nHeight)
        End If
    End Sub

    ''' <summary>
    ''' The HDC borrowed from the Graphics must be released before the Graphics is used again, hence
    ''' ReleaseHdc right after the native paint.
    ''' </summary>
    Public Sub DrawScaledImage(ByVal g As Graphics) Implements IImageScaler.DrawScaledImage
        Dim hDC As IntPtr = g.GetHdc
        PaintImageDest(_hImgSrc, hDC)
        g.ReleaseHdc(hDC)
    End Sub

    ''' <summary>
    ''' Returns Nothing when no source is set, when the library yields no destination block, or when
    ''' conversion throws, because every exception is swallowed.
    ''' </summary>
    Public Function GetScaledImage() As Image Implements IImageScaler.GetScaledImage
        Dim bmp As Image = Nothing


        If _hImgSrc <> IntPtr.Zero Then
            Dim hBmp As IntPtr = IntPtr.Zero
            Try
                hBmp = GetImageDest(_hImgSrc)
                If hBmp <> IntPtr.Zero Then
                    Try
                        Return MakeBitMap(hBmp)
                    Catch ex As Exception
                    Finally
                        GlobalUnlock(hBmp)
                    End Try
                End If
            Catch ex As Exception

            Finally
                ' This Finally runs after MakeBitMap has built its independent copy, so freeing
                ' the block does not affect the returned Bitmap.
                GlobalFree(hBmp)
            End Try
        End If

        Return bmp
    End Function

    Public Sub SetSourceImage(ByVal sFileName As String) Implements IImageScaler.SetSourceImage
    End Sub 'SetSourceImage

    ''' <summary>
    ''' Works on a clone so that locking bits does not touch the caller's bitmap. Every failure,
    ''' including an unsupported format, comes out as an ApplicationException wrapping the original.
    ''' </summary>
    Public Sub SetSourceImage(ByVal bitmap As Bitmap) Implements IImageScaler.SetSourceImage
        Dim bmi As New BitmapInfoHeader()
        Dim bmd As BitmapData = Nothing
        Dim pPalCol As IntPtr = IntPtr.Zero
        Dim bitmapclone As Bitmap = DirectCast(bitmap.Clone(), Bitmap)
        Try

            Dim strPixelFormat As String = bitmapclone.PixelFormat.ToString()

            If strPixelFormat.Contains("Format1bpp") Then
                bmi.BitCount = 1
                bmi.ColorsUsed = bitmapclone.Palette.Entries.Length
                bmi.ColorsImportant = 0
            ElseIf strPixelFormat.Contains("Format8bpp") Then
                bmi.BitCount = 8
                bmi.ColorsUsed = bitmapclone.Palette.Entries.Length
                bmi.ColorsImportant = 0
            ElseIf strPixelFormat.Contains("Format32b") Or strPixelFormat.Contains("Format24b") Then
                bmi.BitCount = 24
                bmi.ColorsImportant = 0
                bmi.ColorsUsed = 0
            Else
                Throw New ApplicationException(String.Format("Pixel format {0} is not supported.", strPixelFormat))
            End If

            ' Only 1-bpp images get past this point; the 8-bpp and 24/32-bpp branches above fill
            ' fields and then end here.
            If bmi.BitCount <> 1 Then
                Throw New ApplicationException("Image is not a monochrome image!")
            End If

            bmi.Compression = 0
            ' A negative DIB height marks a top-down image, matching LockBits, whose Scan0 is the
            ' top row.
            bmi.Height = -bitmapclone.Height
            bmi.Width = bitmapclone.Width
            bmi.Planes = 1

            bmd = bitmapclone.LockBits(New Rectangle(0, 0, bitmapclone.Width, bitmapclone.Height), ImageLockMode.ReadOnly, bitmapclone.PixelFormat)
            ' The stride comes from LockBits: a 100-pixel 1-bpp bitmap has stride 16, so 50 rows
            ' give 800 bytes.
            bmi.SizeImage = bmd.Stride * bmd.Height
            bmi.Size = Marshal.SizeOf(GetType(BitmapInfoHeader))

            ' Converts dots per inch to pixels per meter (dpi / 0.0254), rounded half up: 96 dpi
            ' gives 3779.53, so 3780.
            bmi.XPelsPerMeter = Convert.ToInt32(Math.Floor(((bitmapclone.HorizontalResolution * 10000.0) / 254.0) + 0.5))
            bmi.YPelsPerMeter = Convert.ToInt32(Math.Floor(((bitmapclone.VerticalResolution * 10000.0) / 254.0) + 0.5))

            If bitmapclone.Palette.Entries.Length > 0 Then

                Dim aRGB As Byte()
                aRGB = New Byte(bitmapclone.Palette.Entries.Length * 4 - 1) {}
                Dim iRgbQuad As Integer
                For iRgbQuad = 0 To bitmapclone.Palette.Entries.Length - 1

                    ' RGBQUAD order is blue, green, red, then the fourth byte, filled here from
                    ' alpha.
                    aRGB(iRgbQuad * 4 + 0) = bitmapclone.Palette.Entries(iRgbQuad).B
                    aRGB(iRgbQuad * 4 + 1) = bitmapclone.Palette.Entries(iRgbQuad).G
                    aRGB(iRgbQuad * 4 + 2) = bitmapclone.Palette.Entries(iRgbQuad).R
                    aRGB(iRgbQuad * 4 + 3) = bitmapclone.Palette.Entries(iRgbQuad).A
                Next

                pPalCol = Marshal.AllocHGlobal(aRGB.Length)

                Marshal.Copy(aRGB, 0, pPalCol, aRGB.Length)

                aRGB = New Byte(0) {}
            End If

            Dim pBi As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(BitmapInfoHeader)))
            Marshal.StructureToPtr(bmi, pBi, True)
            ' The native instance is requested once and reused by later calls.
            If _hImgSrc = IntPtr.Zero Then
                _hImgSrc = RequestInstance()
            End If

            SetImageSourceFromData(_hImgSrc, pBi, bmd.Scan0, pPalCol)
            ' The header block is freed right after the call; the palette copy and the pixel lock
            ' are released in Finally.
            Marshal.FreeHGlobal(pBi)

        Catch ex As Exception
            Throw New ApplicationException(String.Format("Can't transform image. Error:{0}", ex.ToString()))
        Finally
            If bmd IsNot Nothing Then
                bitmapclone.UnlockBits(bmd)
            End If

            If pPalCol <> IntPtr.Zero Then
                Marshal.FreeHGlobal(pPalCol)
            End If

            If bitmapclone IsNot Nothing Then
                bitmapclone.Dispose()
            End If
        End Try
    End Sub 'SetSourceImage

    ''' <summary>
    ''' Serializes the bitmap to BMP file bytes in memory and delegates to the byte-array overload.
    ''' </summary>
    Public Shared Function FixMonochromeImage(bmp As Bitmap) As Bitmap
        Dim bmpFixed As Bitmap = Nothing

        Using ms As New MemoryStream
            bmp.Save(ms, ImageFormat.Bmp)
            bmpFixed = BinaryScaler.FixMonochromeImage(ms.ToArray())
            ms.Close()
        End Using

        Return bmpFixed
    End Function

    ''' <summary>
    ''' Returns Nothing if allocation, the native call or the conversion fails, since exceptions are
    ''' swallowed.
    ''' </summary>
    Public Shared Function FixMonochromeImage(btImgData As Byte()) As Bitmap
        Dim bmpFixed As Bitmap = Nothing

        Dim pImageData As IntPtr = IntPtr.Zero
        Dim hImageHandle As IntPtr = IntPtr.Zero
        Try
            pImageData = Marshal.AllocHGlobal(btImgData.Length)

            If pImageData <> IntPtr.Zero Then
                Marshal.Copy(btImgData, 0, pImageData, btImgData.Length)
                hImageHandle = FixMonochromeImage(pImageData)

                ' Freed and zeroed right after the native call, so the Finally branch runs only
                ' when an exception interrupted the steps before this.
                Marshal.FreeHGlobal(pImageData)
                pImageData = IntPtr.Zero
                If hImageHandle <> IntPtr.Zero Then
                    Try
                        ' FromHbitmap creates a managed copy, which is why the GDI handle can be
                        ' deleted in Finally.
                        bmpFixed = Bitmap.FromHbitmap(hImageHandle)
                    Catch ex As Exception
                    Finally
                        ' Delete the GDI object (free memory)
                        BinaryScaler.DeleteObject(hImageHandle)
                    End Try
                End If
            End If
        Catch ex As Exception
        Finally
            ' Free the data
            If pImageData <> IntPtr.Zero Then
                BinaryScaler.GlobalFree(pImageData)
            End If
        End Try

        Return bmpFixed
    End Function

End Class
End Namespace
