Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

<ComClass(VScrollCtl.ClassId, VScrollCtl.InterfaceId, VScrollCtl.EventsId)> _
Public Class VScrollCtl

    ''' <summary>
    ''' COM clients bind to these GUIDs, so they must stay fixed once registered.
    ''' </summary>
    Public Const ClassId As String = "ef4edb9a-3cee-444a-a915-41b50ab1d7b6"
    Public Const InterfaceId As String = "17118991-8631-427f-a37a-7c3ab2d2cde6"
    Public Const EventsId As String = "5d5a4703-ac74-443f-ad42-146143a06fd3"

    ''' <summary>
    ''' InitializeComponent runs first so the inner scroll bar exists before OnCreateControl is
    ''' invoked directly here, during construction.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        OnCreateControl()
    End Sub

    ''' <summary>
    ''' COM registration calls this with the type being registered, and the work is handed to
    ''' ComRegistrar; UnregisterFunction below mirrors it on removal.
    ''' </summary>
    <ComRegisterFunction(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Shared Sub RegisterFunction(ByVal t As Type)
        ComRegistrar.RegisterType(t)
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never), ComUnregisterFunction()> _
    Private Shared Sub UnregisterFunction(ByVal t As Type)
        ComRegistrar.UnregisterType(t)
    End Sub

    ''' <summary>
    ''' These events take no arguments and forward the base Click and DoubleClick, so COM clients
    ''' get a plain notification without sender or event data.
    ''' </summary>
    Public Event Click()
    Public Event DblClick()

    Private Sub UserControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        RaiseEvent Click()
    End Sub


    Private Sub UserControl_DblClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        RaiseEvent DblClick()
    End Sub

    ''' <summary>
    ''' Visible and Enabled are redeclared as public members of this class so they appear on its COM
    ''' interface; both pass straight through to the base control.
    ''' </summary>
    Public Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Visible = Value
        End Set
    End Property

    Public Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Colors cross the COM boundary as OLE color integers and are converted both ways through
    ''' KeyStateAxHost, for foreground and background alike.
    ''' </summary>
    Public Property ForegroundColor() As Integer
        Get
            Return KeyStateAxHost.ColorToOLE(MyBase.ForeColor)
        End Get
        Set(ByVal Value As Integer)
            MyBase.ForeColor = KeyStateAxHost.OleToColor(Value)
        End Set
    End Property

    Public Property BackgroundColor() As Integer
        Get
            Return KeyStateAxHost.ColorToOLE(MyBase.BackColor)
        End Get
        Set(ByVal Value As Integer)
            MyBase.BackColor = KeyStateAxHost.OleToColor(Value)
        End Set
    End Property


    ''' <summary>
    ''' Background images are not supported: the getter always returns Nothing, and any non-null
    ''' value shows a message box before the base image is cleared.
    ''' </summary>
    Public Overrides Property BackgroundImage As Image
        Get
            Return Nothing
        End Get
        Set(ByVal Value As Image)
            If Not Value Is Nothing Then
                MsgBox("Not implemented.", MsgBoxStyle.Information)
            End If
            MyBase.BackgroundImage = Nothing
        End Set
    End Property

    Public Overrides Sub Refresh()
        MyBase.Refresh()
    End Sub

    ''' <summary>
    ''' Losing focus is handed to KeyStateAxHost together with this control, so the shared host
    ''' logic decides what follows.
    ''' </summary>
    Private Sub UserControl_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        KeyStateAxHost.HandleLostFocus(Me)
    End Sub

    <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As Message)

        ' Hosts may give focus to the window without WinForms raising Enter, so it is raised here;
        ' the message still reaches MyBase.WndProc below.
        If (m.Msg = 7) Then ' WM_SETFOCUS
            OnEnter(New EventArgs())
        ElseIf (m.Msg = 528) AndAlso (m.WParam.ToInt32() = 513 OrElse m.WParam.ToInt32() = 516) Then ' WM_PARENTNOTIFY with WM_LBUTTONDOWN or WM_RBUTTONDOWN
            If Not Me.ContainsFocus Then
                OnEnter(New EventArgs())
            End If
        ElseIf (m.Msg = 2) AndAlso Not Me.RecreatingHandle AndAlso Not Me.IsDisposed AndAlso Not Me.Disposing Then ' WM_DESTROY
            ' The RecreatingHandle check keeps a handle rebuild from disposing the control, and
            ' the disposal checks stop a second Dispose; the message still reaches MyBase.WndProc
            ' afterwards.
            Dispose()
        End If

        MyBase.WndProc(m)
    End Sub

    Private Sub UserControl_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        ' Each added child reports losing focus through HandleLeave.
        KeyStateAxHost.ForAllControls(e.Control, AddressOf HandleLeave)
    End Sub

    ''' <summary>
    ''' The EventHandler signature lets ForAllControls attach this to each child, and the body
    ''' replays the Leave, Validating, Validated order that WinForms would raise itself.
    ''' </summary>
    Friend Sub HandleLeave(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Focus moved to another child of this control, so it has not left.
        If Me.ContainsFocus Then
            Exit Sub
        End If

        OnLeave(e)

        If Me.CausesValidation = True Then

            Dim evnc As CancelEventArgs = New CancelEventArgs()

            OnValidating(evnc)
            ' A cancelled validation puts focus back on the active child; with no active child,
            ' Validated is still raised.
            If evnc.Cancel = True AndAlso Not Me.ActiveControl Is Nothing Then
                Me.ActiveControl.Focus()
            Else
                OnValidated(e)
            End If
        End If
    End Sub

    Public Event OnValueChanged(ByVal newValue As Integer)
    Public Event OnScroll(ByVal oldValue As Integer, ByVal newValue As Integer)

    ''' <summary>
    ''' The range properties pass straight to the inner scroll bar, which raises Minimum when
    ''' Maximum is set below it and lowers Maximum when Minimum is set above it. User scrolling tops
    ''' out at Maximum minus LargeChange plus one: with Minimum 0, Maximum 100 and LargeChange 10,
    ''' dragging stops at 91.
    ''' </summary>
    Public Property MaxValue As Integer
        Get
            Return vscrollBar.Maximum
        End Get
        Set(ByVal value As Integer)
            vscrollBar.Maximum = value
        End Set
    End Property

    Public Property MinValue As Integer
        Get
            Return vscrollBar.Minimum
        End Get
        Set(ByVal value As Integer)
            vscrollBar.Minimum = value
        End Set
    End Property

    ''' <summary>
    ''' The scroll bar throws ArgumentOutOfRangeException for a value outside MinValue to MaxValue;
    ''' a value that is accepted and different raises OnValueChanged through
    ''' VScrollBar_ValueChanged.
    ''' </summary>
    Public Property Value As Integer
        Get
            Return vscrollBar.Value
        End Get
        Set(ByVal value As Integer)
            vscrollBar.Value = value
        End Set
    End Property

    Public Property SmallChange As Integer
        Get
            Return vscrollBar.SmallChange
        End Get
        Set(ByVal value As Integer)
            vscrollBar.SmallChange = value
        End Set
    End Property

    Public Property LargeChange As Integer
        Get
            Return vscrollBar.LargeChange
        End Get
        Set(ByVal value As Integer)
            vscrollBar.LargeChange = value
        End Set
    End Property

    ''' <summary>
    ''' The width always returns to the system scroll bar width; any failure is ignored, keeping the
    ''' current width.
    ''' </summary>
    Private Sub UserControl_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            ' Setting Width raises Resize once more, but that second pass assigns the same width,
            ' which raises no further Resize, so the handler does not loop.
            Me.Width = SystemInformation.VerticalScrollBarWidth
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Raised only by user scrolling; OnValueChanged also fires when Value is set in code.
    ''' </summary>
    Private Sub VScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles vscrollBar.Scroll
        ' One drag fires this many times, including a closing end-of-scroll call where both values
        ' may match, because the ScrollEventType is not forwarded to the client.
        RaiseEvent OnScroll(e.OldValue, e.NewValue)
    End Sub

    Private Sub VScrollBar_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles vscrollBar.ValueChanged
        ' The scroll bar's current value is sent, so the argument equals what Value returns at
        ' this moment.
        RaiseEvent OnValueChanged(vscrollBar.Value)
    End Sub
End Class
