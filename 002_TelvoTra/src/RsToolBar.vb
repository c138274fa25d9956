' Wraps several ToolStrips in a flow layout panel as a COM-visible toolbar that reports clicks as
' one Action event carrying an integer key, and tracks a zoom mode plus a clamped zoom factor.
' GetToolStrip and GetToolStripButton map integer keys to designer items, and stamp each button
' they find with its key in Tag, which the click handler reads back. Zoom buttons, zoom menu picks
' and edits in toolStripZoomCtl all go through SetZoomMode and SetZoomFactor, which keep check
' marks, clamping and change events consistent. Load resets the zoom settings and clears the zoom
' menu, so configuration belongs after it.
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.ComponentModel

''' <summary>
''' The three GUID constants fix the COM class, interface and event-interface identities; changing
''' any of them makes existing COM clients see a different class.
''' </summary>
<ComClass(RsToolBar.ClassId, RsToolBar.InterfaceId, RsToolBar.EventsId)> _
Public Class RsToolBar
    Inherits System.Windows.Forms.UserControl

#Region " COM registration "
    Public Const ClassId As String = "123a0bd1-7792-4fde-aef0-b34e1b824fde"
    Public Const InterfaceId As String = "d2185e77-5e52-49e0-9b6d-71034383a529"
    Public Const EventsId As String = "bf5ee126-c670-413f-b655-afa74dc617e0"

    ''' <summary>
    ''' Runs the designer setup, then calls OnCreateControl directly so that hook also runs at
    ''' construction.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        OnCreateControl()
    End Sub

    ''' <summary>
    ''' COM registration invokes this when the assembly is registered, and the work is delegated to
    ''' ComRegistrar with the class type.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <ComRegisterFunction()> _
    Private Shared Sub RegisterClass(ByVal key As Type)
        ComRegistrar.RegisterType(key)
    End Sub
    ''' <summary>
    ''' Counterpart for unregistration; it stays paired with RegisterClass so that both directions
    ''' go through ComRegistrar.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <ComUnregisterFunction()> _
    Private Shared Sub UnregisterClass(ByVal key As Type)
        ComRegistrar.UnregisterType(key)
    End Sub
#End Region

#Region " Events "
    ''' <summary>
    ''' These parameterless events re-raise the base Click and DoubleClick, so COM clients receive
    ''' them without .NET sender and EventArgs arguments.
    ''' </summary>
    Public Event Click()
    Public Event DblClick()
    Private Sub RsToolBar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        RaiseEvent Click()
    End Sub
    Private Sub RsToolBar_DblClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        RaiseEvent DblClick()
    End Sub

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Visible and Enabled shadow the base members with Overloads and forward straight to MyBase,
    ''' so reading or writing through this class behaves like the inherited property.
    ''' </summary>
    Public Overloads Property Visible() As Boolean
        Get
            Visible = MyBase.Visible
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Visible() = Value
        End Set
    End Property

    Public Overloads Property Enabled() As Boolean
        Get
            Enabled = MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled() = Value
        End Set
    End Property

    ''' <summary>
    ''' Colours cross the COM boundary as Integer and are converted both ways by
    ''' KeyStateAxHost.
    ''' </summary>
    Public Overloads Property ForegroundColor() As Integer
        Get
            ForegroundColor = KeyStateAxHost.ColorToOLE(MyBase.ForeColor)
        End Get
        Set(ByVal Value As Integer)
            MyBase.ForeColor = KeyStateAxHost.OleToColor(Value)
        End Set
    End Property

    ''' <summary>
    ''' Uses the same Integer-to-Color round trip as ForegroundColor, applied to BackColor.
    ''' </summary>
    Public Overloads Property BackgroundColor() As Integer
        Get
            BackgroundColor = KeyStateAxHost.ColorToOLE(MyBase.BackColor)
        End Get
        Set(ByVal Value As Integer)
            MyBase.BackColor = KeyStateAxHost.OleToColor(Value)
        End Set
    End Property

    ''' <summary>
    ''' Background images are refused. The getter always yields Nothing, and the setter shows an
    ''' informational message box for any non-Nothing value, then clears the base image either way,
    ''' so assigning Nothing is silent.
    ''' </summary>
    Public Overrides Property BackgroundImage() As Image
        Get
            Return Nothing
        End Get
        Set(ByVal Value As Image)
            If Not Value Is Nothing Then
                MsgBox(StringResources.DecodeString(1342541144), MsgBoxStyle.Information)
            End If
            MyBase.BackgroundImage = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Only forwards to the base Refresh and adds no behaviour of its own.
    ''' </summary>
    Public Overrides Sub Refresh()
        MyBase.Refresh()
    End Sub

#End Region

#Region "Event Handling"
    ''' <summary>
    ''' When this control loses focus, KeyStateAxHost.HandleLostFocus receives the control itself.
    ''' </summary>
    Private Sub RsToolBar_LostFocus(ByVal sender As Object, _
        ByVal e As System.EventArgs) Handles Me.LostFocus
        KeyStateAxHost.HandleLostFocus(Me)
    End Sub

    ''' <summary>
    ''' The LinkDemand for unmanaged-code permission applies to direct callers of this override.
    ''' </summary>
    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, Flags:=Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As Message)
        Const WM_SETFOCUS As Integer = &H7
        Const WM_PARENTNOTIFY As Integer = &H210
        Const WM_LBUTTONDOWN As Integer = &H201
        Const WM_RBUTTONDOWN As Integer = &H204
        Const WM_DESTROY As Integer = &H2

        ' Each case only adds behaviour; every message, including the ones handled here, still
        ' reaches MyBase.WndProc at the end.
        Select Case m.Msg
            ' Raising Enter on WM_SETFOCUS makes the Enter event fire when the window itself
            ' receives focus through native messages.
            Case WM_SETFOCUS
                OnEnter(New EventArgs)
            ' A child window reports a mouse press to its parent through WM_PARENTNOTIFY. When
            ' WParam equals the left or right button-down code, Enter is raised, but only if focus
            ' is not already inside this control, so further clicks within it do not raise Enter
            ' again.
            Case WM_PARENTNOTIFY
                If m.WParam.ToInt32 = WM_LBUTTONDOWN _
                    OrElse m.WParam.ToInt32 = WM_RBUTTONDOWN Then
                    If Not ContainsFocus Then
                        OnEnter(New EventArgs)
                    End If
                End If
            ' Disposes the control when its window is destroyed, unless the handle is only
            ' being recreated. The guard prevents re-entering disposal. The message still
            ' passes to the base handler afterwards.
            Case WM_DESTROY
                If Not Me.RecreatingHandle AndAlso Not Me.IsDisposed AndAlso Not Me.Disposing Then
                    Dispose()
                End If
        End Select
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Every control added directly to this one is passed, together with HandleFocusLeave, to
    ''' KeyStateAxHost.ForAllControls, so focus-leave handling is wired up as children arrive.
    ''' </summary>
    Private Sub RsToolBar_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) _
        Handles Me.ControlAdded
        KeyStateAxHost.ForAllControls(e.Control, AddressOf Me.HandleFocusLeave)
    End Sub

    ''' <summary>
    ''' Emulates leaving the whole toolbar. It returns early while focus is still anywhere inside;
    ''' otherwise it raises Leave and, when CausesValidation is set, Validating. A cancelled
    ''' validation puts focus back on ActiveControl, and Validated is raised in every other case,
    ''' including a cancel when there is no active control.
    ''' </summary>
    Friend Sub HandleFocusLeave(ByVal sender As Object, ByVal e As EventArgs)
        If Me.ContainsFocus Then Return

        Me.OnLeave(e)

        If Me.CausesValidation Then
            Dim c As New CancelEventArgs
            Me.OnValidating(c)
            If c.Cancel AndAlso Not Me.ActiveControl Is Nothing Then
                Me.ActiveControl.Focus()
            Else
                Me.OnValidated(e)
            End If
        End If
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Each delegate takes a single Integer, so COM clients receive these events with plain integer
    ''' arguments instead of sender and EventArgs pairs.
    ''' </summary>
    Public Delegate Sub ActionDelegate(ByVal actionKey As Integer)
    Public Delegate Sub HeightChangedDelegate(ByVal newHeight As Integer)
    Public Delegate Sub ZoomFactorChangedDelegate(ByVal zoomFactor As Integer)
    Public Delegate Sub ZoomModeChangedDelegate(ByVal zoomMode As Integer)

    Public Event Action As ActionDelegate
    Public Event HeightChanged As HeightChangedDelegate
    Public Event ZoomModeChanged As ZoomModeChangedDelegate
    Public Event ZoomFactorChanged As ZoomFactorChangedDelegate

    ''' <summary>
    ''' Zoom limits and step. Load sets them to 10, 500 and 10, and every factor that passes through
    ''' SetZoomFactor or GetZoomFactorValue is clamped to the MinZoom to MaxZoom range.
    ''' </summary>
    Private m_MinZoom As Integer
    Private m_MaxZoom As Integer
    Private m_ZoomStep As Integer
    ''' <summary>
    ''' Last flow panel height reported through HeightChanged; it starts at 0, so the first non-zero
    ''' panel height is always reported.
    ''' </summary>
    Private m_nOldHeight As Integer
    ''' <summary>
    ''' Load sets this to 0, meaning no mode. SetZoomMode only accepts 1 (width button checked), 2
    ''' (fit button checked) and 3 (neither checked), and 3 is the state any explicit factor change
    ''' moves to.
    ''' </summary>
    Private m_ZoomMode As Integer
    ''' <summary>
    ''' Menu items that AddPredefinedZoom creates for values 2 and 1; SetZoomMode keeps their check
    ''' state in step with the fit and width buttons.
    ''' </summary>
    Private m_miPredefinedZoomFit As ToolStripMenuItem
    Private m_miPredefinedZoomWidth As ToolStripMenuItem
    ''' <summary>
    ''' Counter appended to zoom menu item names so each added item gets a distinct Name; Load does
    ''' not reset it.
    ''' </summary>
    Private m_nIDPool As Integer

    ''' <summary>
    ''' MinZoom, MaxZoom and ZoomStep are plain stores with no checks, and values set before Load
    ''' are overwritten by the Load handler. If MinZoom exceeds MaxZoom, the clamp yields MaxZoom
    ''' for every input; for example, with 600 and 500 every factor becomes 500.
    ''' </summary>
    Public Property MinZoom() As Integer
        Get
            MinZoom = m_MinZoom
        End Get
        Set(ByVal Value As Integer)
            m_MinZoom = Value
        End Set
    End Property

    Public Property MaxZoom() As Integer
        Get
            MaxZoom = m_MaxZoom
        End Get
        Set(ByVal Value As Integer)
            m_MaxZoom = Value
        End Set
    End Property

    Public Property ZoomStep() As Integer
        Get
            ZoomStep = m_ZoomStep
        End Get
        Set(ByVal Value As Integer)
            m_ZoomStep = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting ZoomMode goes through SetZoomMode without raising ZoomModeChanged, so changes made
    ''' by the host are not echoed back; values outside 1 to 3 are ignored.
    ''' </summary>
    Public Property ZoomMode() As Integer
        Get
            ZoomMode = m_ZoomMode
        End Get
        Set(ByVal Value As Integer)
            SetZoomMode(Value, False)
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the control's factor clamped to the limits. The setter clamps and pushes
    ''' the value into toolStripZoomCtl without raising ZoomFactorChanged; with limits 10 and 500,
    ''' assigning 700 stores 500.
    ''' </summary>
    Public Property ZoomFactorValue() As Integer
        Get
            ZoomFactorValue = GetZoomFactorValue()
        End Get
        Set(ByVal Value As Integer)
            SetZoomFactor(Value, False)
        End Set
    End Property

    ''' <summary>
    ''' Keys 65, 66 and 67 all map to BUTTON_ACT_APPLYRULESA, and other keys go through
    ''' GetToolStripButton. A key it cannot resolve yields Nothing, so the property access throws
    ''' and the exception is swallowed here, making such a call a silent no-op.
    ''' </summary>
    Public Sub SetButtonEnabled(ByVal actionKey As Integer, ByVal state As Boolean)
        Try
            Select Case actionKey
                Case 65, 66, 67
                    BUTTON_ACT_APPLYRULESA.Enabled = state
                Case Else
                    GetToolStripButton(actionKey).Enabled = state
            End Select
        Catch ex As Exception
            ' Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same key rules as SetButtonEnabled, with one addition: key 64 also shows or
    ''' hides toolStripSeparator1 together with its button.
    ''' </summary>
    Public Sub SetButtonVisible(ByVal actionKey As Integer, ByVal state As Boolean)
        Try
            Select Case actionKey
                Case 64
                    GetToolStripButton(actionKey).Visible = state
                    toolStripSeparator1.Visible = state
                Case 65, 66, 67
                    BUTTON_ACT_APPLYRULESA.Visible = state
                Case Else
                    GetToolStripButton(actionKey).Visible = state
            End Select
        Catch ex As Exception
            ' Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Key 65 sets the tooltip of BUTTON_ACT_APPLYRULESA, while keys 66 and 67 set the displayed
    ''' Text of BUTTON_ACT_APPLYRULESB and BUTTON_ACT_EDITRULES. Errors from unresolved keys are
    ''' swallowed as in SetButtonEnabled.
    ''' </summary>
    Public Sub SetButtonTooltipText(ByVal actionKey As Integer, ByVal text As String)
        Try
            Select Case actionKey
                Case 65
                    BUTTON_ACT_APPLYRULESA.ToolTipText = text
                Case 66
                    BUTTON_ACT_APPLYRULESB.Text = text
                Case 67
                    BUTTON_ACT_EDITRULES.Text = text
                Case Else
                    GetToolStripButton(actionKey).ToolTipText = text
            End Select
        Catch ex As Exception
            ' Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Strip ids follow GetToolStrip; an id with no strip, such as 2, is ignored here and in the
    ''' two setters below rather than raising an error.
    ''' </summary>
    Public Sub SetToolStripWidth(ByVal toolStripId As Integer, ByVal iWidth As Integer)
        Dim ts As ToolStrip = GetToolStrip(toolStripId)
        If Not ts Is Nothing Then
            ts.Width = iWidth
        End If
    End Sub

    Public Sub SetToolStripVisible(ByVal toolStripId As Integer, ByVal state As Boolean)
        Dim ts As ToolStrip = GetToolStrip(toolStripId)
        If Not ts Is Nothing Then
            ts.Visible = state
        End If
    End Sub

    Public Sub SetToolStripEnabled(ByVal toolStripId As Integer, ByVal state As Boolean)
        Dim ts As ToolStrip = GetToolStrip(toolStripId)
        If Not ts Is Nothing Then
            ts.Enabled = state
        End If
    End Sub

    ''' <summary>
    ''' Toggles the zoom control and all four zoom buttons together; the strip holding them is
    ''' separate and is id 5 in GetToolStrip.
    ''' </summary>
    Public Sub SetZoomEnabled(ByVal state As Boolean)
        toolStripZoomCtl.Enabled = state
        BUTTON_ACT_ZOOMWIDTH.Enabled = state
        BUTTON_ACT_ZOOMFIT.Enabled = state
        BUTTON_ACT_ZOOMIN.Enabled = state
        BUTTON_ACT_ZOOMOUT.Enabled = state
    End Sub

    ''' <summary>
    ''' Value 1 creates the checkable width item and 2 the checkable fit item, both remembered; 0
    ''' adds a separator. Any other value becomes a plain item whose Tag holds the value as text,
    ''' parsed as a factor when clicked. A second call with 1 or 2 replaces the remembered item, and
    ''' the earlier one then reaches the plain branch of the click handler, where tag 1 or 2 is
    ''' skipped.
    ''' </summary>
    Public Sub AddPredefinedZoom(ByVal sName As String, _
                                       ByVal nValue As Integer)
        Select Case nValue
            Case 1
                m_miPredefinedZoomWidth = AddZoomMenuItem(sName, CStr(nValue), True)
            Case 2
                m_miPredefinedZoomFit = AddZoomMenuItem(sName, CStr(nValue), True)
            Case 0 'separator
                toolStripZoomCtl.AddMenuSeperator()
            Case Else
                AddZoomMenuItem(sName, CStr(nValue), False)
        End Select
    End Sub

    ''' <summary>
    ''' Reads the factor from toolStripZoomCtl rather than from a stored field and clamps it; with
    ''' the Load defaults, a control value of 5 returns 10 and 650 returns 500.
    ''' </summary>
    Public Function GetZoomFactorValue() As Integer
        Return Math.Min(Math.Max(toolStripZoomCtl.ZoomFactor, m_MinZoom), m_MaxZoom)
    End Function

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Rejects modes outside 1 to 3 without changing anything. Otherwise it stores the mode, sets
    ''' the check states of the fit and width buttons, copies them onto the predefined menu items
    ''' when those exist, and raises ZoomModeChanged only when bFireEvent is True.
    ''' </summary>
    Private Sub SetZoomMode(ByVal zoomMode As Integer, ByVal bFireEvent As Boolean)
        If zoomMode < 1 Or zoomMode > 3 Then Exit Sub

        m_ZoomMode = zoomMode
        Select Case zoomMode
            Case 1
                BUTTON_ACT_ZOOMFIT.CheckState = CheckState.Unchecked
                BUTTON_ACT_ZOOMWIDTH.CheckState = CheckState.Checked
            Case 2
                BUTTON_ACT_ZOOMFIT.CheckState = CheckState.Checked
                BUTTON_ACT_ZOOMWIDTH.CheckState = CheckState.Unchecked
            Case 3
                BUTTON_ACT_ZOOMFIT.CheckState = CheckState.Unchecked
                BUTTON_ACT_ZOOMWIDTH.CheckState = CheckState.Unchecked
        End Select
        If Not m_miPredefinedZoomFit Is Nothing Then
            m_miPredefinedZoomFit.CheckState = BUTTON_ACT_ZOOMFIT.CheckState
        End If
        If Not m_miPredefinedZoomWidth Is Nothing Then
            m_miPredefinedZoomWidth.CheckState = BUTTON_ACT_ZOOMWIDTH.CheckState
        End If
        If bFireEvent Then RaiseEvent ZoomModeChanged(zoomMode)
    End Sub

    ''' <summary>
    ''' Clamps before writing to toolStripZoomCtl, so the control and the ZoomFactorChanged argument
    ''' both carry the clamped value.
    ''' </summary>
    Private Sub SetZoomFactor(ByVal zoomFactor As Integer, _
                                   ByVal bFireEvent As Boolean)
        Dim nZoomFactor As Integer

        nZoomFactor = Math.Min(Math.Max(zoomFactor, m_MinZoom), m_MaxZoom)
        toolStripZoomCtl.ZoomFactor = nZoomFactor
        If bFireEvent Then
            RaiseEvent ZoomFactorChanged(nZoomFactor)
        End If
    End Sub

    ''' <summary>
    ''' Ids 0, 1, 3, 4, 5 and 6 map to strips. Id 2 and any other id return Nothing, which the strip
    ''' setters check and which GetToolStripButton turns into a missing button.
    ''' </summary>
    Private Function GetToolStrip(ByVal toolStripId As Integer) As ToolStrip
        Dim ts As ToolStrip = Nothing

        Select Case toolStripId
            Case 0
                ts = toolStripScan
            Case 1
                ts = toolStripCommon
            Case 4
                ts = toolStripImaging
            Case 5
                ts = toolStripZoom
            Case 3
                ts = toolStripSelection
            Case 6
                ts = toolStripNavigation
        End Select

        Return ts
    End Function

    ''' <summary>
    ''' Resolves a key to a strip and to an item name decoded from StringResources, then looks the
    ''' item up by name. Keys given a name but no strip (23, 24, 38 to 40, and 50 to 63) and keys
    ''' not listed return Nothing. Finding a button also writes the key into its Tag, which is what
    ''' lets ActionToolStrip_ItemClicked report the key when that button is clicked.
    ''' </summary>
    Private Function GetToolStripButton(ByVal actionKey As Integer) As ToolStripButton
        Dim btn As ToolStripButton = Nothing
        Dim ts As ToolStrip = Nothing
        Dim sName As String = String.Empty

        ts = Nothing
        Select Case actionKey
            Case 1
                ts = GetToolStrip(0)
                sName = StringResources.DecodeString(1342543848)
            Case 2
                ts = GetToolStrip(0)
                sName = StringResources.DecodeString(1342548100)
            Case 3
                ts = GetToolStrip(0)
                sName = StringResources.DecodeString(1342548145)
            Case 4
                ts = GetToolStrip(0)
                sName = StringResources.DecodeString(1342548313)
            Case 5
                ts = GetToolStrip(0)
                sName = StringResources.DecodeString(1342548357)
            Case 6
                ts = GetToolStrip(1)
                sName = StringResources.DecodeString(1342548529)
            Case 7
                ts = GetToolStrip(1)
                sName = StringResources.DecodeString(1342548747)
            Case 8
                ts = GetToolStrip(1)
                sName = StringResources.DecodeString(1342548959)
            Case 9
                ts = GetToolStrip(0)
                sName = StringResources.DecodeString(1342543637)
            Case 10
                ts = GetToolStrip(0)
                sName = StringResources.DecodeString(1342547997)
            Case 11
                ts = GetToolStrip(0)
                sName = StringResources.DecodeString(1342543496)
            Case 12
                ts = GetToolStrip(4)
                sName = StringResources.DecodeString(1342549016)
            Case 13
                ts = GetToolStrip(4)
                sName = StringResources.DecodeString(1342549201)
            Case 14
                ts = GetToolStrip(4)
                sName = StringResources.DecodeString(1342549163)
            Case 15
                ts = GetToolStrip(4)
                sName = StringResources.DecodeString(1342548876)
            Case 16
                ts = GetToolStrip(1)
                sName = StringResources.DecodeString(1342548793)
            Case 17
                ts = GetToolStrip(3)
                sName = StringResources.DecodeString(1342549856)
            Case 18
                ts = GetToolStrip(3)
                sName = StringResources.DecodeString(1342549678)
            Case 25
                ts = GetToolStrip(3)
                sName = StringResources.DecodeString(1342549722)
            Case 26
                ts = GetToolStrip(3)
                sName = StringResources.DecodeString(1342549506)
            Case 27
                ts = GetToolStrip(3)
                sName = StringResources.DecodeString(1342549813)
            Case 28
                ts = GetToolStrip(3)
                sName = StringResources.DecodeString(1342549577)
            Case 19
                ts = GetToolStrip(6)
                sName = StringResources.DecodeString(1342549948)
            Case 20
                ts = GetToolStrip(6)
                sName = StringResources.DecodeString(1342546034)
            Case 21
                ts = GetToolStrip(6)
                sName = StringResources.DecodeString(1342549989)
            Case 22
                ts = GetToolStrip(6)
                sName = StringResources.DecodeString(1342545988)
            Case 23
                sName = StringResources.DecodeString(1342545962)
            Case 24
                sName = StringResources.DecodeString(1342545920)
            Case 29
                ts = GetToolStrip(0)
                sName = StringResources.DecodeString(1342543711)
            Case 30
                ts = GetToolStrip(5)
                sName = StringResources.DecodeString(1342549253)
            Case 31
                ts = GetToolStrip(5)
                sName = StringResources.DecodeString(1342549335)
            Case 32
                ts = GetToolStrip(5)
                sName = StringResources.DecodeString(1342549468)
            Case 33
                ts = GetToolStrip(5)
                sName = StringResources.DecodeString(1342549398)
            Case 34
                ts = GetToolStrip(0)
                sName = StringResources.DecodeString(1342543801)
            Case 35
                ts = GetToolStrip(0)
                sName = StringResources.DecodeString(1342548242)
            Case 36
                ts = GetToolStrip(0)
                sName = StringResources.DecodeString(1342548463)
            Case 37
                ts = GetToolStrip(4)
                sName = StringResources.DecodeString(1342549058)
            Case 38
                sName = StringResources.DecodeString(1342546167)
            Case 39
                sName = StringResources.DecodeString(1342546158)
            Case 40
                sName = StringResources.DecodeString(1342546118)
            Case 50
                sName = StringResources.DecodeString(1342546080)
            Case 51
                sName = StringResources.DecodeString(1342546073)
            Case 52
                sName = StringResources.DecodeString(1342546297)
            Case 53
                sName = StringResources.DecodeString(1342546259)
            Case 54
                sName = StringResources.DecodeString(1342546250)
            Case 55
                sName = StringResources.DecodeString(1342546209)
            Case 56
                sName = StringResources.DecodeString(1342546205)
            Case 57
                sName = StringResources.DecodeString(1342546431)
            Case 58
                sName = StringResources.DecodeString(1342546393)
            Case 59
                sName = StringResources.DecodeString(1342546365)
            Case 60
                sName = StringResources.DecodeString(1342546332)
            Case 61
                sName = StringResources.DecodeString(1342546556)
            Case 62
                sName = StringResources.DecodeString(1342546520)
            Case 63
                sName = StringResources.DecodeString(1342546481)
            Case 64
                ts = GetToolStrip(0)
                sName = StringResources.DecodeString(1342548090)
        End Select

        If Not (ts Is Nothing Or String.IsNullOrEmpty(sName)) Then
            btn = ts.Items(sName)
            btn.Tag = actionKey
        End If
        Return btn
    End Function

    ''' <summary>
    ''' Called from Load, this loop's effect comes only through GetToolStripButton, which stamps the
    ''' Tag of every resolvable button with its action key. Keys 65 to 67 are skipped; those buttons
    ''' have dedicated click handlers and special cases in the SetButton methods.
    ''' </summary>
    Private Sub SetButtonImages()
        Dim act As Integer
        Dim btn As ToolStripButton
        For act = 0 To 67
            If (act < 65 Or act > 67) Then
                btn = GetToolStripButton(act)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each call increments m_nIDPool first, so the first item gets suffix 1, the second 2, and so
    ''' on. The item is 174 by 22 pixels (&amp;HAE is 174), carries the display name as Text and the
    ''' value as a string in Tag, and is handed to toolStripZoomCtl.AddMenuItem.
    ''' </summary>
    Private Function AddZoomMenuItem(ByVal sName As String, _
                                     ByVal sValue As String, _
                                     ByVal bCheckable As Boolean) As ToolStripMenuItem
        m_nIDPool += 1

        Dim miZoomItem As New ToolStripMenuItem
        With miZoomItem
            .CheckOnClick = bCheckable
            .Name = StringResources.DecodeString(1342546475) & m_nIDPool.ToString
            .Size = New System.Drawing.Size(&HAE, 22)
            .Text = sName
            .Tag = sValue
        End With

        toolStripZoomCtl.AddMenuItem(miZoomItem)
        Return miZoomItem
    End Function

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Resets the zoom limits to 10 to 500 with step 10, sets the zoom mode to 0 and clears the
    ''' predefined item references. It then stamps button tags through SetButtonImages and clears
    ''' the zoom menu, so AddPredefinedZoom and the limit setters must be called after Load to take
    ''' effect.
    ''' </summary>
    Private Sub RsToolBar_Load(ByVal sender As Object, _
        ByVal e As System.EventArgs) Handles MyBase.Load
        DoubleBuffered = True
        m_MinZoom = 10
        m_MaxZoom = 500
        m_ZoomStep = 10
        m_nOldHeight = 0
        m_ZoomMode = 0
        m_miPredefinedZoomWidth = Nothing
        m_miPredefinedZoomFit = Nothing
        SetButtonImages()
        toolStripZoomCtl.ClearMenuItems()

    End Sub


    ''' <summary>
    ''' Keeps this control's height equal to the flow panel's height whenever something else resizes
    ''' it; errors during the assignment are ignored.
    ''' </summary>
    Private Sub RsToolBar_SizeChanged(ByVal sender As Object, _
        ByVal e As System.EventArgs) Handles Me.SizeChanged
        SuspendLayout()
        Try
            Height = flowLayoutPanel.Height
        Catch
        End Try
        ResumeLayout()
    End Sub

    ''' <summary>
    ''' Repeats the height sync when the panel itself changes size. HeightChanged is raised only
    ''' when the panel height differs from the last reported value, so a change from 0 to 52 fires
    ''' once and a second resize to 52 does not.
    ''' </summary>
    Private Sub ToolStrip_SizeChanged(ByVal sender As Object, _
        ByVal e As System.EventArgs) Handles flowLayoutPanel.SizeChanged
        SuspendLayout()
        Height = flowLayoutPanel.Height
        ResumeLayout()
        If m_nOldHeight <> flowLayoutPanel.Height Then
            m_nOldHeight = flowLayoutPanel.Height
            RaiseEvent HeightChanged(m_nOldHeight)
        End If
    End Sub

    ''' <summary>
    ''' Handles the action strips. Only items with a Tag raise Action, and SetButtonImages sets tags
    ''' for resolvable buttons. Keys 65 to 67 are left to the three click handlers at the end, which
    ''' raise Action themselves, so they are not reported from here as well. The clicked strip is
    ''' disabled and re-enabled before Action is raised.
    ''' </summary>
    Private Sub ActionToolStrip_ItemClicked(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) _
        Handles toolStripScan.ItemClicked, toolStripCommon.ItemClicked, toolStripImaging.ItemClicked, _
            toolStripSelection.ItemClicked, toolStripNavigation.ItemClicked
        If Not (e.ClickedItem.Tag Is Nothing) Then
            If (e.ClickedItem.Tag < 65 Or e.ClickedItem.Tag > 67) Then
                CType(sender, ToolStrip).Enabled = False
                CType(sender, ToolStrip).Enabled = True
                RaiseEvent Action(CType(e.ClickedItem.Tag, Integer))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Items without a Tag are ignored, so the zoom buttons need one to respond. Fit and width
    ''' switch mode only when it differs, so a repeat click raises no event. Zoom in and out move
    ''' the clamped factor by ZoomStep: in mode 3 ZoomFactorChanged is raised; otherwise the factor
    ''' changes silently and the switch to mode 3 raises ZoomModeChanged instead. In mode 1 at 100
    ''' with step 10, zoom in gives 110 and raises only ZoomModeChanged(3).
    ''' </summary>
    Private Sub RsToolBar_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) _
        Handles toolStripZoom.ItemClicked
        If Not (e.ClickedItem.Tag Is Nothing) Then
            If e.ClickedItem Is BUTTON_ACT_ZOOMFIT Then
                If Not m_ZoomMode = 2 Then
                    SetZoomMode(2, True)
                End If
            ElseIf e.ClickedItem Is BUTTON_ACT_ZOOMWIDTH Then
                If Not m_ZoomMode = 1 Then
                    SetZoomMode(1, True)
                End If
            ElseIf e.ClickedItem Is BUTTON_ACT_ZOOMIN Then
                If m_ZoomMode = 3 Then
                    SetZoomFactor(GetZoomFactorValue + m_ZoomStep, True)
                Else
                    SetZoomFactor(GetZoomFactorValue + m_ZoomStep, False)
                    SetZoomMode(3, True)
                End If
            ElseIf e.ClickedItem Is BUTTON_ACT_ZOOMOUT Then
                If m_ZoomMode = 3 Then
                    SetZoomFactor(GetZoomFactorValue - m_ZoomStep, True)
                Else
                    SetZoomFactor(GetZoomFactorValue - m_ZoomStep, False)
                    SetZoomMode(3, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The remembered fit and width items switch mode and are then checked explicitly, because
    ''' CheckOnClick toggles and would leave an already checked item unchecked. Other items parse
    ''' their Tag as a factor; non-numeric tags and values of 2 or less are ignored, and valid ones
    ''' follow the same mode-3 event rule as the zoom buttons. Focus then moves to toolStripZoom,
    ''' and any failure there is ignored.
    ''' </summary>
    Private Sub ZoomToolStrip_ItemClicked(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles toolStripZoomCtl.MenuItemClick
        If (sender Is m_miPredefinedZoomFit) Then
            If Not m_ZoomMode = 2 Then
                SetZoomMode(2, True)
            End If
            m_miPredefinedZoomFit.CheckState = CheckState.Checked
        ElseIf (sender Is m_miPredefinedZoomWidth) Then
            If Not m_ZoomMode = 1 Then
                SetZoomMode(1, True)
            End If
            m_miPredefinedZoomWidth.CheckState = CheckState.Checked
        Else
            Dim miZoomItem As ToolStripMenuItem
            miZoomItem = CType(sender, ToolStripMenuItem)
            Dim nZoomFactor As Integer = 0
            If Integer.TryParse(CStr(miZoomItem.Tag), nZoomFactor) Then
                If nZoomFactor > 2 Then
                    If m_ZoomMode = 3 Then
                        SetZoomFactor(nZoomFactor, True)
                    Else
                        SetZoomFactor(nZoomFactor, False)
                        SetZoomMode(3, True)
                    End If
                End If
            End If
            Try
                toolStripZoom.Focus()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Handles edits made directly in toolStripZoomCtl. The control's value is clamped and written
    ''' back, so an entry such as 800 becomes 500 in the control too. The same rule then applies:
    ''' ZoomFactorChanged in mode 3, otherwise a silent factor set followed by ZoomModeChanged(3).
    ''' </summary>
    Private Sub ToolStripZoomControl_ZoomFactorChanged(ByVal sender As Object, _
        ByVal e As ZoomControl.ZoomFactorChangedEventArgs) _
        Handles toolStripZoomCtl.ZoomFactorChanged
        Dim nZoomFactor As Integer
        nZoomFactor = GetZoomFactorValue()
        If m_ZoomMode = 3 Then
            SetZoomFactor(nZoomFactor, True)
        Else
            SetZoomFactor(nZoomFactor, False)
            SetZoomMode(3, True)
        End If
    End Sub

    ''' <summary>
    ''' These three handlers cover the button part of BUTTON_ACT_APPLYRULESA, BUTTON_ACT_APPLYRULESB
    ''' and BUTTON_ACT_EDITRULES. Each reads a sender property through late-bound CallByName, with
    ''' the property name decoded from StringResources, and raises Action with the value converted
    ''' by Convert.ToInt32. A Nothing value becomes 0, and a value that cannot convert throws out of
    ''' the handler.
    ''' </summary>
    Private Sub OpenToolStripMenuItem_Click(ByVal sender As Object, _
        ByVal e As System.EventArgs) Handles BUTTON_ACT_APPLYRULESA.ButtonClick
        RaiseEvent Action(Convert.ToInt32(CallByName(sender, StringResources.DecodeString(1342546458), CallType.Get)))
    End Sub

    Private Sub SaveToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles BUTTON_ACT_APPLYRULESB.Click
        RaiseEvent Action(Convert.ToInt32(CallByName(sender, StringResources.DecodeString(1342546458), CallType.Get)))
    End Sub

    Private Sub PrintToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles BUTTON_ACT_EDITRULES.Click
        RaiseEvent Action(Convert.ToInt32(CallByName(sender, StringResources.DecodeString(1342546458), CallType.Get)))
    End Sub

#End Region

End Class
