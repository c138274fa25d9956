''' <summary>
''' Groups private fields for sizes, lists of points and rectangles, bounds, a crop area and a
''' scale; it declares no methods.
''' </summary>
Friend NotInheritable Class PageLayout
    Private m_PageSize As Size
    Private m_ImageSize As Size
    Private m_MinSize As Size
    Private m_MaxSize As Size
    Private m_Points As List(Of Point)
    Private m_Regions As List(Of Rectangle)
    Private m_Bounds As Rectangle
    Private m_CropArea As Rectangle
    Private m_Scale As Double
End Class
