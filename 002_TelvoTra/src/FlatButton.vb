''' <summary>
''' Makes a borderless flat-style button that paints its own one-pixel frame in
''' FlatAppearance.BorderColor after the base painting, and never shows focus cues. The frame
''' rectangle is one pixel smaller than the control so its right and bottom edges stay visible.
''' </summary>
Friend Class FlatButton
    Inherits Button

    Private m_clrBack As Color
    Private m_clrHover As Color

    Public Sub New()
        Me.FlatAppearance.BorderSize = 0
        Me.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        m_clrHover = Me.FlatAppearance.MouseOverBackColor
        m_clrBack = Me.BackColor
    End Sub

    ''' <summary>
    ''' draws a one pixel border in the flat border color
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using pen As New Pen(Me.FlatAppearance.BorderColor, 1.0F)
            Dim rect As New Rectangle(0, 0, Me.Size.Width - 1, Me.Size.Height - 1)
            e.Graphics.DrawRectangle(pen, rect)
        End Using
    End Sub

    Protected Overrides ReadOnly Property ShowFocusCues As Boolean
        Get
            Return False
        End Get
    End Property

End Class
