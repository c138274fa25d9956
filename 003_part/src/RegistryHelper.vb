''' <summary>
''' What the installation records (the [Registration] section of the settings file), and the folders
''' and log level the loggers take.
''' </summary>
Friend NotInheritable Class RegistryHelper

    ''' <summary>
    ''' The folder the Logger writes to.
    ''' </summary>
    Friend Shared Function GetRegisteredUser() As String
        Return AppDirectory.LogFolder
    End Function

    ''' <summary>
    ''' The folder below which ArchiveManager makes its temporary folders.
    ''' </summary>
    Friend Shared Function GetRegisteredCompany() As String
        Return AppDirectory.CachePath
    End Function

    ''' <summary>
    ''' The Logger's level.
    ''' </summary>
    Friend Shared Function GetCounter() As Integer
        Return AppDirectory.LogLevel
    End Function

    Friend Shared Function GetEditionName() As String
        Return Localizer.GetString("Registration", "Edition")
    End Function

    Friend Shared Function GetLocalMajorVersion() As Integer
        Return AssemblyInfo.GetVersion().Major
    End Function

    Friend Shared Function GetLocalMinorVersion() As Integer
        Return AssemblyInfo.GetVersion().Minor
    End Function

    ''' <summary>
    ''' No licence data here can show a full edition (the licence server is a stand-in that refuses,
    ''' stubs/LicenseStore.vb), so every installation is the trial edition and signs in through
    ''' FileCopier.TryLogin.
    ''' </summary>
    Friend Shared Function IsTrialEdition() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The registration code kept by the installation, with the title after it.
    ''' </summary>
    Friend Shared Function BuildRegistrationCode(ByVal useProductTitle As Boolean, ByVal title As String) As String
        Return Localizer.GetString("Registration", "Code") & title
    End Function

End Class
