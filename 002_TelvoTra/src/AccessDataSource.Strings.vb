''' <summary>
''' The strings AccessDataSource builds its look-ups from. Its SQL, the separator of the database
''' path and the temp file prefix are hidden strings, the same ids ArchiveRepository uses for the
''' separator and prefix.
''' </summary>
Partial Friend NotInheritable Class AccessDataSource

    Private Shared Function GetSQL(ByVal id As Integer) As String
        Return StringResources.DecodeString(id)
    End Function

    Private Shared ReadOnly Property dd() As String
        Get
            Return StringResources.DecodeString(1342547527)
        End Get
    End Property

    Private Shared ReadOnly Property ImgTemp() As String
        Get
            Return StringResources.DecodeString(1342552899)
        End Get
    End Property

    ''' <summary>
    ''' The archive's database file.
    ''' </summary>
    Private ReadOnly Property ArchivePath() As String
        Get
            Return Database.DatabaseName
        End Get
    End Property
End Class
