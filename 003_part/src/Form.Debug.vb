Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public NotInheritable Class DebugForm

    Public Sub New(ByVal main As FileCopier)
        Me.main = main
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Name = "debugForm"
        ' The title by which other instances find this window (FileCopier.IsWindowOpen, Startup).
        Me.Text = StringResources.GetString(221365414)
    End Sub

    Private main As FileCopier

    ''' <summary>
    ''' Hidden window that receives WM_COPYDATA from other processes and hands the text to a new STA
    ''' thread.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Const WM_COPYDATA As Int32 = &H4A

        Select Case m.Msg
            Case WM_COPYDATA
                Dim mystr As NativeMethods.COPYDATASTRUCT = m.GetLParam(GetType(NativeMethods.COPYDATASTRUCT))
                If CType(mystr.dwData, IntPtr).ToInt32 = 32769 Then
                    ' cbData is in bytes, so 20 bytes give 10 two-byte characters; no more are read,
                    ' and a counted terminating null is dropped. The string is copied here because
                    ' lpData is only valid while the message is being handled.
                    Dim Value = Marshal.PtrToStringAuto(mystr.lpData, mystr.cbData \ Marshal.SystemDefaultCharSize).TrimEnd(ChrW(0))
                    ' A thread per message keeps the UI thread and the sender from waiting on the
                    ' work.
                    Dim myThread As New Threading.Thread(AddressOf main.ApplyCancelRequest)
                    myThread.SetApartmentState(Threading.ApartmentState.STA)
                    myThread.Start(Value)
                ElseIf CType(mystr.dwData, IntPtr).ToInt32 = 32770 Then
                    Dim Value = Marshal.PtrToStringAuto(mystr.lpData, mystr.cbData \ Marshal.SystemDefaultCharSize).TrimEnd(ChrW(0))
                    Dim myThread As New Threading.Thread(AddressOf main.ReportProgress)
                    myThread.SetApartmentState(Threading.ApartmentState.STA)
                    myThread.Start(Value)
                End If
        End Select
        ' Every message, WM_COPYDATA included, still reaches the base handler.
        MyBase.WndProc(m)
    End Sub


    Private Sub DebugForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
