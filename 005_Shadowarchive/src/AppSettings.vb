' Loads the application's settings from the DatabasePaths store into properties, works out whether
' a valid license is present, writes the settings back, and renders them as text. LoadSettings
' runs from the constructor and chooses between a database mode and a local mode through
' UseDatabase. That flag then decides where DatabasePath and LocalFolder come from, how license
' credentials are read, and which license mode counts as valid. In local mode the folder is stored
' per database path, under an MD5 hex hash of the lower-cased path, and ResolveFolder and
' SaveSettings must build that key the same way.
Imports System.Security.Cryptography
Imports System.Text
Imports TelvoTra.Utils

Public NotInheritable Class AppSettings
    ''' <summary>
    ''' The log is copied before LoadSettings runs because LoadSettings reaches ReadAdAdminData
    ''' through IsLicensed, and that method writes to m_log. MaxItems is set only here and is
    ''' neither loaded nor saved.
    ''' </summary>
    Friend Sub New()
        MaxItems = 4028
        m_log = Shadowarchive.Main.m_log
        LoadSettings()
    End Sub

#Region "Private Classes"

    ''' <summary>
    ''' Backing fields for the properties below. LoadSettings fills them and SaveSettings writes
    ''' most of them back; IsUnregistered and MaxItems are the exceptions.
    ''' </summary>
    Private m_useDatabase As Boolean
    Private m_showPreview As Boolean
    Private m_verboseLogging As Boolean
    Private m_rememberFolder As Boolean
    Private m_skipHidden As Boolean
    Private m_showSplash As Boolean
    Private m_serverAddress As String
    Private m_timeoutSeconds As Integer
    Private m_localFolder As String
    Private m_databasePath As String
    Private m_retryCount As Integer
    Private m_showNotifications As Boolean
    Private m_compressBackups As Boolean
    Private m_confirmDelete As Boolean
    Private m_useProxy As Boolean
    Private m_isUnregistered As Boolean
    Private m_maxItems As Integer
    Private m_runAtStartup As Boolean
    Private m_log As Log
    Private m_exportTemplate As String
    Private m_reportTemplate As String

    ''' <summary>
    ''' One MD5 instance shared by every AppSettings object. It is used only to turn a lower-cased
    ''' database path into the hex key under which the local folder is stored.
    ''' </summary>
    Private Shared m_passwordHasher As MD5 = MD5.Create()

#End Region 'Private Classes

#Region "Public Properties"

    ''' <summary>
    ''' Setters store values without checking them. Changes reach the store only when SaveSettings
    ''' is called.
    ''' </summary>
    Public Property UseDatabase() As Boolean
        Get
            Return m_useDatabase
        End Get
        Set(ByVal value As Boolean)
            m_useDatabase = value
        End Set
    End Property

    Public Property ShowPreview() As Boolean
        Get
            Return m_showPreview
        End Get
        Set(ByVal value As Boolean)
            m_showPreview = value
        End Set
    End Property

    Public Property VerboseLogging() As Boolean
        Get
            Return m_verboseLogging
        End Get
        Set(ByVal value As Boolean)
            m_verboseLogging = value
        End Set
    End Property

    Public Property RememberFolder() As Boolean
        Get
            Return m_rememberFolder
        End Get
        Set(ByVal value As Boolean)
            m_rememberFolder = value
        End Set
    End Property

    Public Property SkipHidden() As Boolean
        Get
            Return m_skipHidden
        End Get
        Set(ByVal value As Boolean)
            m_skipHidden = value
        End Set
    End Property

    Public Property ShowSplash() As Boolean
        Get
            Return m_showSplash
        End Get
        Set(ByVal value As Boolean)
            m_showSplash = value
        End Set
    End Property

    Public Property ServerAddress() As String
        Get
            Return m_serverAddress
        End Get
        Set(ByVal value As String)
            m_serverAddress = value
        End Set
    End Property

    Public Property TimeoutSeconds() As Integer
        Get
            Return m_timeoutSeconds
        End Get
        Set(ByVal value As Integer)
            m_timeoutSeconds = value
        End Set
    End Property

    Public Property LocalFolder() As String
        Get
            Return m_localFolder
        End Get
        Set(ByVal value As String)
            m_localFolder = value
        End Set
    End Property

    Public Property DatabasePath() As String
        Get
            Return m_databasePath
        End Get
        Set(ByVal value As String)
            m_databasePath = value
        End Set
    End Property

    Public Property RetryCount() As Integer
        Get
            Return m_retryCount
        End Get
        Set(ByVal value As Integer)
            m_retryCount = value
        End Set
    End Property

    Public Property ShowNotifications() As Boolean
        Get
            Return m_showNotifications
        End Get
        Set(ByVal value As Boolean)
            m_showNotifications = value
        End Set
    End Property

    Public Property CompressBackups() As Boolean
        Get
            Return m_compressBackups
        End Get
        Set(ByVal value As Boolean)
            m_compressBackups = value
        End Set
    End Property

    Public Property ConfirmDelete() As Boolean
        Get
            Return m_confirmDelete
        End Get
        Set(ByVal value As Boolean)
            m_confirmDelete = value
        End Set
    End Property

    Public Property UseProxy() As Boolean
        Get
            Return m_useProxy
        End Get
        Set(ByVal value As Boolean)
            m_useProxy = value
        End Set
    End Property

    ''' <summary>
    ''' LoadSettings sets this to the negation of IsLicensed, and it is never saved, so it is worked
    ''' out again on each load.
    ''' </summary>
    Public Property IsUnregistered() As Boolean
        Get
            Return m_isUnregistered
        End Get
        Set(ByVal value As Boolean)
            m_isUnregistered = value
        End Set
    End Property

    Public Property MaxItems() As Integer
        Get
            Return m_maxItems
        End Get
        Set(ByVal value As Integer)
            m_maxItems = value
        End Set
    End Property

    Public Property RunAtStartup() As Boolean
        Get
            Return m_runAtStartup
        End Get
        Set(ByVal value As Boolean)
            m_runAtStartup = value
        End Set
    End Property

    Public Property ExportTemplate() As String
        Get
            Return m_exportTemplate
        End Get
        Set(ByVal value As String)
            m_exportTemplate = value
        End Set
    End Property

    Public Property ReportTemplate() As String
        Get
            Return m_reportTemplate
        End Get
        Set(ByVal value As String)
            m_reportTemplate = value
        End Set
    End Property

#End Region 'Public Properties

#Region "Methods"

    ''' <summary>
    ''' The order of steps matters. LocalFolder is read first so that ResolveFolder can fall back on
    ''' it, and both paths are settled before IsLicensed, which reads UseDatabase and DatabasePath.
    ''' </summary>
    Friend Sub LoadSettings()
        UseDatabase = RegistryHelper.IsPrimaryEdition()
        LocalFolder = DatabasePaths.ReadValue(StringTable.GetString(1423650824), String.Empty)
        ' Database mode keeps the path returned here; local mode uses it only as the default for
        ' the stored path read below.
        DatabasePath = RegistryHelper.ResolveLicenseText(False, String.Empty)
        If Not UseDatabase Then
            DatabasePath = DatabasePaths.ReadValue(StringTable.GetString(1423650345), DatabasePath)
            ' Replaces the plain LocalFolder value with one stored for this specific path when
            ' such an entry exists; otherwise the value read above is kept.
            LocalFolder = ResolveFolder(DatabasePath)
        End If

        IsUnregistered = (Not IsLicensed())

        ' Flags are stored as integers, and Convert.ToBoolean maps any nonzero value to True. A
        ' missing entry here falls back to 1 and yields True, while a default of 0 yields False.
        ShowPreview = Convert.ToBoolean(DatabasePaths.ReadValue(StringTable.GetString(1423650809), 1))
        VerboseLogging = Convert.ToBoolean(DatabasePaths.ReadValue(StringTable.GetString(1423650798), 1))
        RememberFolder = Convert.ToBoolean(DatabasePaths.ReadValue(StringTable.GetString(1423650770), 0))
        SkipHidden = Convert.ToBoolean(DatabasePaths.ReadValue(StringTable.GetString(1423650752), 0))
        ShowSplash = Convert.ToBoolean(DatabasePaths.ReadValue(StringTable.GetString(1423650743), 0))
        ServerAddress = DatabasePaths.ReadValue(StringTable.GetString(1423650726), StringTable.GetString(1423650699))
        TimeoutSeconds = DatabasePaths.ReadValue(StringTable.GetString(1423650649), 600)
        ' Convert.ToInt16 throws OverflowException for a stored value outside -32768 to 32767.
        ' Nothing here catches it, so it leaves LoadSettings and therefore the constructor.
        RetryCount = Convert.ToInt16(DatabasePaths.ReadValue(StringTable.GetString(1423650639), 0))
        ShowNotifications = Convert.ToBoolean(DatabasePaths.ReadValue(StringTable.GetString(1423654394), 0))
        CompressBackups = Convert.ToBoolean(DatabasePaths.ReadValue(StringTable.GetString(1423650616), 1))
        ConfirmDelete = Convert.ToBoolean(DatabasePaths.ReadValue(StringTable.GetString(1423650602), 0))
        UseProxy = Convert.ToBoolean(DatabasePaths.ReadValue(StringTable.GetString(1423650586), 0))
        RunAtStartup = Convert.ToBoolean(DatabasePaths.ReadValue(StringTable.GetString(1423650575), 0))
    End Sub

    ''' <summary>
    ''' Fills the three ByRef outputs with a path, user and password for the license check, and
    ''' reports success only when a non-empty password came back.
    ''' </summary>
    Private Function ReadAdAdminData(ByRef apath As String, ByRef auser As String, ByRef apassword As String) As Boolean
        Dim bResult As Boolean = False

        Try
            ' The outputs are cleared first so that callers never get back their own input values
            ' when a later step fails.
            apath = String.Empty
            auser = String.Empty
            apassword = String.Empty
            m_log.LogMessage(2, StringTable.GetString(1423650537), New Object(-1) {})
            If UseDatabase Then
                Dim dbConnection As New OdbcDatabaseConnection(DatabasePath)
                Try
                    ' Only the first row counts: column 0 is the user and column 1 the password.
                    ' The path is a fixed string-table value, not read from the row.
                    Using reader As IDataReader = dbConnection.ExecuteReader(StringTable.GetString(1423650499))
                        If reader.Read() Then
                            apath = StringTable.GetString(1423650461)
                            auser = reader.GetString(0)
                            apassword = reader.GetString(1)
                        End If
                    End Using
                Catch ex As Exception
                    ' A failing query is logged and swallowed. If reading column 1 throws after
                    ' column 0 succeeded, auser stays filled but apassword stays empty, so the
                    ' function returns False.
                    m_log.LogMessage(1, StringTable.GetString(1423650433), ex)
                Finally
                    If dbConnection IsNot Nothing Then
                        dbConnection.Close()
                    End If
                End Try
            Else
                RegistryHelper.ReadLegacyValues(apath, auser, apassword)
            End If

            ' Success depends only on the password, so a user with no password still yields False.
            bResult = (apassword.Length > 0)
        Catch ex As Exception
            ' Any other exception, including one from the legacy read, is logged and leaves
            ' bResult False.
            m_log.LogMessage(1, StringTable.GetString(1423650408), ex.ToString())
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Returns True only when credentials are read, the checker connects with them, its mode
    ''' matches the current edition, and IsValid agrees. AndAlso keeps Connect from running when no
    ''' password was found.
    ''' </summary>
    Private Function IsLicensed() As Boolean
        Dim bResult As Boolean = False

        Dim checker As New LicenseChecker()
        Dim sPath As String = String.Empty
        Dim sUser As String = String.Empty
        Dim sPassword As String = String.Empty
        If ReadAdAdminData(sPath, sUser, sPassword) AndAlso checker.Connect(sPath, sUser, sPassword) Then
            ' Example: with UseDatabase True, a checker reporting LicenseMode.Local fails this
            ' test even if IsValid would return True; the reverse holds in local mode.
            If (UseDatabase AndAlso checker.GetMode() = LicenseChecker.LicenseMode.Database) OrElse (Not UseDatabase AndAlso checker.GetMode() = LicenseChecker.LicenseMode.Local) Then
                If checker.IsValid() Then
                    bResult = True
                End If
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Returns the current LocalFolder unless local mode finds a non-empty folder stored under the
    ''' hash of aPath. Database mode returns LocalFolder unchanged.
    ''' </summary>
    Friend Function ResolveFolder(aPath As String) As String
        Dim pass As String = LocalFolder
        If Not UseDatabase Then
            ' Lower-casing makes the key case-insensitive, so "C:\Data\A.mdb" and "c:\data\a.mdb"
            ' give the same hash. A Nothing aPath throws here.
            Dim data As Byte() = Encoding.ASCII.GetBytes(aPath.ToLower)
            Dim strhash As String = FileArchiver.ToHexString(m_passwordHasher.ComputeHash(data))

            Dim sPassword As String = DatabasePaths.ReadKeyedValue(StringTable.GetString(1423650373), strhash, String.Empty)
            If Not String.IsNullOrEmpty(sPassword) Then
                pass = sPassword
            End If
        End If
        Return pass
    End Function

    ''' <summary>
    ''' Writes back the settings LoadSettings reads, under the same string-table keys, so a save
    ''' followed by a load brings back the same values.
    ''' </summary>
    Friend Sub SaveSettings()
        ' In database mode DatabasePath is not stored, since LoadSettings takes it from
        ' RegistryHelper.ResolveLicenseText on each load.
        If Not UseDatabase Then
            DatabasePaths.WriteString(StringTable.GetString(1423650345), DatabasePath)

            ' The key must be built exactly as in ResolveFolder: the ASCII bytes of the
            ' lower-cased path, hashed and hex-encoded. Otherwise the folder saved here is not
            ' found on the next load.
            Dim data As Byte() = Encoding.ASCII.GetBytes(DatabasePath.ToLower)
            Dim strhash As String = FileArchiver.ToHexString(m_passwordHasher.ComputeHash(data))
            DatabasePaths.WriteKeyedString(StringTable.GetString(1423650373), strhash, LocalFolder)
        End If

        ' Convert.ToInt32 turns True into 1 and False into 0, which Convert.ToBoolean turns back
        ' into the same flags on load.
        DatabasePaths.WriteInteger(StringTable.GetString(1423650809), Convert.ToInt32(ShowPreview))
        DatabasePaths.WriteInteger(StringTable.GetString(1423650798), Convert.ToInt32(VerboseLogging))

        DatabasePaths.WriteInteger(StringTable.GetString(1423650770), Convert.ToInt32(RememberFolder))
        DatabasePaths.WriteInteger(StringTable.GetString(1423650752), Convert.ToInt32(SkipHidden))
        DatabasePaths.WriteInteger(StringTable.GetString(1423650743), Convert.ToInt32(ShowSplash))

        DatabasePaths.WriteString(StringTable.GetString(1423650726), ServerAddress)

        DatabasePaths.WriteInteger(StringTable.GetString(1423650649), TimeoutSeconds)

        ' LocalFolder is also written under its plain key in both modes, and that key is what
        ' LoadSettings reads first.
        DatabasePaths.WriteString(StringTable.GetString(1423650824), LocalFolder)

        DatabasePaths.WriteInteger(StringTable.GetString(1423650639), RetryCount)

        DatabasePaths.WriteInteger(StringTable.GetString(1423654394), Convert.ToInt32(ShowNotifications))

        DatabasePaths.WriteInteger(StringTable.GetString(1423650649), TimeoutSeconds)

        DatabasePaths.WriteInteger(StringTable.GetString(1423650616), Convert.ToInt32(CompressBackups))

        DatabasePaths.WriteInteger(StringTable.GetString(1423650602), Convert.ToInt32(ConfirmDelete))

        DatabasePaths.WriteInteger(StringTable.GetString(1423650586), Convert.ToInt32(UseProxy))

        DatabasePaths.WriteInteger(StringTable.GetString(1423650575), Convert.ToInt32(RunAtStartup))
    End Sub

    ''' <summary>
    ''' Builds one line per value, each from a string-table format string that takes the value and
    ''' Environment.NewLine. The first three lines hold fixed values, and Boolean settings appear as
    ''' String.Format renders them, "True" or "False".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sConfiguration As New Text.StringBuilder()

        sConfiguration.Append(String.Format(StringTable.GetString(1423650331), StringTable.GetString(1423650302), System.Environment.NewLine))
        sConfiguration.Append(String.Format(StringTable.GetString(1423650265), StringTable.GetString(1423650233), System.Environment.NewLine))
        sConfiguration.Append(String.Format(StringTable.GetString(1423650210), 1, System.Environment.NewLine))

        sConfiguration.Append(String.Format(StringTable.GetString(1423650188), ShowPreview, System.Environment.NewLine))

        sConfiguration.Append(String.Format(StringTable.GetString(1423650165), VerboseLogging, System.Environment.NewLine))

        sConfiguration.Append(String.Format(StringTable.GetString(1423650129), RememberFolder, System.Environment.NewLine))

        sConfiguration.Append(String.Format(StringTable.GetString(1423650111), SkipHidden, System.Environment.NewLine))

        sConfiguration.Append(String.Format(StringTable.GetString(1423650074), ShowSplash, System.Environment.NewLine))

        sConfiguration.Append(String.Format(StringTable.GetString(1423650061), ServerAddress, System.Environment.NewLine))

        sConfiguration.Append(String.Format(StringTable.GetString(1423650030), TimeoutSeconds, System.Environment.NewLine))

        sConfiguration.Append(String.Format(StringTable.GetString(1423650004), LocalFolder, System.Environment.NewLine))

        sConfiguration.Append(String.Format(StringTable.GetString(1423649981), RetryCount, System.Environment.NewLine))

        sConfiguration.Append(String.Format(StringTable.GetString(1423649958), ShowNotifications, System.Environment.NewLine))

        sConfiguration.Append(String.Format(StringTable.GetString(1423649926), CompressBackups, System.Environment.NewLine))

        sConfiguration.Append(String.Format(StringTable.GetString(1423649896), ConfirmDelete, System.Environment.NewLine))

        sConfiguration.Append(String.Format(StringTable.GetString(1423649872), MaxItems, System.Environment.NewLine))

        sConfiguration.Append(String.Format(StringTable.GetString(1423649848), UseProxy, System.Environment.NewLine))

        sConfiguration.Append(String.Format(StringTable.GetString(1423649829), RunAtStartup, System.Environment.NewLine))

        Return sConfiguration.ToString()
    End Function

#End Region 'Methods

End Class
