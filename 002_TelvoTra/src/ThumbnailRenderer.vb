Imports TelvoTra.Data

''' <summary>
''' Thumbnails of archive items: the ones stored with the item (one per size), one rendered from
''' the item's image, or a plain framed tile when neither can be had.
''' </summary>
Friend NotInheritable Class ThumbnailRenderer
    Private Shared ReadOnly ThumbSizes() As Size = {New Size(72, 72), New Size(96, 96), New Size(120, 120)}

    Private m_archive As Archive
    Private m_renderEnabled As Boolean

    Friend Sub New(ByVal archive As Archive)
        m_archive = archive
    End Sub

    Public Sub SetRenderEnabled(ByVal value As Boolean)
        m_renderEnabled = value
    End Sub

    Public Function GetThumbSize(ByVal size As ThumbSizeEnum) As Size
        Return ThumbSizes(size)
    End Function

    ''' <summary>
    ''' Nothing when no thumbnail of this size is stored or it cannot be read. The query numbers the
    ''' sizes from 1 and answers the image in its second column.
    ''' </summary>
    Public Function GetStoredThumbnail(ByVal nId As Integer, ByVal size As ThumbSizeEnum) As Image
        Try
            Using reader As IDataReader = m_archive.CurrentDataConnection.Database.RunQuery(GlobalQueryEnum.ThumbsQuery01, nId.ToString, (CInt(size) + 1).ToString)
                If reader IsNot Nothing AndAlso reader.Read Then
                    Dim data() As Byte = Nothing
                    If DataReaderHelper.AnyByteArray(reader, data, True, 1) > 0 Then
                        Return Image.FromStream(New IO.MemoryStream(data))
                    End If
                End If
            End Using
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "Reading the stored thumbnail of {0} failed: {1}", nId, ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Renders the item's image to the size, when rendering is enabled.
    ''' </summary>
    Public Function GetSingleItemThumbnail(ByVal nId As Integer, ByVal size As Size) As Image
        If Not m_renderEnabled Then Return Nothing
        Return m_archive.InternalAccess.GetImage(nId, size, ImageTypeEnum.ImageTypeAuto)
    End Function

    Public Function GetItemIcon(ByVal nId As Integer, ByVal size As Size) As Image
        Dim tile As New Bitmap(size.Width, size.Height)
        Using g As Graphics = Graphics.FromImage(tile)
            g.Clear(Color.White)
            g.DrawRectangle(Pens.Gray, 0, 0, size.Width - 1, size.Height - 1)
        End Using
        Return tile
    End Function
End Class
