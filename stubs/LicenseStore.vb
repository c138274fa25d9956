' Stand-in for the licence and sign-in server of the file sender (003_part): LoginForm and
' FileCopier.TryLogin check the user's credentials and running sessions against it. The server is
' not in the repository and is not rebuilt here: this stand-in can't be opened and refuses every
' check, so the trial edition's sign-in fails as it does when the server says no.

Friend NotInheritable Class LicenseStore

    Public Function Open() As Boolean
        Return False
    End Function

    Public Sub Close()
    End Sub

    Public Function IsOpen() As Boolean
        Return False
    End Function

    Public Function CheckCredentials(ByVal userName As String, ByVal password As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' True when the user is signed in elsewhere; here never.
    ''' </summary>
    Public Function GetActiveSession(ByVal userName As String, ByRef application As String, ByRef host As String, ByRef info As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The user's credentials (LoginForm's first and second check): refused.
    ''' </summary>
    Public Function rp(ByVal userName As String, ByRef password As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' LoginForm's third check, where True means refused.
    ''' </summary>
    Public Function rp(ByVal userName As String, ByRef server As String, ByRef errorText As String, ByRef source As String) As Boolean
        Return True
    End Function

End Class
