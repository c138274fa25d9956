Imports System.Text

Partial Friend NotInheritable Class LicenseChecker

    ''' <summary>
    ''' The licence text of the archive. Its format and keys are not in the repository, so no
    ''' licence decodes here: Decode refuses every licence and leaves the state reset.
    ''' </summary>
    Partial Friend NotInheritable Class LicenseState

        Public Sub Reset()
            typeCode = 0
            majorVersion = 0
            minorVersion = 0
            kind = LicenseKind.None
            rangeStart = 0
            rangeEnd = 0
            isValid = False
            isRegular = False
            isExtra = False
            isExpired = False
            isLocked = False
            licenseText = String.Empty
            dayCount = 0
            ownerText = String.Empty
        End Sub

        Public Function Decode(ByVal key As String, ByVal machineId As String, ByVal license As String) As Boolean
            Reset()
            AppLogger.Logger.LogMessage(1, "The licence for machine {0} cannot be decoded here.", machineId)
            Return isValid
        End Function
    End Class
End Class

''' <summary>
''' How a licence is granted; a serial licence is bound to the id of one machine.
''' </summary>
Friend Enum LicenseKind
    None
    Demo
    Regular
    Serial
End Enum

''' <summary>
''' The identity of this machine that licences are issued for.
''' </summary>
Friend NotInheritable Class MachineIdentity

    ''' <summary>
    ''' A number made from the machine name (case ignored): the same on every run of this machine.
    ''' </summary>
    Public Shared Function GetMachineNumber() As String
        Using md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
            Dim hash() As Byte = md5.ComputeHash(Encoding.ASCII.GetBytes(Environment.MachineName.ToUpperInvariant()))
            Return BitConverter.ToUInt32(hash, 0).ToString()
        End Using
    End Function

    ''' <summary>
    ''' The licence type names its kind, by name or number; only Serial is bound to a machine.
    ''' </summary>
    Public Shared Function IsSerialLicense(ByVal licenseType As String) As Boolean
        Dim value As LicenseKind
        Return [Enum].TryParse(licenseType, True, value) AndAlso value = LicenseKind.Serial
    End Function
End Class
