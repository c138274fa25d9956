''' <summary>
''' The zoom box of the toolbar: the factor in percent, typed in (Enter or leaving the box applies
''' it) or picked from its drop-down menu.
''' </summary>
Public Class ZoomControl
    Inherits UserControl

    Public Class ZoomFactorChangedEventArgs
        Inherits EventArgs
        Public ReadOnly ZoomFactor As Integer

        Public Sub New(ByVal factor As Integer)
            ZoomFactor = factor
        End Sub
    End Class

    Public Event ZoomFactorChanged(ByVal sender As Object, ByVal e As ZoomFactorChangedEventArgs)
    Public Event MenuItemClick(ByVal sender As Object, ByVal e As EventArgs)

    Private WithEvents m_text As New TextBox
    Private WithEvents m_button As New Button
    Private m_menu As New ContextMenuStrip
    Private m_factor As Integer

    Public Sub New()
        m_button.Dock = DockStyle.Right
        m_button.Width = 16
        m_button.Text = "v"
        m_text.Dock = DockStyle.Fill
        Controls.Add(m_text)
        Controls.Add(m_button)
    End Sub

    Public Property ZoomFactor() As Integer
        Get
            Return m_factor
        End Get
        Set(ByVal value As Integer)
            m_factor = value
            m_text.Text = value.ToString() & "%"
        End Set
    End Property

    Public Sub AddMenuItem(ByVal item As ToolStripMenuItem)
        AddHandler item.Click, AddressOf OnMenuItemClick
        m_menu.Items.Add(item)
    End Sub

    Public Sub AddMenuSeperator()
        m_menu.Items.Add(New ToolStripSeparator)
    End Sub

    Public Sub ClearMenuItems()
        m_menu.Items.Clear()
    End Sub

    Private Sub OnMenuItemClick(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent MenuItemClick(sender, e)
    End Sub

    Private Sub OnDropDown(ByVal sender As Object, ByVal e As EventArgs) Handles m_button.Click
        m_menu.Show(Me, New Point(0, Height))
    End Sub

    Private Sub OnTextKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles m_text.KeyDown
        If e.KeyCode = Keys.Enter Then ApplyText()
    End Sub

    Private Sub OnTextLeave(ByVal sender As Object, ByVal e As EventArgs) Handles m_text.Leave
        ApplyText()
    End Sub

    ''' <summary>
    ''' Text that is no whole number puts the current factor back.
    ''' </summary>
    Private Sub ApplyText()
        Dim factor As Integer
        If Integer.TryParse(m_text.Text.Replace("%", String.Empty).Trim(), factor) AndAlso factor <> m_factor Then
            ZoomFactor = factor
            RaiseEvent ZoomFactorChanged(Me, New ZoomFactorChangedEventArgs(factor))
        Else
            ZoomFactor = m_factor
        End If
    End Sub
End Class

''' <summary>
''' The zoom box hosted in a tool strip.
''' </summary>
Public Class ToolStripZoomControl
    Inherits MyToolStripControlHost

    Public Event ZoomFactorChanged(ByVal sender As Object, ByVal e As ZoomControl.ZoomFactorChangedEventArgs)
    Public Event MenuItemClick(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New()
        MyBase.New(New ZoomControl)
        AddHandler Zoom.ZoomFactorChanged, Sub(s, e) RaiseEvent ZoomFactorChanged(Me, e)
        AddHandler Zoom.MenuItemClick, Sub(s, e) RaiseEvent MenuItemClick(s, e)
    End Sub

    ''' <summary>
    ''' The tool strip keeps the size the designer gives the box.
    ''' </summary>
    Public Overrides Function GetPreferredSize(ByVal constrainingSize As Size) As Size
        Return Size
    End Function

    Private ReadOnly Property Zoom() As ZoomControl
        Get
            Return CType(Control, ZoomControl)
        End Get
    End Property

    Public Property ZoomFactor() As Integer
        Get
            Return Zoom.ZoomFactor
        End Get
        Set(ByVal value As Integer)
            Zoom.ZoomFactor = value
        End Set
    End Property

    Public Sub AddMenuItem(ByVal item As ToolStripMenuItem)
        Zoom.AddMenuItem(item)
    End Sub

    Public Sub AddMenuSeperator()
        Zoom.AddMenuSeperator()
    End Sub

    Public Sub ClearMenuItems()
        Zoom.ClearMenuItems()
    End Sub
End Class
