' Holds the OCR content of a multi-page document as one OCRContent per page and stores it in a
' single binary stream: an Int32 page count followed by each page's word block back to back,
' optionally gzip-compressed as a whole. Reading and writing both depend on OCRContent leaving the
' shared stream open between pages.
Imports System.IO
Imports System.Collections.Generic

Namespace FTR

<Serializable()> _
Friend NotInheritable Class PDFContent

    Private m_pageContent As List(Of OCRContent)

    ''' <summary>
    ''' With bZipped, disposing the GZipStream also closes s.
    ''' </summary>
    Public Sub New(ByVal s As Stream, ByVal bZipped As Boolean)
        If bZipped Then
            Using gzipStream As System.IO.Compression.GZipStream = New System.IO.Compression.GZipStream(s, System.IO.Compression.CompressionMode.Decompress)
                InitBinary(gzipStream)
            End Using
        Else
            InitBinary(s)
        End If
    End Sub


    ''' <summary>
    ''' Creates an empty document to fill with AddPage; the stream constructor creates its list in
    ''' InitBinary instead.
    ''' </summary>
    Public Sub New()
        m_pageContent = New List(Of OCRContent)
    End Sub

    Public Function GetPageContent() As List(Of OCRContent)
        Return m_pageContent
    End Function

    Public Sub AddPage(ByVal sFormattedContent As String)
        m_pageContent.Add(New OCRContent(sFormattedContent))
    End Sub

    ''' <summary>
    ''' The count goes through this writer and each page through its own writer on the same stream,
    ''' so the bytes follow in order.
    ''' </summary>
    Private Sub WriteBinary(ByVal s As Stream)
        Dim bw As BinaryWriter = New BinaryWriter(s)
        bw.Write(m_pageContent.Count)
        For i As Integer = 0 To m_pageContent.Count - 1
            m_pageContent.Item(i).SaveTo(s)
        Next
    End Sub

    Private Sub InitBinary(ByVal s As Stream)
        Dim bw As BinaryReader = New BinaryReader(s)
        Dim count As Integer = bw.ReadInt32()
        m_pageContent = New List(Of OCRContent)
        For i As Integer = 0 To count - 1
            Me.m_pageContent.Add(New OCRContent(s))
        Next
    End Sub

    Friend Sub WriteTo(ByVal s As Stream, ByVal bZipped As Boolean)
        If bZipped Then
            Using gzipStream As System.IO.Compression.GZipStream = New System.IO.Compression.GZipStream(s, System.IO.Compression.CompressionMode.Compress)
                WriteBinary(gzipStream)
                gzipStream.Close()
            End Using
        Else
            WriteBinary(s)
        End If
    End Sub


    ''' <summary>
    ''' FileMode.Create overwrites an existing file.
    ''' </summary>
    Friend Sub SaveFile(ByVal sPath As String, ByVal bZipped As Boolean)
        Using fs As FileStream = New FileStream(sPath, FileMode.Create, FileAccess.Write, FileShare.None)
            WriteTo(fs, bZipped)
            fs.Close()
        End Using
    End Sub

    Friend Shared Function LoadFile(ByVal sPath As String, ByVal bZipped As Boolean) As PDFContent
        Dim pdfc As PDFContent = Nothing
        Using fs As FileStream = New FileStream(sPath, FileMode.Open, FileAccess.Read)
            pdfc = New PDFContent(fs, bZipped)
            fs.Close()
        End Using
        Return pdfc
    End Function

    Friend Shared Function FromStream(ByVal s As Stream, ByVal bZipped As Boolean) As PDFContent
        Dim pdfc As PDFContent = New PDFContent(s, bZipped)
        Return pdfc
    End Function


End Class
End Namespace
