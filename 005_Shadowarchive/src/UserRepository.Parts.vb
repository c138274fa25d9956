Partial Public NotInheritable Class UserRepository

    Partial Public NotInheritable Class GroupInfo
        Public Function GroupId() As Integer
            Return m_iUserGrp
        End Function
    End Class

    Partial Public NotInheritable Class UserAccount
        ''' <summary>
        ''' Takes the user's row: identity, rights, state and groups; name, mail, password and
        ''' whether its hash is valid (the account is active) go into the profile.
        ''' </summary>
        Private Sub Initialize(ByVal source As AdapterSource, ByVal userId As Integer, ByVal login As String, ByVal displayName As String,
                               ByVal isSuper As Boolean, ByVal isFirstUser As Boolean, ByVal status As String, ByVal userName As String,
                               ByVal mail As String, ByVal password As String, ByVal hashValid As Boolean, ByVal groups As List(Of GroupInfo),
                               ByVal hasDefaultGroup As Boolean)
            m_source = source
            m_userId = userId
            m_login = login
            m_displayName = displayName
            m_isSuper = isSuper
            m_isFirstUser = isFirstUser
            m_status = status
            m_groups = groups
            m_hasDefaultGroup = hasDefaultGroup
            m_profile = New UserProfile(userName, mail, password, hashValid)
        End Sub
    End Class

End Class
