Imports System.Text

Partial Friend NotInheritable Class LicenseManager

    Private licenseQueries As IQueryGateway
    Private licenseType As LicenseState
    Private expirateLicense As Boolean
    Private periodeToExpire As Integer

    Friend Sub New(ByVal licQueries As IQueryGateway)
        Me.licenseQueries = licQueries
        Me.licenseType = New LicenseState()
    End Sub

    Public Function GetState() As LicenseState
        Return Me.licenseType
    End Function

    Public Function GetGraceMinutes() As Integer
        Return Me.periodeToExpire
    End Function

    Public Sub SetGraceMinutes(ByVal periodToExpire As Integer)
        Me.periodeToExpire = periodToExpire
    End Sub

    Private Function getLicEncData(ByRef passwd As String, ByRef sysId As String, ByRef liccontent As String) As Boolean

        Try
            passwd = String.Empty
            sysId = String.Empty
            liccontent = String.Empty

            AppContext.Logger.LogMessage(2, StringTable.GetString(1423650537))
            Using reader As Data.IDataReader = Me.licenseQueries.ExecuteQueryReader(QueryId.LicenseInformationQuery01)
                If reader.Read() Then
                    passwd = StringTable.GetString(1423650461)
                    sysId = DataReaderHelper.ReadStringColumn(0, reader)
                    liccontent = DataReaderHelper.ReadStringColumn(1, reader)
                End If
            End Using

            If liccontent.Length > 0 Then
                Return True
            End If
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423650408), ex.ToString())
        End Try

        Return False
    End Function

    Public Function ValidateLicense() As Boolean
        Dim passwd As String = String.Empty
        Dim strSysID As String = String.Empty
        Dim liccontent As String = String.Empty

        Me.licenseType.Init()

        If getLicEncData(passwd, strSysID, liccontent) AndAlso (Me.licenseType.ReadLicense(passwd, strSysID, liccontent)) Then
            Return True
        End If

        Return False
    End Function

    Friend Shared Function ReadStatusFlags(ByVal liccontent As String, ByVal strSysID As String, ByRef isDemo As Boolean, ByRef isInNFR As Boolean) As Boolean
        Dim plainText As String

        Try
            plainText = Encoding.ASCII.GetString(CipherUtil.DecodeHexToBytes(liccontent, Encoding.ASCII.GetBytes(strSysID)))

            If (plainText.Length = 2) Then
                isDemo = plainText.StartsWith(StringTable.GetString(1423603318))
                isInNFR = plainText.EndsWith(StringTable.GetString(1423603318))

                Return True
            Else
                AppContext.Logger.LogMessage(1, StringTable.GetString(1423598765), strSysID)
            End If
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423598717), strSysID, ex.ToString())
        End Try

        Return False
    End Function

    Private Function getLicenseType(ByVal passwd As String, ByRef isDemo As Boolean, ByRef isInNFR As Boolean) As Boolean
        isDemo = False
        isInNFR = False

        If passwd.Equals(StringTable.GetString(1423698444)) Then
            isDemo = True
            isInNFR = False

            Return True
        Else
            Try
                Using reader As Data.IDataReader = Me.licenseQueries.ExecuteQueryReader(QueryId.RetrieveLicenseFromString, passwd)
                    If (reader.Read()) Then
                        Return ReadStatusFlags(DataReaderHelper.ReadStringColumn(0, reader), passwd, isDemo, isInNFR)
                    End If
                End Using
            Catch ex As Exception
                AppContext.Logger.LogMessage(1, StringTable.GetString(1423598663), passwd, ex.ToString())
            End Try
        End If

        Return False
    End Function

    Public Function IsLicenseActive(ByVal passwd As String) As Boolean
        Dim isDemo As Boolean
        Dim isInNFR As Boolean

        If Me.getLicenseType(passwd, isDemo, isInNFR) Then
            Return isDemo
        End If

        Return False
    End Function

    Public Function HasRestriction(ByVal passwd As String) As Boolean
        Dim isDemo As Boolean
        Dim isInNFR As Boolean

        If Me.getLicenseType(passwd, isDemo, isInNFR) Then
            Return isInNFR
        End If

        Return False
    End Function

    Friend Shared Function ParseProductCode(ByVal strSysID As String, ByVal code As String, ByRef isActive As Boolean, ByRef serial As String) As Boolean
        Dim ret As Boolean = False

        isActive = False
        serial = String.Empty

        Try
            If code.Length = 10 Then
                code = Encoding.ASCII.GetString(CipherUtil.DecodeHexToBytes(code.Substring(2, 6), Encoding.ASCII.GetBytes(strSysID)))

                If Not code.ToUpper().Equals(StringTable.GetString(1423598605)) Then
                    isActive = True
                End If

                ret = True
            ElseIf code.Length = 18 Then
                code = Encoding.ASCII.GetString(CipherUtil.DecodeHexToBytes(code.Substring(1, 6), Encoding.ASCII.GetBytes(strSysID)))

                If Not code.ToUpper().Equals(StringTable.GetString(1423598605)) Then
                    isActive = True
                End If

                serial = code.Substring(6)
                ret = True
            ElseIf code.Length = 0 Then
                ret = True
            Else
                AppContext.Logger.LogMessage(1, StringTable.GetString(1423598587), strSysID)
            End If
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423598556), strSysID, ex.ToString())
            ret = False
        End Try

        Return ret
    End Function

    Public Function CountValidLicenses(ByVal passwd As String) As Integer
        Dim isActive As Boolean
        Dim maxId As Integer
        Dim tmp As String
        Dim serial As String

        Try
            AppContext.Logger.LogMessage(2, StringTable.GetString(1423650537))
            Using reader As Data.IDataReader = Me.licenseQueries.ExecuteQueryReader(QueryId.LicenseInformationQuery02)
                If reader.Read() Then
                    If Not (passwd.Equals(StringTable.GetString(1423698444))) Then
                        tmp = DataReaderHelper.ReadStringColumn(2, reader)
                        serial = String.Empty

                        If ParseProductCode(StringTable.GetString(1423698444), tmp, isActive, serial) Then
                            If (isActive) Then
                                maxId = maxId + 1
                            End If

                            AppContext.Logger.LogMessage(2, StringTable.GetString(1423598506), StringTable.GetString(1423698444), serial)
                        Else
                            AppContext.Logger.LogMessage(2, StringTable.GetString(1423598465), StringTable.GetString(1423698444))
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423598447), ex.ToString())
        End Try

        Try
            Using reader As Data.IDataReader = Me.licenseQueries.ExecuteQueryReader(QueryId.LicenseInformationQuery03)
                While reader.Read()
                    Dim systemId As String = DataReaderHelper.ReadStringColumn(1, reader)

                    If Not (passwd.Equals(systemId)) Then
                        tmp = DataReaderHelper.ReadStringColumn(1, reader)
                        serial = String.Empty

                        If ParseProductCode(systemId, tmp, isActive, serial) Then
                            If (isActive) Then
                                maxId = maxId + 1
                            End If

                            AppContext.Logger.LogMessage(2, StringTable.GetString(1423598506), systemId, serial)
                        End If
                    Else
                        AppContext.Logger.LogMessage(2, StringTable.GetString(1423598465), systemId)
                    End If
                End While
            End Using
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423598390), ex.ToString())
        End Try

        AppContext.Logger.LogMessage(2, StringTable.GetString(1423598334), maxId)
        Return maxId
    End Function

    Public Sub RemoveLock(ByVal sysId As String)
        expirateLicense = True
        Try
            If (sysId.Equals(StringTable.GetString(1423698444))) Then
                Me.licenseQueries.ExecuteCommand(SessionCommand.RemoveLock01)
            Else
                Me.licenseQueries.ExecuteCommand(SessionCommand.RemoveLockLicTable, sysId)
            End If
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423598297), ex.ToString(), sysId)
        End Try
    End Sub

    Public Function SubmitActivation(ByVal sysId As String, ByVal expirationDate As String, ByVal modules As String, ByVal comment As String, ByVal isDemo As Boolean) As Boolean
        Dim retCode As Integer = 0

        Try
            Dim licencode As String

            If (isDemo) Then
                licencode = StringTable.GetString(1423598249)
            Else
                licencode = StringTable.GetString(1423598605)
            End If

            Dim newsysid As String

            If sysId.Equals(StringTable.GetString(1423698444)) Then

                newsysid = StringTable.GetString(1423598247) & CipherUtil.XorToHexText(Encoding.ASCII.GetBytes(licencode), Encoding.ASCII.GetBytes(sysId)) & StringTable.GetString(1423598236)

                retCode = Me.licenseQueries.ExecuteCommand(SessionCommand.InsertLicenseData, sysId, expirationDate, modules, comment, newsysid)
            Else
                newsysid = StringTable.GetString(1423647936) & CipherUtil.XorToHexText(Encoding.ASCII.GetBytes(licencode), Encoding.ASCII.GetBytes(sysId)) & StringTable.GetString(1423647936) & Now.ToString(StringTable.GetString(1423598229)) & Now.ToString(StringTable.GetString(1423598214))

                retCode = Me.licenseQueries.ExecuteCommand(SessionCommand.InsertLicenseData02, expirationDate, modules, comment, newsysid, sysId)
            End If
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423598205), ex.ToString(), sysId)
        End Try

        Return retCode = 1
    End Function

    Public Function ShouldRevalidate(ByVal strSysID As String, ByVal checkDemo As Boolean) As Boolean
        Static lastCheck As Date = Now
        Static totalCheck As Integer

        Dim diff As TimeSpan = Now().Subtract(lastCheck)
        If diff.TotalSeconds < 2 Then
            Return False
        End If

        lastCheck = Now()
        totalCheck += 1

        If (expirateLicense) Then
            Return False
        End If

        Dim valid As Boolean = True

        Try
            If strSysID.Equals(StringTable.GetString(1423698444)) Then
                Using reader As Data.IDataReader = Me.licenseQueries.ExecuteQueryReader(QueryId.LicenseInformationQuery04)
                    If (reader.Read()) Then
                        valid = (DataReaderHelper.ReadStringColumn(0, reader).Length = 0)
                    End If
                End Using
            Else
                Using reader As Data.IDataReader = Me.licenseQueries.ExecuteQueryReader(QueryId.LicenseLockQuery, strSysID)
                    If (reader.Read()) Then
                        valid = (DataReaderHelper.ReadStringColumn(0, reader).Length = 0)
                    End If
                End Using
            End If

            Using reader As Data.IDataReader = Me.licenseQueries.ExecuteQueryReader(QueryId.LicenseInformationQuery06)
                If (reader.Read()) Then
                    checkDemo = DataReaderHelper.ReadStringColumn(0, reader).StartsWith(StringTable.GetString(1423603318))
                End If
            End Using

        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423598158), ex.ToString())
        End Try

        Return (valid)

    End Function

    Public Function GetLicenseRecord(ByVal strSysID As String, ByRef localAddress As String, ByRef modules As String, ByRef registeredAddress As String, ByRef comment As String) As Boolean
        Dim ret As Boolean = False
        Dim reader As Data.IDataReader

        Try
            localAddress = HostAddressHelper.GetLocalIPv4()
            reader = Nothing

            If (strSysID.Equals(StringTable.GetString(1423698444))) Then
                reader = Me.licenseQueries.ExecuteQueryReader(QueryId.LicenseInformationQuery07)
            Else
                reader = Me.licenseQueries.ExecuteQueryReader(QueryId.LicenseInformationQuery08, strSysID)
            End If

            If (reader.Read()) Then
                Dim address As String = DataReaderHelper.ReadStringColumn(0, reader)
                Dim fingerprint As String

                If address.Length > 0 Then
                    If HostAddressHelper.IsLocalAddress(address) Then
                        Try
                            fingerprint = TextSystemHelpers.GetMachineFingerprint()
                            Dim storedFingerprint As String = DataReaderHelper.ReadStringColumn(2, reader).Split("|"c)(1)

                            AppContext.Logger.LogMessage(2, StringTable.GetString(1423598114), fingerprint)
                            AppContext.Logger.LogMessage(2, StringTable.GetString(1423598094), storedFingerprint)

                            ret = String.IsNullOrEmpty(fingerprint) Or Not fingerprint.Equals(storedFingerprint)
                        Catch ex As Exception
                            AppContext.Logger.LogMessage(1, StringTable.GetString(1423598059), ex.ToString())
                        End Try
                    Else
                        ret = True
                    End If
                End If

                If ret Then
                    modules = DataReaderHelper.ReadStringColumn(1, reader)
                    comment = DataReaderHelper.ReadStringColumn(2, reader).Split("|"c)(0)
                    registeredAddress = address
                End If

                reader.Close()
                reader.Dispose()
            End If
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423598017), ex.ToString())
        End Try

        Return ret
    End Function

    Private Function isValidDate(ByVal value As String) As Boolean
        Dim valueLen As Integer = StringTable.GetString(1423677348).Length

        If Not String.IsNullOrEmpty(value) AndAlso value.Length = valueLen Then
            Dim longValue As Long = 0

            Return Long.TryParse(value, longValue)
        End If

        Return False
    End Function

    Private Function getDate(ByVal value As String) As Date
        Dim date_ As New Date(Convert.ToInt32(value.Substring(0, 4)), Convert.ToInt32(value.Substring(4, 2)), Convert.ToInt32(value.Substring(6, 2)), _
                              Convert.ToInt32(value.Substring(8, 2)), Convert.ToInt32(value.Substring(10, 2)), Convert.ToInt32(value.Substring(12, 2)))

        Return date_
    End Function

    Public Function IsLicenseCurrent(ByVal sysId As String, ByVal sysIdControl As String, ByRef exist As Boolean) As Boolean
        Dim expirationDate As String = String.Empty
        Dim modules As String = GetStoredSerial(sysId, expirationDate)

        If (isValidDate(expirationDate) AndAlso sysIdControl.Equals(modules)) Then
            If (periodeToExpire > 0) Then
                Dim vExpirationDate As Date = getDate(expirationDate)
                Dim diff = DateTime.Now - vExpirationDate

                If (diff.TotalMinutes > periodeToExpire) Then
                    exist = True
                    Return False
                End If
            End If

            Return True
        End If

        Return False
    End Function

    Public Function GetStoredSerial(ByVal sysId As String, ByRef expirationDate As String) As String
        Dim sysIdDate As String = String.Empty
        Dim valueLen As Integer = StringTable.GetString(1423677348).Length
        Dim serial As String = String.Empty

        expirationDate = String.Empty

        Try
            AppContext.Logger.LogMessage(3, StringTable.GetString(1423597976), sysId)
            Using reader As Data.IDataReader = Me.licenseQueries.ExecuteQueryReader(QueryId.SystemExpirationQuery, sysId)
                If (reader.Read()) Then
                    sysIdDate = DataReaderHelper.ReadStringColumn(0, reader)

                    If Not String.IsNullOrEmpty(sysIdDate) Then
                        Dim value As String = sysIdDate.Substring(0, valueLen)

                        If (isValidDate(value)) Then
                            expirationDate = value
                            serial = sysIdDate.Substring(valueLen)
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423597931), ex.ToString())
        End Try

        Return serial
    End Function

    Public Function CheckRegistration(ByVal sysId As String) As Boolean
        AppContext.Logger.LogMessage(3, StringTable.GetString(1423597892), sysId)

        Dim dummy As String = String.Empty
        Dim storedSerial As String = GetStoredSerial(sysId, dummy)

        Return (Not String.IsNullOrEmpty(storedSerial) AndAlso RegisterLicense(sysId, storedSerial))
    End Function

    Public Function RegisterLicense(ByVal sysId As String, ByVal serial As String) As Boolean
        Return Me.RegisterLicenseChecked(sysId, serial, True)
    End Function

    Public Function RegisterLicenseChecked(ByVal sysId As String, ByVal serial As String, ByVal checkCurrent As Boolean) As Boolean
        Dim exist As Boolean

        Try
            AppContext.Logger.LogMessage(3, StringTable.GetString(1423597846), sysId, serial)

            If checkCurrent AndAlso Not Me.IsLicenseCurrent(sysId, serial, exist) Then
                AppContext.Logger.LogMessage(1, StringTable.GetString(1423597786))
                Return False
            End If

            If serial.Length > 0 Then
                Dim retCode As Integer = Me.licenseQueries.ExecuteCommand(SessionCommand.UpdateSystemExpirationDate, sysId, Now.ToString(StringTable.GetString(1423677348)) & serial)
                Return True
            End If

            AppContext.Logger.LogMessage(1, StringTable.GetString(1423685017))
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423597739), ex.ToString())
        End Try

        Return False
    End Function

    Partial Friend NotInheritable Class LicenseState
        Private localAddress As String
        Private userLimit As Integer
        Private licenseId As Integer
        Private systemLicense As Integer
        Private settings As LicenseInfo
        Private validUntil As Integer
        Private validAsOf As Integer
        Private isDemo As Boolean
        Private isInNFR As Boolean
        Private isExpired As Boolean
        Private isValid As Boolean
        Private isRegistered As Boolean
        Private serialNumber As String
        Private moduleId As Integer
        Private modulesText As String

        Public Sub New()
            localAddress = HostAddressHelper.GetLocalIPv4()
            Init()
        End Sub
    End Class
End Class
