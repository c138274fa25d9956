Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Drawing.Drawing2D
Imports System.ComponentModel

''' <summary>
''' Control zum Anzeigen von Informationen per animiertem Bild (GIF-Animation)
''' </summary>
<ComClass(DocInfoCtl.ClassId, DocInfoCtl.InterfaceId, DocInfoCtl.EventsId)> _
Partial Public Class DocInfoCtl
    Inherits UserControl


    ''' <summary>
    ''' Click-Event - Deklaration
    ''' </summary>
    Public Event Click()

    ''' <summary>
    ''' Doppelklick-Event - Deklaration
    ''' </summary>
    Public Event DblClick()

#Region "COM GUIDs"
    ''' <summary>
    ''' The COM Class ID
    ''' </summary>
    Public Const ClassId As String = "b7d7e80a-6840-44b0-a97a-60db092e5d52"
    ''' <summary>
    ''' The COM Interface ID.
    ''' </summary>
    Public Const InterfaceId As String = "637167f8-567c-4eaa-bfd1-a0de7ace77d4"
    ''' <summary>
    ''' The COM Events ID.
    ''' </summary>
    Public Const EventsId As String = "24ac35bd-8607-4544-871b-f6c9b18184b7"
#End Region

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        OnCreateControl()
    End Sub

#Region "COM Register Functions"
    ' <summary>
    ' <para>
    ' This function is called during the registration of the assembly
    ' for use from COM. It calls the Register function on all of the 
    ' controls that are set up for COM support.
    ' </para>
    ' Use this function to carry out any custom COM registration 
    ' requirements for your control(s), that would otherwise need to
    ' be carried out in the Register function of each individual 
    ' control. Note that your code should not remove the calls to the
    ' individual control Register calls.
    ' </summary>
    <ComRegisterFunctionAttribute()> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Private Shared Sub RegisterFunction(ByVal t As Type)
        ' This call registers the control itself.
        ComRegistrar.RegisterType(t)
        ' Register other controls used by your control here.
    End Sub

    ' <summary>
    ' <para>
    ' When writing COM Interop Assemblies for use by COM applications
    ' and third parties, this function should be called when your control's
    ' COM Interop Assembly is unregistered and to allow your control 
    ' to carry out any custom unregistration/uninstall requirements that 
    ' would need to be carried out in the Unregister function of
    ' each individual control. Note that your code should not remove the calls 
    ' to the individual control Unregister calls in order to unregister 
    ' other controls as well.
    ' </para>
    ' Use this function to carry out any custom COM unregistration 
    ' and uninstall tidyup requirements for your control(s), that
    ' would otherwise need to be carried out in the Register 
    ' function of each individual control. Note that your code should not 
    ' remove the calls to the individual control Register calls.
    ' </summary>
    <ComUnregisterFunctionAttribute()> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Private Shared Sub UnregisterFunction(ByVal t As Type)
        ' This call unregisters the control itself.
        ComRegistrar.UnregisterType(t)
        ' Unregister other controls used by your control here.
    End Sub

#End Region
#Region "Control Standard Event handlers"


    Private Sub ctl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        RaiseEvent Click()
    End Sub
    Private Sub ctl_DblClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        RaiseEvent DblClick()
    End Sub
#End Region

#Region "Control Standard Properties/Functions/Methods"

#Region "Properties"
    ''' <summary>
    ''' Override of Visible Property
    ''' </summary>
    Public Overloads Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal value As Boolean)
            MyBase.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' Override of Enabled Property
    ''' </summary>
    Public Overloads Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal value As Boolean)
            MyBase.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Property für den Zugriff auf die Vordergrundfarbe (ForeColor), konvertiert von COLORREF
    ''' in den managed datatype System.Drawing.Color (.Net)
    ''' </summary>
    Public Overloads Property ForegroundColor() As Int32
        Get
            Return KeyStateAxHost.ColorToOLE(Me.ForeColor)
        End Get
        Set(ByVal value As Int32)
            Me.ForeColor = KeyStateAxHost.OleToColor(value)
        End Set
    End Property

    ''' <summary>
    ''' Property für den Zugriff auf die Hintergrundfarbe (BackColor), konvertiert von COLORREF
    ''' in den managed datatype System.Drawing.Color (.Net)
    ''' </summary>
    Public Overloads Property BackgroundColor() As Int32
        Get
            Return KeyStateAxHost.ColorToOLE(Me.BackColor)
        End Get
        Set(ByVal value As Int32)
            Me.BackColor = KeyStateAxHost.OleToColor(value)
        End Set
    End Property

    ''' <summary>
    ''' Property zum Zugriff auf das Hintergrundbild
    ''' </summary>
    Public Overrides Property BackgroundImage() As Image
        Get
            Return Nothing
        End Get
        Set(ByVal value As Image)
            If Not value Is Nothing Then
                ' The dialog is modal and appears in the host. The value is discarded either way,
                ' so the getter always returns Nothing.
                MsgBox("Can not set BackgroundImage. Use animatedGif Control to put a Background on this UserControl.", MsgBoxStyle.Information)
            End If
            MyBase.BackgroundImage = Nothing
        End Set
    End Property

#End Region

#Region "Funtions/Methods"
    ''' <summary>
    ''' Override der Refresh Methode
    ''' </summary>
    Public Overrides Sub Refresh()
        MyBase.Refresh()
    End Sub
#End Region

#End Region

#Region "Standard Events"

    ''' <summary>
    ''' Handler für Level Controls für LostFocus Event
    ''' </summary>
    Private Sub LevelCtl_lostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        KeyStateAxHost.HandleLostFocus(Me)
    End Sub


    ''' <summary>
    ''' Verarbeitung von Windows PNT (Windows Meldungen) überschrieben.
    ''' Hier werden ein paar Windows Messages für OnEnter und OnLeave Verarbeitung von untergeordneten Controls und der
    ''' eigentlichen Control auch noch ausgewertet.<br/>
    ''' Vorteil ist, dass diese ActiveX jetzt in der Lage ist die OnEnter und OnLeave Ereignis aus Sicht der eigentlichen
    ''' UserControl in VB6 und ActiveX Control in Delphi anzuzeigen, so wie es auch StandardControls anzeigen.
    ''' </summary>
    ''' <param name="m">Window Message</param>
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' WM_SETFOCUS
        If m.Msg = &H7 Then
            ' Enter is raised here from WM_SETFOCUS, so the COM host sees it the way it does for
            ' standard controls.
            MyBase.OnEnter(New System.EventArgs())
        ' WM_PARENTNOTIFY
        ElseIf m.Msg = &H210 Then
            ' WM_LBUTTONDOWN, WM_RBUTTONDOWN
            If m.WParam.ToInt32 = &H201 OrElse m.WParam.ToInt32 = &H204 Then
                If Not Me.ContainsFocus Then
                    MyBase.OnEnter(New System.EventArgs())
                End If
            End If
        ' WM_DESTROY
        ElseIf m.Msg = &H2 Then
            ' The host destroying the window disposes the control. The guard stops a second
            ' Dispose while one is already running.
            If Not Me.RecreatingHandle AndAlso Not Me.IsDisposed AndAlso Not Me.Disposing Then
                Me.Dispose()
            End If
        End If

        ' Every message, including the ones handled above, still reaches the base WndProc.
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Handler für ControlAdded: registriert ValidateOnLeave bei den hinzugefügten Controls
    ''' </summary>
    Private Sub LevelCtl_AddControlEventHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        KeyStateAxHost.ForAllControls(e.Control, AddressOf ValidateOnLeave)

    End Sub

    ''' <summary>
    ''' Behandlung des LostFocus-Events:<br/>
    ''' Entsprechend der originalen vb6 Implementierung wird das vb6 OnLeave Event
    ''' ausgelöst, wenn das Control den Focus vollständig verloren hat.<br/>
    ''' Als Einstellung für das Control muss sichergestellt sein, dass das
    ''' CausesValidation Property der Control auf True gesetzt ist!
    ''' </summary>
    ''' <param name="sender">Event Sender</param>
    ''' <param name="e">EventArgs</param>
    Friend Sub ValidateOnLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        ' OnLeave nur dann auslösen, wenn Focus nicht mehr innerhalb des Controls ist
        If Not Me.ContainsFocus Then
            Me.OnLeave(e)

            ' Entsprechend der originalen vb6 Implementierung wird das vb6 OnLeave Event
            ' ausgelöst, wenn das Control den Focus vollständig verloren hat.
            ' Als Einstellung muss sichergestellt sein, dass das CausesValidation Property der Control auf True gesetzt ist!
            If Me.CausesValidation Then

                Dim ev As System.ComponentModel.CancelEventArgs = New System.ComponentModel.CancelEventArgs()
                ' A cancelled validation puts focus back on the active child, and Validated is
                ' then not raised.
                Me.OnValidating(ev)

                If ev.Cancel AndAlso Not (Me.ActiveControl Is Nothing) Then
                    Me.ActiveControl.Focus()
                Else
                    ' Fire the OnValidated event and process the base class.
                    Me.OnValidated(e)
                End If
            End If
        End If
    End Sub
#End Region
#Region "Eigene Events und Methoden"

    Public Event OnHideInfoRequest()
    Public Event OnTooltipShow()

    Private miWrapTooltipInfoTextLength As Int32 = 50
    Private msInfoText As String
    Private msTitleText As String
    Private mbIsOver As Boolean = False

    ''' <summary>
    ''' Zeilenlänge, nach der der InfoText umgebrochen werden soll (Default 50).
    ''' </summary>
    Public Property WrapTooltipInfoTextLength() As Int32
        Get
            Return miWrapTooltipInfoTextLength
        End Get
        Set(ByVal Value As Int32)
            miWrapTooltipInfoTextLength = Value
        End Set
    End Property

    ''' <summary>
    ''' Anhand WrapTooltipInfoTextLength wird sHintText in Zeilen aufgebrochen
    ''' </summary>
    ''' <param name="sHintText"></param>
    Private Function vWrapTooltipInfoText(ByVal sHintText As String) As String
        If miWrapTooltipInfoTextLength > 0 Then
            ' Lines are only broken when the length is above zero; zero or a negative value
            ' returns the text unchanged.
            Return Regex.Replace(sHintText, "(.{" & miWrapTooltipInfoTextLength.ToString & "})", "$1" & vbLf)
        End If

        Return sHintText
    End Function

    ''' <summary>
    ''' Setzt Text für Menüeintrag
    ''' </summary>
    ''' <param name="sText"></param>
    Public Sub SetMenuItemText(ByVal sText As String)
        mnuNoTips.Text = sText
    End Sub

    ''' <summary>
    ''' Setzt Texte, die im Tooltip angezeigt werden.
    ''' </summary>
    ''' <param name="sTitle">Titelzeile</param>
    ''' <param name="sText">Tooltip-Text</param>
    Public Sub SetInfoText(ByVal sTitle As String, ByVal sText As String)
        msInfoText = sText
        msTitleText = sTitle
        toolTip.ToolTipTitle = sTitle
        ' sText must not be Nothing, or Replace throws. Existing line feeds are removed first, so
        ' the wrap length counts across the caller's own line breaks.
        toolTip.SetToolTip(Me.animatedGif, vWrapTooltipInfoText(sText.Replace(vbLf, String.Empty)))
        ' A delay of zero shows the tip at once. AutoPopDelay keeps it up for 30000 ms (30 s).
        ' ShowAlways lets it appear even when the host window is not active.
        toolTip.InitialDelay = 0
        toolTip.ReshowDelay = 0
        toolTip.AutoPopDelay = 30000
        toolTip.ToolTipIcon = ToolTipIcon.Warning
        toolTip.ShowAlways = True
    End Sub

    Private Function convertImageToPath() As GraphicsPath
        ' The copy gives a Bitmap for GetPixel. animatedGif.Image must not be Nothing.
        Dim bmpBitmap As Bitmap = New Bitmap(Me.animatedGif.Image)
        Dim gpPath As New GraphicsPath
        Dim aSurface As New List(Of Point)
        Dim x As Integer
        Dim y As Integer


        ' The left edge is traced top-down, one point per row at the first pixel with alpha above
        ' zero. For a fully opaque 54x52 image this gives (0,0) to (0,51).
        For y = 0 To bmpBitmap.Height - 1
            For x = 0 To bmpBitmap.Width - 1

                If bmpBitmap.GetPixel(x, y).A > 0 Then
                    aSurface.Add(New Point(x, y))
                    Exit For
                End If
            Next

            ' A row with no visible pixel leaves x equal to Width. Once two points exist, that row
            ' ends the trace, and y then holds the index of that empty row.
            If x = bmpBitmap.Width AndAlso aSurface.Count > 1 Then Exit For
        Next

        ' With fewer than two edge points no polygon is added, and an empty path is returned.
        If aSurface.Count > 1 Then
            Dim amountOfPointsInSurface = aSurface.Count
            ' This closes the bottom-left corner one row below the last traced row, for example
            ' (0,52) in the 54x52 case.
            aSurface.Add(New Point(aSurface(aSurface.Count - 1).X, aSurface(aSurface.Count - 1).Y + 1))
            ' The right edge is traced bottom-up from the last traced row. Coordinates get +1
            ' because pixel (x,y) covers up to x+1, so a 54-wide opaque row yields x = 54.
            For y = y - 1 To 0 Step -1
                For x = bmpBitmap.Width - 1 To 0 Step -1
                    If bmpBitmap.GetPixel(x, y).A > 0 Then

                        ' The bottom-right corner is added only once, before the first right-edge
                        ' point. In the 54x52 case it is (54,52), followed by (54,51) up to
                        ' (54,0).
                        If amountOfPointsInSurface = aSurface.Count Then aSurface.Add(New Point(x + 1, y + 1))

                        aSurface.Add(New Point(x + 1, y))
                        Exit For
                    End If
                Next

                If x < 0 Then Exit For
            Next


            gpPath.AddPolygon(aSurface.ToArray)

        End If

        bmpBitmap.Dispose()
        Return gpPath
    End Function

    Private Sub DocInfoCtl_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load


        Dim gpPath As GraphicsPath = convertImageToPath()
        Try
            ' Any exception from building the region is swallowed, and the control keeps its
            ' previous Region.
            Me.Region = New System.Drawing.Region(gpPath)
        Catch ex As Exception
        End Try
        gpPath.Dispose()

    End Sub

    Private Sub animatedGif_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles animatedGif.MouseDown

        ' e.Location is relative to animatedGif, and Me.PointToScreen is used on it. The menu
        ' lands under the mouse only because animatedGif sits at (0,0).
        If e.Button = MouseButtons.Right Then

            'In Bildschirmkoordinaten konvertieren
            Dim pLoc = Me.PointToScreen(e.Location)

            'Menü anzeigen
            Me.mnuDocInfo.Show(pLoc)
        End If
    End Sub

    Private Sub mnuNoTips_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNoTips.Click
        ' The menu only raises the request; hiding the tips is left to the host.
        RaiseEvent OnHideInfoRequest()
    End Sub

    Private Sub animatedGif_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles animatedGif.Click

    End Sub

    ''' <summary>
    ''' OnTooltipShow is raised from MouseEnter on both the control and the image, so the host can
    ''' get it more than once per hover.
    ''' </summary>
    Private Sub DocInfoCtl_OnTooltipShow(ByVal sender As Object, ByVal e As EventArgs) Handles Me.MouseEnter

        RaiseEvent OnTooltipShow()
    End Sub

    Private Sub animatedGif_OnTooltipShow(ByVal sender As Object, ByVal e As EventArgs) Handles animatedGif.MouseEnter
        RaiseEvent OnTooltipShow()
    End Sub

    Private Sub animatedGif_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles animatedGif.MouseLeave

        ' mbIsOver is set only by MouseUp on the image, so this runs only after a button was
        ' released over it. Switching Active off and on hides a tip that is still showing and
        ' re-arms it for the next hover.
        If mbIsOver Then
            toolTip.Active = False
            toolTip.Active = True
            mbIsOver = False
        End If
    End Sub
    Private Sub animatedGif_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles animatedGif.MouseUp
        mbIsOver = True
        toolTip.Active = True
        ' Tooltip settings are re-applied on every button release. Until SetInfoText has run,
        ' msInfoText is Nothing and nothing is re-applied.
        If msInfoText IsNot Nothing Then SetInfoText(msTitleText, msInfoText)
    End Sub
#End Region
End Class
