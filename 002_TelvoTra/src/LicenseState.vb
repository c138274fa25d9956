' Nested state object that ValidateLicense resets and fills. It captures the machine number when
' constructed, and the constructor calls Reset so the remaining fields start from their reset
' values.
Partial Friend NotInheritable Class LicenseChecker

    Partial Friend NotInheritable Class LicenseState
        Dim machineNumber As String = MachineIdentity.GetMachineNumber()    'Machine NO

        Dim typeCode As Integer
        Dim majorVersion As Integer
        Dim minorVersion As Integer
        Dim kind As LicenseKind
        Dim rangeStart, rangeEnd As Integer
        Dim isValid, isRegular, isExtra, isExpired, isLocked As Boolean
        Dim licenseText As String
        Dim dayCount As Integer
        Dim ownerText As String

        Public Sub New()
            Reset()
        End Sub

    End Class
End Class
