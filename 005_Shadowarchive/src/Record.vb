#Region "Class Record"

''' <summary>
''' Represents a record that resolves a raw id of a file descriptor.
''' </summary>
Public NotInheritable Class Record

#Region "Member Definitions"

    ''' <summary>
    ''' Raw id of the record
    ''' </summary>
    Private m_RawMetadataId As Integer

    ''' <summary>
    ''' Member definition; see ResolveId below
    ''' </summary>
    Private m_DataId As Integer

    ''' <summary>
    ''' Member definition; see GetPosition below
    ''' </summary>
    Private m_Position As Integer

    Private m_Descriptor As FileDescriptor
    Private m_Data As ImageTools.ConversionEventArgs
#End Region

#Region "Constructor(s) and Creators"

    ''' <summary>
    ''' Instantiates a new record.
    ''' </summary>
    ''' <param name="a_raw_id">The raw id.</param>
    ''' <param name="a_descriptor">The file descriptor.</param>
    Friend Sub New(ByVal a_raw_id As Integer, a_descriptor As FileDescriptor)
        ' The descriptor must not be Nothing, because ResolveId and every getter dereference it.
        m_Descriptor = a_descriptor
        m_RawMetadataId = a_raw_id
        m_DataId = 0
        m_Position = 0
        m_Data = Nothing
    End Sub

#End Region

#Region "Public Functions"


    ''' <summary>
    ''' Resolved ID of the record.
    ''' </summary>
    Public Function ResolveId() As Integer
        ' The value 0 marks an id that has not been resolved yet, so a lookup that yields 0 is
        ' repeated on every call.
        If (m_DataId = 0) Then
            m_DataId = m_Descriptor.GetStore.GetPageId(m_Descriptor.GetId, m_RawMetadataId)
        End If

        Return m_DataId
    End Function

    ''' <summary>
    ''' Position of the record.
    ''' </summary>
    Public Function GetPosition() As Integer
        ' The position stays 0, since nothing in this class assigns it after construction.
        Return m_Position
    End Function

    ''' <summary>
    ''' Returns the displayable name of the record.
    ''' </summary>
    ''' <returns>Name of the record.</returns>
    Public Function GetName() As String
        ' Each getter calls ResolveId first, so whichever getter is called first triggers the
        ' lookup.
        Return m_Descriptor.GetStore.GetPageContent(ResolveId())
    End Function

    ''' <summary>
    ''' Returns the tags of the record.
    ''' </summary>
    ''' <returns>List of tags.</returns>
    Public Function GetTags() As List(Of String)
        Return m_Descriptor.GetStore.GetPageBarcodes(ResolveId())
    End Function

    ''' <summary>
    ''' Returns the details attached to the record.
    ''' </summary>
    ''' <returns>Annotation object.</returns>
    Public Function GetDetails() As Annotation
        Return m_Descriptor.GetStore.GetPageMetaData(ResolveId())
    End Function

#End Region

End Class

#End Region
