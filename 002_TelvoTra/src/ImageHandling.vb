Imports System.Drawing.Imaging
Imports System.IO
Imports TelvoTra.Data

Namespace ImageHandling

    Public Enum ConversionMethodEnum
        UseConversionThread
        UseConversionExe
    End Enum

    ''' <summary>
    ''' The stored facts of a page image, as its row holds them.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public NotInheritable Class ImageInformation
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
        Public Width As Integer
        Public Height As Integer
        Public Dpi As Integer
        Public Angle As Integer
        Public Format As ImageTypeEnum

        Friend Sub New(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer, ByVal width As Integer, ByVal height As Integer, ByVal dpi As Integer, ByVal angle As Integer, ByVal format As ImageTypeEnum)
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
    End Class

    ''' <summary>
    ''' Turns an image file read from the archive into an image of the requested size and type. The
    ''' source is set first and read by the next GetImageDest, under LockObject; unless
    ''' PreserveSourceFiles is set the file is deleted once read. Both conversion methods convert in
    ''' this process.
    ''' </summary>
    Friend NotInheritable Class ImageConverter
        Friend Shared ReadOnly LockObject As New Object

        Private m_archive As Archive
        Private m_source As String

        Public PreserveSourceFiles As Boolean
        Public ConversionMethod As ConversionMethodEnum

        Friend Sub New(ByVal archive As Archive)
            m_archive = archive
        End Sub

        Public Sub SetImageSource(ByVal sFileName As String)
            m_source = sFileName
        End Sub

        Public Function GetImageDest(ByVal eType As ImageTypeEnum) As Image
            Return GetImageDest(Size.Empty, eType)
        End Function

        ''' <summary>
        ''' An empty size keeps the image's own; otherwise it is scaled to fit, ratio kept.
        ''' </summary>
        Public Function GetImageDest(ByVal requested As Size, ByVal eType As ImageTypeEnum) As Image
            Dim source As Image
            Using stream As New MemoryStream(File.ReadAllBytes(m_source))
                source = Image.FromStream(stream)
                source = New Bitmap(source)
            End Using
            If Not PreserveSourceFiles Then File.Delete(m_source)
            If requested.IsEmpty Then Return source
            Dim scale As Double = Math.Min(requested.Width / source.Width, requested.Height / source.Height)
            Dim result As New Bitmap(Math.Max(1, CInt(source.Width * scale)), Math.Max(1, CInt(source.Height * scale)))
            Using g As Graphics = Graphics.FromImage(result)
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                g.DrawImage(source, 0, 0, result.Width, result.Height)
            End Using
            source.Dispose()
            Return result
        End Function

        Public Function GetImageDest(ByVal destination As Stream, ByVal eType As ImageTypeEnum) As Boolean
            Return GetImageDest(destination, Size.Empty, eType)
        End Function

        ''' <summary>
        ''' Writes PNG, JPEG, BMP or TIFF; the automatic and unknown types write PNG.
        ''' </summary>
        Public Function GetImageDest(ByVal destination As Stream, ByVal requested As Size, ByVal eType As ImageTypeEnum) As Boolean
            Using img As Image = GetImageDest(requested, eType)
                Select Case eType
                    Case ImageTypeEnum.ImageTypeJPEG
                        img.Save(destination, ImageFormat.Jpeg)
                    Case ImageTypeEnum.ImageTypeBitmap
                        img.Save(destination, ImageFormat.Bmp)
                    Case ImageTypeEnum.ImageTypeTIFF
                        img.Save(destination, ImageFormat.Tiff)
                    Case Else
                        img.Save(destination, ImageFormat.Png)
                End Select
            End Using
            Return True
        End Function
    End Class
End Namespace
