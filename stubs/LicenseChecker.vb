' Stand-in for the licence server client of the archive exporter (005_Shadowarchive):
' AppSettings.IsLicensed connects to it with the administrator's credentials and asks for the
' licence mode and validity. The server is not in the repository and is not rebuilt here: this
' stand-in can't be connected and refuses, so the exporter runs unregistered (three documents of
' each folder).

Friend NotInheritable Class LicenseChecker

    Friend Enum LicenseMode
        Database
        Local
    End Enum

    Friend Function Connect(ByVal path As String, ByVal user As String, ByVal password As String) As Boolean
        Return False
    End Function

    Friend Function GetMode() As LicenseMode
        Return LicenseMode.Local
    End Function

    Friend Function IsValid() As Boolean
        Return False
    End Function

End Class
