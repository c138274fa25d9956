''' <summary>
''' One subfolder found in the first pass of ArchiveJob.ProcessSubfolders: its id, the name of its
''' local folder, the path of the folder above, whether it was renamed or moved, and whether the
''' index held it before.
''' </summary>
Public NotInheritable Class ChangeRecord
    Private m_id As Integer
    Private m_name As String
    Private m_parentPath As String
    Private m_isChanged As Boolean
    Private m_exists As Boolean

    Friend Sub New(ByVal id As Integer, ByVal name As String, ByVal parentPath As String, ByVal isChanged As Boolean, ByVal exists As Boolean)
        m_id = id
        m_name = name
        m_parentPath = parentPath
        m_isChanged = isChanged
        m_exists = exists
    End Sub

    Public Function GetId() As Integer
        Return m_id
    End Function

    Public Function GetName() As String
        Return m_name
    End Function

    Public Sub SetName(ByVal name As String)
        m_name = name
    End Sub

    Public Function GetParentPath() As String
        Return m_parentPath
    End Function

    Public Function IsChanged() As Boolean
        Return m_isChanged
    End Function

    Public Function Exists() As Boolean
        Return m_exists
    End Function

End Class
