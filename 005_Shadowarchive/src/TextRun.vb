''' <summary>
''' A line of text on a page: where it starts, its size, and its text.
''' </summary>
Public NotInheritable Class TextRun
    Private m_left As Double
    Private m_top As Double
    Private m_width As Double
    Private m_height As Double
    Private m_text As String

    Public Sub New(ByVal left As Double, ByVal top As Double, ByVal width As Double, ByVal height As Double, ByVal text As String)
        m_left = left
        m_top = top
        m_width = width
        m_height = height
        m_text = text
    End Sub

    Public Function GetLeft() As Double
        Return m_left
    End Function

    Public Function GetTop() As Double
        Return m_top
    End Function

    Public Function GetWidth() As Double
        Return m_width
    End Function

    Public Function GetHeight() As Double
        Return m_height
    End Function

    Public Function GetText() As String
        Return m_text
    End Function
End Class
