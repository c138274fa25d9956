' Declares an image scaler that takes a source bitmap or file, scales it to a given width and
' height, then draws or returns it.
Namespace TelvoTra.DrasaRel
Public Interface IImageScaler

#Region "Interface Methods"
    Sub ScaleImage(ByVal nWidth As Integer, ByVal nHeight As Integer)
    Sub DrawScaledImage(ByVal g As System.Drawing.Graphics)
    Sub SetSourceImage(ByVal bitmap As Bitmap)
    Sub SetSourceImage(ByVal sFileName As String)
    Function GetScaledImage() As Image

#End Region
End Interface
End Namespace
