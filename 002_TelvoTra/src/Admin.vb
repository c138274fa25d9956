Imports TelvoTra.Data

''' <summary>
''' Contains methods for retrieving and updating information about users and groups.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class Admin
    'Members
    Private mArchive As Archive

    'Methods
    Friend Sub New(ByVal Archive As Archive)
        ' Instances are created only inside this assembly. Every query and update goes through
        ' this archive's current data connection.
        mArchive = Archive
    End Sub
    ''' <summary>
    ''' Returns a list of all users in the repository. The list is empty if the user running this job
    ''' is not an administrator.
    ''' </summary>
    Public Function GetUserNames() As List(Of String)
        Dim mUserNames As New List(Of String)
        ' A non-administrator gets an empty list, not an exception. The attempt is logged.
        If mArchive.CurrentDataConnection.User.IsAdministrator Then
            Using mDataReader As IDataReader = mArchive.CurrentDataConnection.Database.RunQuery(GlobalQueryEnum.GetUsersQuery01)
                Do While mDataReader.Read()
                    mUserNames.Add(DataReaderHelper.GetString(1, mDataReader))
                Loop
            End Using
        Else
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342546691))
        End If
        Return mUserNames
    End Function
    ''' <summary>
    ''' Returns a list of all user groups in the repository, starting with the built-in Administration group.
    ''' </summary>
    Public Function GetUserGroups() As List(Of UserGroup)
        Dim mGetUserGroups As New List(Of UserGroup)
        ' Group 0 is added in code, not read from the query, so it always comes first. Every
        ' group in this list is read-only, so setting GroupName on one throws.
        mGetUserGroups.Add(New UserGroup(0, StringResources.DecodeString(1342546882), True))
        Using mDataReader As IDataReader = mArchive.CurrentDataConnection.Database.RunQuery(GlobalQueryEnum.GetUserGroups01)
            Do While mDataReader.Read()
                mGetUserGroups.Add(New UserGroup(DataReaderHelper.GetInt32(0, mDataReader), DataReaderHelper.GetString(1, mDataReader), True))
            Loop
        End Using
        Return mGetUserGroups
    End Function
    Private Function m_GetGroupsFromIdList(ByVal mGroupIds As List(Of Integer), ByVal mGroups As List(Of UserGroup)) As List(Of UserGroup)
        Dim mViewGroups As New List(Of UserGroup)
        ' With no Ids the result is empty and the dictionary is never built.
        If mGroupIds.Count > 0 Then
            ' GroupIds in mGroups must be unique, because Dictionary.Add throws
            ' ArgumentException on a duplicate key.
            Dim m_dctGroups As New Dictionary(Of Integer, UserGroup)()
            For Each group As UserGroup In mGroups
                m_dctGroups.Add(group.GroupId, group)
            Next
            ' The result follows the order of mGroupIds. An Id listed twice adds its group
            ' twice.
            For Each groupId As Integer In mGroupIds
                Dim mGroup As UserGroup = Nothing
                If m_dctGroups.TryGetValue(groupId, mGroup) Then
                    mViewGroups.Add(mGroup)
                End If
            Next
        End If
        Return mViewGroups
    End Function
    ''' <summary>
    ''' Returns a specific UserGroup by Id. 
    ''' </summary>
    ''' <param name="nGroupId">The Id of the group. To indicate the built-in 
    ''' Administration group, specify 0.</param>
    ''' <returns>The group whose Id is provided, or Nothing if this group cannot be found.</returns>
    Public Function GetUserGroup(ByVal nGroupId As Integer) As UserGroup
        Try
            ' Id 0 returns a new built-in group without a query. Each call returns a new
            ' instance, so compare groups by GroupId, not by reference.
            If nGroupId = 0 Then
                Return New UserGroup(0, StringResources.DecodeString(1342546882), True)
            End If
            Using mDataReader As IDataReader = mArchive.CurrentDataConnection.Database.RunQuery(GlobalQueryEnum.GetAGroup, nGroupId.ToString())
                If mDataReader.Read() Then
                    ' Unlike the groups from GetUserGroups, a group loaded here is not
                    ' read-only.
                    Return New UserGroup(nGroupId, DataReaderHelper.GetString(1, mDataReader), False)
                End If
            End Using
        Catch
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns a list of User Details for all users in the repository.
    ''' </summary>        
    Public Function GetUserDetails() As List(Of UserDetails)
        Return LoadUserDetails(String.Empty)
    End Function
    ''' <summary>
    ''' Returns a specific user's Details by name.
    ''' </summary> 
    ''' <param name="sUserName">User name for the user whose details you want to determine.</param>
    ''' <returns>Returns the user whose name is provided, or Nothing if no user is found.</returns>        
    Public Function GetUserDetails(ByVal sUserName As String) As UserDetails
        ' An empty name loads every user visible to the caller, and the first of them is
        ' returned.
        Dim mUsers As List(Of UserDetails) = LoadUserDetails(sUserName)
        ' No matching row, or a load that failed and was logged, gives Nothing.
        If mUsers Is Nothing OrElse mUsers.Count = 0 Then
            Return Nothing
        End If
        Return mUsers.Item(0)
    End Function
    ''' <summary>
    ''' Gets user Details for a specified user, or for all users if a specific username is not provided.
    ''' </summary>
    ''' <param name="sUserName">Username to return details about. If empty string, then returns details about all users.</param>
    ''' <returns>Returns a list of User Details for the requested users.</returns>
    Private Function LoadUserDetails(ByVal sUserName As String) As List(Of UserDetails)

        Dim bUsedByAnAppLicense As Boolean
        Dim bUsedByAWebLicense As Boolean
        Dim mDetails As UserDetails = Nothing
        Dim mUsers As New List(Of UserDetails)()

        Dim bUseSid As Boolean = False
        Dim bAdministrator As Boolean = False

        Dim sSid As String = String.Empty
        Dim sError As String = String.Empty

        ' The reader is opened in one of several branches or not at all, so it is closed in
        ' the Finally block rather than by a Using block.
        Dim m_dataReader As IDataReader = Nothing

        Try
            Dim mUserGroups As List(Of UserGroup)
            Try
                mUserGroups = GetUserGroups()
                ' Administrators may read every user or any one user. Anyone else may read
                ' only the row whose name matches the connection's own user name, and is
                ' otherwise logged and given an empty list.
                If mArchive.CurrentDataConnection.User.IsAdministrator Then
                    If String.IsNullOrEmpty(sUserName) Then
                        m_dataReader = mArchive.CurrentDataConnection.Database.RunQuery(GlobalQueryEnum.UsersQuery02)
                    Else
                        m_dataReader = mArchive.CurrentDataConnection.Database.RunQuery(GlobalQueryEnum.UsersQuery01, sUserName)
                    End If
                ElseIf sUserName.Equals(mArchive.CurrentDataConnection.Database.UserName) Then
                    m_dataReader = mArchive.CurrentDataConnection.Database.RunQuery(GlobalQueryEnum.UsersQuery01, sUserName)
                Else
                    AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342546871))
                End If
                If m_dataReader IsNot Nothing Then
                    Do While m_dataReader.Read()
                        Dim nUserId As Integer = DataReaderHelper.GetInt32(0, m_dataReader)
                        ' sUserName is overwritten with each row's name, so the log in the
                        ' Catch below names the last row read, not the name the caller passed
                        ' in.
                        sUserName = DataReaderHelper.GetString(1, m_dataReader)
                        Dim UserDescription As String = DataReaderHelper.GetString(3, m_dataReader)
                        ' The user's group Ids come from decoding the row's column 4 together
                        ' with its user Id in column 0. Each Id resolves against the groups
                        ' loaded above, and Ids with no matching group are dropped.
                        Dim groupIds As List(Of Integer) = ItemAccessInfo.DecodeFlagBits(DataReaderHelper.GetInt32(0, m_dataReader), DataReaderHelper.GetString(4, m_dataReader), sSid)
                        Dim userGroups As List(Of UserGroup) = m_GetGroupsFromIdList(groupIds, mUserGroups)
                        ' Membership of group 0, the built-in Administration group, is what
                        ' marks a user as administrator.
                        bAdministrator = groupIds.Contains(0)
                        LicenseChecker.DecodeStatusFlags(DataReaderHelper.GetString(10, m_dataReader), sUserName, bUsedByAnAppLicense, bUsedByAWebLicense)
                        Dim UserEmailAddress As String = DataReaderHelper.GetString(9, m_dataReader)
                        Dim UserLicensingReportName As String = DataReaderHelper.GetString(3, m_dataReader)
                        Dim AppLicenseInUseByIpAddress As String = DataReaderHelper.GetString(5, m_dataReader)
                        Dim AppLicenseInUseByHostname As String = DataReaderHelper.GetString(6, m_dataReader)
                        LicenseChecker.DecodeKeyPayload(sUserName, DataReaderHelper.GetString(8, m_dataReader), bUseSid, sError)
                        ' Every user built here is writable (IsReadOnly False). Users read in
                        ' the same call share the same UserGroup instances from mUserGroups.
                        mDetails = New UserDetails(mArchive, nUserId, sUserName, UserEmailAddress, bUsedByAnAppLicense, bUsedByAWebLicense, UserDescription, AppLicenseInUseByIpAddress, UserLicensingReportName, AppLicenseInUseByHostname, bUseSid, userGroups, bAdministrator, False)
                        ' add to list
                        mUsers.Add(mDetails)
                    Loop
                End If
            Catch ex As Exception
                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342547048), sUserName, ex.ToString())
            End Try

        Finally
            If m_dataReader IsNot Nothing Then
                If Not m_dataReader.IsClosed Then
                    m_dataReader.Close()
                End If
                m_dataReader.Dispose()
            End If
        End Try
        Return mUsers
    End Function
    Public Class UserDetails
        'Private member variables to store the values exposed by properties
        Private mArchive As Archive
        Private mUserId As Integer
        Private mUsername As String
        Private mUserEmailAddress As String
        Private mUsedByAnAppLicense As Boolean
        Private mUsedByAWebLicense As Boolean
        Private mWebSessionName As String
        Private mUserGroups As List(Of UserGroup)
        Private mAdministrator As Boolean
        Private mAppLicenseLockInfo As AppLicenseLockDetails
        Private mIsReadOnly As Boolean

        Friend Sub New(ByVal oArchive As Archive, _
                ByVal nUserId As Integer, _
                ByVal sUsername As String, _
                ByVal sUserEmailAddress As String, _
                ByVal bUsedByAnAppLicense As Boolean, _
                ByVal bUsedByAWebLicense As Boolean, _
                ByVal sWebSessionName As String, _
                ByVal sIPAddress As String, _
                ByVal sOCRAccount As String, _
                ByVal sHostName As String, _
                ByVal bOCRInUse As Boolean, _
                ByVal lstUserGroups As List(Of UserGroup), _
                ByVal bAdministrator As Boolean, _
                ByVal bIsReadOnly As Boolean)

            ' Parameterized constructor used by Data class
            Initialize(oArchive, nUserId, sUsername, sUserEmailAddress, bUsedByAnAppLicense, bUsedByAWebLicense, sWebSessionName, sIPAddress, sOCRAccount, sHostName, bOCRInUse, lstUserGroups, bAdministrator)
            ' The read-only flag is set after Initialize because Initialize does not take it.
            mIsReadOnly = bIsReadOnly
        End Sub
        ''' <summary>
        ''' Returns this user's name.
        ''' </summary>
        Public ReadOnly Property UserName() As String
            Get
                Return mUsername
            End Get
        End Property
        ''' <summary>
        ''' Returns a list of groups to which this user belongs.
        ''' </summary>
        Public ReadOnly Property UserGroups() As List(Of UserGroup)
            Get
                Return mUserGroups
            End Get
        End Property
        ''' <summary>
        ''' Indicates whether this user is the Administration account. 
        ''' </summary>
        ''' <value>If set to <c>True</c> this user is the Administration account.</value>
        Public ReadOnly Property IsAdministrator() As Boolean
            Get
                Return mAdministrator
            End Get
        End Property
        ''' <summary>
        ''' Indicates whether these user details are read-only.
        ''' </summary>        
        ''' <value>Returns <c>True</c> if the user details are read-only.</value>
        Public ReadOnly Property IsReadOnly() As Boolean
            Get
                Return mIsReadOnly
            End Get
        End Property
        Public Property EmailAddress() As String
            Get
                Return mUserEmailAddress
            End Get
            Set(ByVal value As String)
                ' Read-only details refuse the change before any database call is made.
                If mIsReadOnly Then
                    Throw New ApplicationException(StringResources.DecodeString(1342546776))
                End If
                ' The cached address changes only when exactly one row was updated. Zero or
                ' several rows are logged and the old value is kept, without an exception.
                If mArchive.CurrentDataConnection.Database.ExecuteNonQuery(GlobalNonQueryEnum.UpdateUserEmail01, mUsername, value) = 1 Then
                    mUserEmailAddress = value
                Else
                    AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342546739), mUsername)
                End If
            End Set
        End Property
        Public ReadOnly Property AppLicenseLock() As AppLicenseLockDetails
            Get
                Return mAppLicenseLockInfo
            End Get
        End Property
        ''' <summary>
        ''' Indicates whether this user account occupies an App license.
        ''' </summary>
        ''' <value>If set to <c>True</c>, this account occupies an App license.</value>        
        Public ReadOnly Property HasAppLicense() As Boolean
            Get
                Return mUsedByAnAppLicense
            End Get
        End Property
        ''' <summary>
        ''' Indicates whether this user account occupies a Web license.
        ''' </summary>
        ''' <value>Returns <c>True</c> if this account occupies a Web license.</value>        
        Public ReadOnly Property HasWebLicense() As Boolean
            Get
                Return mUsedByAWebLicense
            End Get
        End Property
        Public ReadOnly Property WebSession() As String
            Get
                Return mWebSessionName
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return mUsername
        End Function
        ''' <summary>
        ''' SetReadOnly lets code in this assembly lock or unlock details after they are built,
        ''' changing whether EmailAddress may be set.
        ''' </summary>
        Friend Sub SetReadOnly(ByVal value As Boolean)
            mIsReadOnly = value
        End Sub
        Private Sub Initialize(ByVal oArchive As Archive, _
                ByVal nUserId As Integer, _
                ByVal sUsername As String, _
                ByVal sUserEmailAddress As String, _
                ByVal bUsedByAnAppLicense As Boolean, _
                ByVal bUsedByAWebLicense As Boolean, _
                ByVal sWebSessionName As String, _
                ByVal sIPAddress As String, _
                ByVal sOCRAccount As String, _
                ByVal sHostName As String, _
                ByVal bOCRInUse As Boolean, _
                ByVal lstUserGroups As List(Of UserGroup), _
                ByVal bAdministrator As Boolean)
            mArchive = oArchive
            mUserId = nUserId
            mUsername = sUsername
            mUserEmailAddress = sUserEmailAddress
            mUsedByAnAppLicense = bUsedByAnAppLicense
            mUsedByAWebLicense = bUsedByAWebLicense
            mWebSessionName = sWebSessionName
            ' The lock details are built once, when this user is created. Later changes in the
            ' database are not seen.
            mAppLicenseLockInfo = New AppLicenseLockDetails(sIPAddress, sHostName, sOCRAccount, bOCRInUse)
            mUserGroups = lstUserGroups
            mAdministrator = bAdministrator
        End Sub
        Public Class AppLicenseLockDetails
            Private mIP As String
            Private mHostName As String
            Private mOCRAccount As String
            Private mbOCRInUse As Boolean

            Friend Sub New(ByVal IP As String, ByVal HostName As String, ByVal OCRAccount As String, ByVal OCRInUse As Boolean)
                mIP = IP
                mHostName = HostName
                mOCRAccount = OCRAccount
                mbOCRInUse = OCRInUse
            End Sub

            ''' <summary>
            ''' Only the IP address decides the lock. A host name with an empty IP still counts
            ''' as not locked.
            ''' </summary>
            Public ReadOnly Property Locked() As Boolean
                Get
                    Return Not String.IsNullOrEmpty(mIP)
                End Get
            End Property
            Public ReadOnly Property IPAddress() As String
                Get
                    Return mIP
                End Get
            End Property
            Public ReadOnly Property HostName() As String
                Get
                    Return mHostName
                End Get
            End Property
            Public ReadOnly Property OCRInUse() As Boolean
                Get
                    Return mbOCRInUse
                End Get
            End Property
        End Class
    End Class
    ''' <summary>
    ''' User Group class that represents a group of users.
    ''' </summary> 
    Public Class UserGroup
        Private mGroupId As Integer
        Private mName As String
        Private mReadOnly As Boolean
        Friend Sub New(ByVal groupId As Integer, ByVal groupName As String, ByVal bReadonly As Boolean)
            mGroupId = groupId
            mName = groupName
            mReadOnly = bReadonly
        End Sub
        ''' <summary>
        ''' Gets the group's ID. 
        ''' </summary>
        Public ReadOnly Property GroupId() As Integer
            Get
                Return mGroupId
            End Get
        End Property
        ''' <summary>
        ''' Gets or sets the name of this group. 
        ''' </summary>
        Public Property GroupName() As String
            Get
                Return mName
            End Get
            Set(ByVal Value As String)
                ' Groups created as read-only reject any rename. A rename only changes this
                ' instance and is not written to the database.
                If mReadOnly Then
                    Throw New ApplicationException(StringResources.DecodeString(1342546776))
                End If
                mName = Value
            End Set
        End Property
        ''' <summary>
        ''' Converts this object to a name string.
        ''' </summary> 
        Public Overrides Function ToString() As String
            Return mName
        End Function
        Public ReadOnly Property IsReadOnly() As Boolean
            Get
                Return mReadOnly
            End Get
        End Property
    End Class
End Class
