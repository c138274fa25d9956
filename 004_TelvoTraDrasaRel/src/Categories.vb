''' <summary>
''' The category that the word stores count in when the caller names none. SqliteWordStore numbers
''' its categories and takes 0 as the default, so the default category is "0" in every store.
''' </summary>
Public NotInheritable Class Categories
    Public Const cmm As String = "0"
End Class
