Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace ThumbViewer

    ''' <summary>
    ''' How the renderer draws an item.
    ''' </summary>
    <Flags()>
    Public Enum ItemState
        None = 0
        Selected = 1
        Focused = 2
    End Enum

    ''' <summary>
    ''' What a column of the control shows.
    ''' </summary>
    Public Enum ColumnType
        Name
        Key
    End Enum

    ''' <summary>
    ''' One thumbnail of the control: its key (the document's, e.g. "S-42") and its description.
    ''' </summary>
    Public Class ThumbItem
        Friend m_Index As Integer = -1
        Friend m_Selected As Boolean
        Friend m_Text As String

        Friend Sub New(ByVal sKey As String, ByVal sText As String)
            VirtualItemKey = sKey
            m_Text = sText
        End Sub

        ''' <summary>
        ''' The position in the control's items, -1 once removed.
        ''' </summary>
        Public ReadOnly Property Index() As Integer
            Get
                Return m_Index
            End Get
        End Property

        Public ReadOnly Property VirtualItemKey() As Object
    End Class

    Public Class ItemClickEventArgs
        Inherits EventArgs

        Public Sub New(ByVal item As ThumbItem)
            Me.Item = item
        End Sub

        Public ReadOnly Property Item() As ThumbItem
    End Class

    ''' <summary>
    ''' The selection was dropped on the control itself; Index is the item position it goes to.
    ''' Setting Cancel keeps the items where they are.
    ''' </summary>
    Public Class SelfDropEventArgs
        Inherits CancelEventArgs

        Public Sub New(ByVal nIndex As Integer)
            Index = nIndex
        End Sub

        Public ReadOnly Property Index() As Integer
    End Class

    ''' <summary>
    ''' Lists items with their thumbnails in a grid that scrolls vertically. The thumbnails come
    ''' from the thumbs database through a ThumbLoader: the stored thumb that best fits
    ''' ThumbnailSize, else one made from the item's data, else a placeholder. A click selects
    ''' (Ctrl toggles, Shift extends from the lead item) and raises ItemClick; dragging the
    ''' selection onto the control raises SelfDrop and then moves it.
    ''' </summary>
    <DefaultEvent("ItemClick")>
    Public Class ThumbControl
        Inherits Control

        Private Const WS_BORDER As Integer = &H800000
        Private Const WS_EX_CLIENTEDGE As Integer = &H200
        Private Const DragFormat As String = "TelvoTra.ThumbViewer.ThumbControl"

        Public Event ItemClick As EventHandler(Of ItemClickEventArgs)
        Public Event ItemDoubleClick As EventHandler(Of ItemClickEventArgs)
        Public Event SelfDrop As EventHandler(Of SelfDropEventArgs)

        Private ReadOnly m_Loader As New ThumbLoader()
        Private ReadOnly m_Items As ThumbItemCollection
        Private ReadOnly m_Columns As New List(Of ImageListViewColumnHeader)
        Private ReadOnly m_Layout As LayoutInfo
        Private ReadOnly m_Keyboard As New InputState()
        Private ReadOnly m_Cache As ThumbCache
        Private ReadOnly m_ScrollBar As New VScrollBar()
        Private ReadOnly m_Renderer As ItemRenderer

        Private m_ThumbnailSize As New Size(96, 96)
        Private m_BorderStyle As BorderStyle = BorderStyle.Fixed3D
        Private m_LoadSuspended As Boolean
        Private m_FocusItem As ThumbItem
        Private m_LeadItem As ThumbItem
        Private m_MouseDownPoint As Point
        Private m_MouseDownItem As ThumbItem

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
            m_Items = New ThumbItemCollection(Me)
            m_Layout = New LayoutInfo(Me)
            m_Cache = New ThumbCache(Me)
            For Each type As ColumnType In [Enum].GetValues(GetType(ColumnType))
                m_Columns.Add(New ImageListViewColumnHeader(type, m_Columns.Count))
            Next
            m_Renderer = New DefaultItemRenderer()
            m_Renderer.m_Owner = Me
            m_ScrollBar.Dock = DockStyle.Right
            m_ScrollBar.Visible = False
            AddHandler m_ScrollBar.ValueChanged, Sub(sender, e) Invalidate()
            Controls.Add(m_ScrollBar)
        End Sub

#Region "Properties"

        Public Property AllowCOMThumbExtraction() As Boolean
            Get
                Return m_Loader.AllowCOMThumbExtraction
            End Get
            Set(ByVal value As Boolean)
                m_Loader.AllowCOMThumbExtraction = value
            End Set
        End Property

        ''' <summary>
        ''' Lets the selection be dragged with the left button.
        ''' </summary>
        Public Property AllowDrag() As Boolean

        Public Property DocumentInfoMode() As Boolean

        Public Property BorderStyle() As BorderStyle
            Get
                Return m_BorderStyle
            End Get
            Set(ByVal value As BorderStyle)
                m_BorderStyle = value
                UpdateStyles()
                If IsHandleCreated Then
                    RecreateHandle()
                End If
            End Set
        End Property

        ''' <summary>
        ''' The box each thumbnail is fitted into. Changing it reloads the thumbnails.
        ''' </summary>
        Public Property ThumbnailSize() As Size
            Get
                Return m_ThumbnailSize
            End Get
            Set(ByVal value As Size)
                m_ThumbnailSize = value
                m_Cache.Clear()
                UpdateView()
            End Set
        End Property

        Public ReadOnly Property Items() As ThumbItemCollection
            Get
                Return m_Items
            End Get
        End Property

        Public ReadOnly Property ItemCount() As Integer
            Get
                Return m_Items.Count
            End Get
        End Property

        Public ReadOnly Property SelectionCount() As Integer
            Get
                Return GetSelectedItems().Count
            End Get
        End Property

        Public ReadOnly Property Columns() As List(Of ImageListViewColumnHeader)
            Get
                Return m_Columns
            End Get
        End Property

        Public ReadOnly Property ViewLayout() As LayoutInfo
            Get
                Return m_Layout
            End Get
        End Property

        Public ReadOnly Property KeyboardState() As InputState
            Get
                Return m_Keyboard
            End Get
        End Property

        Public ReadOnly Property ThumbnailCache() As ThumbCache
            Get
                Return m_Cache
            End Get
        End Property

        Protected Overrides ReadOnly Property CreateParams() As CreateParams
            Get
                Dim cp As CreateParams = MyBase.CreateParams
                If m_BorderStyle = BorderStyle.Fixed3D Then
                    cp.ExStyle = cp.ExStyle Or WS_EX_CLIENTEDGE
                ElseIf m_BorderStyle = BorderStyle.FixedSingle Then
                    cp.Style = cp.Style Or WS_BORDER
                End If
                Return cp
            End Get
        End Property

#End Region

#Region "Database"

        ''' <summary>
        ''' Connects the loader to the thumbs database; nDBMS is a ThumbLoader.DBMSEnum value.
        ''' </summary>
        Public Function Connect(ByVal nDBMS As Integer, ByVal sServerName As String, ByVal sDatabaseName As String, ByVal sUserName As String, ByVal sPassword As String, ByVal nPort As Integer, ByVal bReadOnly As Boolean) As Boolean
            Dim bResult As Boolean = m_Loader.Connect(sUserName, sPassword, CType(nDBMS, ThumbLoader.DBMSEnum), sServerName, sDatabaseName, nPort)
            m_Cache.Clear()
            Invalidate()
            Return bResult
        End Function

        Public Function Disconnect() As Boolean
            m_Loader.Disconnect()
            m_Cache.Clear()
            Invalidate()
            Return Not m_Loader.Connected
        End Function

        ''' <summary>
        ''' Stores a thumb and shows it on the items of that id.
        ''' </summary>
        Public Function WriteThumb(ByVal nId As Integer, ByVal nIndex As Integer, ByVal btThumb As Byte(), ByVal nWidth As Integer, ByVal nHeight As Integer) As Boolean
            Dim bResult As Boolean = m_Loader.WriteThumb(nId, nIndex, btThumb, nWidth, nHeight)
            If bResult Then
                m_Cache.RemoveId(nId)
                Invalidate()
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Loads every thumbnail anew.
        ''' </summary>
        Public Sub UpdateItems()
            m_Cache.Clear()
            Invalidate()
        End Sub

        ''' <summary>
        ''' While suspended, thumbnails not yet loaded are drawn as empty frames.
        ''' </summary>
        Public Sub SuspendLoad()
            m_LoadSuspended = True
        End Sub

        Public Sub ResumeLoad()
            m_LoadSuspended = False
            Invalidate()
        End Sub

        ''' <summary>
        ''' The thumbnail of a key: the stored thumb that first reaches ThumbnailSize (else the
        ''' largest), else one made from the item's data, else a placeholder. Its id goes to nId.
        ''' </summary>
        Private Function LoadThumb(ByVal sKey As String, ByRef nId As Integer) As Image
            Dim nPage As Integer, nPageCount As Integer
            Try
                nId = m_Loader.GetPageInfoFromKey(sKey, nPage, nPageCount)
                Dim best As Image = Nothing
                For Each thumb As Image In m_Loader.ReadThumbs(nId)
                    If thumb Is Nothing Then Continue For
                    If thumb.Width >= m_ThumbnailSize.Width OrElse thumb.Height >= m_ThumbnailSize.Height Then
                        Return thumb
                    End If
                    If best Is Nothing OrElse thumb.Width * thumb.Height > best.Width * best.Height Then
                        best = thumb
                    End If
                Next
                If best Is Nothing Then
                    best = m_Loader.CreateThumb(nId, m_ThumbnailSize)
                End If
                If best Is Nothing Then
                    best = m_Loader.CreateUnavailableThumb(nId, m_ThumbnailSize)
                End If
                Return best
            Catch ex As Exception
                Globals.AppLog.Write(1, "Error loading thumb of key {0}: {1}", sKey, ex.ToString())
            End Try
            Return Nothing
        End Function

#End Region

#Region "Items"

        Public Sub AddItem(ByVal sKey As String, ByVal sDescription As String)
            m_Items.Add(New ThumbItem(sKey, sDescription))
        End Sub

        ''' <summary>
        ''' Changes the description; unless bTextOnly, the thumbnail is loaded anew too.
        ''' </summary>
        Public Sub UpdateItem(ByVal sKey As String, ByVal sDescription As String, ByVal bTextOnly As Boolean)
            Dim item As ThumbItem = FindItem(sKey)
            If item IsNot Nothing Then
                UpdateItemByIndex(item.Index, sDescription, bTextOnly)
            End If
        End Sub

        Public Sub UpdateItemByIndex(ByVal nIndex As Integer, ByVal sDescription As String, ByVal bTextOnly As Boolean)
            Dim item As ThumbItem = m_Items(nIndex)
            item.m_Text = sDescription
            If Not bTextOnly Then
                m_Cache.Remove(CStr(item.VirtualItemKey))
            End If
            Invalidate()
        End Sub

        Public Function RemoveItem(ByVal sKey As String) As Boolean
            Return m_Items.Remove(FindItem(sKey))
        End Function

        Public Function ContainsItem(ByVal sKey As String) As Boolean
            Return FindItem(sKey) IsNot Nothing
        End Function

        Public Function GetItemAt(ByVal nIndex As Integer) As String
            Return CStr(m_Items(nIndex).VirtualItemKey)
        End Function

        ''' <summary>
        ''' Moves the selected items, in their order, to the place before the item at nNewIndex
        ''' (to the end when nNewIndex is the item count).
        ''' </summary>
        Public Sub MoveSelection(ByVal nNewIndex As Integer)
            Dim selected As List(Of ThumbItem) = GetSelectedItems()
            Dim nInsert As Integer = nNewIndex - selected.Where(Function(i) i.Index < nNewIndex).Count()
            For Each item As ThumbItem In selected
                m_Items.Remove(item)
            Next
            nInsert = Math.Max(0, Math.Min(nInsert, m_Items.Count))
            For Each item As ThumbItem In selected
                m_Items.Insert(nInsert, item)
                nInsert += 1
            Next
        End Sub

        Private Function FindItem(ByVal sKey As String) As ThumbItem
            Return m_Items.FirstOrDefault(Function(i) CStr(i.VirtualItemKey) = sKey)
        End Function

        ''' <summary>
        ''' Called after every change of the items: renumbers them and lays them out again.
        ''' </summary>
        Friend Sub OnItemsChanged(ByVal ParamArray removed() As ThumbItem)
            For i As Integer = 0 To m_Items.Count - 1
                m_Items(i).m_Index = i
            Next
            For Each item As ThumbItem In removed
                item.m_Index = -1
                If item Is m_FocusItem Then m_FocusItem = Nothing
                If item Is m_LeadItem Then m_LeadItem = Nothing
            Next
            UpdateView()
        End Sub

#End Region

#Region "Selection and focus"

        Public Function IsSelected(ByVal sKey As String) As Boolean
            Dim item As ThumbItem = FindItem(sKey)
            Return item IsNot Nothing AndAlso item.m_Selected
        End Function

        Public Sub SelectAll()
            For Each item As ThumbItem In m_Items
                item.m_Selected = True
            Next
            Invalidate()
        End Sub

        Public Function GetSelectedItemAt(ByVal nIndex As Integer) As String
            Return CStr(GetSelectedItems()(nIndex).VirtualItemKey)
        End Function

        Public Function GetSelectedItemIndexAt(ByVal nIndex As Integer) As Integer
            Return GetSelectedItems()(nIndex).Index
        End Function

        ''' <summary>
        ''' The key of the focused item, or an empty string.
        ''' </summary>
        Public Function GetFocusItem() As String
            If m_FocusItem Is Nothing Then
                Return String.Empty
            End If
            Return CStr(m_FocusItem.VirtualItemKey)
        End Function

        ''' <summary>
        ''' Focuses the item of sKey, scrolling it into view when bEnsureVisible; False when no item
        ''' has that key.
        ''' </summary>
        Public Function SetFocusItem(ByVal sKey As String, ByVal bEnsureVisible As Boolean) As Boolean
            Dim item As ThumbItem = FindItem(sKey)
            If item Is Nothing Then
                Return False
            End If
            m_FocusItem = item
            m_LeadItem = item
            If bEnsureVisible Then
                m_Layout.EnsureVisible(item.Index)
            End If
            Invalidate()
            Return True
        End Function

        Private Function GetSelectedItems() As List(Of ThumbItem)
            Return m_Items.Where(Function(i) i.m_Selected).ToList()
        End Function

        ''' <summary>
        ''' Selects as a click on item does: Ctrl toggles it, Shift selects the range from the lead
        ''' item, a plain click selects it alone. Nothing (a click beside the items) clears the
        ''' selection unless Ctrl or Shift is held.
        ''' </summary>
        Private Sub SelectByClick(ByVal item As ThumbItem)
            If item Is Nothing Then
                If Not (m_Keyboard.ControlButtonPressed OrElse m_Keyboard.ShiftButtonPressed) Then
                    ClearSelection()
                End If
            ElseIf m_Keyboard.ControlButtonPressed Then
                item.m_Selected = Not item.m_Selected
                m_LeadItem = item
            ElseIf m_Keyboard.ShiftButtonPressed AndAlso m_LeadItem IsNot Nothing Then
                ClearSelection()
                For i As Integer = Math.Min(m_LeadItem.Index, item.Index) To Math.Max(m_LeadItem.Index, item.Index)
                    m_Items(i).m_Selected = True
                Next
            Else
                ClearSelection()
                item.m_Selected = True
                m_LeadItem = item
            End If
            If item IsNot Nothing Then
                m_FocusItem = item
            End If
            Invalidate()
        End Sub

        Private Sub ClearSelection()
            For Each item As ThumbItem In m_Items
                item.m_Selected = False
            Next
        End Sub

#End Region

#Region "Hit test and layout"

        Public Sub HitTest(ByVal pt As Point, ByRef info As HitInfo)
            info = New HitInfo(m_Layout.GetItemIndexAt(pt), m_Layout.ItemArea.Contains(pt))
        End Sub

        Private Function GetItemAt(ByVal pt As Point) As ThumbItem
            Dim nIndex As Integer = m_Layout.GetItemIndexAt(pt)
            Return If(nIndex < 0, Nothing, m_Items(nIndex))
        End Function

        Private Sub UpdateView()
            m_Layout.Update()
            Invalidate()
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            m_Layout.Update()
        End Sub

        Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
            MyBase.OnFontChanged(e)
            UpdateView()
        End Sub

#End Region

#Region "Painting"

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            For i As Integer = Math.Max(0, m_Layout.FirstVisibleIndex) To m_Layout.LastVisibleIndex
                Dim item As ThumbItem = m_Items(i)
                Dim state As ItemState = ItemState.None
                If item.m_Selected Then state = state Or ItemState.Selected
                If item Is m_FocusItem Then state = state Or ItemState.Focused
                m_Renderer.DrawItem(e.Graphics, item, state, m_Layout.GetItemBounds(i))
            Next
            m_Renderer.DrawDiagnostics(e.Graphics, m_Layout.ItemArea)
            MyBase.OnPaint(e)
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            MyBase.OnGotFocus(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
            MyBase.OnLostFocus(e)
            Invalidate()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                m_Renderer.Dispose()
                m_Loader.Disconnect()
                m_Cache.Clear()
            End If
            MyBase.Dispose(disposing)
        End Sub

#End Region

#Region "Mouse and keyboard"

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            Focus()
            m_Keyboard.SetButtons(e.Button, True)
            m_MouseDownPoint = e.Location
            m_MouseDownItem = GetItemAt(e.Location)
            ' A click on a selected item keeps the selection, so that it can be dragged; a right
            ' click too, for a context menu.
            If m_MouseDownItem Is Nothing OrElse Not m_MouseDownItem.m_Selected OrElse m_Keyboard.ControlButtonPressed OrElse m_Keyboard.ShiftButtonPressed Then
                SelectByClick(m_MouseDownItem)
            ElseIf m_MouseDownItem IsNot Nothing Then
                m_FocusItem = m_MouseDownItem
                Invalidate()
            End If
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If AllowDrag AndAlso e.Button = MouseButtons.Left AndAlso m_MouseDownItem IsNot Nothing AndAlso m_MouseDownItem.m_Selected Then
                Dim dragBox As New Rectangle(m_MouseDownPoint.X, m_MouseDownPoint.Y, 0, 0)
                dragBox.Inflate(SystemInformation.DragSize)
                If Not dragBox.Contains(e.Location) Then
                    m_MouseDownItem = Nothing
                    DoDragDrop(New DataObject(DragFormat, Me), DragDropEffects.Move)
                End If
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            ' A plain left click on an item of a larger selection selects it alone, unless the
            ' selection was dragged.
            If e.Button = MouseButtons.Left AndAlso m_MouseDownItem IsNot Nothing AndAlso m_MouseDownItem.m_Selected AndAlso SelectionCount > 1 AndAlso Not (m_Keyboard.ControlButtonPressed OrElse m_Keyboard.ShiftButtonPressed) Then
                SelectByClick(m_MouseDownItem)
            End If
            m_Keyboard.SetButtons(e.Button, False)
            MyBase.OnMouseUp(e)
        End Sub

        Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            Dim item As ThumbItem = GetItemAt(e.Location)
            If item IsNot Nothing Then
                RaiseEvent ItemClick(Me, New ItemClickEventArgs(item))
            End If
        End Sub

        Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseDoubleClick(e)
            Dim item As ThumbItem = GetItemAt(e.Location)
            If item IsNot Nothing Then
                RaiseEvent ItemDoubleClick(Me, New ItemClickEventArgs(item))
            End If
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            m_Layout.ScrollBy((-e.Delta \ 120) * m_Layout.ItemSize.Height)
        End Sub

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            m_Keyboard.SetKeys(e.Modifiers)
            MyBase.OnKeyDown(e)
        End Sub

        Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
            m_Keyboard.SetKeys(e.Modifiers)
            MyBase.OnKeyUp(e)
        End Sub

        Protected Overrides Sub OnDragOver(ByVal e As DragEventArgs)
            MyBase.OnDragOver(e)
            e.Effect = If(e.Data.GetData(DragFormat) Is Me, DragDropEffects.Move, DragDropEffects.None)
        End Sub

        ''' <summary>
        ''' A drop of the own selection raises SelfDrop with the item position under the pointer
        ''' (the item count below the last item) and, unless cancelled, moves the selection there.
        ''' </summary>
        Protected Overrides Sub OnDragDrop(ByVal e As DragEventArgs)
            MyBase.OnDragDrop(e)
            If e.Data.GetData(DragFormat) Is Me Then
                Dim nIndex As Integer = m_Layout.GetItemIndexAt(PointToClient(New Point(e.X, e.Y)))
                Dim args As New SelfDropEventArgs(If(nIndex < 0, m_Items.Count, nIndex))
                RaiseEvent SelfDrop(Me, args)
                If Not args.Cancel Then
                    MoveSelection(args.Index)
                End If
            End If
        End Sub

#End Region

#Region "Nested types"

        Public NotInheritable Class ThumbItemCollection
            Inherits Collection(Of ThumbItem)

            Private ReadOnly m_Owner As ThumbControl

            Friend Sub New(ByVal owner As ThumbControl)
                m_Owner = owner
            End Sub

            Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As ThumbItem)
                MyBase.InsertItem(index, item)
                m_Owner.OnItemsChanged()
            End Sub

            Protected Overrides Sub RemoveItem(ByVal index As Integer)
                Dim item As ThumbItem = Me(index)
                MyBase.RemoveItem(index)
                m_Owner.OnItemsChanged(item)
            End Sub

            Protected Overrides Sub ClearItems()
                Dim items() As ThumbItem = Me.ToArray()
                MyBase.ClearItems()
                m_Owner.OnItemsChanged(items)
            End Sub
        End Class

        ''' <summary>
        ''' Draws one item: a frame around its thumbnail, highlighted when selected, the thumbnail
        ''' fitted into ThumbnailSize, the description below it and a focus rectangle.
        ''' </summary>
        Public MustInherit Class ItemRenderer
            Implements IDisposable

            Friend m_Owner As ThumbControl

            Protected ReadOnly Property Owner() As ThumbControl
                Get
                    Return m_Owner
                End Get
            End Property

            Protected ReadOnly Property Control() As ThumbControl
                Get
                    Return m_Owner
                End Get
            End Property

            ''' <summary>
            ''' The area the items are drawn in, without the scroll bar.
            ''' </summary>
            Protected ReadOnly Property ClientRectangle() As Rectangle
                Get
                    Return m_Owner.m_Layout.ItemArea
                End Get
            End Property

            Public Overridable Sub DrawItem(ByVal g As Graphics, ByVal item As ThumbItem, ByVal state As ItemState, ByVal bounds As Rectangle)
                Dim selected As Boolean = (state And ItemState.Selected) <> 0
                If selected Then
                    Using br As New SolidBrush(Color.FromArgb(96, SystemColors.Highlight))
                        g.FillRectangle(br, bounds)
                    End Using
                End If
                g.DrawRectangle(If(selected, SystemPens.Highlight, SystemPens.ControlDark), bounds.X, bounds.Y, bounds.Width - 1, bounds.Height - 1)

                Dim size As Size = m_Owner.m_ThumbnailSize
                Dim thumbArea As New Rectangle(bounds.X + (bounds.Width - size.Width) \ 2, bounds.Y + LayoutInfo.Padding, size.Width, size.Height)
                Dim img As Image = m_Owner.m_Cache.GetThumb(item)
                If img IsNot Nothing Then
                    Dim scale As Double = Math.Min(1.0, Math.Min(size.Width / img.Width, size.Height / img.Height))
                    Dim w As Integer = CInt(img.Width * scale)
                    Dim h As Integer = CInt(img.Height * scale)
                    g.DrawImage(img, thumbArea.X + (size.Width - w) \ 2, thumbArea.Y + (size.Height - h) \ 2, w, h)
                Else
                    g.DrawRectangle(SystemPens.ControlLight, thumbArea)
                End If

                Dim textArea As New Rectangle(bounds.X + 2, thumbArea.Bottom + 2, bounds.Width - 4, bounds.Bottom - thumbArea.Bottom - 2)
                TextRenderer.DrawText(g, item.m_Text, m_Owner.Font, textArea, m_Owner.ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)

                If (state And ItemState.Focused) <> 0 AndAlso m_Owner.Focused Then
                    Dim focusRect As Rectangle = bounds
                    focusRect.Inflate(-2, -2)
                    ControlPaint.DrawFocusRectangle(g, focusRect)
                End If
            End Sub

            ''' <summary>
            ''' Drawn over the items after them; nothing by default.
            ''' </summary>
            Public Overridable Sub DrawDiagnostics(ByVal g As Graphics, ByVal bounds As Rectangle)
            End Sub

            Public Overridable Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class

        ''' <summary>
        ''' What lies under a point: an item, and the area. The control draws no column header and
        ''' no pane, so those parts never hit.
        ''' </summary>
        Public NotInheritable Class HitInfo
            Friend Sub New(ByVal nItemIndex As Integer, ByVal bInItemArea As Boolean)
                ItemIndex = nItemIndex
                InItemArea = bInItemArea
            End Sub

            Public ReadOnly Property ItemHit() As Boolean
                Get
                    Return ItemIndex >= 0
                End Get
            End Property

            ''' <summary>
            ''' -1 when no item is hit.
            ''' </summary>
            Public ReadOnly Property ItemIndex() As Integer

            Public ReadOnly Property InItemArea() As Boolean

            Public ReadOnly Property InHeaderArea() As Boolean
                Get
                    Return False
                End Get
            End Property

            Public ReadOnly Property ColumnIndex() As Integer
                Get
                    Return -1
                End Get
            End Property

            Public ReadOnly Property InPaneArea() As Boolean
                Get
                    Return False
                End Get
            End Property

            Public ReadOnly Property PaneBorder() As Boolean
                Get
                    Return False
                End Get
            End Property
        End Class

        ''' <summary>
        ''' The look of the items, shown in a property grid as "(Expand)".
        ''' </summary>
        <TypeConverter(GetType(ThumbItemTypeConverter))>
        Public NotInheritable Class ItemStyle
        End Class

        Public NotInheritable Class ImageListViewColumnHeader
            Friend Sub New(ByVal type As ColumnType, ByVal nIndex As Integer)
                Me.Type = type
                Text = DefaultText
                Width = 100
                DisplayIndex = nIndex
                Visible = nIndex < 4
            End Sub

            Public ReadOnly Property Type() As ColumnType

            Public ReadOnly Property DefaultText() As String
                Get
                    Return Type.ToString()
                End Get
            End Property

            Public Property Text() As String

            Public Property Width() As Integer

            Public Property DisplayIndex() As Integer

            Public Property Visible() As Boolean
        End Class

        ''' <summary>
        ''' Where the items lie: a grid of equal cells, as many columns as fit the width, scrolled
        ''' by the vertical scroll bar; and which items are visible, focused and lead.
        ''' </summary>
        Public NotInheritable Class LayoutInfo
            Friend Const Padding As Integer = 4
            Private Const Spacing As Integer = 4

            Private ReadOnly m_Owner As ThumbControl
            Private m_Columns As Integer = 1

            Friend Sub New(ByVal owner As ThumbControl)
                m_Owner = owner
            End Sub

            Public ReadOnly Property FirstVisibleIndex() As Integer
                Get
                    If m_Owner.m_Items.Count = 0 Then Return -1
                    Return Math.Min(m_Owner.m_Items.Count - 1, (ScrollOffset \ RowHeight) * m_Columns)
                End Get
            End Property

            Public ReadOnly Property LastVisibleIndex() As Integer
                Get
                    Dim nLastRow As Integer = (ScrollOffset + ItemArea.Height - 1) \ RowHeight
                    Return Math.Min(m_Owner.m_Items.Count - 1, (nLastRow + 1) * m_Columns - 1)
                End Get
            End Property

            Public ReadOnly Property FocusedIndex() As Integer
                Get
                    Return If(m_Owner.m_FocusItem Is Nothing, -1, m_Owner.m_FocusItem.Index)
                End Get
            End Property

            Public ReadOnly Property LeadIndex() As Integer
                Get
                    Return If(m_Owner.m_LeadItem Is Nothing, -1, m_Owner.m_LeadItem.Index)
                End Get
            End Property

            Friend ReadOnly Property ItemSize() As Size
                Get
                    Dim thumb As Size = m_Owner.m_ThumbnailSize
                    Return New Size(thumb.Width + 2 * Padding, thumb.Height + 3 * Padding + m_Owner.Font.Height)
                End Get
            End Property

            Friend ReadOnly Property ItemArea() As Rectangle
                Get
                    Dim rc As Rectangle = m_Owner.ClientRectangle
                    If m_Owner.m_ScrollBar.Visible Then
                        rc.Width -= m_Owner.m_ScrollBar.Width
                    End If
                    Return rc
                End Get
            End Property

            Private ReadOnly Property RowHeight() As Integer
                Get
                    Return ItemSize.Height + Spacing
                End Get
            End Property

            Private ReadOnly Property ScrollOffset() As Integer
                Get
                    Return If(m_Owner.m_ScrollBar.Visible, m_Owner.m_ScrollBar.Value, 0)
                End Get
            End Property

            Friend Function GetItemBounds(ByVal nIndex As Integer) As Rectangle
                Dim sz As Size = ItemSize
                Return New Rectangle(ItemArea.X + Spacing + (nIndex Mod m_Columns) * (sz.Width + Spacing), Spacing + (nIndex \ m_Columns) * RowHeight - ScrollOffset, sz.Width, sz.Height)
            End Function

            ''' <summary>
            ''' The index of the item under pt, or -1.
            ''' </summary>
            Friend Function GetItemIndexAt(ByVal pt As Point) As Integer
                If Not ItemArea.Contains(pt) Then Return -1
                For i As Integer = Math.Max(0, FirstVisibleIndex) To LastVisibleIndex
                    If GetItemBounds(i).Contains(pt) Then Return i
                Next
                Return -1
            End Function

            ''' <summary>
            ''' Counts the columns that fit and shows the scroll bar when the rows don't fit.
            ''' </summary>
            Friend Sub Update()
                Dim bar As VScrollBar = m_Owner.m_ScrollBar
                Dim nCount As Integer = m_Owner.m_Items.Count
                Dim nTotal As Integer
                For Each bScroll As Boolean In {False, True}
                    Dim nWidth As Integer = m_Owner.ClientSize.Width - If(bScroll, bar.Width, 0)
                    m_Columns = Math.Max(1, (nWidth - Spacing) \ (ItemSize.Width + Spacing))
                    nTotal = ((nCount + m_Columns - 1) \ m_Columns) * RowHeight + Spacing
                    If nTotal <= m_Owner.ClientSize.Height Then Exit For
                Next
                If nTotal > m_Owner.ClientSize.Height Then
                    bar.Maximum = nTotal - 1
                    bar.LargeChange = Math.Max(1, m_Owner.ClientSize.Height)
                    bar.SmallChange = RowHeight
                    bar.Value = Math.Min(bar.Value, bar.Maximum - bar.LargeChange + 1)
                    bar.Visible = True
                Else
                    bar.Value = 0
                    bar.Visible = False
                End If
            End Sub

            Friend Sub ScrollBy(ByVal nPixels As Integer)
                Dim bar As VScrollBar = m_Owner.m_ScrollBar
                If bar.Visible Then
                    bar.Value = Math.Max(0, Math.Min(bar.Value + nPixels, bar.Maximum - bar.LargeChange + 1))
                End If
            End Sub

            Friend Sub EnsureVisible(ByVal nIndex As Integer)
                Dim rc As Rectangle = GetItemBounds(nIndex)
                If rc.Top < ItemArea.Top Then
                    ScrollBy(rc.Top - ItemArea.Top - Spacing)
                ElseIf rc.Bottom > ItemArea.Bottom Then
                    ScrollBy(rc.Bottom - ItemArea.Bottom + Spacing)
                End If
            End Sub
        End Class

        ''' <summary>
        ''' Which mouse buttons and modifier keys are held.
        ''' </summary>
        Public NotInheritable Class InputState
            Public Property LeftButtonPressed() As Boolean
            Public Property RightButtonPressed() As Boolean
            Public Property ControlButtonPressed() As Boolean
            Public Property ShiftButtonPressed() As Boolean

            Friend Sub SetButtons(ByVal buttons As MouseButtons, ByVal bPressed As Boolean)
                If (buttons And MouseButtons.Left) <> 0 Then LeftButtonPressed = bPressed
                If (buttons And MouseButtons.Right) <> 0 Then RightButtonPressed = bPressed
                SetKeys(System.Windows.Forms.Control.ModifierKeys)
            End Sub

            Friend Sub SetKeys(ByVal modifiers As Keys)
                ControlButtonPressed = (modifiers And Keys.Control) <> 0
                ShiftButtonPressed = (modifiers And Keys.Shift) <> 0
            End Sub
        End Class

        ''' <summary>
        ''' The loaded thumbnails by key. An item without a thumbnail is asked for once; while not
        ''' connected, or while loading is suspended, nothing is loaded.
        ''' </summary>
        Public NotInheritable Class ThumbCache
            Private ReadOnly m_Owner As ThumbControl
            Private ReadOnly m_Images As New Dictionary(Of String, Image)
            Private ReadOnly m_Ids As New Dictionary(Of String, Integer)

            Friend Sub New(ByVal owner As ThumbControl)
                m_Owner = owner
            End Sub

            ''' <summary>
            ''' The bytes the loaded thumbnails take in memory.
            ''' </summary>
            Public Function GetCacheSize() As Long
                Dim nSize As Long = 0
                For Each img As Image In m_Images.Values
                    If img IsNot Nothing Then
                        nSize += CLng(img.Width) * img.Height * Image.GetPixelFormatSize(img.PixelFormat) \ 8
                    End If
                Next
                Return nSize
            End Function

            Friend Function GetThumb(ByVal item As ThumbItem) As Image
                Dim sKey As String = CStr(item.VirtualItemKey)
                Dim img As Image = Nothing
                If m_Images.TryGetValue(sKey, img) OrElse m_Owner.m_LoadSuspended OrElse Not m_Owner.m_Loader.Connected Then
                    Return img
                End If
                Dim nId As Integer
                img = m_Owner.LoadThumb(sKey, nId)
                m_Images(sKey) = img
                m_Ids(sKey) = nId
                Return img
            End Function

            Friend Sub Remove(ByVal sKey As String)
                m_Images.Remove(sKey)
                m_Ids.Remove(sKey)
            End Sub

            Friend Sub RemoveId(ByVal nId As Integer)
                For Each sKey As String In m_Ids.Where(Function(p) p.Value = nId).Select(Function(p) p.Key).ToList()
                    Remove(sKey)
                Next
            End Sub

            Friend Sub Clear()
                m_Images.Clear()
                m_Ids.Clear()
            End Sub
        End Class

#End Region

    End Class

End Namespace
