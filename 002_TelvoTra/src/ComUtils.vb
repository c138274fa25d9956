''' <summary>
''' What the rules wizard asks of its host's COM helper: choosing the target of a rule, and letting
''' go of the word processor it may hold (none is held here).
''' </summary>
Public Class ComUtils

    Public Sub ReleaseWord()
    End Sub

    ''' <summary>
    ''' The folder chosen, or an empty string when the choice is cancelled.
    ''' </summary>
    Public Function BrowseDocument(ByVal hwndOwner As Integer) As String
        Using dialog As New FolderBrowserDialog
            If dialog.ShowDialog(NativeWindow.FromHandle(New IntPtr(hwndOwner))) = DialogResult.OK Then Return dialog.SelectedPath
        End Using
        Return String.Empty
    End Function
End Class

''' <summary>
''' The selections prepared for a template page; the page only keeps them.
''' </summary>
Public Class PreparedSelection
End Class

''' <summary>
''' A note put on a PDF page: where it stands, its size and its text.
''' </summary>
Public Class Memo
    Public X As Double
    Public Y As Double
    Public Width As Double
    Public Height As Double
    Public Memotext As String = String.Empty
End Class
