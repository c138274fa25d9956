''' <summary>
''' Holds counters for a task's progress and turns the current step count into a whole-number
''' percentage, reporting when that percentage changes.
''' </summary>
Friend NotInheritable Class ProgressTracker
    ''' <summary>
    ''' _total starts at 1 so GetPercent never divides by zero. _lastPercent starts at -1 so the
    ''' first TryUpdatePercent call reports a change.
    ''' </summary>
    Private _position As Integer, _completed As Integer, _best As Integer, _total As Integer = 1, _current As Integer = 0, _lastPercent As Integer = -1
    Public Function GetPosition() As Integer
        Return _position
    End Function
    Public Sub SetPosition(ByVal value As Integer)
        _position = value
    End Sub
    Public Function GetCompleted() As Integer
        Return _completed
    End Function
    Public Sub SetCompleted(ByVal value As Integer)
        _completed = value
    End Sub
    Public Function GetBest() As Integer
        Return _best
    End Function
    Public Sub SetBest(ByVal value As Integer)
        _best = value
    End Sub
    'Returns True if has been changed - percentage
    '
    Public Function TryUpdatePercent() As Boolean
        Dim changed As Boolean = False
        If GetPercent() <> _lastPercent Then
            _lastPercent = GetPercent()
            changed = True
        End If
        Return changed
    End Function
    Public Function GetPercent() As Integer
        ' In VB, / gives a Double, and Convert.ToInt32 rounds halves to even: 1 of 8 is 12.5,
        ' reported as 12.
        Return Convert.ToInt32((_current / _total) * 100)
    End Function
    Public Function GetTotal() As Integer
        Return _total
    End Function
    Public Sub BeginPhase(ByVal total As Integer)
        ' A total of zero or less keeps the previous total, so the divisor stays at least 1.
        If total > 0 Then
            _total = total
        End If
        _current = 0
    End Sub
    Friend Sub Advance()
        _current = _current + 1
        ' Raising _total to match _current keeps the percentage at or below 100.
        If _total < _current Then
            _total = _current
        End If
    End Sub
    Friend Sub AdvanceCompleted()
        SetCompleted(GetCompleted() + 1)
        ' _best only ever moves down, to the new completed count when that count is lower.
        If GetCompleted() < GetBest() Then SetBest(GetCompleted())
    End Sub
End Class
