''' <summary>
''' Example host of the suite's controls. The thumbnail viewer shows a thumbs database that it makes
''' with CreateThumbsDatabase and fills with WriteThumb; a click on a thumbnail is shown below it.
''' Start: Host.exe [thumbs database file], by default thumbs-example.db in the temp folder.
''' </summary>
Module Program

    <STAThread()>
    Sub Main(ByVal args() As String)
        Application.EnableVisualStyles()
        Dim sDatabase As String = If(args.Length > 0, args(0), Path.Combine(Path.GetTempPath(), "thumbs-example.db"))

        Dim frm As New Form With {.Text = "Example host", .Size = New Size(720, 520)}
        Dim status As New Label With {.Dock = DockStyle.Bottom, .Height = 24, .Text = "Click a thumbnail."}
        Dim viewer As New TelvoTra.ThumbViewerCtl With {.Dock = DockStyle.Fill}
        frm.Controls.Add(viewer)
        frm.Controls.Add(status)
        AddHandler viewer.ItemClick, Sub(nIndex As Integer, sKey As String) status.Text = String.Format("ItemClick: index {0}, key {1}", nIndex, sKey)

        ' The thumbs database upgrades an archive's Item_B2 table; a new file gets an empty one.
        viewer.EnableLog(3, sDatabase & ".log")
        File.Delete(sDatabase)
        Using db As New System.Data.SQLite.SQLiteConnection("data source=" & sDatabase)
            db.Open()
            Using cmd As New System.Data.SQLite.SQLiteCommand(ArchiveTable, db)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' CreateThumbsDatabase gives False here: it upgrades the table, then its views, which take a
        ' parameter, are refused by SQLite. 20 is the DBMS number of SQLite.
        viewer.CreateThumbsDatabase(sDatabase)
        If Not viewer.Connect("localhost", sDatabase, "", "", 20, 0, False) Then
            status.Text = "No connection to the thumbs database " & sDatabase
        End If

        viewer.SetThumbSize(120, 90)
        Dim colors() As Color = {Color.SteelBlue, Color.IndianRed, Color.SeaGreen, Color.Goldenrod, Color.MediumPurple, Color.Teal}
        For nId As Integer = 1 To 12
            Using bmp As New Bitmap(160, 120), g As Graphics = Graphics.FromImage(bmp), ms As New MemoryStream()
                g.Clear(colors(nId Mod colors.Length))
                g.DrawString(nId.ToString(), New Font(FontFamily.GenericSansSerif, 40), Brushes.White, 50, 25)
                bmp.Save(ms, Imaging.ImageFormat.Png)
                viewer.WriteThumb(nId, 1, ms.ToArray(), bmp.Width, bmp.Height)
            End Using
            viewer.AddThumb("Document " & nId, "S-" & nId)
        Next

        Application.Run(frm)
        viewer.Disconnect()
    End Sub

    Private Const ArchiveTable As String = "CREATE TABLE Item_B2 (LINK INTEGER PRIMARY KEY, GOB2_multipage_id, GOB2_page_number, " &
        "GOB2_total_pages, GOB2jpg1, GOB2_1_jpg_width, GOB2_1_jpg_height, GOB2jpg2, GOB2_2_jpg_width, GOB2_2_jpg_height, GOB2jpg3, " &
        "GOB2_3_jpg_width, GOB2_3_jpg_height, memory_transform_matrix, memory_flip_x, memory_flip_y, memory_push_page, " &
        "memory_rip_matrix, memory_shadow_count, memory_edit_straw)"

End Module
