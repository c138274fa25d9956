Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Reflection
Imports System.Windows.Forms
Imports TelvoTra
Imports TelvoTra.ThumbViewer

Namespace Part006

    ''' <summary>The thumbnail viewer (006_TelvoTra) on a SQLite thumbs database of its own making.</summary>
    Public Class ThumbViewerTests
        Implements IDisposable

        Private Const SQLite As Integer = 20
        Private ReadOnly m_dir As String = NewTempFolder()
        Private ReadOnly m_db As String = Path.Combine(m_dir, "thumbs.db")

        Public Sub New()
            ' The loader's temporary files go to the log's folder.
            Using viewer As New ThumbViewerCtl()
                viewer.EnableLog(1, Path.Combine(m_dir, "viewer.log"))
            End Using
            Using db As New System.Data.SQLite.SQLiteConnection("data source=" & m_db)
                db.Open()
                Using cmd As New System.Data.SQLite.SQLiteCommand("CREATE TABLE Item_B2 (LINK INTEGER PRIMARY KEY, GOB2_multipage_id, GOB2_page_number, " &
                    "GOB2_total_pages, GOB2jpg1, GOB2_1_jpg_width, GOB2_1_jpg_height, GOB2jpg2, GOB2_2_jpg_width, GOB2_2_jpg_height, GOB2jpg3, " &
                    "GOB2_3_jpg_width, GOB2_3_jpg_height, memory_transform_matrix, memory_flip_x, memory_flip_y, memory_push_page, " &
                    "memory_rip_matrix, memory_shadow_count, memory_edit_straw)", db)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            System.Data.SQLite.SQLiteConnection.ClearAllPools()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Directory.Delete(m_dir, True)
        End Sub

        Private Shared Function Png(ByVal color As Color, ByVal w As Integer, ByVal h As Integer) As Byte()
            Using bmp As New Bitmap(w, h), g As Graphics = Graphics.FromImage(bmp), ms As New MemoryStream()
                g.Clear(color)
                bmp.Save(ms, ImageFormat.Png)
                Return ms.ToArray()
            End Using
        End Function

        Private Function Connected() As ThumbLoader
            Dim loader As New ThumbLoader()
            loader.CreateThumbsDatabase(m_db)
            Assert.True(loader.Connect("", "", ThumbLoader.DBMSEnum.SQLite, "localhost", m_db, 0))
            Return loader
        End Function

        Private Sub Sql(ByVal text As String, ByVal ParamArray values() As Object)
            Using db As New System.Data.SQLite.SQLiteConnection("data source=" & m_db), cmd As New System.Data.SQLite.SQLiteCommand(text, db)
                db.Open()
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Calls the control's own mouse handlers, as a click of the left button does.</summary>
        Private Shared Sub ClickAt(ByVal ctl As Control, ByVal pt As Point)
            Dim args As New MouseEventArgs(MouseButtons.Left, 1, pt.X, pt.Y, 0)
            For Each name As String In {"OnMouseDown", "OnMouseUp", "OnMouseClick"}
                GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctl, {args})
            Next
        End Sub

        Private Shared Function Center(ByVal thumbs As ThumbControl, ByVal nIndex As Integer) As Point
            Dim rc As Rectangle = thumbs.ViewLayout.GetItemBounds(nIndex)
            Return New Point(rc.X + rc.Width \ 2, rc.Y + rc.Height \ 3)
        End Function

        <Fact>
        Public Sub ViewerShowsWrittenThumbsAndRaisesItemClick()
            Using frm As New Form With {.Size = New Size(800, 600)}, viewer As New ThumbViewerCtl With {.Dock = DockStyle.Fill}
                frm.Controls.Add(viewer)
                ' Its views take a parameter, which SQLite refuses; the table is upgraded before that.
                Assert.False(viewer.CreateThumbsDatabase(m_db))
                Assert.True(viewer.Connect("localhost", m_db, "", "", SQLite, 0, False))
                viewer.SetThumbSize(64, 64)
                Assert.True(viewer.WriteThumb(1, 1, Png(Color.Red, 64, 64), 64, 64))
                Assert.True(viewer.WriteThumb(2, 1, Png(Color.Blue, 64, 64), 64, 64))
                viewer.AddThumb("One", "S-1")
                viewer.AddThumb("Two", "S-2")
                frm.Show()
                Application.DoEvents()

                Dim thumbs As ThumbControl = viewer.thumbControl
                Using bmp As New Bitmap(thumbs.Width, thumbs.Height)
                    thumbs.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
                    Dim pt As Point = Center(thumbs, 1)
                    Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(pt.X, pt.Y).ToArgb())
                End Using

                Dim clicked As String = Nothing
                AddHandler viewer.ItemClick, Sub(nIndex As Integer, sKey As String) clicked = nIndex & " " & sKey
                AddHandler viewer.ItemDoubleClick, Sub(nIndex As Integer, sKey As String) clicked &= " double " & sKey
                AddHandler viewer.KeyDown, Sub(nKeyCode As Integer, nShift As Integer) clicked = nKeyCode & " " & nShift
                ClickAt(thumbs, Center(thumbs, 1))
                Assert.Equal("1 S-2", clicked)
                GetType(Control).GetMethod("OnMouseDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(thumbs, {New MouseEventArgs(MouseButtons.Left, 2, Center(thumbs, 1).X, Center(thumbs, 1).Y, 0)})
                Assert.Equal("1 S-2 double S-2", clicked)
                ' Keys go to the host with the shift bits Shift 1, Ctrl 2, Alt 4.
                GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(thumbs, {New KeyEventArgs(Keys.A Or Keys.Control Or Keys.Shift)})
                Assert.Equal(CInt(Keys.A) & " 3", clicked)
                AddHandler viewer.KeyPress, Sub(nKeyAscii As Integer) clicked = "key " & nKeyAscii
                GetType(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(thumbs, {New KeyPressEventArgs("a"c)})
                Assert.Equal("key 97", clicked)
                Assert.True(viewer.IsSelected("S-2"))
                Assert.Equal(1, viewer.SelectionCount)
                Assert.Equal("S-2", viewer.GetFocusThumb())
                Assert.Equal(1, viewer.HitTest(Center(thumbs, 1).X, Center(thumbs, 1).Y))
                Assert.Equal(-1, viewer.HitTest(thumbs.Width - 2, thumbs.Height - 2))

                ' A click beside the items clears the selection; a second item's thumb is not loaded while suspended.
                ClickAt(thumbs, New Point(thumbs.Width - 30, thumbs.Height - 30))
                Assert.Equal(0, viewer.SelectionCount)
                viewer.SuspendLoad()
                viewer.UpdateThumbs()
                thumbs.DrawToBitmap(New Bitmap(thumbs.Width, thumbs.Height), thumbs.ClientRectangle)
                Assert.Equal(0L, thumbs.ThumbnailCache.GetCacheSize())
                viewer.ResumeLoad()
                Assert.True(viewer.Disconnect())
            End Using
        End Sub

        <Fact>
        Public Sub ItemsMoveUpdateRemoveAndSelfDrop()
            Using frm As New Form With {.Size = New Size(800, 600)}, viewer As New ThumbViewerCtl With {.Dock = DockStyle.Fill}
                frm.Controls.Add(viewer)
                frm.Show()
                For i As Integer = 1 To 5
                    viewer.AddThumb("Item " & i, "S-" & i)
                Next
                Dim thumbs As ThumbControl = viewer.thumbControl
                ClickAt(thumbs, Center(thumbs, 3))
                Assert.True(viewer.MoveSelectedThumbs(1))
                Assert.Equal({"S-1", "S-4", "S-2", "S-3", "S-5"}, Enumerable.Range(0, 5).Select(Function(i) viewer.GetThumbAt(i)))
                Assert.Equal(1, viewer.GetSelectedThumbIndexAt(0))

                ' A drop of the own selection moves it unless the host cancels.
                Dim bCancel As Boolean = True
                AddHandler viewer.SelfDropSelection, Sub(nIndex As Integer, ByRef cancel As Boolean) cancel = bCancel
                Dim drop As Point = thumbs.PointToScreen(Center(thumbs, 4))
                Dim args As New DragEventArgs(New DataObject("TelvoTra.ThumbViewer.ThumbControl", thumbs), 0, drop.X, drop.Y, DragDropEffects.Move, DragDropEffects.Move)
                Dim onDrop As MethodInfo = GetType(Control).GetMethod("OnDragDrop", BindingFlags.NonPublic Or BindingFlags.Instance)
                onDrop.Invoke(thumbs, {args})
                Assert.Equal("S-4", viewer.GetThumbAt(1))
                bCancel = False
                onDrop.Invoke(thumbs, {args})
                Assert.Equal({"S-1", "S-2", "S-3", "S-4", "S-5"}, Enumerable.Range(0, 5).Select(Function(i) viewer.GetThumbAt(i)))

                viewer.UpdateThumb("Changed", "S-2", True)
                Assert.True(viewer.RemoveThumb("S-4"))
                Assert.False(viewer.RemoveThumb("S-4"))
                Assert.False(viewer.ContainsThumb("S-4"))
                Assert.Equal(String.Empty, viewer.GetFocusThumb())
                Assert.True(viewer.SetFocusThumb("S-5"))
                Assert.Equal("S-5", viewer.GetFocusThumb())
                viewer.SelectAll()
                Assert.Equal("S-3", viewer.GetSelectedThumbAt(2))
                viewer.Clear()
                Assert.Equal(0, viewer.ThumbCount)
            End Using
        End Sub

        <Fact>
        Public Sub ThumbWriteReadRoundTrip()
            Dim loader As ThumbLoader = Connected()
            ' A one-byte thumb is refused before the database is touched.
            Assert.False(loader.WriteThumb(7, 2, New Byte() {1}, 1, 1))
            Using thumb As New Bitmap(40, 30)
                Assert.True(loader.WriteThumb(7, 2, thumb))
            End Using
            Assert.True(loader.WriteThumb(7, 3, Png(Color.Green, 20, 10), 20, 10))
            Assert.True(loader.WriteThumb(7, 2, Png(Color.Green, 50, 25), 50, 25))
            Assert.Equal(New Size(50, 25), loader.ReadThumb(7, 2).Size)
            Dim thumbs() As Image = loader.ReadThumbs(7)
            Assert.Null(thumbs(0))
            Assert.Equal(New Size(50, 25), thumbs(1).Size)
            Assert.Equal(New Size(20, 10), thumbs(2).Size)
            Assert.Null(loader.ReadThumb(8, 1))
            loader.Disconnect()
            Assert.False(loader.Connected)
        End Sub

        <Fact>
        Public Sub ImagesAreMadeFromTheStoredData()
            ' The data goes through a file named by id and second, so each read takes another id.
            Sql("INSERT INTO Item_B2 (LINK, GOB2jpg1) VALUES (4, @p0), (5, @p0)", Png(Color.Red, 200, 100))
            Dim loader As ThumbLoader = Connected()
            Assert.Equal(New Size(50, 25), loader.GetImage(5, New Size(50, 50), ThumbLoader.ImageTypeEnum.ImageTypePNG).Size)
            Using ms As New MemoryStream()
                Assert.True(loader.GetImage(4, ms, ThumbLoader.ImageTypeEnum.ImageTypeJPEG))
                ms.Position = 0
                Assert.Equal(ImageFormat.Jpeg, Image.FromStream(ms).RawFormat)
            End Using
            Assert.Null(loader.GetImage(6, ThumbLoader.ImageTypeEnum.ImageTypePNG))
            ' Without the archive's Item_B1 the item type is unknown: a placeholder of the size asked for.
            Assert.Null(loader.CreateThumb(5, New Size(32, 32)))
            Assert.Equal(New Size(32, 32), loader.CreateUnavailableThumb(5, New Size(32, 32)).Size)
            loader.Disconnect()
            Assert.Contains("Log started successfully.", File.ReadAllText(Path.Combine(m_dir, "viewer.log")))
        End Sub

        <Fact>
        Public Sub ConnectFailsWhereNoDriverExists()
            Dim loader As New ThumbLoader()
            Assert.False(loader.Connect("", "", ThumbLoader.DBMSEnum.MSAccess, "localhost", Path.Combine(m_dir, "a.mdb"), 0))
            Assert.False(loader.Connect("u", "p", ThumbLoader.DBMSEnum.MySQL5x, "localhost", "archive", 0))
            Assert.False(loader.Connect("", "", ThumbLoader.DBMSEnum.SQLite, "", m_db, 0))
            Assert.False(loader.Connected)
        End Sub

        <Fact>
        Public Sub KeysGiveIdsAndPages()
            Dim loader As New ThumbLoader()
            Assert.Equal(42, loader.GetIdFromKey("S-42_3"))
            Assert.Equal(17, loader.GetIdFromKey("M-<a>b>17"))
            Assert.Equal(99, loader.GetIdFromKey("F-99"))
            Assert.Equal(0, loader.GetIdFromKey("F-x"))
            Assert.True(loader.IsMultipageKey("S-1"))
            Assert.False(loader.IsMultipageKey("M-<1>2"))
            Dim nPage, nCount As Integer
            Assert.Equal(0, loader.GetPageInfoFromKey("S-42", nPage, nCount))

            Sql("INSERT INTO Item_B2 (LINK, GOB2_multipage_id, GOB2_page_number) VALUES (43, 42, 3)")
            loader = Connected()
            Assert.Equal(43, loader.GetPageInfoFromKey("S-42?3!5", nPage, nCount))
            Assert.Equal({3, 5}, {nPage, nCount})
            Assert.Equal(42, loader.GetPageInfoFromKey("S-42?1!5", nPage, nCount))
            Assert.Equal(0, loader.GetPageInfoFromKey("S-42?4!5", nPage, nCount))
            Assert.Equal(42, loader.GetPageInfoFromKey("S-42", nPage, nCount))
            Assert.Equal({1, 1}, {nPage, nCount})
            Assert.Equal(9, loader.GetPageInfoFromKey("F-9", nPage, nCount))
            loader.Disconnect()
        End Sub

        <Fact>
        Public Sub ScalersKeepTheAspectRatio()
            Dim scaler As New GenericScaler()
            Using wide As New Bitmap(800, 600), tall As New Bitmap(300, 600, PixelFormat.Format8bppIndexed)
                scaler.SetSourceImage(wide)
                scaler.ScaleImage(200, 200)
                Assert.Equal(New Size(200, 150), scaler.GetScaledImage().Size)
                ' A palette image is scaled as a non-indexed one.
                scaler.SetSourceImage(tall)
                scaler.ScaleImage(200, 200)
                Assert.Equal(New Size(100, 200), scaler.GetScaledImage().Size)
            End Using
            ' The native scaler takes monochrome images only.
            Using colour As New Bitmap(10, 10, PixelFormat.Format32bppRgb)
                Dim binary As New BinaryScaler()
                Assert.Throws(Of ApplicationException)(Sub() binary.SetSourceImage(colour))
            End Using
            Assert.Null(New BinaryScaler().GetScaledImage())
        End Sub

        <Fact>
        Public Sub ThumbFromFileIsPng()
            Dim sFile As String = Path.Combine(m_dir, "page.png")
            File.WriteAllBytes(sFile, Png(Color.Red, 300, 150))
            Using viewer As New ThumbViewerCtl()
                Dim btThumb As Object = Nothing
                Assert.False(viewer.CreateThumbFromFile(sFile, btThumb, 60, 60))
                viewer.AllowCOMThumbExtraction = True
                Assert.True(viewer.CreateThumbFromFile(sFile, btThumb, 60, 60))
                Using img As Image = Image.FromStream(New MemoryStream(CType(btThumb, Byte())))
                    Assert.Equal(ImageFormat.Png, img.RawFormat)
                    Assert.Equal(New Size(60, 30), img.Size)
                End Using
                Assert.False(viewer.CreateThumbFromFile(Path.Combine(m_dir, "viewer.log"), btThumb, 60, 60))
            End Using
        End Sub

    End Class

End Namespace
