' Declares managed wrappers for three COM classes, so .NET code can create or receive them and
' call their members directly. Each class is ComImport with a fixed class ID, and every member is
' InternalCall, so the empty bodies never run: the runtime forwards each call to the COM object
' through the interface the class implements, marshalling strings as BSTR. RecipientsClass is an
' enumerable collection whose Item yields RecipientItem objects. SQLiteMailSelectorClass is the
' only one flagged FCanCreate; the other two are flagged FAggregatable.
Imports TelvoTra
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports MVCOM
Imports TelvoTra.Data


Namespace Global.MVCOM
    ''' <summary>
    ''' The Guid is the COM class ID that New resolves against the registry. ClassInterfaceType.None
    ''' means no class interface is generated, so calls travel through IRecipientItem.
    ''' </summary>
    <ComImport()> _
    <Guid("E991FB17-CBCE-4096-AA87-DD516001D18B")> _
    <ClassInterface(ClassInterfaceType.None)> _
    <TypeLibType(TypeLibTypeFlags.FAggregatable)> _
    Public Class RecipientItemClass
        Implements IRecipientItem, RecipientItem
        ' Methods
        <MethodImpl(MethodImplOptions.InternalCall), DispId(4)> _
        Public Overridable Function ToString() As <MarshalAs(UnmanagedType.BStr)> String Implements IRecipientItem.ToString
        End Function

        ' Properties
        <DispId(1)> _
        Public Overridable ReadOnly Property Name() As <MarshalAs(UnmanagedType.BStr)> String Implements IRecipientItem.Name
            <MethodImpl(MethodImplOptions.InternalCall), DispId(1)> _
            Get
            End Get
        End Property

        ''' <summary>
        ''' The returned BSTR is converted to a managed String by the marshaller; the same DispId on
        ''' the property and its getter binds both to one dispatch member for late-bound callers.
        ''' </summary>
        <DispId(2)> _
        Public Overridable ReadOnly Property Address() As <MarshalAs(UnmanagedType.BStr)> String Implements IRecipientItem.Address
            <MethodImpl(MethodImplOptions.InternalCall), DispId(2)> _
            Get
            End Get
        End Property

        ''' <summary>
        ''' AddressType arrives as a bare Integer with no managed enumeration, so the COM component
        ''' alone defines its codes.
        ''' </summary>
        <DispId(3)> _
        Public Overridable ReadOnly Property AddressType() As Integer Implements IRecipientItem.AddressType
            <MethodImpl(MethodImplOptions.InternalCall), DispId(3)> _
            Get
            End Get
        End Property
    End Class


    <ComImport()> _
    <Guid("94772140-E7C5-4B4C-9126-7681BA68AF2A")> _
    <ClassInterface(ClassInterfaceType.None)> _
    <TypeLibType(TypeLibTypeFlags.FAggregatable)> _
    Public Class RecipientsClass
        Implements System.Collections.IEnumerable, IRecipients, Recipients
        ' Methods
        <MethodImpl(MethodImplOptions.InternalCall), DispId(3)> _
        Public Overridable Function ToString() As <MarshalAs(UnmanagedType.BStr)> String Implements IRecipients.ToString
        End Function

        ''' <summary>
        ''' DispId -4 is the standard DISPID_NEWENUM, which is what lets For Each over a
        ''' RecipientsClass fetch the COM enumerator through IEnumerable.
        ''' </summary>
        <MethodImpl(MethodImplOptions.InternalCall), DispId(-4)> _
        Public Overridable Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        End Function

        ''' <summary>
        ''' The index is marshalled as a VARIANT (UnmanagedType.Struct), so any value that converts
        ''' to one can be passed and the COM side decides how to resolve it. The result comes back
        ''' as an interface pointer wrapped as RecipientItem.
        ''' </summary>
        <MethodImpl(MethodImplOptions.InternalCall), DispId(1)> _
        Public Overridable Function Item(<[In](), MarshalAs(UnmanagedType.Struct)> ByVal index As Object) As <MarshalAs(UnmanagedType.Interface)> RecipientItem Implements IRecipients.Item
        End Function

        ' Properties
        <DispId(2)> _
        Public Overridable ReadOnly Property Count() As Integer Implements IRecipients.Count
            <MethodImpl(MethodImplOptions.InternalCall), DispId(2)> _
            Get
            End Get
        End Property
    End Class


    ''' <summary>
    ''' FCanCreate marks this class as creatable, so New RecipientItem-style construction applies
    ''' here: New SQLiteMailSelectorClass asks COM for an instance under this class ID.
    ''' </summary>
    <ComImport()> _
    <Guid("75291FE4-4178-45B2-874C-6F10D947DEC9")> _
    <ClassInterface(ClassInterfaceType.None)> _
    <TypeLibType(TypeLibTypeFlags.FCanCreate)> _
    Public Class SQLiteMailSelectorClass
        Implements ISQLiteMailSelector, SQLiteMailSelector
        ' Methods
        <MethodImpl(MethodImplOptions.InternalCall), DispId(1)> _
        Public Overridable Sub AddFile(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal FileName As String) Implements ISQLiteMailSelector.AddFile
        End Sub

        <MethodImpl(MethodImplOptions.InternalCall), DispId(2)> _
        Public Overridable Sub AddFolder(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal folderName As String, <[In]()> ByVal recursively As Boolean) Implements ISQLiteMailSelector.AddFolder
        End Sub

        ''' <summary>
        ''' Dispatch identity comes from the DispId numbers, not declaration order (CloseDB is 13,
        ''' Clear is 7), so reordering these members is harmless, but changing a DispId breaks
        ''' late-bound callers.
        ''' </summary>
        <MethodImpl(MethodImplOptions.InternalCall), DispId(13)> _
        Public Overridable Sub CloseDB() Implements ISQLiteMailSelector.CloseDB
        End Sub

        <MethodImpl(MethodImplOptions.InternalCall), DispId(7)> _
        Public Overridable Sub Clear() Implements ISQLiteMailSelector.Clear
        End Sub

        ''' <summary>
        ''' An HRESULT failure surfaces as an exception from the interop layer, which is separate
        ''' from the Boolean this call returns; callers need to handle both.
        ''' </summary>
        <MethodImpl(MethodImplOptions.InternalCall), DispId(8)> _
        Public Overridable Function CreateDB(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal Path As String) As Boolean Implements ISQLiteMailSelector.CreateDB
        End Function

        <MethodImpl(MethodImplOptions.InternalCall), DispId(11)> _
        Public Overridable Function CreateTable() As Boolean Implements ISQLiteMailSelector.CreateTable
        End Function

        <MethodImpl(MethodImplOptions.InternalCall), DispId(10)> _
        Public Overridable Function CreateTableEx(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal Name As String) As Boolean Implements ISQLiteMailSelector.CreateTableEx
        End Function

        ''' <summary>
        ''' OpenDB and CreateDB each take the path as a BSTR and report through the same two
        ''' channels: the Boolean return and interop exceptions.
        ''' </summary>
        <MethodImpl(MethodImplOptions.InternalCall), DispId(9)> _
        Public Overridable Function OpenDB(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal Path As String) As Boolean Implements ISQLiteMailSelector.OpenDB
        End Function

        ''' <summary>
        ''' Select is bracketed because it is a Visual Basic keyword; the timeout passes through as
        ''' a 32-bit integer whose unit the COM side defines.
        ''' </summary>
        <MethodImpl(MethodImplOptions.InternalCall), DispId(6)> _
        Public Overridable Function [Select](<[In]()> ByVal timeout As Integer) As Boolean Implements ISQLiteMailSelector.[Select]
        End Function

        ''' <summary>
        ''' All extensions travel in one string, so their separator and format are set by the COM
        ''' component, not by this wrapper.
        ''' </summary>
        <MethodImpl(MethodImplOptions.InternalCall), DispId(3)> _
        Public Overridable Sub SetFileExtensions(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal extensions As String) Implements ISQLiteMailSelector.SetFileExtensions
        End Sub


        ' Properties
        <DispId(4)> _
        Public Overridable ReadOnly Property ProcessDescription() As <MarshalAs(UnmanagedType.BStr)> String Implements ISQLiteMailSelector.ProcessDescription
            <MethodImpl(MethodImplOptions.InternalCall), DispId(4)> _
            Get
            End Get
        End Property

        ''' <summary>
        ''' Both progress properties are read-only here; their values come from the COM object, and
        ''' nothing on the managed side updates them.
        ''' </summary>
        <DispId(5)> _
        Public Overridable ReadOnly Property ProcessPercentDone() As Integer Implements ISQLiteMailSelector.ProcessPercentDone
            <MethodImpl(MethodImplOptions.InternalCall), DispId(5)> _
            Get
            End Get
        End Property
    End Class


End Namespace
