''' <summary>
''' The descriptive fields of a document as its row holds them: name, date, notes, the five free
''' fields, subject and keywords.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class MetaData
    Public Id As Integer
    Public Name As String = String.Empty
    Public IsoDate As String = String.Empty
    Public Notes As String = String.Empty
    Public Field1 As String = String.Empty
    Public Field2 As String = String.Empty
    Public Field3 As String = String.Empty
    Public Field4 As String = String.Empty
    Public Field5 As String = String.Empty
    Public Subject As String = String.Empty
    Public Keywords As String = String.Empty

    Public Sub New()
    End Sub

    Public Sub New(ByVal nId As Integer, ByVal sName As String, ByVal sIsoDate As String, ByVal sNotes As String,
                   ByVal sField1 As String, ByVal sField2 As String, ByVal sField3 As String, ByVal sField4 As String,
                   ByVal sField5 As String, ByVal sSubject As String, ByVal sKeywords As String)
        Id = nId
        Name = sName
        IsoDate = sIsoDate
        Notes = sNotes
        Field1 = sField1
        Field2 = sField2
        Field3 = sField3
        Field4 = sField4
        Field5 = sField5
        Subject = sSubject
        Keywords = sKeywords
    End Sub
End Class
