Imports System.IO
Imports System.IO.Compression

Namespace TelvoTra.DrasaRel
''' <summary>
''' Holds one OCRContent per page. The stored form is an Int32 page count followed by each page in
''' OCRContent.WriteTo layout, optionally inside a single gzip stream.
''' </summary>
<Serializable()> _
Friend NotInheritable Class PDFContent

    Private m_pageContent As List(Of OCRContent)

    ''' <summary>
    ''' Performs deserialization
    ''' </summary>
    ''' <param name="stream">stream to read from</param>
    ''' <param name="bZipped">true if content was additionally zipped</param>
    Public Sub New(ByVal stream As Stream, ByVal bZipped As Boolean)
        If bZipped Then
            ' Disposing the GZipStream also closes the caller's stream.
            Using gz As GZipStream = New GZipStream(stream, CompressionMode.Decompress)
                Deserialize(gz)
            End Using
        Else
            Deserialize(stream)
        End If
    End Sub

    ''' <summary>
    ''' Initializes new instance of PDFContent
    ''' </summary>
    Public Sub New()
        m_pageContent = New List(Of OCRContent)()
    End Sub

    ''' <summary>
    ''' Returns the list of page content classes, each one contains OCR data for
    ''' one page.
    ''' </summary>
    ''' <returns>page content</returns>
    Public Function GetPages() As List(Of OCRContent)
        Return m_pageContent
    End Function

    ''' <summary>
    ''' Adds page content to this PDF.
    ''' </summary>
    ''' <param name="sPage">page content to add</param>
    Public Sub AddPage(ByVal sPage As String)
        m_pageContent.Add(New OCRContent(sPage))
    End Sub

    ''' <summary>
    ''' Makes serialization to stream
    ''' </summary>
    ''' <param name="stream">stream to use</param>
    Private Sub Serialize(ByVal stream As Stream)
        Dim binWr As New BinaryWriter(stream)
        binWr.Write(m_pageContent.Count)

        For i As Integer = 0 To m_pageContent.Count - 1
            ' Pages are written back to back. Deserialize reads them in the same order from the
            ' same stream.
            m_pageContent(i).SaveToStream(stream)
        Next

    End Sub

    ''' <summary>
    ''' Makes deserialization from stream
    ''' </summary>
    ''' <param name="stream">stream to use</param>
    Private Sub Deserialize(ByVal stream As Stream)
        Dim binRd As New BinaryReader(stream)
        Dim nPages As Integer = binRd.ReadInt32()

        m_pageContent = New List(Of OCRContent)()

        For i As Integer = 0 To nPages - 1
            m_pageContent.Add(New OCRContent(stream))
        Next
    End Sub

    Friend Sub SaveToStream(ByVal stream As Stream, ByVal bZip As Boolean)
        If bZip Then
            ' Closing gz also closes stream, so the stream is unusable after a zipped save.
            Using gz As GZipStream = New GZipStream(stream, CompressionMode.Compress)
                Serialize(gz)
                gz.Close()
            End Using
        Else
            Serialize(stream)
        End If

    End Sub

    ''' <summary>
    ''' Saves PDF to file
    ''' </summary>
    ''' <param name="sFileName">file name</param>
    ''' <param name="bZip">If true, save in zip format</param>
    Friend Sub SaveToFile(ByVal sFileName As String, ByVal bZip As Boolean)
        ' FileMode.Create overwrites an existing file, whereas OCRContent.SaveToFile throws.
        Using fs As New FileStream(sFileName, FileMode.Create, FileAccess.Write, FileShare.None)
            SaveToStream(fs, bZip)
            fs.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Loads OCR data from file.
    ''' </summary>
    ''' <param name="sFileName">Name of file to load.</param>
    ''' <param name="bZip">True if the content is in zip format</param>
    ''' <returns>OCR data from file</returns>
    Friend Shared Function LoadFromFile(ByVal sFileName As String, ByVal bZip As Boolean) As PDFContent
        Dim pdf As PDFContent = Nothing

        Using fs As New FileStream(sFileName, FileMode.Open, FileAccess.Read)
            pdf = New PDFContent(fs, bZip)
            fs.Close()
        End Using

        Return pdf
    End Function

    ''' <summary>
    ''' Loads OCR data from stream.
    ''' </summary>
    ''' <param name="stream">Stream to load the content from.</param>
    ''' <param name="bZip">True if the content is in zip format</param>
    ''' <returns>OCR data from stream</returns>
    Friend Shared Function LoadFromStream(ByVal stream As Stream, ByVal bZip As Boolean) As PDFContent
        Dim pdf As New PDFContent(stream, bZip)

        Return pdf
    End Function

End Class
End Namespace
