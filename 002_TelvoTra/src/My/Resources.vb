Namespace My.Resources
    ''' <summary>
    ''' My.Resources: the library's own message texts.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources
        Friend ReadOnly Property MatchesRule_Exception_evaluating_rule__0__for_rule__1() As String
            Get
                Return "Exception evaluating rule {0} for rule {1}"
            End Get
        End Property
    End Module
End Namespace

''' <summary>
''' The toolbar's rule button images: plain 16 by 16 tiles, as no image files ship with the library.
''' </summary>
Friend Module ImageResources
    Friend ReadOnly Property ApplyRulesImage() As Bitmap
        Get
            Return Tile(Color.SeaGreen)
        End Get
    End Property

    Friend ReadOnly Property EditRulesImage() As Bitmap
        Get
            Return Tile(Color.SteelBlue)
        End Get
    End Property

    Private Function Tile(ByVal fill As Color) As Bitmap
        Dim image As New Bitmap(16, 16)
        Using g As Graphics = Graphics.FromImage(image)
            g.Clear(fill)
        End Using
        Return image
    End Function
End Module
