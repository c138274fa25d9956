Imports System.IO
Imports System.IO.Pipes
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' The process list by which a program counts its other instances: Process.GetProcessesByName,
''' which under Mono names the other processes after the runtime ("mono-sgen"), so a process of the
''' runtime counts by the program its command line runs. It opens no pipe, so the classifier tray
''' (001) counts its instances by it too.
''' </summary>
Friend NotInheritable Class ProcessLookup

    Friend Shared Function GetProcessesByName(ByVal processName As String) As Process()
        Return Process.GetProcesses().Where(Function(candidate) IsNamed(candidate, processName)).ToArray()
    End Function

    Private Shared Function IsNamed(ByVal candidate As Process, ByVal processName As String) As Boolean
        Try
            If candidate.ProcessName.Equals(processName, StringComparison.OrdinalIgnoreCase) Then Return True
            Dim args() As String = File.ReadAllText("/proc/" & candidate.Id & "/cmdline").Split(ControlChars.NullChar)
            Return Path.GetFileName(args(0)).StartsWith("mono") AndAlso args.Any(Function(arg) arg.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) AndAlso Path.GetFileNameWithoutExtension(arg).Equals(processName, StringComparison.OrdinalIgnoreCase))
        Catch ex As Exception
            ' The process has ended meanwhile, or shows no command line.
            Return False
        End Try
    End Function

End Class

''' <summary>
''' FindWindow and SendMessage with WM_COPYDATA, by which one instance of the program finds the
''' hidden window of another and hands it a text. user32 has no such calls under Mono, so each
''' instance answers for its own open forms on a named pipe of its own ("App.&lt;process id&gt;"),
''' which it opens when it first uses this class: FindWindow asks the other instances of the program
''' for a form with that title, and SendMessage has the instance that owns the window hand
''' WM_COPYDATA to the form's WndProc.
''' </summary>
Friend NotInheritable Class NativeMethods

    Friend Const WM_COPYDATA As Integer = &H4A

    Public Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    Shared Sub New()
        Dim server As New Threading.Thread(AddressOf Serve)
        server.IsBackground = True
        server.Start()
    End Sub

    ''' <summary>
    ''' The handle of the open form titled lpWindowName, in this or another instance; IntPtr.Zero
    ''' when there is none. The class name is not looked at.
    ''' </summary>
    Friend Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
        Dim local As Form = FindForm(lpWindowName)
        If local IsNot Nothing Then Return local.Handle
        Return New IntPtr(AskInstances(lpWindowName))
    End Function

    ''' <summary>
    ''' Hands a WM_COPYDATA with the text in lParam to the window; False when no instance holds it.
    ''' </summary>
    Friend Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByRef lParam As COPYDATASTRUCT) As Boolean
        Dim text As String = Marshal.PtrToStringAuto(lParam.lpData, lParam.cbData \ Marshal.SystemDefaultCharSize)
        If Control.FromHandle(hWnd) IsNot Nothing Then Return Deliver(hWnd, lParam.dwData.ToInt32, text)
        Return AskInstances(hWnd.ToInt64 & vbTab & lParam.dwData.ToInt32 & vbTab & text) <> 0
    End Function

    Private Shared Function FindForm(ByVal title As String) As Form
        ' By index, backwards: the window's own thread may open or close a form meanwhile.
        For index As Integer = Application.OpenForms.Count - 1 To 0 Step -1
            Dim form As Form = Application.OpenForms(index)
            If form.Text = title Then Return form
        Next
        Return Nothing
    End Function

    Private Shared Function PipeName(ByVal processId As Integer) As String
        Return "App." & processId
    End Function

    ''' <summary>
    ''' Sends the request to each other instance in turn, and returns the first answer that is not 0.
    ''' </summary>
    Private Shared Function AskInstances(ByVal request As String) As Long
        Dim current As Process = Process.GetCurrentProcess()
        For Each other As Process In ProcessLookup.GetProcessesByName(current.ProcessName)
            If other.Id <> current.Id Then
                Try
                    Using pipe As New NamedPipeClientStream(".", PipeName(other.Id), PipeDirection.InOut)
                        pipe.Connect(500)
                        Dim writer As New StreamWriter(pipe)
                        writer.WriteLine(request)
                        writer.Flush()
                        Dim answer As Long = Long.Parse(New StreamReader(pipe).ReadLine())
                        If answer <> 0 Then Return answer
                    End Using
                Catch ex As Exception
                    ' An instance of another program by the same name has no pipe.
                End Try
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Answers a title with the handle of this instance's form of that title (0 for none), and a
    ''' handle, a code and a text, with 1 once the text has been handed to that form (else 0).
    ''' </summary>
    Private Shared Sub Serve()
        Do
            Using pipe As New NamedPipeServerStream(PipeName(Process.GetCurrentProcess().Id), PipeDirection.InOut, 1)
                pipe.WaitForConnection()
                Dim answer As Long = 0
                Try
                    Dim request() As String = New StreamReader(pipe).ReadLine().Split(New Char() {ControlChars.Tab}, 3)
                    If request.Length = 3 Then
                        answer = If(Deliver(New IntPtr(Long.Parse(request(0))), Integer.Parse(request(1)), request(2)), 1, 0)
                    Else
                        Dim form As Form = FindForm(request(0))
                        If form IsNot Nothing Then answer = form.Handle.ToInt64
                    End If
                Catch ex As Exception
                End Try
                Try
                    Dim writer As New StreamWriter(pipe)
                    writer.WriteLine(answer)
                    writer.Flush()
                Catch ex As IOException
                End Try
            End Using
        Loop
    End Sub

    ''' <summary>
    ''' Builds the COPYDATASTRUCT in this process and has the window's own thread run its WndProc.
    ''' </summary>
    Private Shared Function Deliver(ByVal hWnd As IntPtr, ByVal code As Integer, ByVal text As String) As Boolean
        Dim target As Control = Control.FromHandle(hWnd)
        If target Is Nothing Then Return False
        Dim data As New COPYDATASTRUCT
        data.dwData = New IntPtr(code)
        data.cbData = text.Length * Marshal.SystemDefaultCharSize
        data.lpData = Marshal.StringToHGlobalAuto(text)
        Dim block As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(data))
        Marshal.StructureToPtr(data, block, False)
        Dim wndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic)
        Try
            target.Invoke(New Action(Sub() wndProc.Invoke(target, New Object() {Message.Create(hWnd, WM_COPYDATA, IntPtr.Zero, block)})))
        Finally
            Marshal.FreeHGlobal(data.lpData)
            Marshal.FreeHGlobal(block)
        End Try
        Return True
    End Function

End Class
