''' <summary>
''' An area of a page that FileBatchImporter covers with a note: the page (numbered from 1), where
''' the area starts, and the text of the note.
''' </summary>
Public NotInheritable Class PageRecord
    Private m_pageNumber As Integer
    Private m_left As Integer
    Private m_top As Integer
    Private m_text As String

    Public Sub New(ByVal pageNumber As Integer, ByVal left As Integer, ByVal top As Integer, ByVal text As String)
        m_pageNumber = pageNumber
        m_left = left
        m_top = top
        m_text = text
    End Sub

    Public Function GetPageNumber() As Integer
        Return m_pageNumber
    End Function

    Public Function GetLeft() As Integer
        Return m_left
    End Function

    Public Function GetTop() As Integer
        Return m_top
    End Function

    Public Function GetText() As String
        Return m_text
    End Function
End Class
