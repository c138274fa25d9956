' Scales images through a native imaging library and turns the results back into managed bitmaps.
' SetSourceImage describes a 1-bit image to the library as a DIB header, palette and pixel
' pointer, and creates the native instance on first use. ScaleImage, DrawScaledImage and
' GetScaledImage all work on that one instance handle, so SetSourceImage must run first.
' GetScaledImage takes the library's global-memory DIB and rebuilds a Bitmap by putting a BMP file
' header in front of it. The shared FixMonochromeImage overloads send an image as BMP file bytes
' to the library and wrap the GDI bitmap it returns.
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices

<ComVisible(False)> _
Public Class BinaryScaler
    Implements TelvoTra.DrasaRel.IImageScaler

    <DllImport("RsImgLib.dll", CharSet:=CharSet.Auto)> _
    Private Shared Function SetImageSource(ByVal p_phImage As IntPtr, ByVal p_pbits As IntPtr) As Integer
    End Function

    <DllImport("RsImgLib.dll", CharSet:=CharSet.Auto)> _
    Private Shared Function SetImageSourceFromData(ByVal p_phImage As IntPtr, ByVal p_pbi As IntPtr, ByVal p_plpbits As IntPtr, p_pcolors As IntPtr) As Integer
    End Function

    <DllImport("RsImgLib.dll", CharSet:=CharSet.Auto)> _
    Private Shared Function GetImageDest(ByVal p_phImage As IntPtr) As IntPtr
    End Function

    <DllImport("RsImgLib.dll", CharSet:=CharSet.Auto)> _
    Private Shared Function SizeImage(ByVal p_phImage As IntPtr, ByVal p_nWidth As Integer, ByVal p_nHeight As Integer) As IntPtr
    End Function

    <DllImport("RsImgLib.dll", CharSet:=CharSet.Auto)> _
    Private Shared Function ScaleImage(ByVal p_phImage As IntPtr, ByVal p_nWidth As Integer, ByVal p_nHeight As Integer) As IntPtr
    End Function

    <DllImport("RsImgLib.dll", CharSet:=CharSet.Auto)> _
    Private Shared Function PaintImageDest(ByVal p_phImage As IntPtr, ByVal p_hdc As IntPtr) As Integer
    End Function

    <DllImport("RsImgLib.dll", CharSet:=CharSet.Auto)> _
    Private Shared Function RequestInstance() As IntPtr
    End Function

    <DllImport("RsImgLib.dll", CharSet:=CharSet.Auto)> _
    Private Shared Function ReleaseInstance(ByVal p_phImage As IntPtr) As IntPtr
    End Function

    <DllImport("RsImgLib.dll", CharSet:=CharSet.Auto)> _
    Private Shared Function FixMonochromeImage(ByVal p_Db As IntPtr) As IntPtr
    End Function

#Region "Win32 Imports & Constants"
    <DllImport("kernel32.dll", EntryPoint:="GlobalFree", ExactSpelling:=True)> _
    Private Shared Function GlobalFree(ByVal p_handle As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", ExactSpelling:=True)> _
    Friend Shared Function GlobalLock(ByVal handle As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", ExactSpelling:=True)> _
    Friend Shared Function GlobalUnlock(ByVal handle As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", ExactSpelling:=True, CharSet:=CharSet.Auto)> _
    Public Shared Function GlobalSize(ByVal handle As IntPtr) As Integer
    End Function

    <DllImport("gdi32.dll", ExactSpelling:=True, CharSet:=CharSet.Auto)> _
    Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Integer
    End Function

#End Region

#Region "Structures"
    ''' <summary>
    ''' Matches the 14-byte BMP file header: 2 + 4 + 2 + 2 + 4 bytes. Pack 1 stops padding from
    ''' being inserted after the two-byte FileType.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure FileHeader
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> _
            Public FileType() As Byte
        Public FileSize As Integer
        Public Reserved1 As Short
        Public Reserved2 As Short
        Public OffsetBits As Integer
    End Structure

    ''' <summary>
    ''' Matches the 40-byte DIB info header, so Marshal.SizeOf returns 40 both for HeaderSize and
    ''' for the unmanaged buffer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=2)> _
    Private Structure InfoHeader
        Public HeaderSize As Integer
        Public Width As Integer
        Public Height As Integer
        Public Planes As Short
        Public BitCount As Short
        Public Compression As Integer
        Public ImageSize As Integer
        Public XPixelsPerMeter As Integer
        Public YPixelsPerMeter As Integer
        Public ColorsUsed As Integer
        Public ColorsImportant As Integer
    End Structure
#End Region

#Region "Unmanaged Binary Data"
    ''' <summary>
    ''' Native instance handle shared by every instance method. It stays zero until the first
    ''' SetSourceImage call.
    ''' </summary>
    Dim m_phImage As IntPtr
    ''' <summary>
    ''' Compared with the requested size in ScaleImage, so the native scale call is skipped when the
    ''' sizes match.
    ''' </summary>
    Dim m_nWidth As Integer
    Dim m_nHeight As Integer

    Public Sub New()
        m_phImage = IntPtr.Zero
    End Sub

    ''' <summary>
    ''' Copies the structure into the pinned array, starting at offset 0. The pin is released
    ''' straight after the copy.
    ''' </summary>
    Private Shared Sub MarshalUnamanagedStructToByteArray(ByVal s As Object, ByVal Data() As Byte)
        Dim len As Integer = Marshal.SizeOf(s)
        If len > Data.Length Then
            Data = New Byte(len) {}
        End If

        Dim ptr As GCHandle
        ptr = GCHandle.Alloc(Data, GCHandleType.Pinned)

        Dim h As IntPtr
        h = ptr.AddrOfPinnedObject()

        Marshal.StructureToPtr(s, h, False)
        ptr.Free()
    End Sub

    ''' <summary>
    ''' Rebuilds a BMP file in memory from a packed DIB: the file header, then the info header,
    ''' palette and pixels copied from locked global memory. It then loads that file with GDI+.
    ''' </summary>
    Private Shared Function MarshalUnamanagedStructToBitmap(ByVal pBits As IntPtr) As Bitmap
        Dim bfh As FileHeader
        bfh = New FileHeader

        Dim pDibHeader As IntPtr
        pDibHeader = GlobalLock(pBits)

        Dim bih As InfoHeader
        bih = CType(Marshal.PtrToStructure(pDibHeader, GetType(InfoHeader)), InfoHeader)
        ' Drivers may leave ImageSize at zero. It is then rebuilt from rows padded to 4 bytes: a
        ' 100-pixel-wide 1bpp row is ((100 + 31) \ 32) * 4 = 16 bytes, and 50 rows make 800 bytes.
        If bih.ImageSize = 0 Then
            bih.ImageSize = (((bih.Width * bih.BitCount + 31) \ 32) * 4) * Math.Abs(bih.Height)
        End If

        ' A zero palette count below 16 bpp means a full palette, so 1bpp gives 2 entries (8
        ' bytes) and 8bpp gives 256 entries.
        If bih.ColorsUsed = 0 And CType(bih.BitCount, Integer) < 16 Then
            bih.ColorsUsed = 1 << CType(bih.BitCount, Integer)
        End If

        Dim headerSize As Integer
        headerSize = Marshal.SizeOf(GetType(FileHeader))

        Dim imageSize As Integer
        imageSize = bih.HeaderSize + bih.ColorsUsed * 4 + bih.ImageSize

        Dim fileType(1) As Byte
        fileType(0) = Asc("B"c)
        fileType(1) = Asc("M"c)

        bfh.FileType = fileType
        bfh.FileSize = headerSize + imageSize
        ' Pixels start after both headers and the palette. For 1bpp this is 14 + 40 + 2 * 4 = 62.
        bfh.OffsetBits = headerSize + bih.HeaderSize + bih.ColorsUsed * 4

        Dim bytes() As Byte
        ReDim bytes(bfh.FileSize)
        MarshalUnamanagedStructToByteArray(bfh, bytes)
        Marshal.Copy(pDibHeader, bytes, headerSize, imageSize)

        Dim ms As New MemoryStream(bytes)
        Dim b1 As New Bitmap(ms)
        ' A Bitmap loaded from a stream needs that stream to stay open. Copying it into b2 lets
        ' the stream and b1 be closed before returning.
        Dim b2 As New Bitmap(CType(b1, System.Drawing.Image))
        b1.Dispose()

        ms.Close()

        GlobalUnlock(pDibHeader)

        Return b2
    End Function
#End Region

    Private Sub ReleaseImageBuffer()
        m_phImage = IntPtr.Zero
        m_nHeight = 0
        m_nWidth = 0
    End Sub

    ''' <summary>
    ''' Calls the native scaler only when the requested size differs from the stored one.
    ''' </summary>
    Public Sub ScaleImage(ByVal nWidth As Integer, ByVal nHeight As Integer) Implements TelvoTra.DrasaRel.IImageScaler.ScaleImage
        If m_nWidth <> nWidth Or m_nHeight <> nHeight Then
            Dim ptr As IntPtr
            ptr = ScaleImage(m_phImage, nWidth, nHeight)
        End If
    End Sub

    Public Sub DrawScaledImage(ByVal g As System.Drawing.Graphics) Implements TelvoTra.DrasaRel.IImageScaler.DrawScaledImage
        Dim hDC As IntPtr
        ' The Graphics object is locked while the HDC is held. ReleaseHdc must follow before g is
        ' used again.
        hDC = g.GetHdc()
        PaintImageDest(m_phImage, hDC)

        g.ReleaseHdc(hDC)
    End Sub

    ''' <summary>
    ''' Returns Nothing when no source has been set, when the library returns no buffer, or when
    ''' conversion throws, because those exceptions are swallowed.
    ''' </summary>
    Public Function GetScaledImage() As System.Drawing.Image Implements TelvoTra.DrasaRel.IImageScaler.GetScaledImage
        Dim bmp As System.Drawing.Image = Nothing
        If m_phImage <> IntPtr.Zero Then
            Dim hBuffer As IntPtr = IntPtr.Zero
            Try
                hBuffer = GetImageDest(m_phImage)
                If hBuffer <> IntPtr.Zero Then
                    Try
                        Dim scaled As Bitmap = MarshalUnamanagedStructToBitmap(hBuffer)
                        Return scaled
                    Catch ex As Exception
                    Finally
                        GlobalUnlock(hBuffer)
                    End Try
                End If
            Catch ex As Exception
            Finally
                ' The DIB handle from GetImageDest is freed here on every path. The returned
                ' Bitmap is an independent copy.
                GlobalFree(hBuffer)
            End Try
        End If
        Return bmp
    End Function

    Public Sub SetSourceImage(ByVal sFileName As String) Implements TelvoTra.DrasaRel.IImageScaler.SetSourceImage

    End Sub

    Public Sub SetSourceImage(ByVal bitmap As System.Drawing.Bitmap) Implements TelvoTra.DrasaRel.IImageScaler.SetSourceImage


        Dim bih As InfoHeader
        bih = New InfoHeader

        Dim data As Drawing.Imaging.BitmapData = Nothing
        Dim pColors As IntPtr = IntPtr.Zero
        Dim pHeader As IntPtr = IntPtr.Zero
        ' Works on a clone, so LockBits and the Dispose in Finally never touch the caller's
        ' bitmap.
        Dim img As Bitmap = CType(bitmap.Clone(), Drawing.Bitmap)
        Try
            Dim sFormat As String = (CType(img.PixelFormat, Drawing.Imaging.PixelFormat)).ToString()
            ' Matches on the name of the PixelFormat enum value. Any format other than these three
            ' throws.
            If sFormat.Contains(Drawing.Imaging.PixelFormat.Format1bppIndexed.ToString()) Then
                bih.BitCount = 1
                bih.ColorsUsed = img.Palette.Entries.Length
                bih.ColorsImportant = 0

            ElseIf sFormat.Contains(Drawing.Imaging.PixelFormat.Format8bppIndexed.ToString()) Then
                bih.BitCount = 8
                bih.ColorsUsed = img.Palette.Entries.Length
                bih.ColorsImportant = 0

            ElseIf sFormat.Contains(Drawing.Imaging.PixelFormat.Format32bppRgb.ToString()) Or sFormat.Contains(Drawing.Imaging.PixelFormat.Format32bppPArgb.ToString()) Then
                bih.BitCount = 24
                bih.ColorsImportant = 0
                bih.ColorsUsed = 0
            Else
                Throw New ApplicationException(String.Format("GDI+ provided a currently unsupported image pixel format: {0}, cannot scale.", sFormat))
            End If

            ' Only 1bpp gets past this point. The 8bpp and 32bpp branches above always end in this
            ' exception.
            If bih.BitCount <> 1 Then
                Throw New ApplicationException("The GDI+ image pixel format is supported but not currently implemented by this function.")
            End If

            bih.Compression = 0
            ' A negative height marks a top-down DIB, which matches the first-row-first order that
            ' LockBits returns.
            bih.Height = -img.Height
            bih.Width = img.Width
            bih.Planes = 1

            data = img.LockBits(New Drawing.Rectangle(0, 0, img.Width, img.Height), Drawing.Imaging.ImageLockMode.[ReadOnly], img.PixelFormat)
            bih.ImageSize = data.Stride * data.Height
            bih.HeaderSize = Marshal.SizeOf(GetType(InfoHeader))

            ' Converts dots per inch to pixels per metre, rounded: 96 dpi * 10000 / 254 = 3779.53,
            ' plus 0.5, floored to 3780.
            bih.XPixelsPerMeter = CType(Math.Floor(img.HorizontalResolution * 10000.0 / 254.0 + 0.5), Integer)
            bih.YPixelsPerMeter = CType(Math.Floor(img.VerticalResolution * 10000.0 / 254.0 + 0.5), Integer)
            Dim color() As Byte
            If img.Palette.Entries.Length > 0 Then
                ReDim color((img.Palette.Entries.Length * 4) - 1)
                Dim i As Integer

                For i = 0 To img.Palette.Entries.Length - 1
                    ' DIB palette entries are stored as blue, green, red, then a fourth byte, so
                    ' each Color is written in that order.
                    color((i * 4) + 0) = img.Palette.Entries(i).B
                    color((i * 4) + 1) = img.Palette.Entries(i).G
                    color((i * 4) + 2) = img.Palette.Entries(i).R
                    color((i * 4) + 3) = img.Palette.Entries(i).A
                Next

                pColors = Marshal.AllocHGlobal(color.Length)
                Marshal.Copy(color, 0, pColors, color.Length)
                ReDim color(0)
            End If

            pHeader = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(InfoHeader)))
            Marshal.StructureToPtr(bih, pHeader, True)
            ' The native instance is created once and reused by later SetSourceImage calls.
            If m_phImage = IntPtr.Zero Then
                m_phImage = RequestInstance()
            End If
            ' The header, palette and pixel lock are all released in Finally as soon as this call
            ' returns, so they are valid only for the length of the call.
            SetImageSourceFromData(m_phImage, pHeader, data.Scan0, pColors)
        Catch ex As Exception
            ' Every failure, including the format exceptions above, is rethrown as one
            ' ApplicationException that carries the full text of the original exception.
            Throw New ApplicationException(String.Format("Set Image Bits Failed.{0}", ex.ToString()))
        Finally
            If data IsNot Nothing Then
                img.UnlockBits(data)
            End If

            If pColors <> IntPtr.Zero Then
                Marshal.FreeHGlobal(pColors)
            End If

            If pHeader <> IntPtr.Zero Then
                Marshal.FreeHGlobal(pHeader)
            End If

            If img IsNot Nothing Then
                img.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Saves the bitmap as BMP file bytes and passes them to the byte-array overload. The result is
    ''' Nothing if that fails.
    ''' </summary>
    Public Shared Function FixMonochromeImage(ByVal bmp As Bitmap) As Bitmap
        Dim img As Bitmap = Nothing

        Using ms As New MemoryStream

            bmp.Save(ms, Imaging.ImageFormat.Bmp)
            img = BinaryScaler.FixMonochromeImage(ms.ToArray())
            ms.Close()

        End Using

        Return img

    End Function

    Public Shared Function FixMonochromeImage(ByVal btImgData() As Byte) As Bitmap
        Dim sourceImage As Bitmap = Nothing
        Dim hData As IntPtr = IntPtr.Zero
        Dim hBitmap As IntPtr = IntPtr.Zero
        Try

            Dim nSize As Integer = btImgData.GetUpperBound(0) + 1
            hData = Marshal.AllocHGlobal(nSize)
            If hData <> IntPtr.Zero Then
                Marshal.Copy(btImgData, 0, hData, nSize)
                ' hData is freed and set to zero right after the native call, so the Finally block
                ' does not free it a second time.
                hBitmap = FixMonochromeImage(hData)
                Marshal.FreeHGlobal(hData)
                hData = IntPtr.Zero
                If hBitmap <> IntPtr.Zero Then
                    Try
                        ' FromHbitmap makes its own GDI+ copy, so the GDI bitmap is deleted
                        ' afterwards whether or not the copy succeeded.
                        sourceImage = Bitmap.FromHbitmap(hBitmap)
                    Catch ex As Exception
                    Finally
                        DeleteObject(hBitmap)
                    End Try
                End If
            End If
        Catch ex As Exception
        Finally
            If hData <> IntPtr.Zero Then
                Marshal.FreeHGlobal(hData)
            End If
        End Try
        Return sourceImage

    End Function
End Class
