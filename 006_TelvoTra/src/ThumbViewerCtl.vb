' Hosts an inner thumbControl inside a COM-registered user control, so that an ActiveX host can
' list, select, reorder and create thumbnails that live behind an ODBC connection. Events from the
' inner control are raised again with classic VB-style integer arguments. Focus, leave and
' validation notifications are built from window messages and from handlers attached to child
' controls. Nearly every public member passes straight through to thumbControl, and many of them
' turn exceptions into False, -1 or a debug log entry. The only behaviour state kept here is the
' COM extraction flag, which gates CreateThumbFromFile.
Option Strict On
Option Explicit On

Imports TelvoTra.ThumbViewer
Imports System.Data.Odbc
Imports System.IO
Imports Microsoft.InteropFormTools.Utility
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports TelvoTra.CommonComponents
Imports TelvoTra.Logging
Imports TelvoTra.Helper

''' <summary>
''' ComClass ties the class, interface and events GUIDs below to the COM type, so changing any
''' constant breaks hosts that were built against the registered identity.
''' </summary>
<ComClass(ThumbViewerCtl.ClassId, ThumbViewerCtl.InterfaceId, ThumbViewerCtl.EventsId)> _
Public Class ThumbViewerCtl

    Public Const ClassId As String = "aaf46322-29a5-4b10-be65-3ab4c4458347"
    Public Const InterfaceId As String = "9f47a894-9070-4fe8-a5a5-be94182e6575"
    Public Const EventsId As String = "17ed0566-503b-466b-ae81-51f90566987f"

    ''' <summary>
    ''' Runs during COM registration and hands the work to ActiveXRegistration, which lets ActiveX
    ''' containers find the control.
    ''' </summary>
    <ComRegisterFunction(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Shared Sub Register(ByVal t As Type)
        ActiveXRegistration.Register(t)
    End Sub

    <ComUnregisterFunction(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Shared Sub Unregister(ByVal t As Type)
        ActiveXRegistration.Unregister(t)
    End Sub

    Public Event Click()
    Public Event MouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Single, ByVal Y As Single)
    Public Event MouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Single, ByVal Y As Single)
    Public Event KeyUp(ByVal KeyCode As Integer, ByVal Shift As Integer)
    Public Event KeyDown(ByVal KeyCode As Integer, ByVal Shift As Integer)
    Public Event KeyPress(ByVal KeyAscii As Integer)
    Public Event DblClick()
    ''' <summary>
    ''' Shadows hides any inherited member named ItemClick, so COM clients see only this
    ''' index-and-key signature.
    ''' </summary>
    Public Shadows Event ItemClick(ByVal ItemIndex As Integer, ByVal ItemKey As String)
    Public Event ItemDoubleClick(ByVal ItemIndex As Integer, ByVal ItemKey As String)
    ''' <summary>
    ''' Cancel is ByRef so the host can veto a drop that the inner control reports as moving items
    ''' within itself.
    ''' </summary>
    Public Event SelfDropSelection(ByVal DropIndex As Integer, ByRef Cancel As Boolean)

    Private mSize As Size
    Private mConn As OdbcConnection
    Private mbAllowCOMThumbExtraction As Boolean

#Region "OCX Inteface"
    Private Sub thumbControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles thumbControl.Click
        RaiseEvent Click()
    End Sub

    Private Sub thumbControl_DblClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles thumbControl.DoubleClick
        RaiseEvent DblClick()
    End Sub

    Private Sub thumbControl_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles thumbControl.ItemClick
        ' Keys of zero or one character are not forwarded, so a key "7" raises nothing while "12"
        ' raises ItemClick.
        Dim sKey As String = CStr(e.Item.VirtualItemKey)
        If sKey.Length > 1 Then
            RaiseEvent ItemClick(e.Item.Index, sKey)
        End If
    End Sub

    Private Sub thumbControl_ItemDoubleClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles thumbControl.ItemDoubleClick
        RaiseEvent ItemDoubleClick(e.Item.Index, CStr(e.Item.VirtualItemKey))
    End Sub

    Private Sub thumbControl_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles thumbControl.KeyDown
        ' Modifiers are packed as Shift=1, Control=2, Alt=4, the way classic VB key events expect
        ' them; Ctrl+Shift gives 3.
        Dim i As Integer = 0
        If e.Shift Then i += 1
        If e.Control Then i += 2
        If e.Alt Then i += 4

        RaiseEvent KeyDown(CInt(e.KeyCode), i)
    End Sub

    Private Sub thumbControl_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles thumbControl.KeyPress
        RaiseEvent KeyPress(AscW(e.KeyChar))
    End Sub

    Private Sub thumbControl_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles thumbControl.KeyUp
        Dim i As Integer = 0
        If e.Shift Then i += 1
        If e.Control Then i += 2
        If e.Alt Then i += 4

        RaiseEvent KeyUp(CInt(e.KeyCode), i)
    End Sub

    Private Sub thumbControl_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles thumbControl.MouseDown
        ' Buttons map to Left=1, Right=2, Middle=4; any other button, such as the X buttons, is
        ' reported as 0.
        Dim b As Integer = 0
        Dim i As Integer = 0
        Select Case e.Button
            Case MouseButtons.Left
                b = 1
            Case MouseButtons.Right
                b = 2
            Case MouseButtons.Middle
                b = 4
        End Select

        ' MouseEventArgs carries no modifier state, so the keyboard state is read from
        ' Control.ModifierKeys when the event is handled, using the same 1/2/4 packing as the key
        ' events.
        If (System.Windows.Forms.Control.ModifierKeys And Keys.Shift) <> 0 Then i += 1
        If (System.Windows.Forms.Control.ModifierKeys And Keys.Control) <> 0 Then i += 2
        If (System.Windows.Forms.Control.ModifierKeys And Keys.Alt) <> 0 Then i += 4

        RaiseEvent MouseDown(b, i, e.Location.X, e.Location.Y)
    End Sub

    Private Sub thumbControl_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles thumbControl.MouseUp
        Dim b As Integer = 0
        Dim i As Integer = 0
        Select Case e.Button
            Case MouseButtons.Left
                b = 1
            Case MouseButtons.Right
                b = 2
            Case MouseButtons.Middle
                b = 4
        End Select

        If (System.Windows.Forms.Control.ModifierKeys And Keys.Shift) <> 0 Then i += 1
        If (System.Windows.Forms.Control.ModifierKeys And Keys.Control) <> 0 Then i += 2
        If (System.Windows.Forms.Control.ModifierKeys And Keys.Alt) <> 0 Then i += 4

        RaiseEvent MouseUp(b, i, e.Location.X, e.Location.Y)
    End Sub

    Public Overloads Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Visible = Value
        End Set
    End Property

    Public Overloads Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Hosts pass OLE integer colours, so Utility.OleColor converts them in both directions before
    ''' ForeColor is read or written.
    ''' </summary>
    Public Overloads Property ForegroundColor() As Integer
        Get
            Return Utility.OleColor(MyBase.ForeColor)
        End Get
        Set(ByVal Value As Integer)
            MyBase.ForeColor = Utility.OleColor(Value)
        End Set
    End Property

    Public Overloads Property BackgroundColor() As Integer
        Get
            Return Utility.OleColor(MyBase.BackColor)
        End Get
        Set(ByVal Value As Integer)
            MyBase.BackColor = Utility.OleColor(Value)
        End Set
    End Property

    ''' <summary>
    ''' Reading always gives Nothing, and writing always clears the base image; passing a non-null
    ''' image only shows an information box.
    ''' </summary>
    Public Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            Return Nothing
        End Get
        Set(ByVal Value As System.Drawing.Image)
            If Not Value Is Nothing Then
                MsgBox("SetBackgroundImage", MsgBoxStyle.Information)
            End If
            MyBase.BackgroundImage = Nothing
        End Set
    End Property

    Public ReadOnly Property hWnd() As Integer
        Get
            Return CInt(Handle.ToInt32)
        End Get
    End Property

    Public Property DocumentInfoMode() As Boolean
        Get
            ' If thumbControl throws, the getter reaches End Get without a Return and yields the
            ' Boolean default, False.
            Try
                Return thumbControl.DocumentInfoMode
            Catch
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                thumbControl.DocumentInfoMode = Value
                ' The refresh makes the mode switch visible at once, without waiting for the next
                ' repaint.
                thumbControl.Refresh()
            Catch
            End Try
        End Set
    End Property

    Public Property AllowCOMThumbExtraction() As Boolean
        Get
            Return mbAllowCOMThumbExtraction
        End Get
        Set(ByVal Value As Boolean)
            ' The flag is stored before it is forwarded, so CreateThumbFromFile and the getter
            ' follow the requested value even when the inner control rejects it and only a log
            ' entry is written.
            mbAllowCOMThumbExtraction = Value
            Try
                thumbControl.AllowCOMThumbExtraction = mbAllowCOMThumbExtraction
            Catch ex As Exception
                LogMe.Debug(1, "COMThumbEnabler exception (ThumbViewerCtl): ", ex.ToString())
            End Try
        End Set
    End Property

    Public Overrides Sub Refresh()
        ' An exception from the inner refresh is swallowed, so the base control is still
        ' refreshed.
        Try
            thumbControl.Refresh()
        Catch
        End Try
        MyBase.Refresh()
    End Sub

    Private Sub ThumbViewerCtl_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        ' Each GotFocus calls Utility.ActivateWindow with this control.
        Utility.ActivateWindow(Me)
    End Sub

    <System.Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, Flags:=Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As Message)

        ' &H7 = WM_SETFOCUS
        If m.Msg = &H7 Then
            ' Focus set directly on this window raises Enter, because ActiveX hosts do not always
            ' route focus through WinForms.
            OnEnter(New EventArgs)
        Else
            ' &H210 = WM_PARENTNOTIFY
            If m.Msg = &H210 Then
                Dim Par As IntPtr = m.WParam
                ' &H201 = WM_LBUTTONDOWN, &H204 = WM_RBUTTONDOWN
                If (Par.ToInt32() = &H201) OrElse (m.WParam.ToInt32 = &H204) Then
                    ' A left or right click on a child raises Enter only when focus is outside
                    ' this control, so moving between children does not repeat Enter.
                    If Not Me.ContainsFocus Then
                        OnEnter(New EventArgs)
                    End If
                End If
            ' &H2 = WM_DESTROY
            ElseIf m.Msg = &H2 Then
                ' On WM_DESTROY the control disposes itself, except while WinForms recreates the
                ' handle or disposal is already in progress, which prevents re-entrant Dispose.
                If Not Me.RecreatingHandle AndAlso (Not Me.IsDisposed) AndAlso Not (Me.Disposing) Then
                    Me.Dispose()
                End If
            End If

        End If
        ' Every message, including WM_DESTROY after Dispose, still gets default processing.
        MyBase.WndProc(m)
    End Sub

    Private Sub ThumbViewerCtl_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        ' Every child added gets HandleControlLeave, so leaving any child can end focus for the
        ' control as a whole.
        Utility.[AddHandler](e.Control, AddressOf HandleControlLeave)
    End Sub

    Friend Sub HandleControlLeave(ByVal sender As Object, ByVal e As EventArgs)
        ' Leaving one child for another child is ignored; the rest runs only when focus has left
        ' the whole control.
        If Me.ContainsFocus Then Return

        OnLeave(e)

        If CausesValidation Then
            Dim cancelArgs As CancelEventArgs = New CancelEventArgs
            ' Validation follows Leave, as WinForms orders it; if a handler cancels it, focus
            ' returns to the active child and Validated is skipped.
            OnValidating(cancelArgs)

            If cancelArgs.Cancel AndAlso (ActiveControl IsNot Nothing) Then
                ActiveControl.Focus()
            Else
                OnValidated(e)
            End If
        End If
    End Sub

#End Region

#Region "Public Interface"

    ' open log file
    Public Sub EnableLog(ByVal nLogLevel As Integer, ByVal sLogFile As String)
        ' The file name is set before the level, so the confirmation line written last uses both
        ' new settings.
        LogMe.LogFileName = sLogFile
        LogMe.LogLevel = nLogLevel
        LogMe.Debug("Log started successfully.")
    End Sub
    ' connect to DB
    Public Function Connect(ByVal sServerName As String, ByVal sDatabaseName As String, ByVal sUserName As String, ByVal sPassword As String, ByVal nDBMS As Integer, ByVal nPort As Integer, ByVal bReadOnly As Boolean) As Boolean
        Try
            ' In read-only mode dragging is allowed only in document-info mode; otherwise it is
            ' always on, and AllowDrop mirrors the result. Example: bReadOnly=True with
            ' DocumentInfoMode=False disables both drag and drop.
            If bReadOnly Then
                thumbControl.AllowDrag = thumbControl.DocumentInfoMode
            Else
                thumbControl.AllowDrag = True
            End If
            thumbControl.AllowDrop = thumbControl.AllowDrag
            ' The arguments are reordered for the inner control, with nDBMS first. Any exception,
            ' including one while setting the drag flags, returns False.
            Return thumbControl.Connect(nDBMS, sServerName, sDatabaseName, sUserName, sPassword, nPort, bReadOnly)
        Catch
            Return False
        End Try
    End Function
    ' disconnect from DB
    Public Function Disconnect() As Boolean
        Try
            Return thumbControl.Disconnect
        Catch
            Return False
        End Try
    End Function
    'rebuild
    Public Sub UpdateThumbs()
        thumbControl.UpdateItems()
    End Sub

    Public Sub Clear()
        thumbControl.Items.Clear()
    End Sub
    'get thumb index
    Public Function HitTest(ByVal X As Single, ByVal Y As Single) As Integer
        Dim hi As TelvoTra.ThumbViewer.ThumbControl.HitInfo = Nothing

        Try
            ' Returns -1 when the point hits no item or the test throws; Single coordinates are
            ' rounded by CInt, so 10.5 becomes 10 under banker's rounding.
            thumbControl.HitTest(New Point(CInt(X), CInt(Y)), hi)
            If hi.ItemHit Then
                Return hi.ItemIndex
            End If
        Catch ex As Exception
            LogMe.Debug(1, "HitTest exception: ", ex.ToString())
        End Try
        Return -1
    End Function

    Public Sub SetThumbSize(ByVal nWidth As Integer, ByVal nHeight As Integer)
        ' The new size goes straight to the inner control.
        thumbControl.ThumbnailSize = New Size(nWidth, nHeight)
    End Sub
    Public Function WriteThumb(ByVal nId As Integer, ByVal nIndex As Integer, ByVal btThumb As Object, ByVal nWidth As Integer, ByVal nHeight As Integer) As Boolean
        Try
            ' btThumb must hold a Byte array; any other type throws in CType, which is logged, and
            ' False is returned.
            Return thumbControl.WriteThumb(nId, nIndex, CType(btThumb, Byte()), nWidth, nHeight)
        Catch ex As Exception
            LogMe.Debug(1, "WriteThumb exception: ", ex.ToString())
            Return False
        End Try
    End Function
    Public Function CreateThumbFromFile(ByVal sFileName As String, ByRef btThumb As Object, ByVal nWidth As Integer, ByVal nHeight As Integer) As Boolean
        Try
            ' Extraction runs only while AllowCOMThumbExtraction is set; otherwise the call logs
            ' and returns False, leaving btThumb unchanged.
            If mbAllowCOMThumbExtraction Then
                LogMe.Debug(2, "CreateThumbFromFile:")
                Dim img As System.Drawing.Image = ExtractThumbnail(sFileName, New Size(nWidth, nHeight))
                If img Is Nothing Then
                    LogMe.Debug(2, "Unable to load resource")
                    ' Exit Try skips to the final Return False, so a file that cannot be loaded
                    ' gives False and leaves btThumb unchanged.
                    Exit Try
                End If
                Dim ms As New MemoryStream()
                ' The image is disposed even when PNG encoding fails; that failure is then caught
                ' below and returns False.
                Try
                    img.Save(ms, Drawing.Imaging.ImageFormat.Png)
                Finally
                    img.Dispose()
                End Try
                ' The PNG bytes go back as an Object holding a Byte array, a form that WriteThumb
                ' can accept through its Object parameter.
                btThumb = CType(ms.ToArray().Clone(), [Object])
                ms.Close()
                Return True
            Else
                LogMe.Debug(1, "COMThumbExtractor is disabled")
            End If
        Catch ex As Exception
            LogMe.Debug(1, "CreateThumbFromFile exception: ", ex.ToString())
        End Try
        Return False
    End Function

    Public Sub AddThumb(ByVal sDescription As String, ByVal sKey As String)
        thumbControl.AddItem(sKey, sDescription)
    End Sub

    Public Sub UpdateThumb(ByVal sDescription As String, ByVal sKey As String, ByVal bTextOnly As Boolean)
        thumbControl.UpdateItem(sKey, sDescription, bTextOnly)
    End Sub

    Public Function MoveSelectedThumbs(ByVal nNewIndex As Integer) As Boolean
        Try
            ' Any exception from the move becomes False, and the exception details are not logged.
            thumbControl.MoveSelection(nNewIndex)
            Return True
        Catch ex As Exception
            LogMe.Debug(1, "MoveSelectedThumbs exception")
        End Try
        Return False
    End Function

    Public Sub UpdateThumbByIndex(ByVal sDescription As String, ByVal nIndex As Integer, ByVal bTextOnly As Boolean)
        thumbControl.UpdateItemByIndex(nIndex, sDescription, bTextOnly)
    End Sub

    Public Function RemoveThumb(ByVal sKey As String) As Boolean
        LogMe.Debug(3, "RemoveThumb: key: ", sKey)
        ' The key is logged at level 3 before removal, and the inner control's result is returned
        ' unchanged.
        Return thumbControl.RemoveItem(sKey)
    End Function

    Public Function ContainsThumb(ByVal sKey As String) As Boolean
        Return thumbControl.ContainsItem(sKey)
    End Function

    Public Function IsSelected(ByVal sKey As String) As Boolean
        Return thumbControl.IsSelected(sKey)
    End Function
    'select all
    Public Sub SelectAll()
        thumbControl.SelectAll()
    End Sub
    ' count selection
    Public ReadOnly Property SelectionCount() As Integer
        Get
            Return thumbControl.SelectionCount
        End Get
    End Property
    ' count thumbs
    Public ReadOnly Property ThumbCount() As Integer
        Get
            Return thumbControl.ItemCount
        End Get
    End Property

    Public Function GetThumbAt(ByVal nIndex As Integer) As String
        Return thumbControl.GetItemAt(nIndex)
    End Function

    Public Function GetSelectedThumbAt(ByVal nIndex As Integer) As String
        Return thumbControl.GetSelectedItemAt(nIndex)
    End Function

    Public Function GetSelectedThumbIndexAt(ByVal nIndex As Integer) As Integer
        Return thumbControl.GetSelectedItemIndexAt(nIndex)
    End Function

    Public Function GetFocusThumb() As String
        Return thumbControl.GetFocusItem
    End Function

    Public Function SetFocusThumb(ByVal sKey As String) As Boolean
        Return thumbControl.SetFocusItem(sKey, True)
    End Function

    Public Function CreateThumbsDatabase(ByVal sDatabaseName As String) As Boolean
        ' Each call uses a new ThumbLoader and does not depend on the connection opened by
        ' Connect.
        Dim l As New ThumbLoader
        Return l.CreateThumbsDatabase(sDatabaseName)
    End Function

    Public Sub SuspendLoad()
        LogMe.Debug(2, "SuspendLoad")
        thumbControl.SuspendLoad()
    End Sub

    Public Sub ResumeLoad()
        LogMe.Debug(2, "ResumeLoad")
        thumbControl.ResumeLoad()
    End Sub

#End Region

    Private Sub ThumbViewerCtl_Layout(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Layout
        Try
            ' The inner control is resized to fill this one on every layout pass, and failures are
            ' ignored.
            thumbControl.Size = MyBase.Size
        Catch
        End Try
    End Sub

    Private Sub thumbControl_SelfDrop(ByVal Sender As Object, ByVal e As SelfDropEventArgs) Handles thumbControl.SelfDrop
        ' The event flag is copied into a local because it is passed ByRef to the host, then
        ' written back so a veto reaches the inner control.
        Dim bCancel As Boolean = e.Cancel
        RaiseEvent SelfDropSelection(e.Index, bCancel)
        e.Cancel = bCancel
    End Sub

    Private Sub ThumbViewerCtl_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            ' The inner control is pinned to the origin and given this control's full size on
            ' every resize.
            thumbControl.Location = New Point(0, 0)
            thumbControl.Size = MyBase.Size
        Catch
        End Try
    End Sub

End Class
