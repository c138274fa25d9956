Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' The index entry of one exported document: its archive id, the name of the local file (Name)
''' and the document's date in the archive (Value).
''' </summary>
Public NotInheritable Class ItemRecord
    Public Id As Integer
    Public Name As String = String.Empty
    Public Value As String = String.Empty
    Private m_details As Annotation

    Public Function GetId() As Integer
        Return Id
    End Function

    Public Function GetFileName() As String
        Return Name
    End Function

    Public Sub SetFileName(ByVal fileName As String)
        Name = fileName
    End Sub

    ''' <summary>
    ''' Reads the document's date and notes from the archive.
    ''' </summary>
    Friend Sub Load(ByVal itemId As Integer, ByVal archive As AdapterSource)
        Id = itemId
        Dim descriptor As FileDescriptor = archive.GetImageService().DocFolderlistGet(itemId)
        If descriptor IsNot Nothing Then
            Name = descriptor.GetFileName()
            Value = descriptor.GetDate()
            m_details = descriptor.GetAnnotation()
        End If
    End Sub

    ''' <summary>
    ''' Writes the document's notes and fields, as read by Load, into the file beside the exported
    ''' document.
    ''' </summary>
    Friend Sub SetExtraFile(ByVal filePath As String)
        Dim details As Annotation = m_details
        If details Is Nothing Then details = New Annotation(Id, Name, Value, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
        Using writer As New IO.StreamWriter(filePath, False, Text.Encoding.UTF8)
            Dim serializer As New XmlSerializer(GetType(Annotation))
            serializer.Serialize(writer, details)
        End Using
    End Sub

    ''' <summary>
    ''' Reads an option written by XmlSettingsFile; False when its id is missing or not a number.
    ''' </summary>
    Friend Function FromXml(ByVal element As XmlElement) As Boolean
        If Not Integer.TryParse(element.GetAttribute(StringTable.GetString(1423652203)), Id) Then Return False
        Dim node As XmlNode = element.Item(StringTable.GetString(1423652192))
        If node IsNot Nothing Then Name = node.InnerText
        node = element.Item(StringTable.GetString(1423652191))
        If node IsNot Nothing Then Value = node.InnerText
        Return True
    End Function

End Class
