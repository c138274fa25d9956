Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' PInvokes for user32.dll, kernel32.dll, shlwapi.dll 
''' </summary>
Friend NotInheritable Class NativeWindow

    ''' <summary>
    ''' SetWindowPos flags: show the window and make it recompute its frame.
    ''' </summary>
    Private Const SWP_FRAMECHANGED As Integer = &H20
    Private Const SWP_SHOWWINDOW As Integer = &H40

    <DllImport("user32.dll", EntryPoint:="SetParent")> _
    Friend Shared Function FindWindow(ByVal hwndChild As IntPtr, ByVal hwndNewParent As IntPtr) As Int32
    End Function

    <DllImport("user32.dll")> _
    Friend Shared Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Int32, ByVal dwNewLong As IntPtr) As Int32
    End Function

    ''' <summary>
    ''' Fills lpRect with the window bounds in screen coordinates; the width is Right minus Left.
    ''' </summary>
    <DllImport("user32.dll")> _
    Friend Shared Function GetWindowRect(ByVal hWnd As IntPtr, ByRef lpRect As NativeRect) As Boolean
    End Function

    ''' <summary>
    ''' Returns nDefault when the section or key is missing from the file.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto)> _
    Friend Shared Function GetPrivateProfileInt( _
                                    ByVal lpAppName As String, _
                                    ByVal lpKeyName As String, _
                                    ByVal nDefault As Integer, _
                                    ByVal lpFileName As String _
                                        ) As Integer
    End Function

    ''' <summary>
    ''' The W entry point writes UTF-16 text into the byte buffer. nSize counts characters, each of
    ''' which takes two bytes, and callers must decode the bytes as Unicode.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileStringW", CharSet:=CharSet.Auto)> _
    Friend Shared Function GetPrivateProfileStringW(ByVal lpAppName As String, ByVal lpKeyName As String, _
                                                    ByVal lpDefault As String, ByVal lpReturnedString As Byte(), _
                                                    ByVal nSize As Int32, ByVal lpFileName As String) As Integer
    End Function

    ''' <summary>
    ''' Returns IntPtr.Zero when no top-level window matches; Nothing for either argument matches
    ''' any value.
    ''' </summary>
    <DllImport("user32.dll")> _
    Friend Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function

    ''' <summary>
    ''' Lparam is passed by reference, so the call receives the address of the CopyDataStruct.
    ''' </summary>
    <DllImport("user32.dll")> _
    Friend Shared Function SendMessageW(ByVal hWnd As IntPtr, ByVal Msg As Int32, _
        ByVal wParam As IntPtr, ByRef Lparam As CopyDataStruct) As Boolean
    End Function

    <DllImport("user32.dll")> _
    Friend Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Int32) As Int32
    End Function

    ''' <summary>
    ''' cchMax counts the terminating null, so pszOut needs at least that much capacity.
    ''' </summary>
    <DllImport("shlwapi.dll")> _
    Friend Shared Function PathCompactPathEx(ByVal pszOut As StringBuilder, _
        ByVal pszSrc As String, ByVal cchMax As Int32, ByVal dwFlags As Int32) As Boolean
    End Function

    ''' <summary>
    ''' Shortens pszPath in place so that it fits dx pixels in the font of the given device context.
    ''' </summary>
    <DllImport("shlwapi.dll")> _
    Public Shared Function PathCompactPath(ByVal hDC As Integer, ByVal pszPath As StringBuilder, ByVal dx As Integer) As Boolean
    End Function

    <DllImport("user32")> _
    Public Shared Function GetWindowDC(ByVal hwnd As Integer) As Integer
    End Function

    <DllImport("user32.dll")> _
    Friend Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Passes the form's current position and size, so only the z-order changes: the window goes
    ''' above all non-topmost windows and stays there.
    ''' </summary>
    Friend Shared Sub PinTopmost(ByVal window As Form)
        Dim f As Form = window
        Dim hWndNewParent As IntPtr = f.Handle
        Dim HWND_TOPMOST As New IntPtr(-1)
        ' Move our window to the top;
        SetWindowPos(hWndNewParent, HWND_TOPMOST, f.Left, f.Top, f.Width, f.Height, (SWP_SHOWWINDOW Or SWP_FRAMECHANGED))
    End Sub

    ''' <summary>
    ''' Marshalled by reference to SendMessageW in declared order, so the fields must not be
    ''' reordered.
    ''' </summary>
    Public Structure CopyDataStruct
        Public Data As IntPtr
        Public DataSize As Integer
        Public Payload As IntPtr
    End Structure

    ''' <summary>
    ''' Same field order as the native RECT that GetWindowRect fills.
    ''' </summary>
    Public Structure NativeRect
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure
End Class
