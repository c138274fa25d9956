' Declares a page image contract: resizing to given dimensions, drawing onto a Graphics, replacing
' its bitmap, saving to a path and returning the image.
Imports System.IO.File
Imports System.Security.Cryptography
Imports System.Drawing.Imaging
Imports System.Security
Imports log4net
Imports System.Runtime.InteropServices.Marshal
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Drawing.Drawing2D

Public Interface IPageImage

    Sub Resize(ByVal iWidth As Integer, ByVal iHeight As Integer)
    Sub DrawTo(ByVal g As Graphics)
    Sub SetBitmap(ByVal bMap As Bitmap)
    Sub SaveTo(ByVal sPath As String)
    Function GetImage() As Image

End Interface
