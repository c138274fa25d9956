' Declares the Win32 and shell COM signatures the program calls directly, with the structures they
' marshal. The functions are P/Invoke entry points with no logic of their own: callers supply
' buffers and sizes and own any handles returned, such as icon handles that go back through
' DestroyIcon. The COM interfaces are imported by GUID, and SHGetDesktopFolder yields the root
' IShellFolder from which items are parsed, bound and named. TextHelper.SetTopMost reaches
' SetWindowPos through this class.
Imports System.Runtime.InteropServices

Partial Public NotInheritable Class ShellNative

#Region "Shell stuff: icons, assoc, file icons etc"

#Region "Structures"
    ''' <summary>
    ''' Width and height in the layout of a Win32 SIZE, passed ByRef to IExtractImage.GetLocation to
    ''' give the wanted thumbnail size.
    ''' </summary>
    Public Structure SizeInfo
        Public Width As Integer
        Public Height As Integer
    End Structure

    ''' <summary>
    ''' Field order and the fixed lengths of 260 and 80 characters follow SHFILEINFO, which
    ''' SHGetFileInfo fills; with CharSet.Auto the strings are wide on Unicode systems, so
    ''' cbFileInfo has to be Marshal.SizeOf of this structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure FileInfo2
        Public Icon As IntPtr
        Public IconIndex As Integer
        Public Attributes As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> _
        Public DisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> _
        Public TypeName As String
    End Structure

    ''' <summary>
    ''' Received ByRef from IShellFolder.GetDisplayNameOf; Buffer reserves 520 bytes, room for 260
    ''' two-byte characters.
    ''' </summary>
    Public Structure DisplayName
        Public Kind As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public Text As String
        Public Length As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=520)> _
        Public Buffer As Byte()
    End Structure

    ''' <summary>
    ''' Window edges as GetWindowRect returns them, in screen coordinates; width is Right minus
    ''' Left, e.g. Left 100 and Right 400 give 300.
    ''' </summary>
    Public Structure WindowRect
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Passed by address through SendMessageW; because it goes ByRef, changes the receiver makes to
    ''' its fields are seen by the caller after the call.
    ''' </summary>
    Public Structure MessageParams
        Public Handle As IntPtr
        Public Flags As Integer
        Public Tag As IntPtr
    End Structure
#End Region

#Region "Interfaces"
    ''' <summary>
    ''' Methods of an InterfaceIsIUnknown import are called by vtable slot, so the order GetLocation
    ''' then Extract must stay; swapping them would call the other native method.
    ''' </summary>
    <Guid("BB2E617C-0920-11d1-9A0B-00C04FC2D6C1"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), ComImportAttribute()> _
    Public Interface IExtractImage
        ' The user must initialize the object with the correct path and size
        ' prior to using it.
        ' (Size specified the size of bitmap they want; the location need not
        ' be set.)
        'IExtractImage::GetLocation
        Sub GetLocation(ByVal pszPathBuffer As IntPtr, ByVal cch As Integer, ByRef pdwPriority As Integer, ByRef prgSize As SizeInfo, ByVal dwRecClrDepth As Integer, ByRef pdwFlags As Integer)
        'IExtractImage::Extract
        Sub Extract(ByRef phBmpThumbnail As IntPtr)
    End Interface

    ''' <summary>
    ''' Declared in vtable order after IUnknown, so no method may be moved. Each Sub turns a failing
    ''' HRESULT into a COMException, while CompareIDs keeps PreserveSig and returns the raw HRESULT,
    ''' whose low 16 bits carry the comparison result.
    ''' </summary>
    <ComImport(), Guid("000214E6-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IShellFolder
        Sub ParseDisplayName(ByVal hWnd As IntPtr, ByVal pbc As IntPtr, ByVal pszDisplayName As String, ByRef pchEaten As Integer, ByRef ppidl As IntPtr, ByRef pdwAttributes As Integer)
        Sub EnumObjects(ByVal hwndOwner As IntPtr, <MarshalAs(UnmanagedType.U4)> ByVal grfFlags As Integer, <Out()> ByRef ppenumIDList As System.IntPtr)      ' eigentlich: ppenumIDList As IEnumIDList
        Sub BindToObject(ByVal pidl As IntPtr, ByVal pbcReserved As IntPtr, ByRef riid As Guid, ByRef ppvOut As IShellFolder)
        Sub BindToStorage(ByVal pidl As IntPtr, ByVal pbcReserved As IntPtr, ByRef riid As Guid, <Out()> ByVal ppvObj As System.IntPtr)
        <PreserveSig()> Function CompareIDs(ByVal lParam As IntPtr, ByVal pidl1 As IntPtr, ByVal pidl2 As IntPtr) As Integer
        Sub CreateViewObject(ByVal hwndOwner As IntPtr, ByRef riid As Guid, ByVal ppvOut As Object)
        Sub GetAttributesOf(ByVal cidl As Integer, ByVal apidl As IntPtr, <MarshalAs(UnmanagedType.U4)> ByRef rgfInOut As Integer)
        Sub GetUIObjectOf(ByVal hwndOwner As IntPtr, ByVal cidl As Integer, ByRef apidl As IntPtr, ByRef riid As Guid, <Out()> ByVal prgfInOut As Integer, <MarshalAs(UnmanagedType.IUnknown)> <Out()> ByRef ppvOut As Object)
        Sub GetDisplayNameOf(ByVal pidl As IntPtr, <MarshalAs(UnmanagedType.U4)> ByVal uFlags As Integer, ByRef lpName As DisplayName)
        Sub SetNameOf(ByVal hwndOwner As IntPtr, ByVal pidl As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpszName As String, <MarshalAs(UnmanagedType.U4)> ByVal uFlags As Integer, ByRef ppidlOut As IntPtr)
    End Interface


#End Region

#Region "Functions"

    ''' <summary>
    ''' Returns an HRESULT instead of throwing; the folder it yields is the desktop root that paths
    ''' are parsed against.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="SHGetDesktopFolder", CharSet:=CharSet.Auto)> _
    Public Shared Function SHGetDesktopFolder(<Out()> ByRef ppshf As IShellFolder) As Integer
    End Function

    ''' <summary>
    ''' Fills up to nIcons handles into each array that is not Nothing; every handle received
    ''' belongs to the caller and is freed with DestroyIcon. With nIconIndex -1 it returns the icon
    ''' count instead.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="ExtractIconEx", CharSet:=System.Runtime.InteropServices.CharSet.Auto)> _
    Public Shared Function ExtractIconEx(ByVal szExeFileName As String, ByVal nIconIndex As Integer, ByVal phiconLarge As IntPtr(), ByVal phiconSmall As IntPtr(), ByVal nIcons As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="DestroyIcon", _
        SetLastError:=True)> _
    Public Shared Function DestroyIcon( _
    ByVal hIcon As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Returns nonzero on success; when the flags ask for an icon, the Icon handle in psfi also has
    ''' to be freed with DestroyIcon.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="SHGetFileInfo", CharSet:=CharSet.Auto)> _
    Public Shared Function SHGetFileInfo(ByVal pidlPath As String, ByVal fileAttributes As Integer, ByRef _
        psfi As FileInfo2, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Either argument may be Nothing to match any value; the debug form sets its window title so
    ''' that a lookup by title can find it.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="FindWindow")> _
    Public Shared Function FindWindow(ByVal lpClassName As String, ByVal _
        lpWindowName As String) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessage")> _
    Public Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByRef lParam As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' A zero return means failure or timeout, and with SetLastError on, Marshal.GetLastWin32Error
    ''' then gives the reason; lpdwResult carries the receiver's reply.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessageTimeout", SetLastError:=True)> _
    Public Shared Function SendMessageTimeout(ByVal hWnd As IntPtr, _
                                                        ByVal Msg As Int32, _
                                                        ByVal wParam As IntPtr, _
                                                        ByVal lParam As IntPtr, _
                                                        ByVal fuFlags As SendMessageTimeoutFlags, _
                                                        ByVal uTimeout As Int32, _
                                                        ByRef lpdwResult As IntPtr) As IntPtr
    End Function


    <DllImport("user32.dll", EntryPoint:="SetWindowPos")> _
    Friend Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="SetParent")> _
    Friend Shared Function SetParent(ByVal hWndChild As IntPtr, ByVal hWndNewParent As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' SetWindowLong and GetWindowLong exchange a 32-bit value at offset nIndex; SetWindowLong
    ''' returns the value it replaced.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetWindowLong")> _
    Friend Shared Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As IntPtr) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowRect")> _
    Friend Shared Function GetWindowRect(ByVal hWnd As IntPtr, ByRef lpRect As WindowRect) As Boolean
    End Function

    ''' <summary>
    ''' Returns nDefault when the file, section or key is absent.
    ''' </summary>
    <DllImport("Kernel32.dll", EntryPoint:="GetPrivateProfileInt", CharSet:=CharSet.Auto)> _
    Friend Shared Function GetPrivateProfileInt(ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, _
    ByVal nDefault As Integer, _
    ByVal lpFileName As String) As Integer
    End Function

    ''' <summary>
    ''' nSize counts characters, not bytes: through the W entry point each character takes two bytes
    ''' of lpFile, so 260 characters need 520 bytes. The result is the number of characters copied,
    ''' without the terminating null.
    ''' </summary>
    <DllImport("Kernel32.dll", EntryPoint:="GetPrivateProfileStringW", CharSet:=CharSet.Auto)> _
    Friend Shared Function GetPrivateProfileStringW(ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, _
    ByVal lpDefault As String, _
    ByVal lpFile As Byte(), _
    ByVal nSize As Integer, _
    ByVal lpFileName As String) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessageW")> _
    Friend Shared Function SendMessageW(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByRef lParam As MessageParams) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowLong")> _
    Friend Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
    End Function

    ''' <summary>
    ''' Each GlobalLock raises the block's lock count and returns a pointer to its first byte, and
    ''' must be matched by a GlobalUnlock, which returns False once the count is back at zero.
    ''' </summary>
    <DllImport("Kernel32.dll", EntryPoint:="GlobalLock", ExactSpelling:=True)> _
    Friend Shared Function GlobalLock(ByVal hMem As IntPtr) As IntPtr
    End Function

    <DllImport("Kernel32.dll", EntryPoint:="GlobalUnlock", ExactSpelling:=True)> _
    Friend Shared Function GlobalUnlock(ByVal hMem As IntPtr) As Boolean
    End Function

#End Region

#End Region
#Region "GetComputerName"
    <DllImport("Kernel32.dll", EntryPoint:="GetComputerNameW", CharSet:=CharSet.Auto)> _
    Friend Shared Function GetComputerNameW(ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    End Function
#End Region


End Class
