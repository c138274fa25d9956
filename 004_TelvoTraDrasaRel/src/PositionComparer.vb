''' <summary>
''' Orders strings by where their trimmed text first occurs in the text given to New, putting
''' sentences into reading order. A string that is not found gets position -1 and sorts first, and
''' equal strings compare as 0.
''' </summary>
Public NotInheritable Class PositionComparer
    Implements IComparer

    Private _text As String = String.Empty

    Public Sub New(ByVal text As String)
        _text = text
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim first As String = DirectCast(x, String)
        Dim second As String = DirectCast(y, String)
        Dim firstPosition As Integer = _text.IndexOf(first.Trim())
        Dim secondPosition As Integer = _text.IndexOf(second.Trim())
        Dim difference As Integer = firstPosition - secondPosition
        Return difference
    End Function

End Class
