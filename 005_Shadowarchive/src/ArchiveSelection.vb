''' <summary>
''' The archive chosen by signing in, in database mode: the user, the database password the sign-in
''' hands out, and the database options. The checks go to the licence and sign-in server, here its
''' stand-in LicenseStore (stubs/LicenseStore.vb, built into 003_part), which refuses every
''' sign-in, so no archive is ever selected.
''' </summary>
Friend NotInheritable Class ArchiveSelection

    Private m_server As New LicenseStore
    Private m_user As String = String.Empty
    Private m_password As String = String.Empty

    ''' <summary>
    ''' Checks the user with the password given, or hands out the user's database password; on
    ''' success the user and that password are the selection.
    ''' </summary>
    Friend Function IsValidUser(ByVal user As String, ByRef password As String) As Boolean
        If Not m_server.rp(user, password) Then Return False
        m_user = user
        m_password = password
        Return True
    End Function

    ''' <summary>
    ''' True when the user is signed in elsewhere; server, errorText and source then tell where.
    ''' </summary>
    Friend Function IsValidUser(ByVal user As String, ByRef server As String, ByRef errorText As String, ByRef source As String) As Boolean
        Return m_server.rp(user, server, errorText, source)
    End Function

    Friend Function HasSelection() As Boolean
        Return m_user.Length > 0
    End Function

    ''' <summary>
    ''' The user, who is the session token of the database gateway.
    ''' </summary>
    Friend Function GetExportTemplate() As String
        Return m_user
    End Function

    ''' <summary>
    ''' The database password, which the gateways keep as their database name.
    ''' </summary>
    Friend Function GetReportTemplate() As String
        Return m_password
    End Function

    ''' <summary>
    ''' The server hands out no database options, so the registered title names the database.
    ''' </summary>
    Friend Function GetDatabaseOptions() As String
        Return String.Empty
    End Function

End Class
