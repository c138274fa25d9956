Imports System.Text

Partial Friend NotInheritable Class LicenseChecker

    ''' <summary>
    ''' The licence text of the archive, decoded. It is Xor-ed hex text under the checker's key
    ''' followed by the machine id it was issued for, and reads
    ''' "type|major|minor|kind|from|to|days|flags|owner" with the dates as yyyyMMdd (0: open). A
    ''' licence is valid only on its own machine, decoded in full and not past its end date.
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
            If Not String.Equals(machineId, machineNumber, StringComparison.OrdinalIgnoreCase) Then
                AppLogger.Logger.LogMessage(1, "The licence is issued for machine {0}, this is {1}.", machineId, machineNumber)
                Return False
            End If
            Try
                Dim text As String = Encoding.ASCII.GetString(TelvoTra.Utils.Encryption.DecryptB(license, Encoding.ASCII.GetBytes(key & machineId)))
                Dim parts() As String = text.Split("|"c)
                If parts.Length <> 9 Then
                    AppLogger.Logger.LogMessage(1, "The licence text cannot be read.")
                    Return False
                End If
                typeCode = Integer.Parse(parts(0))
                majorVersion = Integer.Parse(parts(1))
                minorVersion = Integer.Parse(parts(2))
                kind = CType(Integer.Parse(parts(3)), LicenseKind)
                rangeStart = Integer.Parse(parts(4))
                rangeEnd = Integer.Parse(parts(5))
                dayCount = Integer.Parse(parts(6))
                isRegular = parts(7).Contains("R")
                isExtra = parts(7).Contains("X")
                isLocked = parts(7).Contains("L")
                ownerText = parts(8)
                licenseText = text
                Dim today As Integer = Integer.Parse(Date.Today.ToString("yyyyMMdd"))
                isExpired = (rangeEnd > 0 AndAlso today > rangeEnd) OrElse (rangeStart > 0 AndAlso today < rangeStart)
                isValid = Not isExpired AndAlso Not isLocked
                If isExpired Then AppLogger.Logger.LogMessage(1, "The licence of {0} is out of its dates.", ownerText)
            Catch ex As Exception
                AppLogger.Logger.LogMessage(1, "The licence cannot be decoded: {0}", ex.ToString())
                Reset()
            End Try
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
