''' <summary>
''' Keeps the counters of a running operation and its progress in percent.
''' </summary>
Friend NotInheritable Class ProgressTracker

    Private _minimum As Integer
    Private _current As Integer
    Private _maximum As Integer
    ''' <summary>
    ''' Starts at 1 and never drops below 1, so GetPercent cannot divide by zero.
    ''' </summary>
    Private _total As Integer = 1
    Private _done As Integer = 0
    ''' <summary>
    ''' -1 is never a real percentage, so the first HasPercentChanged call always returns True.
    ''' </summary>
    Private _lastPercent As Integer = -1

    Public Function GetMinimum() As Integer
        Return _minimum
    End Function

    Public Sub SetMinimum(ByVal value As Integer)
        _minimum = value
    End Sub

    Public Function GetCurrent() As Integer
        Return _current
    End Function

    Public Sub SetCurrent(ByVal value As Integer)
        _current = value
    End Sub

    Public Function GetMaximum() As Integer
        Return _maximum
    End Function

    Public Sub SetMaximum(ByVal value As Integer)
        _maximum = value
    End Sub

    ''' <summary>
    ''' True when the percentage differs from the one last reported
    ''' </summary>
    Public Function HasPercentChanged() As Boolean
        Dim res As Boolean = False
        If GetPercent() <> _lastPercent Then
            _lastPercent = GetPercent()
            res = True
        End If
        Return res
    End Function

    Public Function GetPercent() As Integer
        ' Rounds half to even: 1 of 3 gives 33, and 1 of 8 gives 12.5, which becomes 12.
        ' IncrementDone keeps _done at or below _total, so the result stays within 0 to 100.
        Return Convert.ToInt32(_done / _total * 100)
    End Function

    Public Function GetTotal() As Integer
        Return _total
    End Function

    ''' <summary>
    ''' A non-positive total keeps the previous one, but the done count is cleared either way.
    ''' </summary>
    Public Sub ResetTotal(ByVal total As Integer)
        If total > 0 Then
            _total = total
        End If
        _done = 0
    End Sub

    Friend Sub IncrementDone()
        _done += 1
        ' Growing the total along with done caps the percentage at 100 when more items finish than
        ' expected.
        If _total < _done Then
            _total = _done
        End If
    End Sub

    ''' <summary>
    ''' Current and maximum are separate from done and total; this keeps the maximum at least equal
    ''' to the current value.
    ''' </summary>
    Friend Sub IncrementCurrent()
        SetCurrent(GetCurrent() + 1)
        If GetMaximum() < GetCurrent() Then
            SetMaximum(GetCurrent())
        End If
    End Sub
End Class
