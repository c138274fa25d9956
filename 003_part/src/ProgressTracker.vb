''' <summary>
''' Counts the steps of an archive run and gives its progress in percent. The total starts at 1, so
''' GetPercent never divides by zero, and grows with the count, so the percent never passes 100.
''' </summary>
Friend Class ProgressTracker2

    Private _total As Integer = 1
    Private _current As Integer = 0

    ''' <summary>
    ''' Starts counting again towards total; a total of zero or below keeps the previous one.
    ''' </summary>
    Public Sub Restart(ByVal total As Integer)
        If total > 0 Then
            _total = total
        End If
        _current = 0
    End Sub

    Public Sub Advance()
        _current += 1
        If _total < _current Then
            _total = _current
        End If
    End Sub

    Public Function GetPercent() As Integer
        Return Convert.ToInt32(_current / _total * 100)
    End Function

End Class

''' <summary>
''' The same count under the names FilePackager uses: Maximum starts it, ProgressStep advances it and
''' ProgressValue is the percent.
''' </summary>
Friend NotInheritable Class ProgressTracker
    Inherits ProgressTracker2

    Public WriteOnly Property Maximum As Integer
        Set(ByVal value As Integer)
            Restart(value)
        End Set
    End Property

    Public ReadOnly Property ProgressValue As Integer
        Get
            Return GetPercent()
        End Get
    End Property

    Public Sub ProgressStep()
        Advance()
    End Sub

End Class
