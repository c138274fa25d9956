' Declares the Win32 and COM signatures the program uses to reach the Windows shell: desktop
' folder and item naming through IShellFolder, thumbnail extraction through IExtractImage, icon
' and file-type lookup, and window lookup and messaging. The structures are marshalled into these
' calls, so their field order, field types and fixed buffer sizes must stay in step with the
' native layouts. The module keeps no state of its own.
Imports System.Runtime.InteropServices

Partial Friend Module ShellNative

    ''' <summary>
    ''' Returns an HRESULT instead of throwing, and ppshf holds a usable desktop folder only when
    ''' that result signals success.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="SHGetDesktopFolder", CharSet:=CharSet.Auto)>
    Public Function SHGetDesktopFolder(<Out()> ByRef ppshf As IShellFolder) As Integer
    End Function

    ''' <summary>
    ''' Icon handles written into phiconLarge and phiconSmall belong to the caller and must each be
    ''' released with DestroyIcon, or they stay allocated for the life of the process.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="ExtractIconEx", CharSet:=CharSet.Auto)>
    Public Function ExtractIconEx(ByVal lpszFile As String, ByVal nIconIndex As Integer, ByVal phiconLarge As IntPtr(), ByVal phiconSmall As IntPtr(), ByVal nIcons As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="DestroyIcon", SetLastError:=True)>
    Public Function DestroyIcon(ByVal hIcon As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' cbFileInfo is expected to be Marshal.SizeOf of ShellFileInfo, and what the returned IntPtr
    ''' means depends on the uFlags passed.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="SHGetFileInfo", CharSet:=CharSet.Auto)>
    Public Function SHGetFileInfo(ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As ShellFileInfo, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="FindWindow")>
    Public Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Public Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByRef lParam As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' A zero return means the message failed or timed out, and SetLastError lets
    ''' Marshal.GetLastWin32Error tell which one happened.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessageTimeout", SetLastError:=True)>
    Public Function SendMessageTimeout(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByVal fuFlags As SendMessageTimeoutFlags, ByVal uTimeout As Integer, ByRef lpdwResult As IntPtr) As IntPtr
    End Function

    Public Structure ShellNotifyInfo
        Public _handle As IntPtr
        Public _flags As Integer
        Public _data As IntPtr
    End Structure

    Public Structure DisplayNameBuffer
        Public _attributes As Integer
        <MarshalAs(UnmanagedType.LPWStr)>
        Public _name As String
        Public _reserved As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=520)>
        Public _buffer As Byte()
    End Structure

    Public Structure ThumbnailSize
        Public _width As Integer
        Public _height As Integer
    End Structure

    ''' <summary>
    ''' CharSet.Auto here must match the one on SHGetFileInfo, so the ByValTStr buffers use the same
    ''' character width the API writes into them.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ShellFileInfo
        Public _iconHandle As IntPtr
        Public _iconIndex As Integer
        Public _attributes As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public _displayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)>
        Public _typeName As String
    End Structure

    ''' <summary>
    ''' The Guid must equal the native interface ID, because the runtime passes it to QueryInterface
    ''' when a shell object is cast to this type.
    ''' </summary>
    <ComImport(), Guid("BB2E617C-0920-11d1-9A0B-00C04FC2D6C1"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IExtractImage
        Sub GetLocation(ByVal pszPathBuffer As IntPtr, ByVal cch As Integer, ByRef pdwPriority As Integer, ByRef prgSize As ThumbnailSize, ByVal dwRecClrDepth As Integer, ByRef pdwFlags As Integer)
        Sub Extract(ByRef phBmpThumbnail As IntPtr)
    End Interface

    <ComImport(), Guid("000214E6-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IShellFolder
        ''' <summary>
        ''' These methods must stay in exactly this order, because a ComImport interface binds them
        ''' by vtable slot and not by name; inserting or reordering one would call the wrong native
        ''' function.
        ''' </summary>
        Sub ParseDisplayName(ByVal hWnd As IntPtr, ByVal pbc As IntPtr, ByVal pszDisplayName As String, ByRef pchEaten As Integer, ByRef ppidl As IntPtr, ByRef pdwAttributes As Integer)
        Sub EnumObjects(ByVal hwndOwner As IntPtr, <MarshalAs(UnmanagedType.U4)> ByVal grfFlags As Integer, <Out()> ByRef ppenumIDList As IntPtr)
        Sub BindToObject(ByVal pidl As IntPtr, ByVal pbcReserved As IntPtr, ByRef riid As Guid, ByRef ppvOut As IShellFolder)
        Sub BindToStorage(ByVal pidl As IntPtr, ByVal pbcReserved As IntPtr, ByRef riid As Guid, <Out()> ByVal ppvObj As IntPtr)
        ''' <summary>
        ''' PreserveSig hands back the raw HRESULT, so callers read the comparison result from it;
        ''' every other method here turns a failing HRESULT into an exception.
        ''' </summary>
        <PreserveSig()>
        Function CompareIDs(ByVal lParam As IntPtr, ByVal pidl1 As IntPtr, ByVal pidl2 As IntPtr) As Integer
        Sub CreateViewObject(ByVal hwndOwner As IntPtr, ByRef riid As Guid, ByVal ppvOut As Object)
        Sub GetAttributesOf(ByVal cidl As Integer, ByVal apidl As IntPtr, <MarshalAs(UnmanagedType.U4)> ByRef rgfInOut As Integer)
        Sub GetUIObjectOf(ByVal hwndOwner As IntPtr, ByVal cidl As Integer, ByRef apidl As IntPtr, ByRef riid As Guid, <Out()> ByVal prgfInOut As Integer, <MarshalAs(UnmanagedType.IUnknown)> <Out()> ByRef ppvOut As Object)
        Sub GetDisplayNameOf(ByVal pidl As IntPtr, <MarshalAs(UnmanagedType.U4)> ByVal uFlags As Integer, ByRef lpName As DisplayNameBuffer)
        Sub SetNameOf(ByVal hwndOwner As IntPtr, ByVal pidl As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpszName As String, <MarshalAs(UnmanagedType.U4)> ByVal uFlags As Integer, ByRef ppidlOut As IntPtr)
    End Interface

End Module
