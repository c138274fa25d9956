Partial Public NotInheritable Class UserRepository

    Private _archive As AdapterSource

    Partial Public NotInheritable Class GroupInfo
        Private m_iUserGrp As Integer
        Private m_strGrpName As String
        Private m_defaultGrp As Boolean

        Friend Sub New(ByVal iGrpId As Integer, ByVal strGrpName As String, ByVal defaultGrp As Boolean)
            m_iUserGrp = iGrpId
            m_strGrpName = strGrpName
            m_defaultGrp = defaultGrp
        End Sub

        Public Overrides Function ToString() As String
            Return m_strGrpName
        End Function

    End Class

    Friend Sub New(ByVal archive As AdapterSource)
        _archive = archive
    End Sub

    ''' <summary>
    ''' Function to get users.
    ''' </summary>
    ''' <returns>List of users.</returns>
    Public Function GetUserNames() As List(Of String)
        Dim usrs As New List(Of String)

        If _archive.GetQueryGateway().IsConnected() Then
            Using r As IDataReader = _archive.GetQueryGateway().ExecuteQueryReader(QueryId.GetUsersQuery01, New Object() {})
                Do While r.Read
                    ' Examine each Data row.
                    usrs.Add(DataReaderHelper.ReadStringColumn(1, r))
                Loop
            End Using
        Else
            AppContext.Log.LogMessage(1, StringTable.GetString(1423679285))
        End If
        Return usrs
    End Function

    ''' <summary>
    ''' Function to get all the user groups.
    ''' </summary>
    ''' <returns>User Groups.</returns>
    Public Function GetUserGroups() As List(Of GroupInfo)
        Dim grps As New List(Of GroupInfo)
        ' Group 0 is a built-in entry always placed first. GetGroupById answers 0 with the same
        ' entry without a query.
        grps.Add(New GroupInfo(0, StringTable.GetString(1423679220), True))
        Using r As IDataReader = _archive.GetQueryGateway().ExecuteQueryReader(QueryId.GetUserGroups01, New Object() {})
            Do While r.Read
                ' Examine each Data row.
                grps.Add(New GroupInfo(DataReaderHelper.ReadIntColumn(0, r), DataReaderHelper.ReadStringColumn(1, r), True))
            Loop
        End Using
        Return grps
    End Function

    Private Function GetFinalGroups(ByVal grpids As List(Of Int32), ByVal grps As List(Of GroupInfo)) As List(Of GroupInfo)
        Dim grpret As New List(Of GroupInfo)

        If (grpids.Count > 0) Then
            Dim dicg As New Dictionary(Of Int32, GroupInfo)
            For Each i As GroupInfo In grps
                ' Dictionary.Add throws on a repeated GroupId. Ids from the query must therefore
                ' be unique and never 0, because the built-in entry 0 is always present.
                dicg.Add(i.GroupId(), i)
            Next
            ' Output follows the order of grpids. Ids without a matching group are dropped, and
            ' repeated ids give repeated entries.
            For Each id As Integer In grpids
                Dim g As GroupInfo = Nothing
                If (dicg.TryGetValue(id, g)) Then
                    grpret.Add(g)
                End If
            Next
        End If
        Return grpret

    End Function

    Public Function GetGroupById(ByVal grpid As Integer) As GroupInfo
        Try
            ' Returns Nothing when no row matches or any exception occurs.
            If Not grpid = 0 Then
                Dim objArchDB As IQueryGateway = _archive.GetQueryGateway()
                Using r As IDataReader = objArchDB.ExecuteQueryReader(QueryId.GetUserGroups02, New Object() {grpid.ToString()})
                    If r.Read() Then
                        Return New GroupInfo(grpid, DataReaderHelper.ReadStringColumn(1, r), False)
                    End If
                End Using
            Else
                Return New GroupInfo(0, StringTable.GetString(1423679220), True)
            End If
        Catch
        End Try
        Return Nothing
    End Function

    Public Function GetAllUserAccounts() As List(Of UserAccount)
        Return _GetUserInternal(String.Empty)
    End Function

    Public Function GetUserAccount(ByVal login As String) As UserAccount
        Dim lusers As List(Of UserAccount) = _GetUserInternal(login)
        ' Returns the first matching account, or Nothing when there is none.
        If lusers Is Nothing OrElse lusers.Count = 0 Then
            Return Nothing
        End If
        Return lusers(0)
    End Function

    ''' <summary>
    ''' An empty login lists every user; otherwise only that login is queried. When not connected,
    ''' only the login equal to the session token is read.
    ''' </summary>
    Private Function _GetUserInternal(ByVal lastUser As String) As List(Of UserAccount)
        Dim bUserIsSuper As Boolean
        Dim bFirstUser As Boolean
        Dim usr As UserAccount = Nothing
        Dim lusers As New List(Of UserAccount)
        Dim bHashValid As Boolean = False
        Dim hasDefaultGroup As Boolean = False
        Dim grpAvail As String = String.Empty
        Dim hashText As String = String.Empty
        Dim dr As IDataReader = Nothing
        Try

            ' Loaded before the connection check; GetUserGroups queries without testing
            ' IsConnected.
            Dim grplst As List(Of GroupInfo) = GetUserGroups()
            If (_archive.GetQueryGateway().IsConnected()) Then
                If String.IsNullOrEmpty(lastUser) Then
                    dr = _archive.GetQueryGateway().ExecuteQueryReader(QueryId.UsersQuery02, New Object() {})
                Else
                    dr = _archive.GetQueryGateway().ExecuteQueryReader(QueryId.GetUsersQuery20, New Object() {lastUser})
                End If
            ElseIf lastUser.Equals(_archive.GetQueryGateway().GetSessionToken()) Then
                dr = _archive.GetQueryGateway().ExecuteQueryReader(QueryId.GetUsersQuery20, New Object() {lastUser})
            Else
                AppContext.Log.LogMessage(1, StringTable.GetString(1423679193))
            End If
            If dr IsNot Nothing Then
                Do While dr.Read()
                    Dim iUserId As Integer = DataReaderHelper.ReadIntColumn(0, dr)
                    ' lastUser is overwritten per row, so the catch logs the login of the last row
                    ' read.
                    lastUser = DataReaderHelper.ReadStringColumn(1, dr)
                    Dim displayName As String = DataReaderHelper.ReadStringColumn(3, dr)
                    Dim ngrpids As List(Of Integer) = ModuleLicense.DecodeBitIndexes(DataReaderHelper.ReadIntColumn(0, dr), DataReaderHelper.ReadStringColumn(4, dr), grpAvail)
                    'Add the list of groups allowed for the user.
                    Dim plst As List(Of GroupInfo) = GetFinalGroups(ngrpids, grplst)

                    ' True when the decoded ids include the built-in group 0.
                    hasDefaultGroup = ngrpids.Contains(0)

                    LicenseManager.ReadStatusFlags(DataReaderHelper.ReadStringColumn(10, dr), lastUser, bUserIsSuper, bFirstUser)

                    Dim statusName As String = DataReaderHelper.ReadStringColumn(9, dr)
                    ' Column 3 feeds both the display name and the profile user name.
                    Dim userName As String = DataReaderHelper.ReadStringColumn(3, dr)
                    Dim userMail As String = DataReaderHelper.ReadStringColumn(5, dr)
                    Dim userPass As String = DataReaderHelper.ReadStringColumn(6, dr)

                    LicenseManager.ParseProductCode(lastUser, DataReaderHelper.ReadStringColumn(8, dr), bHashValid, hashText)
                    usr = New UserAccount(_archive, iUserId, lastUser, displayName, bUserIsSuper, _
                        bFirstUser, statusName, userName, userMail, userPass, bHashValid, plst, hasDefaultGroup, False)
                    lusers.Add(usr)
                Loop
            End If
        Catch ex As Exception
            ' Rows read before a failure are still returned in lusers.
            AppContext.Log.LogMessage(1, StringTable.GetString(1423679118), lastUser, ex.ToString())
        Finally
            ' The reader is closed and disposed whether the loop finished or threw.
            If (Not dr Is Nothing) Then
                If (Not dr.IsClosed) Then
                    dr.Close()
                End If
                dr.Dispose()
            End If
        End Try
        Return lusers
    End Function

    Partial Public NotInheritable Class UserAccount
        Private m_source As AdapterSource
        Private m_userId As Integer
        Private m_login As String
        Private m_displayName As String
        Private m_isSuper As Boolean
        Private m_isFirstUser As Boolean
        Private m_status As String
        Private m_groups As List(Of GroupInfo)
        Private m_hasDefaultGroup As Boolean
        Private m_profile As UserProfile
        Private m_isNew As Boolean

        Friend Sub New(ByVal source As AdapterSource, ByVal userId As Integer, ByVal login As String, ByVal displayName As String, _
                       ByVal isSuper As Boolean, ByVal isFirstUser As Boolean, ByVal status As String, ByVal userName As String, _
                       ByVal mail As String, ByVal password As String, ByVal hashValid As Boolean, ByVal groups As List(Of GroupInfo), _
                       ByVal hasDefaultGroup As Boolean, ByVal isNew As Boolean)
            Initialize(source, userId, login, displayName, isSuper, isFirstUser, status, userName, mail, password, hashValid, groups, hasDefaultGroup)
            m_isNew = isNew
        End Sub

        Public Overrides Function ToString() As String
            Return m_login
        End Function

        Public NotInheritable Class UserProfile
            Private m_userName As String
            Private m_mail As String
            Private m_password As String
            Private m_isActive As Boolean

            Friend Sub New(ByVal userName As String, ByVal mail As String, ByVal password As String, ByVal isActive As Boolean)
                m_userName = userName
                m_mail = mail
                m_password = password
                m_isActive = isActive
            End Sub
        End Class
    End Class
End Class
