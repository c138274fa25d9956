''' <summary>
''' Checks whether rectangular zones cover a margin-inset area. SetBounds or SetSize fixes the outer
''' area, derives an inner area and clears earlier zones and handles. Each AddZone call normalises
''' its corners, records a rectangle anchored at the first corner, and raises a running
''' text-to-zone-width scale factor capped at 4.5. It also turns every corner, clamped into the
''' inner area, into up to four handle points. AreHandlesCovered then reports whether each handle
''' point falls inside at least one zone.
''' </summary>
Friend NotInheritable Class ResizeHandleLayout

    ''' <summary>
    ''' Added to a clamped corner for each quadrant test it passes in AddHandlePoints.
    ''' </summary>
    Private topLeftOffset, topRightOffset, bottomLeftOffset, bottomRightOffset As Size

    Private handlePoints As New List(Of Point)
    Private zones As New List(Of Rectangle)
    Private bounds, innerBounds As Rectangle
    ''' <summary>
    ''' Starts at 0 and is not cleared by SetBounds, so it holds the largest ratio over every zone
    ''' added to this instance.
    ''' </summary>
    Private scaleFactor As Double
    Public Function GetScaleFactor() As Double
        Return scaleFactor
    End Function

    Public Function GetZoneCount() As Integer
        Return zones.Count
    End Function

    ''' <summary>
    ''' Margins are 12.5% of each side, rounded by Convert.ToInt32 to the nearest even integer on
    ''' ties. For an 800x600 area, the X bound is 100, the Y bound is 75, the right bound is 700 and
    ''' the bottom bound is 525.
    ''' </summary>
    Public Sub SetBounds(ByVal area As Rectangle)
        bounds = area
        Dim marginX = Convert.ToInt32(bounds.Width * 12.5 / 100)
        Dim marginY = Convert.ToInt32(bounds.Height * 12.5 / 100)

        ' Width and Height are reduced sizes, yet AddHandlePoints compares coordinates against
        ' them as right and bottom edges; these agree when the area starts at the origin, as
        ' SetSize makes it.
        innerBounds.Width = bounds.Width - marginX
        innerBounds.Y = bounds.Y + marginY
        innerBounds.Height = bounds.Height - marginY
        innerBounds.X = bounds.X + marginX
        handlePoints.Clear()
        zones.Clear()
    End Sub

    Public Sub SetSize(ByVal width As Double, ByVal height As Double)
        SetSize(Convert.ToInt32(width), Convert.ToInt32(height))
    End Sub

    Public Sub SetSize(ByVal width As Integer, ByVal height As Integer)
        SetBounds(New Rectangle(New Point(0, 0), New Size(width, height)))
    End Sub

    Public Sub AddZone(ByVal p1X As Double, ByVal p1Y As Double, ByVal p2X As Double, ByVal p2Y As Double, _
                      ByVal p3X As Double, ByVal p3Y As Double, ByVal p4X As Double, ByVal p4Y As Double, _
                      ByVal textWidth As Integer, ByVal extra As Integer)
        AddZone(Convert.ToInt32(p1X), Convert.ToInt32(p1Y), Convert.ToInt32(p2X), Convert.ToInt32(p2Y), _
                 Convert.ToInt32(p3X), Convert.ToInt32(p3Y), Convert.ToInt32(p4X), Convert.ToInt32(p4Y), textWidth, extra)

    End Sub

    Public Sub AddZone(ByVal p1X As Integer, ByVal p1Y As Integer, ByVal p2X As Integer, ByVal p2Y As Integer, _
                     ByVal p3X As Integer, ByVal p3Y As Integer, ByVal p4X As Integer, ByVal p4Y As Integer, _
                     ByVal textWidth As Integer, ByVal extra As Integer)

        'CHECK Integrity
        Dim swap As Integer = p1Y
        ' Orders each vertical pair so p1Y is not above p3Y and p2Y is not above p4Y.
        If (p1Y > p3Y) Then
            p1Y = p3Y
            p3Y = swap
        End If

        swap = p2Y
        If (p2Y > p4Y) Then
            p2Y = p4Y
            p4Y = swap
        End If


        Dim point1 As Point
        Dim point2 As Point
        Dim point3 As Point
        Dim point4 As Point

        point1 = New Point(p1X, p1Y)
        point2 = New Point(p2X, p2Y)
        point3 = New Point(p3X, p3Y)
        point4 = New Point(p4X, p4Y)

        ' Width uses the second and third corners' X and height uses the third's Y minus the
        ' second's. For example, p2X=300 and p3X=100 give a width of 200.
        Dim zoneWidth As Integer = p2X - p3X
        Dim zoneHeight As Integer = p3Y - p2Y

        ' Integer operands with / give a Double, so a zero width yields NaN, which is skipped, or
        ' Infinity, which the cap below turns into 4.5. A textWidth of 300 over a width of 200
        ' gives 1.5.
        Dim ratio As Double = textWidth / zoneWidth
        If Not Double.IsNaN(ratio) Then
            scaleFactor = Math.Max(ratio, scaleFactor)
        End If

        If (scaleFactor > 4.5) Then
            scaleFactor = 4.5
        End If

        Dim zoneSize = New Size(zoneWidth, zoneHeight)

        AddHandlePoints(point1)
        AddHandlePoints(point2)
        AddHandlePoints(point3)
        AddHandlePoints(point4)
        ' The stored zone keeps the unclamped first corner, while the handles use clamped corners.
        zones.Add(New Rectangle(point1, zoneSize))

    End Sub
    Private Function AddHandlePoints(ByVal corner As Point) As Boolean
        Dim added As Boolean = False

        ' Clamps the corner into the inner area before the quadrant tests.
        If (corner.X < innerBounds.X) Then
            corner.X = innerBounds.X

        ElseIf (corner.X > innerBounds.Width) Then
            corner.X = innerBounds.Width
        End If

        If (corner.Y < innerBounds.Y) Then
            corner.Y = innerBounds.Y
        ElseIf (corner.Y > innerBounds.Height) Then
            corner.Y = innerBounds.Height
        End If

        Dim handle As Point
        ' The tests are strict, so a corner clamped onto an inner edge gets only the handles on
        ' its inward side, while a corner strictly inside gets all four.
        If (corner.X > innerBounds.X AndAlso corner.Y > innerBounds.Y) Then       'top left corner
            handle = Point.Add(corner, topLeftOffset)
            handlePoints.Add(handle)
            added = True
        End If

        If (corner.X > innerBounds.X AndAlso corner.Y < innerBounds.Height) Then     'bottom left corner
            handle = Point.Add(corner, bottomLeftOffset)
            handlePoints.Add(handle)
            added = True
        End If

        If (corner.X < innerBounds.Width AndAlso corner.Y > innerBounds.Y) Then     'top right corner
            handle = Point.Add(corner, topRightOffset)
            handlePoints.Add(handle)
            added = True
        End If

        If (corner.X < innerBounds.Width AndAlso corner.Y < innerBounds.Height) Then     'bottom right corner
            handle = Point.Add(corner, bottomRightOffset)
            handlePoints.Add(handle)
            added = True
        End If

        Return added
    End Function


    ''' <summary>
    ''' An empty handle list counts as covered. Rectangle.Contains excludes the right and bottom
    ''' edges, so a handle exactly on them is not inside that zone.
    ''' </summary>
    Public Function AreHandlesCovered() As Boolean
        Dim covered As Boolean = True

        Dim inside As Boolean = False

        For Each p In handlePoints
            inside = False
            For Each zone In zones
                If (zone.Contains(p)) Then
                    inside = True
                    Exit For
                End If
            Next

            If Not inside Then
                covered = False
                Exit For
            End If

        Next


        Return covered
    End Function


End Class
