''' <summary>
''' Makes the program's parts: the main form, and the selector that signs the user in and chooses
''' the archive when the archive is a database.
''' </summary>
Friend NotInheritable Class Bootstrapper

    Private Shared m_instance As Bootstrapper

    Friend Shared Function GetInstance() As Bootstrapper
        If m_instance Is Nothing Then m_instance = New Bootstrapper
        Return m_instance
    End Function

    Friend Function GetForm() As Form
        Return New Main
    End Function

    Friend Function GetSelector() As ArchiveSelector
        Return New ArchiveSelector
    End Function

    ''' <summary>
    ''' Asks for the user's sign-in (Login); the selection is filled by a sign-in that succeeds.
    ''' </summary>
    Friend NotInheritable Class ArchiveSelector
        Friend Function SelectArchive(ByVal selection As ArchiveSelection, ByVal log As TelvoTra.Utils.Log) As Boolean
            Using dialog As New Login
                Return dialog.Authenticate(selection, log)
            End Using
        End Function
    End Class

End Class
