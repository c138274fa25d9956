' Stand-in for the outside import engine of the archive exporter (005_Shadowarchive), which
' FileBatchImporter drives: it loads page images, lays each page out at a size and clip, takes
' redaction notes and writes the pages to an output document. The engine is not in the repository.
' This stand-in does that work on what the suite has: System.Drawing reads the page images (every
' frame of a multi-page TIFF is a page) and the PDF engine stand-in (PdfEngine) writes the output
' PDF, a page of the given size in millimetres holding its image and its notes. The engine's
' configuration file and its options are not here, so HasSection finds no section and the options
' are kept without effect.

Imports System.Drawing.Imaging

Friend NotInheritable Class NativeSession

    Private NotInheritable Class PageEntry
        Public Image As Byte()
        Public Width, Height As Integer
        Public HorizontalResolution, VerticalResolution As Integer
        Public Rotation As Integer
        Public SizeWidth, SizeHeight As Integer
        Public Clip As Rectangle
        Public Notes As New List(Of Object())
        Public Written As Boolean
    End Class

    Private m_name As String
    Private m_options As New Dictionary(Of Integer, String)
    Private m_sourceMode, m_targetMode As Integer
    Private m_pages As New List(Of PageEntry)
    Private m_active As Integer
    Private m_errors As New List(Of String)
    Private m_output As String = String.Empty
    Private m_applied As Integer
    Private m_engine As PdfEngine

    Friend Sub New(ByVal name As String)
        m_name = name
    End Sub

    Friend Function HasSection(ByVal section As String) As Integer
        Return 0
    End Function

    Friend Sub SetOption(ByVal index As Integer, ByVal value As String)
        m_options(index) = value
    End Sub

    Friend Sub Reset()
        m_pages.Clear()
        m_errors.Clear()
        m_active = 0
        m_output = String.Empty
        m_applied = 0
        m_engine = Nothing
    End Sub

    Friend Sub SetSourceMode(ByVal mode As Integer)
        m_sourceMode = mode
    End Sub

    Friend Sub SetTargetMode(ByVal mode As Integer)
        m_targetMode = mode
    End Sub

    ''' <summary>
    ''' Adds the pages of an image file; returns the index of its first page, or -1 when the file
    ''' is no image (the reason is kept as error 1).
    ''' </summary>
    Friend Function LoadAttachment(ByVal fileName As String, ByVal options As Integer) As Integer
        Try
            Dim first As Integer = m_pages.Count
            Using img As Image = Image.FromFile(fileName)
                Dim frames As Integer = img.GetFrameCount(FrameDimension.Page)
                For frame As Integer = 0 To frames - 1
                    img.SelectActiveFrame(FrameDimension.Page, frame)
                    Dim page As New PageEntry
                    Using ms As New IO.MemoryStream
                        img.Save(ms, ImageFormat.Png)
                        page.Image = ms.ToArray()
                    End Using
                    page.Width = img.Width
                    page.Height = img.Height
                    page.HorizontalResolution = CInt(img.HorizontalResolution)
                    page.VerticalResolution = CInt(img.VerticalResolution)
                    m_pages.Add(page)
                Next
            End Using
            If m_active = 0 Then m_active = 1
            Return first
        Catch ex As Exception
            m_errors.Add(ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' 1 when the file's pages were added, 0 when it is no image.
    ''' </summary>
    Friend Function AddFile(ByVal fileName As String, ByVal position As Integer, ByVal options As Integer) As Integer
        If LoadAttachment(fileName, options) < 0 Then Return 0
        Return 1
    End Function

    ''' <summary>
    ''' 0 when the file's pages were added, else the number of the error whose entries
    ''' GetInfoCount and GetInfo tell.
    ''' </summary>
    Friend Function OpenFile(ByVal fileName As String, ByVal password As String, ByVal mode As Integer, ByVal options As Integer) As Integer
        If LoadAttachment(fileName, options) < 0 Then Return m_errors.Count
        Return 0
    End Function

    Friend Function GetInfoCount(ByVal result As Integer) As Integer
        If result < 1 OrElse result > m_errors.Count Then Return 0
        Return 1
    End Function

    Friend Function GetInfo(ByVal result As Integer, ByVal index As Integer) As String
        Return m_errors(result - 1)
    End Function

    Friend Sub CloseFile(ByVal fileName As String, ByVal password As String)
    End Sub

    ''' <summary>
    ''' Readies the pages for output; the number of pages, 0 when there is none.
    ''' </summary>
    Friend Function Execute(ByVal command As Integer) As Integer
        Return m_pages.Count
    End Function

    Friend Function GetPageCount() As Integer
        Return m_pages.Count
    End Function

    ''' <summary>
    ''' The next page starts from the layout of the active one.
    ''' </summary>
    Friend Sub CopyPage()
        If m_active < 1 OrElse m_active >= m_pages.Count Then Return
        Dim source As PageEntry = m_pages(m_active - 1)
        Dim target As PageEntry = m_pages(m_active)
        If target.SizeWidth = 0 Then
            target.SizeWidth = source.SizeWidth
            target.SizeHeight = source.SizeHeight
        End If
    End Sub

    Friend Sub SetActivePage(ByVal page As Integer)
        m_active = Math.Max(1, Math.Min(page, m_pages.Count))
    End Sub

    Private Function Active() As PageEntry
        Return m_pages(m_active - 1)
    End Function

    Friend Function GetRotation(ByVal page As Integer) As Integer
        Return m_pages(page - 1).Rotation
    End Function

    Friend Sub SetRotation(ByVal rotation As Integer)
        Active().Rotation = rotation
    End Sub

    Friend Function GetHorizontalResolution() As Integer
        Return Active().HorizontalResolution
    End Function

    Friend Function GetVerticalResolution() As Integer
        Return Active().VerticalResolution
    End Function

    Friend Function GetWidth() As Integer
        Return Active().Width
    End Function

    Friend Function GetHeight() As Integer
        Return Active().Height
    End Function

    ''' <summary>
    ''' The page's size in millimetres.
    ''' </summary>
    Friend Sub SetDefaultSize(ByVal width As Integer, ByVal height As Integer)
        Active().SizeWidth = width
        Active().SizeHeight = height
    End Sub

    Friend Sub SetClipArea(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
        Active().Clip = New Rectangle(x, y, width, height)
    End Sub

    ''' <summary>
    ''' A note on the active page, with the arguments of the PDF engine's text notes.
    ''' </summary>
    Friend Sub AddRedactionArea(ByVal left As Double, ByVal top As Double, ByVal angle As Double, ByVal lineTop As Double, ByVal lineBottom As Double,
                                ByVal width As Double, ByVal height As Double, ByVal title As String, ByVal contents As String,
                                ByVal red As Double, ByVal green As Double, ByVal blue As Double, ByVal options As Integer)
        Active().Notes.Add(New Object() {left, top, angle, lineTop, lineBottom, width, height, title, contents, red, green, blue, options})
    End Sub

    Friend Sub SetOutputFile(ByVal fileName As String)
        m_output = fileName
        m_applied = 0
        m_engine = New PdfEngine(String.Empty)
        m_engine.eRemoveAll()
    End Sub

    Friend Function GetOutputPageCount() As Integer
        Return m_pages.Count
    End Function

    ''' <summary>
    ''' Writes the next count pages to the output document and returns the number of the last one;
    ''' the document is saved with its last page.
    ''' </summary>
    Friend Function ApplyPage(ByVal count As Integer) As Integer
        For i As Integer = 1 To count
            If m_applied >= m_pages.Count Then Exit For
            m_applied += 1
            Dim page As PageEntry = m_pages(m_applied - 1)
            Dim width As Double = page.SizeWidth
            Dim height As Double = page.SizeHeight
            If width <= 0 OrElse height <= 0 Then
                width = page.Width / Math.Max(page.HorizontalResolution, 1) * 25.4
                height = page.Height / Math.Max(page.VerticalResolution, 1) * 25.4
            End If
            m_engine.eNewPage(m_engine.ePageCount() + 1)
            m_engine.eSetPageSize(width, height)
            page.Written = m_engine.eSelectImage(m_engine.eLoadFromMemory(page.Image, 0)) = 1 AndAlso m_engine.eAddImageToPage(0, 0, width, height) = 1
            For Each note As Object() In page.Notes
                m_engine.eAddTextToPage(CDbl(note(0)), CDbl(note(1)), CDbl(note(2)), CDbl(note(3)), CDbl(note(4)), CDbl(note(5)), CDbl(note(6)), CStr(note(7)), CStr(note(8)), CDbl(note(9)), CDbl(note(10)), CDbl(note(11)), CInt(note(12)))
            Next
        Next
        If m_applied = m_pages.Count AndAlso m_engine.eSavePDF(m_output) = 0 Then
            For Each page As PageEntry In m_pages
                page.Written = False
            Next
        End If
        Return m_applied
    End Function

    ''' <summary>
    ''' 1 when the page went into the output document, 0 when it did not.
    ''' </summary>
    Friend Function GetPageResult(ByVal page As Integer) As Integer
        If page < 1 OrElse page > m_pages.Count OrElse Not m_pages(page - 1).Written Then Return 0
        Return 1
    End Function

End Class
