#Region "Utility Class"

''' <summary>Utility class that interacts with the Windows API.</summary>
Friend NotInheritable Class NativeMethods2

  Friend Declare Function SetParent Lib "user32.dll" _
    (ByVal hWndChild As IntPtr, ByVal hWndNewParent As IntPtr) As Integer

  Friend Declare Function SetWindowLong Lib "user32.dll" _
    Alias "SetWindowLong" (ByVal hWnd As IntPtr, ByVal nIndex As Integer, _
    ByVal dwNewLong As IntPtr) As Integer

  ''' <summary>
  ''' GetWindowRect fills the NativeRect passed by reference and returns False when the call fails.
  ''' </summary>
  Friend Declare Function GetWindowRect _
    Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef lpRect As NativeRect) As Boolean

  ''' <summary>
  ''' Returns nDefault when the section or key is absent from the file named by lpFileName.
  ''' </summary>
  Friend Declare Auto Function GetPrivateProfileInt Lib "Kernel32.dll" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As Int32, ByVal lpFileName As String) As Int32
  ''' <summary>
  ''' The wide variant writes UTF-16 text into the byte buffer at two bytes per character, so nSize
  ''' counts characters rather than bytes, and callers must decode the bytes as Unicode.
  ''' </summary>
  Friend Declare Auto Function GetPrivateProfileStringW Lib "Kernel32.dll" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As Byte(), ByVal nSize As Int32, ByVal lpFileName As String) As Int32

  ''' <summary>
  ''' The field order sets the memory layout, which matches the Win32 RECT. Right and Bottom are
  ''' edge coordinates, so width is Right minus Left.
  ''' </summary>
  Public Structure NativeRect
    Dim Left As Integer
    Dim Top As Integer
    Dim Right As Integer
    Dim Bottom As Integer
  End Structure

  Friend Declare Function FindWindow Lib "user32.dll" _
    (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr

  ''' <summary>
  ''' Passed by reference to SendMessageW, so its field order is the layout the receiving window
  ''' reads.
  ''' </summary>
  Public Structure NativeHeader
    Dim Handle As IntPtr
    Dim Code As Integer
    Dim Data As IntPtr
  End Structure

  Friend Declare Function SendMessageW Lib "user32.dll" Alias "SendMessageW" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByRef lParam As NativeHeader) As Boolean
  Friend Declare Function GetWindowLong Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
  Friend Declare Function PathCompactPathEx Lib "shlwapi.dll" (ByRef pszOut As String, ByVal pszSrc As String, ByVal cchMax As Integer, ByVal dwFlags As Integer) As Boolean

  Public Declare Function PathCompactPath Lib "shlwapi.dll" (ByVal hDC As Integer, ByVal lpszPath As String, ByVal dx As Integer) As Boolean
  Public Declare Function GetWindowDC Lib "user32" (ByVal hWnd As Integer) As Integer


  Friend Declare Function SetWindowPos Lib "user32.dll" _
    (ByVal h1 As IntPtr, ByVal h2 As IntPtr, ByVal a1 As Integer, ByVal a2 As Integer, ByVal a3 As Integer, _
    ByVal a4 As Integer, ByVal a5 As Integer) As Boolean

  ''' <summary>
  ''' The form's own Left, Top, Width and Height are passed back, so its bounds stay as they are and
  ''' only its z-order changes.
  ''' </summary>
  Friend Shared Sub SetFormTopmost(ByVal form As Form)

    'Set the window to always on top.
    Dim hWndInsertAfter As New IntPtr(-1)
    ' An insert-after handle of -1 puts the window in the topmost band, above all non-topmost
    ' windows.
    SetWindowPos(form.Handle, hWndInsertAfter, form.Left, form.Top, form.Width, form.Height, 96)

  End Sub


End Class

#End Region
