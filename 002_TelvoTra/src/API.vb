Imports System.Runtime.InteropServices

''' <summary>
''' The shell32 and user32 calls that icon extraction uses. They exist only on Windows; elsewhere
''' each call throws and the callers fall back or report the failure.
''' </summary>
Public NotInheritable Class API

    Public Enum IconTypes
        Large
        Small
    End Enum

    ''' <summary>
    ''' Field order and the lengths 260 and 80 follow the native SHFILEINFO.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> _
        Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> _
        Public szTypeName As String
    End Structure

    Public Declare Auto Function ExtractIconEx Lib "shell32.dll" (ByVal lpszFile As String, ByVal nIconIndex As Integer, ByVal phiconLarge() As IntPtr, ByVal phiconSmall() As IntPtr, ByVal nIcons As Integer) As Integer

    Public Declare Auto Function SHGetFileInfo Lib "shell32.dll" (ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr

    Public Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean
End Class
