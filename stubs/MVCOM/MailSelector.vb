' Stand-in for the type library of the outside COM mail component (MVCOM), which is not in the
' repository and has no server here. 002's MVCOM/MVComBridge.vb imports its classes
' (RecipientItemClass, RecipientsClass, SQLiteMailSelectorClass) as COM classes; this file holds the
' interfaces they implement, with the members they implement. Nothing in the suite creates or
' calls those classes, so no member here has work to do; the COM classes themselves need the
' component registered on Windows.

Namespace MVCOM

    Public Interface IRecipientItem
        Function ToString() As String
        ReadOnly Property Name() As String
        ReadOnly Property Address() As String
        ReadOnly Property AddressType() As Integer
    End Interface

    Public Interface RecipientItem
        Inherits IRecipientItem
    End Interface

    Public Interface IRecipients
        Function ToString() As String
        Function Item(ByVal index As Object) As RecipientItem
        ReadOnly Property Count() As Integer
    End Interface

    Public Interface Recipients
        Inherits IRecipients, Collections.IEnumerable
    End Interface

    Public Interface ISQLiteMailSelector
        Sub AddFile(ByVal FileName As String)
        Sub AddFolder(ByVal folderName As String, ByVal recursively As Boolean)
        Sub SetFileExtensions(ByVal extensions As String)
        Function [Select](ByVal timeout As Integer) As Boolean
        Sub Clear()
        Function CreateDB(ByVal Path As String) As Boolean
        Function OpenDB(ByVal Path As String) As Boolean
        Function CreateTableEx(ByVal Name As String) As Boolean
        Function CreateTable() As Boolean
        Sub CloseDB()
        ReadOnly Property ProcessDescription() As String
        ReadOnly Property ProcessPercentDone() As Integer
    End Interface

    Public Interface SQLiteMailSelector
        Inherits ISQLiteMailSelector
    End Interface

End Namespace
