''' <summary>
''' Outcomes of opening a session, returned by Open and GetStatus.
''' </summary>
Public Enum LoginResult
    Connected
    InvalidUserNamePassword
    MissingParameter
    SystemError
    AccessDenied
    LicenseInUse
    InvalidLicense
    NoLoginRights
    InvalidWebSession
    AlreadyLoggedIn
End Enum
