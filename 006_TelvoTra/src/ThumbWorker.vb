Imports System.IO
Imports System.Drawing.Imaging
Imports System.Threading

Partial Class ThumbLoader

  ''' <summary>
  ''' Holds one image from the server's data and hands it on whole, scaled, or written to a stream,
  ''' in the format set by SetImageFormat. Decoding and scaling use System.Drawing.
  ''' </summary>
  Partial Private NotInheritable Class ThumbWorker

    Private Sub Dispose(ByVal disposing As Boolean)
      Quit()
      Me.img = Nothing
      Me.data = Nothing
      Me.size = 0
    End Sub

    ''' <summary>
    ''' Ends the apartment thread, if one was started.
    ''' </summary>
    Public Sub Quit()
      Me.bcanceling = True
    End Sub

    ''' <summary>
    ''' The apartment thread that the constructor starts when MSLoggingCOMThumbOverride is 1. It
    ''' stays alive until Quit.
    ''' </summary>
    Private Sub threadProcAxRIAGOB2_Thumb()
      Me.attemptedToConnect = True
      Do While Not Me.bcanceling
        Thread.Sleep(100)
      Loop
    End Sub

    Public Function ConvertThumbFile(ByVal sFile As String) As Boolean
      Try
        Dim btData As Byte() = File.ReadAllBytes(sFile)
        Return ConvertThumbData(btData, btData.Length, sFile)
      Catch ex As Exception
        Globals.AppLog.Write(1, "Error reading thumb file {0}: {1}", sFile, ex.Message)
      End Try
      Return False
    End Function

    Public Function ConvertThumbData(ByVal btData As Byte(), ByVal nSize As Integer) As Boolean
      Return ConvertThumbData(btData, nSize, String.Empty)
    End Function

    ''' <summary>
    ''' Decodes the first nSize bytes of btData; False when they hold no image.
    ''' </summary>
    Public Function ConvertThumbData(ByVal btData As Byte(), ByVal nSize As Integer, ByVal sFile As String) As Boolean
      SyncLock Me.lockObject
        Me.data = btData
        Me.size = nSize
        Me.sFileName = sFile
        Me.img = Nothing
        Try
          ' The stream stays open for the life of the image, as Image.FromStream needs.
          Me.img = Image.FromStream(New MemoryStream(btData, 0, nSize))
        Catch ex As Exception
          Me.threadErrorMessage = ex.Message
          Globals.AppLog.Write(1, "Error converting thumb data ({0} bytes): {1}", nSize, ex.Message)
        End Try
        Return Me.img IsNot Nothing
      End SyncLock
    End Function

    Public Sub SetImageFormat(ByVal imageType As ImageTypeEnum)
      Me.formato = imageType
    End Sub

    Public Function GetImage() As Image
      Return Encode(Me.img)
    End Function

    Public Function CreateThumbnail(ByVal nWidth As Integer, ByVal nHeight As Integer) As Image
      Return Encode(ScaleTo(nWidth, nHeight))
    End Function

    Public Sub CreateThumbnail(ByVal stream As Stream)
      Save(Me.img, stream)
    End Sub

    Public Sub CreateThumbnail(ByVal stream As Stream, ByVal nWidth As Integer, ByVal nHeight As Integer)
      Save(ScaleTo(nWidth, nHeight), stream)
    End Sub

    ''' <summary>
    ''' The image fitted into the box with its aspect ratio kept, or Nothing before a conversion.
    ''' </summary>
    Private Function ScaleTo(ByVal nWidth As Integer, ByVal nHeight As Integer) As Image
      If Me.img Is Nothing Then
        Return Nothing
      End If
      Dim scaler As TelvoTra.DrasaRel.IImageScaler = New GenericScaler()
      scaler.SetSourceImage(CType(Me.img, Bitmap))
      scaler.ScaleImage(nWidth, nHeight)
      Return scaler.GetScaledImage()
    End Function

    ''' <summary>
    ''' The file format of ImageTypeEnum; Nothing for Auto and Unknown.
    ''' </summary>
    Private Function GetFormat() As ImageFormat
      Select Case Me.formato
        Case ImageTypeEnum.ImageTypePNG
          Return ImageFormat.Png
        Case ImageTypeEnum.ImageTypeJPEG
          Return ImageFormat.Jpeg
        Case ImageTypeEnum.ImageTypeBitmap
          Return ImageFormat.Bmp
        Case ImageTypeEnum.ImageTypeTIFF
          Return ImageFormat.Tiff
      End Select
      Return Nothing
    End Function

    ''' <summary>
    ''' Re-encodes source in the set format; Auto and Unknown return it as it is.
    ''' </summary>
    Private Function Encode(ByVal source As Image) As Image
      Dim format As ImageFormat = GetFormat()
      If source Is Nothing OrElse format Is Nothing Then
        Return source
      End If
      Dim ms As New MemoryStream()
      source.Save(ms, format)
      Return Image.FromStream(ms)
    End Function

    ''' <summary>
    ''' Writes source in the set format; Auto and Unknown keep its own file format, or PNG for an
    ''' image made in memory.
    ''' </summary>
    Private Sub Save(ByVal source As Image, ByVal stream As Stream)
      If source Is Nothing Then
        Return
      End If
      Dim format As ImageFormat = GetFormat()
      If format Is Nothing Then
        format = If(source.RawFormat.Equals(ImageFormat.MemoryBmp), ImageFormat.Png, source.RawFormat)
      End If
      source.Save(stream, format)
    End Sub

  End Class

End Class
