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
        ''' The licence of the system. Its format and keys are not in the repository, so no licence
        ''' reads here: ReadLicense refuses every licence and leaves the state reset.
        ''' </summary>
        Friend Function ReadLicense(ByVal passwd As String, ByVal sysId As String, ByVal liccontent As String) As Boolean
            Init()
            AppContext.Logger.LogMessage(1, "The licence of system {0} cannot be read here.", sysId)
            Return isValid
        End Function

    End Class

End Class
