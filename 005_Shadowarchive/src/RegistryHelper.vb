Imports Microsoft.Win32

Friend NotInheritable Class RegistryHelper

    ''' <summary>
    ''' The first candidate is chosen by edition and checked under HKEY_CURRENT_USER. If that key is
    ''' absent, the edition's second candidate is returned without an existence check. Callers also
    ''' use this path against LocalMachine.
    ''' </summary>
    Private Shared Function GetBaseKeyPath() As String
        Dim keyPath As String = String.Empty
        If (GetEditionName().Equals(StringTable.GetString(1423698134))) Then
            keyPath = StringTable.GetString(1423696687)
        Else
            keyPath = StringTable.GetString(1423696633)
        End If
        Dim baseKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath)
        If (baseKey Is Nothing) Then
            If (GetEditionName().Equals(StringTable.GetString(1423698134))) Then
                keyPath = StringTable.GetString(1423696596)
            Else
                keyPath = StringTable.GetString(1423696551)
            End If
        End If
        Return keyPath
    End Function

    Private Shared Function GetBaseMajorVersion() As Integer
        Try
            Dim sbk As String = String.Empty
            Dim keyPath As String = GetBaseKeyPath()
            Dim s As String = ReadRegKey(Microsoft.Win32.RegistryHive.LocalMachine, keyPath, StringTable.GetString(1423696511), sbk)
            If (Not String.IsNullOrEmpty(s)) Then
                ' The major version is the text before the first dot, e.g. "7.2.1" gives 7. A
                ' value without a dot makes Substring throw, and an empty value makes
                ' Convert.ToInt32 throw; both end in the catch returning 0.
                s = s.Substring(0, s.IndexOf("."c))
            End If
            Dim i As Integer = Convert.ToInt32(s)
            Return i
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Built as base path, then suffix, then major version, e.g. version 7 gives base &amp; suffix
    ''' &amp; "7". An unreadable version yields a path ending in "0", and every reader built on this
    ''' path then looks there.
    ''' </summary>
    Private Shared Function GetVersionKeyPath() As String
        Dim pth As String = GetBaseKeyPath()
        Dim suffix As String = StringTable.GetString(1423696480)
        Dim netver As Integer = GetBaseMajorVersion()
        Dim keyPath As String = pth & suffix & netver.ToString
        Return keyPath
    End Function

    ''' <summary>
    ''' Falls back to the second prefix when the first key is absent under HKEY_CURRENT_USER. The
    ''' version number is appended in both cases.
    ''' </summary>
    Private Shared Function GetPrimaryRegPath() As String
        Dim regpath As String = String.Empty
        Dim netVer As Integer = ReadMajorVersionFromMachine()
        regpath = StringTable.GetString(1423696472) & netVer.ToString
        Dim softKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(regpath)
        If (softKey Is Nothing) Then
            regpath = StringTable.GetString(1423696427) & netVer.ToString
        End If
        Return regpath
    End Function

    Private Shared Function GetRegPath() As String
        Dim regpath As String = String.Empty
        Dim netVer As Integer = ReadAlternateMajorVersion()
        regpath = StringTable.GetString(1423696379) & netVer.ToString
        Dim softKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(regpath)
        If (softKey Is Nothing) Then
            regpath = StringTable.GetString(1423696343) & netVer.ToString
        End If
        Return regpath
    End Function

    Friend Shared Function ReadUserBuildNumber() As Integer
        Dim sbk As String = String.Empty
        Dim i As String = ReadRegKey(Microsoft.Win32.RegistryHive.CurrentUser, GetVersionKeyPath(), StringTable.GetString(1423696300), sbk)
        Dim k As Integer
        ' TryParse leaves k at 0 for a missing or non-numeric value.
        Integer.TryParse(i, k)
        Return k
    End Function

    Friend Shared Function GetEditionName() As String
        Dim sbk As String = String.Empty
        Dim c As String = ReadRegKey(Microsoft.Win32.RegistryHive.CurrentUser, StringTable.GetString(1423696285), StringTable.GetString(1423696260), sbk)
        Return c
    End Function

    Friend Shared Function ReadUserSettingNumber() As Integer
        Dim sbk As String = String.Empty
        Dim i As Integer = 0
        Dim s As String = GetVersionKeyPath()
        Integer.TryParse(ReadRegKey(Microsoft.Win32.RegistryHive.CurrentUser, s, StringTable.GetString(1423696245), sbk), i)
        Return i
    End Function

    Friend Shared Sub ReadLegacyValues(ByRef m_bReqCrd As String, ByRef m_sorg As String, ByRef m_sdom As String)
        Try
            Dim sbk As String = String.Empty
            Dim regPth As String = GetRegPath()
            ' This output is a fixed table string, independent of the registry.
            m_bReqCrd = StringTable.GetString(1423650461)
            m_sorg = ReadRegKey(Microsoft.Win32.RegistryHive.CurrentUser, regPth, StringTable.GetString(1423696216), sbk)
            m_sdom = ReadRegKey(Microsoft.Win32.RegistryHive.CurrentUser, regPth, StringTable.GetString(1423696202), sbk)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unlike GetBaseMajorVersion, this ignores the edition and always probes the primary edition's
    ''' key candidates.
    ''' </summary>
    Friend Shared Function ReadMajorVersionFromMachine() As Integer
        Dim sbk As String
        Dim keyPath As String
        Dim softKey As Microsoft.Win32.RegistryKey
        Dim arch As String
        Dim iRet As Integer
        Try
            iRet = 0
            sbk = String.Empty
            keyPath = StringTable.GetString(1423696687)
            softKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath)
            If (softKey Is Nothing) Then
                keyPath = StringTable.GetString(1423696596)
            End If
            arch = ReadRegKey(Microsoft.Win32.RegistryHive.LocalMachine, keyPath, StringTable.GetString(1423696511), sbk)
            If Not String.IsNullOrEmpty(arch) Then
                arch = arch.Substring(0, arch.IndexOf("."c))
            End If
            iRet = Convert.ToInt32(arch)
        Catch ex As Exception
            Return 0
        End Try
        Return iRet
    End Function

    ''' <summary>
    ''' Reads the alternate edition's key. A missing value or one without a dot returns 0.
    ''' </summary>
    Friend Shared Function ReadAlternateMajorVersion() As Integer
        Dim sbk As String
        Dim keyPath As String
        Dim softKey As Microsoft.Win32.RegistryKey
        Dim arch As String
        Dim iRet As Integer
        Try
            iRet = 0
            sbk = String.Empty
            keyPath = StringTable.GetString(1423696633)
            softKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyPath)
            If (softKey Is Nothing) Then
                keyPath = StringTable.GetString(1423696633)
            End If
            arch = ReadRegKey(Microsoft.Win32.RegistryHive.LocalMachine, keyPath, StringTable.GetString(1423696511), sbk)
            If Not String.IsNullOrEmpty(arch) Then
                arch = arch.Substring(0, arch.IndexOf("."c))
            End If
            iRet = Convert.ToInt32(arch)
        Catch ex As Exception
            Return 0
        End Try
        Return iRet
    End Function

    Friend Shared Function ReadUserIntValue() As Integer
        Dim iRet As Integer = 0
        Try
            Dim keyPath As String = GetVersionKeyPath()
            Dim errText As String = String.Empty
            Dim value As String = ReadRegKey(Microsoft.Win32.RegistryHive.CurrentUser, keyPath, StringTable.GetString(1423696192), errText)
            Integer.TryParse(value, iRet)
        Catch ex As Exception

        End Try
        Return iRet
    End Function

    Friend Shared Function ReadDefaultValue(ByVal access As Boolean) As String
        Dim keyPath As String = GetVersionKeyPath()
        Dim errText As String = String.Empty
        Dim path As String = String.Empty
        path = ReadRegKey(Microsoft.Win32.RegistryHive.CurrentUser, keyPath, StringTable.GetString(1423696216), errText)
        Return path
    End Function

    Friend Shared Function ReadMachineValueOrDefault() As String
        Dim sbk As String = String.Empty
        Dim pathKey As String = StringTable.GetString(1423696179)
        Dim basePath As String = GetBaseKeyPath()
        Try
            pathKey = ReadRegKey(Microsoft.Win32.RegistryHive.LocalMachine, basePath, StringTable.GetString(1423696174), sbk)
        Catch
        End Try
        ' ReadRegKey overwrites the preset default with String.Empty when the value is missing, so
        ' the default is restored here.
        If (String.IsNullOrEmpty(pathKey)) Then
            pathKey = StringTable.GetString(1423696179)
        End If
        Return pathKey
    End Function

    Friend Shared Function ReadUserPathOrFallback() As String
        Dim keyPath As String = GetVersionKeyPath()
        Dim errText As String = String.Empty
        Dim path As String = ReadRegKey(Microsoft.Win32.RegistryHive.CurrentUser, keyPath, StringTable.GetString(1423696144), errText)
        ' An empty or missing value falls back to ReadUserPath.
        If (String.IsNullOrEmpty(path)) Then
            path = ReadUserPath()
        End If
        Return path
    End Function

    Friend Shared Function ReadUserPath() As String
        Dim keyPath As String = GetVersionKeyPath()
        Dim errText As String = String.Empty
        Return ReadRegKey(Microsoft.Win32.RegistryHive.CurrentUser, keyPath, StringTable.GetString(1423696135), errText)
    End Function

    Friend Shared Function ReadUserSecondaryPath() As String
        Dim s As String = GetVersionKeyPath()
        Dim rc As String = String.Empty
        Return ReadRegKey(Microsoft.Win32.RegistryHive.CurrentUser, s, StringTable.GetString(1423696118), rc)
    End Function

    Friend Shared Function ReadUserTertiaryValue() As String
        Dim s As String = String.Empty
        Try
            Dim keyPath As String = GetVersionKeyPath()
            Dim errText As String = String.Empty
            s = ReadRegKey(Microsoft.Win32.RegistryHive.CurrentUser, keyPath, StringTable.GetString(1423696109), errText)
        Catch
        End Try
        Return s
    End Function

    Friend Shared Function IsPrimaryEdition() As Boolean
        Return GetEditionName().Equals(StringTable.GetString(1423698134))
    End Function

    Public Shared Function ReadStoredValue() As String
        Dim sbk As String = String.Empty
        Dim keyPath As String = GetVersionKeyPath()
        Dim value As String = ReadRegKey(Microsoft.Win32.RegistryHive.CurrentUser, keyPath, StringTable.GetString(1423696088), sbk)
        Return value
    End Function

    Public Shared Function SaveStoredValue(ByVal value As String) As Boolean
        Dim keyPath As String
        Dim saved As Boolean
        Try
            keyPath = GetVersionKeyPath()
            ' Registry.SetValue needs a full key name starting with a hive root, so the table
            ' prefix goes before the relative path. SetValue creates a missing key. Any failure
            ' returns False instead of throwing.
            Registry.SetValue(StringTable.GetString(1423696078) & keyPath, StringTable.GetString(1423696088), value, RegistryValueKind.String)
            saved = True
        Catch ex As Exception
            saved = False
        End Try
        Return saved
    End Function

    Friend Shared Function ResolveLicenseText(ByVal useProductTitle As Boolean, ByVal title As String) As String
        Dim errText As String = String.Empty
        Dim result As String = String.Empty
        Dim version As Integer
        If IsPrimaryEdition() Then
            version = ReadMajorVersionFromMachine()
            Dim versionText As String = version.ToString()
            ' Integer.ToString() is never empty, so this block runs even when the version is 0.
            If versionText <> String.Empty Then
                Dim validator As New LicenseValidator(Nothing)
                Dim suffix As String
                ' The suffix is the product title when requested, else the given title, else the
                ' registered title.
                If useProductTitle Then
                    suffix = validator.GetProductTitle()
                ElseIf Not String.IsNullOrEmpty(title) Then
                    suffix = title
                Else
                    suffix = validator.GetRegisteredTitle()
                End If
                Dim keyPath As String = GetPrimaryRegPath()
                result = ReadRegKey(Microsoft.Win32.RegistryHive.CurrentUser, keyPath, StringTable.GetString(1423696055), errText) & suffix
            End If
        Else
            version = ReadAlternateMajorVersion()
            Dim versionText As String = version.ToString()
            If versionText <> String.Empty Then
                Dim keyPath As String = GetRegPath()
                result = ReadRegKey(Microsoft.Win32.RegistryHive.CurrentUser, keyPath, StringTable.GetString(1423696033), errText)
                ' ReadRegKey never returns Nothing, so Length can be read directly. An empty first
                ' value falls back to the second name.
                If result.Length = 0 Then
                    result = ReadRegKey(Microsoft.Win32.RegistryHive.CurrentUser, keyPath, StringTable.GetString(1423696016), errText)
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the value's ToString() or String.Empty when the key or value is absent, never
    ''' Nothing. Exceptions are not rethrown; their message goes to errorButText. An unlisted hive
    ''' falls back to LocalMachine.
    ''' </summary>
    Private Shared Function ReadRegKey(ByVal hive As RegistryHive, ByVal keyPath As String, ByVal keyName As String, ByRef errorButText As String) As String
        Dim key As RegistryKey
        Dim k1 As RegistryKey
        Dim s1 As String
        s1 = String.Empty
        errorButText = String.Empty
        Select Case hive
            Case RegistryHive.ClassesRoot
                k1 = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                k1 = Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                k1 = Registry.CurrentUser
            Case RegistryHive.DynData
                k1 = Registry.DynData
            Case RegistryHive.LocalMachine
                k1 = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                k1 = Registry.PerformanceData
            Case RegistryHive.Users
                k1 = Registry.Users
            Case Else
                k1 = Registry.LocalMachine
        End Select
        Try
            key = k1.OpenSubKey(keyPath)
            If (Not key Is Nothing) Then
                Dim regkeyValue As Object = key.GetValue(keyName)
                If (Not regkeyValue Is Nothing) Then
                    s1 = regkeyValue.ToString
                End If
                Return s1
            End If
        Catch exKey As Exception
            errorButText = exKey.Message
        Finally
            ' After an exception, any text already read is discarded and a fixed table message
            ' replaces the exception text.
            If (Not errorButText = String.Empty) Then
                If (Not s1 = String.Empty) Then
                    errorButText = StringTable.GetString(1423695994)
                    s1 = String.Empty
                End If
            End If
        End Try
        Return s1
    End Function

End Class
