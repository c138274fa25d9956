Imports System.Xml

''' <summary>
''' The index entry of one folder: its archive id and name (Desc), the name of its local folder
''' (IdentNo) and, when the archive gives the folder a description, that description (FsDest).
''' </summary>
Public NotInheritable Class FileRecord
    Public Id As Integer
    Public Desc As String = String.Empty
    Public IdentNo As String = String.Empty
    Public UseFsDest As Boolean
    Public FsDest As String = String.Empty

    Public Function GetId() As Integer
        Return Id
    End Function

    ''' <summary>
    ''' The folder's name in the archive.
    ''' </summary>
    Public Function GetName() As String
        Return Desc
    End Function

    ''' <summary>
    ''' The name of the local folder the archive folder is exported to.
    ''' </summary>
    Public Function GetFolderName() As String
        Return IdentNo
    End Function

    Public Sub SetFolderName(ByVal name As String)
        IdentNo = name
    End Sub

    ''' <summary>
    ''' Reads id, name and description of the folder from the archive; the local folder name stays.
    ''' A folder the archive does not give (the root, id 0) keeps only its id.
    ''' </summary>
    Friend Sub Load(ByVal folderId As Integer, ByVal archive As AdapterSource)
        Id = folderId
        Dim folder As Category = Category.FromId(archive, folderId)
        If folder IsNot Nothing Then
            Desc = folder.GetName()
            FsDest = folder.GetDescription()
            UseFsDest = Not String.IsNullOrEmpty(FsDest)
        End If
    End Sub

    ''' <summary>
    ''' Reads an entry written by XmlSettingsFile; False when its id is missing or not a number.
    ''' </summary>
    Friend Function fromXmlElement(ByVal element As XmlElement) As Boolean
        If Not Integer.TryParse(element.GetAttribute(StringTable.GetString(1423652203)), Id) Then Return False
        Desc = element.GetAttribute(StringTable.GetString(1423651418))
        IdentNo = element.GetAttribute(StringTable.GetString(1423651409))
        Dim dest As XmlNode = element.Item(StringTable.GetString(1423652119))
        UseFsDest = dest IsNot Nothing
        If UseFsDest Then FsDest = dest.InnerText
        Return True
    End Function

End Class
