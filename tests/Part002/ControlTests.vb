Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports TelvoTra

Namespace Part002
    ''' <summary>The library's controls and login form as a host places them and hears their events.</summary>
    <Collection("Part002 forms")>
    Public Class ControlTests

        Private Shared Sub Invoke(ByVal target As Object, ByVal name As String, ByVal args As Object)
            target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {args.GetType()}, Nothing).Invoke(target, {args})
        End Sub

        <Fact>
        Public Sub Toolbar_RaisesActionHeightAndZoomEvents()
            Using frm As New Form With {.Size = New Size(1200, 200)}, toolbar As New RsToolBar With {.Dock = DockStyle.Top}
                Dim events As New List(Of String)
                AddHandler toolbar.Action, Sub(nKey) events.Add("action " & nKey)
                AddHandler toolbar.HeightChanged, Sub(nNewHeight) events.Add("height")
                AddHandler toolbar.ZoomModeChanged, Sub(nMode) events.Add("mode " & nMode)
                AddHandler toolbar.ZoomFactorChanged, Sub(nFactor) events.Add("zoom " & nFactor)
                frm.Controls.Add(toolbar)
                frm.Show()
                toolbar.ZoomFactorValue = 100
                events.Clear()

                ' A button reports its action key; keys 65 to 67 (the rules button) do not go this way.
                Invoke(toolbar.toolStripScan, "OnItemClicked", New ToolStripItemClickedEventArgs(toolbar.BUTTON_ACT_SEARCH))
                Invoke(toolbar.toolStripZoom, "OnItemClicked", New ToolStripItemClickedEventArgs(toolbar.BUTTON_ACT_ZOOMIN))
                Invoke(toolbar.toolStripZoom, "OnItemClicked", New ToolStripItemClickedEventArgs(toolbar.BUTTON_ACT_ZOOMIN))
                Assert.Equal({"action 9", "mode 3", "zoom 120"}, events)

                ' The zoom menu's entries and the typed factor, clamped to 10..500.
                events.Clear()
                Dim box As TextBox = CType(toolbar.toolStripZoomCtl.Control, UserControl).Controls.OfType(Of TextBox)().First()
                box.Text = "900"
                Invoke(box, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                Assert.Equal({"zoom 500"}, events)
                Assert.Equal(500, toolbar.ZoomFactorValue)

                toolbar.SetButtonEnabled(9, False)
                Assert.False(toolbar.BUTTON_ACT_SEARCH.Enabled)

                ' Narrower, the strips wrap and the toolbar grows with them.
                events.Clear()
                Dim nHeight As Integer = toolbar.Height
                frm.Width = 400
                Application.DoEvents()
                Assert.Contains("height", events)
                Assert.True(toolbar.Height > nHeight)
            End Using
        End Sub

        <Fact>
        Public Sub Toolbar_ZoomMenuEntriesSetModeAndFactor()
            Using toolbar As New RsToolBar
                Dim events As New List(Of String)
                AddHandler toolbar.ZoomModeChanged, Sub(nMode) events.Add("mode " & nMode)
                AddHandler toolbar.ZoomFactorChanged, Sub(nFactor) events.Add("zoom " & nFactor)
                toolbar.AddPredefinedZoom("Fit page", 2)
                toolbar.AddPredefinedZoom("200%", 200)
                Dim items As ToolStripItemCollection = GetType(ZoomControl).GetField("m_menu", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(toolbar.toolStripZoomCtl.Control).Items
                items(1).PerformClick()
                items(0).PerformClick()
                ' A factor chosen in another mode switches to the custom mode, which is the one reported.
                Assert.Equal({"mode 3", "mode 2"}, events)
                Assert.Equal(200, toolbar.ZoomFactorValue)
                Assert.True(toolbar.BUTTON_ACT_ZOOMFIT.Checked)
            End Using
        End Sub

        <Fact>
        Public Sub Tabs_ReportTheChosenTabAndTakeHostColours()
            Using tabs As New TabCtl
                Dim chosen As New List(Of Integer)
                AddHandler tabs.OnTabButtonChanged, Sub(nIndex) chosen.Add(nIndex)
                tabs.SelectTabButton(1)
                Invoke(tabs.ProcessedButton, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                Assert.Equal({1, 3}, chosen)
                Assert.Equal(3, tabs.SelectedIndex)
                tabs.SelectTabButton(7)
                Assert.Equal(-1, tabs.SelectedIndex)

                ' Hosts pass colours as OLE numbers, &HBBGGRR.
                tabs.BackgroundColor = &HFF
                Assert.Equal(Color.Red.ToArgb(), tabs.BackColor.ToArgb())
                tabs.ForeColor = Color.FromArgb(1, 2, 3)
                Assert.Equal(&H30201, tabs.ForegroundColor)
            End Using
        End Sub

        <Fact>
        Public Sub ScrollBar_ReportsItsValue()
            Using scroll As New VScrollCtl With {.MaxValue = 20}
                Dim values As New List(Of Integer)
                AddHandler scroll.OnValueChanged, Sub(nValue) values.Add(nValue)
                scroll.Value = 5
                scroll.Value = 12
                Assert.Equal({5, 12}, values)
                scroll.Width = 200
                Assert.Equal(SystemInformation.VerticalScrollBarWidth, scroll.Width)
            End Using
        End Sub

        <Fact>
        Public Sub InfoControl_TakesTheShapeOfItsImageAndAsksToHideTips()
            Using info As New DocInfoCtl
                Dim requests As Integer = 0
                AddHandler info.OnHideInfoRequest, Sub() requests += 1
                info.SetInfoText("Title", "Text")
                Assert.NotNull(info.Region)
                Assert.True(info.Region.IsVisible(27.0F, 26.0F))
                Assert.False(info.Region.IsVisible(1.0F, 1.0F))
                info.mnuNoTips.PerformClick()
                Assert.Equal(1, requests)
            End Using
        End Sub

        <Fact>
        Public Sub LoginForm_ShowsTheLoginPanelAndEscapeCloses()
            Using login As New TelvoTra.LoginForm
                login.Show()
                Assert.Equal({True, False, False}, {login.loginPanel.Visible, login.demoPanel.Visible, login.registrationPanel.Visible})
                Invoke(login, "OnKeyDown", New KeyEventArgs(Keys.Escape))
                Assert.False(login.Visible)
            End Using
        End Sub
    End Class
End Namespace
