Imports System.Globalization
Imports System.Text

Partial Friend NotInheritable Class AnalysisContext

    Private m_lstBoxes As List(Of CoordinateBox)

    ''' <summary>
    ''' Starts a page with no word read; blnInitialized tells whether a page is being read.
    ''' </summary>
    Private Sub Initialize(ByVal blnInitialized As Boolean)
        m_lstBoxes = New List(Of CoordinateBox)
        m_blnInitialized = blnInitialized
    End Sub

    ''' <summary>
    ''' Adds a word of the page with the box it lies in, in points from the page's top left corner.
    ''' </summary>
    Public Sub AddWord(ByVal strText As String, ByVal dblLeft As Double, ByVal dblTop As Double, ByVal dblRight As Double, ByVal dblBottom As Double)
        Dim objBox As CoordinateBox
        objBox.Text = strText
        objBox.Left = dblLeft
        objBox.Top = dblTop
        objBox.Right = dblRight
        objBox.Bottom = dblBottom
        m_lstBoxes.Add(objBox)
        m_blnInitialized = True
    End Sub

    ''' <summary>
    ''' The page's words as OCRContent(String) reads them, one line each: left, top, width, height
    ''' and the word, separated by tabs, each line ended by CRLF. The next page starts empty.
    ''' </summary>
    Public Function TakePageText() As String
        Dim sbText As New StringBuilder
        For Each objBox As CoordinateBox In m_lstBoxes
            sbText.Append(String.Format(CultureInfo.InvariantCulture, "{0}{5}{1}{5}{2}{5}{3}{5}{4}{6}", objBox.Left, objBox.Top, objBox.Right - objBox.Left, objBox.Bottom - objBox.Top, objBox.Text, ControlChars.Tab, vbCrLf))
        Next
        Initialize(False)
        Return sbText.ToString()
    End Function

End Class
