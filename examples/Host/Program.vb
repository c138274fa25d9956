Imports TelvoTra
Imports TelvoTra.FTR

''' <summary>
''' Example host of the suite's controls: the toolbar, the tabs, the info control, the scroll bar
''' and the thumbnail viewer on one form, each event shown in the status line; the menu opens the
''' rules wizard on a rules file and the login form. The thumbnail viewer shows a thumbs database
''' that it makes with CreateThumbsDatabase and fills with WriteThumb where the file is missing.
''' Start: Host.exe [thumbs database file [rules file]], by default thumbs-example.db and
''' rules-example.xml in the temp folder.
''' </summary>
Module Program

    <STAThread()>
    Sub Main(ByVal args() As String)
        Application.EnableVisualStyles()
        Dim sDatabase As String = If(args.Length > 0, args(0), Path.Combine(Path.GetTempPath(), "thumbs-example.db"))
        Dim sRules As String = If(args.Length > 1, args(1), Path.Combine(Path.GetTempPath(), "rules-example.xml"))

        Dim frm As New Form With {.Text = "Example host", .Size = New Size(1000, 640)}
        Dim status As New Label With {.Dock = DockStyle.Bottom, .Height = 24, .Text = "Click a control."}
        Dim menu As New MenuStrip
        Dim toolbar As New RsToolBar With {.Dock = DockStyle.Top}
        Dim side As New Panel With {.Dock = DockStyle.Left, .Width = 245}
        Dim tabs As New TabCtl With {.Dock = DockStyle.Top, .Height = 64}
        Dim info As New DocInfoCtl With {.Location = New Point(95, 90)}
        Dim scroll As New VScrollCtl With {.Dock = DockStyle.Right, .MaxValue = 11, .LargeChange = 1}
        Dim viewer As New ThumbViewerCtl With {.Dock = DockStyle.Fill}
        side.Controls.AddRange(New Control() {info, tabs})
        frm.Controls.AddRange(New Control() {viewer, scroll, side, toolbar, menu, status})

        Dim show As Action(Of String) = Sub(sText) status.Text = sText
        AddHandler Application.ThreadException, Sub(sender, e) show("Error: " & e.Exception.Message)
        AddHandler toolbar.Action, Sub(nKey) show("Toolbar Action: key " & nKey)
        AddHandler toolbar.HeightChanged, Sub(nHeight) show("Toolbar HeightChanged: " & nHeight)
        AddHandler toolbar.ZoomModeChanged, Sub(nMode) show("Toolbar ZoomModeChanged: mode " & nMode)
        AddHandler toolbar.ZoomFactorChanged, Sub(nFactor) show("Toolbar ZoomFactorChanged: " & nFactor & "%")
        AddHandler tabs.OnTabButtonChanged, Sub(nIndex) show("Tabs OnTabButtonChanged: " & nIndex)
        AddHandler scroll.OnValueChanged, Sub(nValue) show("Scroll bar OnValueChanged: " & nValue)
        AddHandler info.OnTooltipShow, Sub() show("Info OnTooltipShow")
        AddHandler info.OnHideInfoRequest, Sub() show("Info OnHideInfoRequest")
        AddHandler viewer.ItemClick, Sub(nIndex As Integer, sKey As String) show(String.Format("ItemClick: index {0}, key {1}", nIndex, sKey))
        menu.Items.Add("Rules wizard", Nothing, Sub() show(ShowRules(frm, sRules)))
        menu.Items.Add("Login", Nothing, Sub() show(ShowLogin(frm)))

        tabs.SetTabButtonText(0, "Documents")
        tabs.SetTabButtonText(1, "Search results")
        tabs.SetTabButtonText(2, "Processed")
        info.SetMenuItemText("Hide the info")
        info.SetInfoText("Document info", "Three pages, scanned today.")
        ' The toolbar clears its zoom menu when it loads, so the zoom entries come once it is shown.
        AddHandler frm.Shown, Sub()
                                  toolbar.AddPredefinedZoom("Fit width", 1)
                                  toolbar.AddPredefinedZoom("Fit page", 2)
                                  toolbar.AddPredefinedZoom(String.Empty, 0)
                                  toolbar.AddPredefinedZoom("50%", 50)
                                  toolbar.AddPredefinedZoom("100%", 100)
                                  toolbar.AddPredefinedZoom("200%", 200)
                                  toolbar.ZoomFactorValue = 100
                                  toolbar.ZoomMode = 3
                              End Sub

        ' The thumbs database upgrades an archive's Item_B2 table; a new file gets an empty one and
        ' twelve thumbs, a file that is there is shown as it is.
        viewer.EnableLog(3, sDatabase & ".log")
        Dim bNew As Boolean = Not File.Exists(sDatabase)
        If bNew Then
            Using db As New System.Data.SQLite.SQLiteConnection("data source=" & sDatabase)
                db.Open()
                Using cmd As New System.Data.SQLite.SQLiteCommand(ArchiveTable, db)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' CreateThumbsDatabase gives False here: it upgrades the table, then its views, which take
            ' a parameter, are refused by SQLite.
            viewer.CreateThumbsDatabase(sDatabase)
        End If
        ' 20 is the DBMS number of SQLite.
        If Not viewer.Connect("localhost", sDatabase, "", "", 20, 0, False) Then
            status.Text = "No connection to the thumbs database " & sDatabase
        End If

        viewer.SetThumbSize(120, 90)
        Dim colors() As Color = {Color.SteelBlue, Color.IndianRed, Color.SeaGreen, Color.Goldenrod, Color.MediumPurple, Color.Teal}
        For nId As Integer = 1 To If(bNew, 12, 0)
            Using bmp As New Bitmap(160, 120), g As Graphics = Graphics.FromImage(bmp), ms As New MemoryStream()
                g.Clear(colors(nId Mod colors.Length))
                g.DrawString(nId.ToString(), New Font(FontFamily.GenericSansSerif, 40), Brushes.White, 50, 25)
                bmp.Save(ms, Imaging.ImageFormat.Png)
                viewer.WriteThumb(nId, 1, ms.ToArray(), bmp.Width, bmp.Height)
            End Using
        Next
        ' Each item of the archive table is a thumb, by its LINK.
        Using db As New System.Data.SQLite.SQLiteConnection("data source=" & sDatabase), cmd As New System.Data.SQLite.SQLiteCommand("SELECT LINK FROM Item_B2 ORDER BY LINK", db)
            db.Open()
            Using rd As System.Data.SQLite.SQLiteDataReader = cmd.ExecuteReader()
                While rd.Read()
                    viewer.AddThumb("Document " & rd.GetInt64(0), "S-" & rd.GetInt64(0))
                End While
            End Using
        End Using

        Application.Run(frm)
        viewer.Disconnect()
    End Sub

    ''' <summary>
    ''' The rules wizard on the rules file: it loads the file and saves each change to it.
    ''' </summary>
    Private Function ShowRules(ByVal owner As Form, ByVal sRules As String) As String
        Using wizard As New frmRules
            wizard.ComHelper = New ComUtils
            wizard.RulesFileName = sRules
            wizard.RulesManager = New RulesMngr
            wizard.ShowDialog(owner)
            Return String.Format("Rules wizard closed: {0} rules in {1}", wizard.RulesManager.Rules.Count, sRules)
        End Using
    End Function

    Private Function ShowLogin(ByVal owner As Form) As String
        Using login As New TelvoTra.LoginForm
            Dim result As DialogResult = login.ShowDialog(owner)
            Return String.Format("LoginForm: {0}, user {1}", result, login.txtUserName.Text)
        End Using
    End Function

    Private Const ArchiveTable As String = "CREATE TABLE Item_B2 (LINK INTEGER PRIMARY KEY, GOB2_multipage_id, GOB2_page_number, " &
        "GOB2_total_pages, GOB2jpg1, GOB2_1_jpg_width, GOB2_1_jpg_height, GOB2jpg2, GOB2_2_jpg_width, GOB2_2_jpg_height, GOB2jpg3, " &
        "GOB2_3_jpg_width, GOB2_3_jpg_height, memory_transform_matrix, memory_flip_x, memory_flip_y, memory_push_page, " &
        "memory_rip_matrix, memory_shadow_count, memory_edit_straw)"

End Module
