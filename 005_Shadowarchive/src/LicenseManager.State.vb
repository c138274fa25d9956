Partial Friend NotInheritable Class LicenseManager

    Partial Friend NotInheritable Class LicenseState

        ''' <summary>
        ''' Back to an unlicensed state: nothing valid, registered or known of the licence.
        ''' </summary>
        Friend Sub Init()
            userLimit = 0
            licenseId = 0
            systemLicense = 0
            settings = New LicenseInfo()
            validUntil = 0
            validAsOf = 0
            isDemo = False
            isInNFR = False
            isExpired = False
            isValid = False
            isRegistered = False
            serialNumber = String.Empty
            moduleId = 0
            modulesText = String.Empty
        End Sub

        ''' <summary>
        ''' Reads the licence of the system: its product code, decoded with the system id, must be
        ''' active. The serial it carries is kept.
        ''' </summary>
        Friend Function ReadLicense(ByVal passwd As String, ByVal sysId As String, ByVal liccontent As String) As Boolean
            Init()
            If LicenseManager.ParseProductCode(sysId, liccontent, isRegistered, serialNumber) Then
                settings = New LicenseInfo(serialNumber, 0L)
                isValid = isRegistered
            End If
            Return isValid
        End Function

    End Class

End Class
