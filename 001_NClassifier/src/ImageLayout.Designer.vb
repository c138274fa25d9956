Friend NotInheritable Class ImageLayout
    Private firstSize As System.Drawing.Size

    Private secondSize As System.Drawing.Size

    Private thirdSize As System.Drawing.Size

    Private fourthSize As System.Drawing.Size

    Private points As System.Collections.Generic.List(Of System.Drawing.Point)

    Private rectangles As System.Collections.Generic.List(Of System.Drawing.Rectangle)

    Private firstRectangle As System.Drawing.Rectangle

    Private secondRectangle As System.Drawing.Rectangle
    Private factor As Double
End Class
