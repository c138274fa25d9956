''' <summary>
''' One document of the archive as its row holds it: id, folder, name, date, page count, whether it
''' is graphical, its file extension and whether it is read-only. Its pages, text and notes are
''' read from the archive when asked for.
''' </summary>
Public NotInheritable Class FileDescriptor

    Private m_store As AdapterSource
    Private m_id As Integer
    Private m_folderId As Integer
    Private m_name As String
    Private m_date As String
    Private m_pageCount As Integer
    Private m_isGraphical As Boolean
    Private m_extension As String
    Private m_isReadOnly As Boolean

    Friend Sub New(ByVal store As AdapterSource, ByVal id As Integer, ByVal folderId As Integer, ByVal name As String, ByVal isoDate As String, ByVal pageCount As Integer, ByVal isGraphical As Boolean, ByVal extension As String, ByVal isReadOnly As Boolean)
        m_store = store
        m_id = id
        m_folderId = folderId
        m_name = name
        m_date = isoDate
        m_pageCount = pageCount
        m_isGraphical = isGraphical
        m_extension = extension
        m_isReadOnly = isReadOnly
    End Sub

    Friend Function GetStore() As AdapterSource
        Return m_store
    End Function

    Public Function GetId() As Integer
        Return m_id
    End Function

    Public Function GetFolderId() As Integer
        Return m_folderId
    End Function

    Public Function GetName() As String
        Return m_name
    End Function

    ''' <summary>
    ''' The date as the archive stores it, yyyyMMdd.
    ''' </summary>
    Public Function GetDate() As String
        Return m_date
    End Function

    Public Function GetPageCount() As Integer
        Return m_pageCount
    End Function

    Public Function IsGraphical() As Boolean
        Return m_isGraphical
    End Function

    ''' <summary>
    ''' The extension of the document's file, with its dot; empty for a document of page images.
    ''' </summary>
    Public Function GetExtension() As String
        Return m_extension
    End Function

    Public Function IsReadOnly() As Boolean
        Return m_isReadOnly
    End Function

    ''' <summary>
    ''' The page count, where the archive counts the pages apart from the document's row (a
    ''' database file).
    ''' </summary>
    Friend Sub SetRights(ByVal pageCount As Integer)
        m_pageCount = pageCount
    End Sub

    ''' <summary>
    ''' The archive keeps no priority for a document, so every document has the lowest, 0.
    ''' </summary>
    Public Function GetPriority() As Integer
        Return 0
    End Function

    ''' <summary>
    ''' The name with the file extension, when the name does not already end with it.
    ''' </summary>
    Public Function GetFileName() As String
        If String.IsNullOrEmpty(m_extension) OrElse m_name.EndsWith(m_extension, StringComparison.OrdinalIgnoreCase) Then Return m_name
        Return m_name & m_extension
    End Function

    ''' <summary>
    ''' The folder path in the archive followed by the file name.
    ''' </summary>
    Public Function GetFullPath() As String
        Return IO.Path.Combine(m_store.BuildFolderPath(m_folderId, Nothing, 0), GetFileName())
    End Function

    ''' <summary>
    ''' The document's notes and fields (name, date, subject, keywords...).
    ''' </summary>
    Public Function GetAnnotation() As Annotation
        Return m_store.GetImageService().DocNodeGet(m_id)
    End Function

    ''' <summary>
    ''' The text of all pages, one page after the other.
    ''' </summary>
    Public Function GetText() As String
        Dim text As New Text.StringBuilder
        For page As Integer = 1 To m_pageCount
            text.AppendLine(New Record(page, Me).GetName())
        Next
        Return text.ToString()
    End Function

    Public Overrides Function ToString() As String
        Return GetFileName()
    End Function

End Class
