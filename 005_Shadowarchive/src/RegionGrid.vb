''' <summary>
''' Collects marked page regions plus test points around their corners, and reports whether every
''' test point lies inside some region.
''' </summary>
Friend NotInheritable Class RegionGrid

    Private _offsetUpLeft As Size
    Private _offsetUpRight As Size
    Private _offsetDownLeft As Size
    Private _offsetDownRight As Size
    Private _points As New List(Of Point)
    Private _regions As New List(Of Rectangle)
    Private _bounds As Rectangle
    Private _inner As Rectangle
    Private _maxRatio As Double

    Public Function GetMaxRatio() As Double
        Return _maxRatio
    End Function

    Public Function GetRegionCount() As Integer
        Return _regions.Count
    End Function

    Public Sub SetBounds(ByVal bounds As Rectangle)
        _bounds = bounds
        ' The margin is 12.5% on each axis. Example: width 800 gives marginX 100, _inner.X 100 and
        ' _inner.Width 700. AddCornerPoints uses Width and Height as the right and bottom limits,
        ' not as sizes.
        Dim marginX As Integer = Convert.ToInt32(_bounds.Width * 12.5 / 100)
        Dim marginY As Integer = Convert.ToInt32(_bounds.Height * 12.5 / 100)
        _inner.Width = _bounds.Width - marginX
        _inner.Y = _bounds.Y + marginY
        _inner.Height = _bounds.Height - marginY
        _inner.X = _bounds.X + marginX
        ' Points and regions are reset here, but _maxRatio is not, so it carries over between
        ' pages.
        _points.Clear()
        _regions.Clear()
    End Sub

    Public Sub SetDimensions(ByVal width As Double, ByVal height As Double)
        ' Convert.ToInt32 rounds halves to even, so 2.5 becomes 2.
        SetSize(Convert.ToInt32(width), Convert.ToInt32(height))
    End Sub

    Public Sub SetSize(ByVal width As Integer, ByVal height As Integer)
        Dim area As Rectangle
        Dim origin As New Point(0, 0)
        Dim extent As New Size(width, height)
        area = New Rectangle(origin, extent)
        SetBounds(area)
    End Sub

    Public Sub AddRegionScaled(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal x4 As Double, ByVal y4 As Double, ByVal referenceWidth As Integer, ByVal referenceHeight As Integer)
        Dim ix1 As Integer = Convert.ToInt32(x1)
        Dim iy1 As Integer = Convert.ToInt32(y1)
        Dim ix2 As Integer = Convert.ToInt32(x2)
        Dim iy2 As Integer = Convert.ToInt32(y2)
        Dim ix3 As Integer = Convert.ToInt32(x3)
        Dim iy3 As Integer = Convert.ToInt32(y3)
        Dim ix4 As Integer = Convert.ToInt32(x4)
        Dim iy4 As Integer = Convert.ToInt32(y4)
        AddRegion(ix1, iy1, ix2, iy2, ix3, iy3, ix4, iy4, referenceWidth, referenceHeight)
    End Sub

    Public Sub AddRegion(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal x3 As Integer, ByVal y3 As Integer, ByVal x4 As Integer, ByVal y4 As Integer, ByVal referenceWidth As Integer, ByVal referenceHeight As Integer)
        ' Only the y values are ordered, so that y1 <= y3 and y2 <= y4. The x values are used as
        ' given.
        Dim swap As Integer = y1
        If y1 > y3 Then
            y1 = y3
            y3 = swap
        End If
        swap = y2
        If y2 > y4 Then
            y2 = y4
            y4 = swap
        End If
        Dim p1 As New Point(x1, y1)
        Dim p2 As New Point(x2, y2)
        Dim p3 As New Point(x3, y3)
        Dim p4 As New Point(x4, y4)
        ' A zero or negative width or height makes a rectangle that contains no points.
        Dim width As Integer = x2 - x3
        Dim height As Integer = y3 - y2
        ' This is Double division. Example: reference 900 over width 300 gives 3.0. A width of 0
        ' gives Infinity, which the cap below turns into 4.5.
        Dim ratio As Double = referenceWidth / width
        _maxRatio = Math.Max(ratio, _maxRatio)
        ' The ratio is capped at 4.5 and only ever grows between resets.
        If _maxRatio > 4.5 Then
            _maxRatio = 4.5
        End If
        Dim regionSize As New Size(width, height)
        AddCornerPoints(p1)
        AddCornerPoints(p2)
        AddCornerPoints(p3)
        AddCornerPoints(p4)
        _regions.Add(New Rectangle(p1, regionSize))
    End Sub

    ''' <summary>
    ''' Clamps pt into the inner box, then adds up to four points shifted by the offsets. A side
    ''' sitting on the inner box edge gets no points on that side. Returns True if any point was
    ''' added.
    ''' </summary>
    Private Function AddCornerPoints(ByVal pt As Point) As Boolean
        Dim added As Boolean = False
        If pt.X < _inner.X Then
            pt.X = _inner.X
        ElseIf pt.X > _inner.Width Then
            pt.X = _inner.Width
        End If
        If pt.Y < _inner.Y Then
            pt.Y = _inner.Y
        ElseIf pt.Y > _inner.Height Then
            pt.Y = _inner.Height
        End If
        Dim corner As Point
        If pt.X > _inner.X AndAlso pt.Y > _inner.Y Then
            corner = Point.Add(pt, _offsetUpLeft)
            _points.Add(corner)
            added = True
        End If
        If pt.X > _inner.X AndAlso pt.Y < _inner.Height Then
            corner = Point.Add(pt, _offsetDownLeft)
            _points.Add(corner)
            added = True
        End If
        If pt.X < _inner.Width AndAlso pt.Y > _inner.Y Then
            corner = Point.Add(pt, _offsetUpRight)
            _points.Add(corner)
            added = True
        End If
        If pt.X < _inner.Width AndAlso pt.Y < _inner.Height Then
            corner = Point.Add(pt, _offsetDownRight)
            _points.Add(corner)
            added = True
        End If
        Return added
    End Function

    ''' <summary>
    ''' Returns True when there are no points. Rectangle.Contains excludes the right and bottom
    ''' edges, so a point exactly on those edges counts as uncovered.
    ''' </summary>
    Public Function AllPointsCovered() As Boolean
        Dim covered As Boolean = True
        Dim found As Boolean = False
        For Each pt As Point In _points
            found = False
            For Each region As Rectangle In _regions
                If region.Contains(pt) Then
                    found = True
                    Exit For
                End If
            Next
            If Not found Then
                covered = False
                Exit For
            End If
        Next
        Return covered
    End Function

End Class
