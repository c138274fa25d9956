' A COM-registered control that shows three flat tab buttons, tracks which one is selected and
' reports the changes to COM clients through parameterless events. Mouse-downs on the buttons,
' SelectedIndex and SelectTabButton all go through SetNewTabButton. It restyles the buttons,
' stores the index parsed from the chosen button's Tag in l_nSelectedIndex and raises
' OnTabButtonChanged. Colour properties exchange OLE colour integers through KeyStateAxHost
' helpers. WndProc and HandleLeave make focus entering or leaving the control or its children
' raise Enter, Leave and validation as one unit.
Imports System.ComponentModel
Imports System.Security.Permissions
Imports System.Runtime.InteropServices

<ComClass(TabCtl.ClassId, TabCtl.InterfaceId, TabCtl.EventsId)> _
Public Class TabCtl


#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "fd84bf62-fe42-424d-b7ac-c4298f4b7842"
    Public Const InterfaceId As String = "4e80c824-2a5c-4116-8211-a8cd74042b49"
    Public Const EventsId As String = "3f49dfad-f47b-4159-9ed4-51b0eef73e3f"
#End Region
    Public Sub New()

        InitializeComponent()

        MyBase.OnCreateControl()

        ' -1 means no tab is selected, the same value SetNewTabButton stores when given no button.
        l_nSelectedIndex = -1
    End Sub

    <ComRegisterFunction(), _
     EditorBrowsable(EditorBrowsableState.Never)> _
    Private Shared Sub RegisterClass(ByVal key As Type)

        ' This call is required by the ComRegisterFunctionAttribute.
        ComRegistrar.RegisterType(key)
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never), _
     ComUnregisterFunction()> _
    Private Shared Sub UnregisterClass(ByVal key As Type)
        ' This call is required by the ComRegisterFunctionAttribute.
        ComRegistrar.UnregisterType(key)
    End Sub

    ''' <summary>
    ''' These events are re-raised from the .NET Click and DoubleClick events, so COM clients
    ''' receive them without sender or EventArgs.
    ''' </summary>
    Public Event Click()
    Public Event DblClick()

    Private Sub MyClick(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Click
        RaiseEvent Click()
    End Sub

    Private Sub MyDblClick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DoubleClick
        RaiseEvent DblClick()
    End Sub

    Public Overloads Property Visible As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(value As Boolean)
            MyBase.Visible = value
        End Set
    End Property

    Public Overloads Property Enabled As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(value As Boolean)
            MyBase.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Callers read and write OLE colour integers, which are converted to and from ForeColor by
    ''' KeyStateAxHost.
    ''' </summary>
    Public Property ForegroundColor As Integer
        Get
            Return KeyStateAxHost.ColorToOLE(MyBase.ForeColor)
        End Get
        Set(value As Integer)
            MyBase.ForeColor = KeyStateAxHost.OleToColor(value)
        End Set
    End Property

    Public Property BackgroundColor As Integer
        Get
            Return KeyStateAxHost.ColorToOLE(MyBase.BackColor)
        End Get
        Set(value As Integer)
            MyBase.BackColor = KeyStateAxHost.OleToColor(value)
        End Set
    End Property

    ''' <summary>
    ''' The getter always returns Nothing. Setting a non-null image only shows an information box
    ''' saying the parameter is ignored, and the base image is cleared.
    ''' </summary>
    Public Overloads Overrides Property BackgroundImage As Image
        Get
            Return Nothing
        End Get
        Set(value As Image)
            If Not value Is Nothing Then MsgBox("Parametr ignorowany, dla tego komponentu nie ma tła", MsgBoxStyle.Information, Nothing)
            MyBase.BackgroundImage = Nothing
        End Set
    End Property

    Public Overloads Overrides Sub Refresh()
        MyBase.Refresh()
    End Sub

    Private Sub PropagateLostFocus(sender As Object, e As EventArgs) Handles Me.LostFocus
        KeyStateAxHost.HandleLostFocus(Me)
    End Sub

#Region " Wyłapywanie TAb na zewnątrz "
    ' Propagacja GotFocus na zewnątrz
    <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Select Case m.Msg
            Case 7
                ' WM_SETFOCUS
                Me.OnEnter(New System.EventArgs)
            Case 528
                ' WM_PARENTNOTIFY
                If m.WParam.ToInt32 = 513 OrElse m.WParam.ToInt32 = 516 Then
                    ' A left or right button press on a child raises Enter only when focus is not
                    ' already inside this control, so repeated clicks inside it do not raise Enter
                    ' again.
                    If Me.ContainsFocus Then Exit Select

                    Me.OnEnter(New System.EventArgs)
                End If
            Case 2
                ' WM_DESTROY

                If (Me.RecreatingHandle OrElse Me.IsDisposed OrElse Me.Disposing) Then Exit Select
                ' A window destroyed other than by handle recreation or disposal also disposes
                ' this control.
                Me.Dispose()
        End Select

        ' Every message, including those handled above, still reaches the base procedure.
        MyBase.WndProc(m)
    End Sub

    Private Sub MyInit(sender As Object, e As ControlEventArgs) Handles Me.ControlAdded
        ' Each added child is passed with HandleLeave to KeyStateAxHost.ForAllControls, so losing
        ' focus inside a child can reach HandleLeave.
        KeyStateAxHost.ForAllControls(e.Control, New EventHandler(AddressOf HandleLeave))
    End Sub

    ''' <summary>
    ''' Leave and validation are raised only once focus has left the whole control. A cancelled
    ''' Validating puts focus back on the active child and skips Validated. Validated is raised
    ''' otherwise, including after a cancel when there is no active child.
    ''' </summary>
    Friend Sub HandleLeave(sender As Object, e As EventArgs)

        ' Jeśli nadal w kontrolce coś ma focus to nie propagujemy
        If Me.ContainsFocus Then Exit Sub

        ' Kod zdarzenia LostFocus
        Me.OnLeave(e)
        If Me.CausesValidation Then
            Dim ee As New CancelEventArgs
            Me.OnValidating(ee)
            If (ee.Cancel AndAlso Not (Me.ActiveControl Is Nothing)) Then
                Me.ActiveControl.Focus()
            Else
                Me.OnValidated(e)
            End If
        End If
    End Sub
#End Region


    Public Event OnTabButtonChanged(newValue As Integer)
    ''' <summary>
    ''' True hides ProcessedButton and gives row 0 all the height. False shows the button and splits
    ''' the rows 50/50. Layout is suspended so both row changes apply in one pass.
    ''' </summary>
    Public Property ReadOnlyMode() As Boolean
        Get
            Return Not ProcessedButton.Visible
        End Get
        Set(value As Boolean)
            ProcessedButton.Visible = Not value
            LayoutPanel.SuspendLayout()
            If (value) Then
                LayoutPanel.RowStyles(0) = New RowStyle(SizeType.Percent, 100)
                LayoutPanel.RowStyles(1) = New RowStyle(SizeType.Percent, 0)
            Else
                LayoutPanel.RowStyles(0) = New RowStyle(SizeType.Percent, 50)
                LayoutPanel.RowStyles(1) = New RowStyle(SizeType.Percent, 50)
            End If
            LayoutPanel.ResumeLayout()
        End Set
    End Property

    Private l_nSelectedIndex As Integer

    ''' <summary>
    ''' The stored value comes from the button's Tag, not from the value passed. Setting 5 matches
    ''' no button, so SetNewTabButton(Nothing) resets the index to -1 and raises no event.
    ''' </summary>
    Public Property SelectedIndex As Integer
        Get
            Return l_nSelectedIndex
        End Get
        Set(value As Integer)
            SelectTabButton(value)
        End Set
    End Property

    Public Sub SelectTabButton(nTabIndex As Integer)
        Dim oBtn As FlatButton = Nothing
        Select Case nTabIndex
            Case 0 : oBtn = DocListButton
            Case 1 : oBtn = SearchListButton
            Case 2 : oBtn = ProcessedButton
        End Select
        SetNewTabButton(oBtn)
    End Sub

    Public Sub SetTabButtonText(nTabIndex As Integer, sText As String)
        Select Case nTabIndex
            Case 0 : DocListButton.Text = sText
            Case 1 : SearchListButton.Text = sText
            ' Indices outside 0 to 2 are ignored.
            Case 2 : ProcessedButton.Text = sText
        End Select
    End Sub

    Private Sub BtnClick(sender As Object, e As EventArgs) Handles MyBase.Load
        ' On load every button is reset to the unselected style and the index to -1, without
        ' raising OnTabButtonChanged.
        SetNewTabButton(Nothing)
    End Sub

    Private Sub SetNewTabButton(oBtn As FlatButton)
        Dim default_font As String = "Segoe UI Symbol"
        Dim bold_font As String = "Segoe UI Semibold"
        ' Before Windows major version 6 the selected button uses the same font as the others.
        If Environment.OSVersion.Version.Major < 6 Then bold_font = default_font
        SearchListButton.BackColor = System.Drawing.SystemColors.ButtonFace
        SearchListButton.Font = New Font(default_font, SearchListButton.Font.Size, FontStyle.Regular)

        DocListButton.BackColor = System.Drawing.SystemColors.ButtonFace
        DocListButton.Font = New Font(default_font, DocListButton.Font.Size, FontStyle.Regular)

        ProcessedButton.BackColor = System.Drawing.SystemColors.ButtonFace
        ProcessedButton.Font = New Font(default_font, ProcessedButton.Font.Size, FontStyle.Regular)

        If Not oBtn Is Nothing Then
            oBtn.BackColor = System.Drawing.Color.LightSteelBlue
            oBtn.Font = New Font(bold_font, oBtn.Font.Size, FontStyle.Bold)
            Dim nNewTabIndex As Integer = -1
            ' If the Tag does not parse as an integer, the button is highlighted but the index
            ' keeps its old value and no event is raised. Choosing the already selected button
            ' raises the event again.
            If Integer.TryParse(CStr(oBtn.Tag), nNewTabIndex) Then
                l_nSelectedIndex = nNewTabIndex
                RaiseEvent OnTabButtonChanged(nNewTabIndex)
            End If
        Else
            l_nSelectedIndex = -1
        End If
    End Sub

    ''' <summary>
    ''' Selection happens on MouseDown with any mouse button, before any Click.
    ''' </summary>
    Private Sub TabButtonClick(sender As Object, e As MouseEventArgs) Handles SearchListButton.MouseDown, DocListButton.MouseDown, ProcessedButton.MouseDown
        SetNewTabButton(DirectCast(sender, FlatButton))
    End Sub

End Class
