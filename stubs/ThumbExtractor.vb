' Stand-in for the thumbnail extractor of the outside component TelvoTraRsThumbCreater, which 005's
' ImageUtilities uses in place of the shell's extractor. The component is not in the repository. As
' 006 does for its viewer, this stand-in reads image files with System.Drawing and fits them into
' DesiredSize, keeping their proportions; any other file gives no thumbnail.

Namespace Global.TelvoTra

    Friend NotInheritable Class ThumbExtractor
        Implements IDisposable

        Public DesiredSize As Size

        Public Function GetThumbnail(ByVal fileName As String) As Bitmap
            Try
                Using source As New Bitmap(fileName)
                    Dim scale As Double = Math.Min(DesiredSize.Width / source.Width, DesiredSize.Height / source.Height)
                    Dim thumb As New Bitmap(Math.Max(1, CInt(source.Width * scale)), Math.Max(1, CInt(source.Height * scale)))
                    Using g As Graphics = Graphics.FromImage(thumb)
                        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        g.DrawImage(source, 0, 0, thumb.Width, thumb.Height)
                    End Using
                    Return thumb
                End Using
            Catch ex As ArgumentException
                Return Nothing
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
