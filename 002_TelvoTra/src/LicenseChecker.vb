' Checks and records licensing through an IDatabase. It loads the stored license into a
' LicenseState, reads per-name status flags and key payloads that are decrypted with the access
' name's ASCII bytes as key, and counts entries whose payload marks them regular. It also writes
' lock removals, license records and timestamped activation keys. One decoded resource name is
' handled specially throughout: it skips the flag query, picks its own query or non-query variant
' and gets a differently framed stored key. Most database failures are caught and logged, and the
' method then returns its default value, such as False, an empty string or the count so far.
Imports System.Text

Partial Friend NotInheritable Class LicenseChecker
    ''' <summary>
    ''' Set once by the constructor; every query and update in this class goes through it.
    ''' </summary>
    Dim database As TelvoTra.Data.IDatabase
    ''' <summary>
    ''' GetLicenseState returns this same instance and ValidateLicense resets it in place, so a
    ''' caller holding the reference sees each later validation.
    ''' </summary>
    Dim currentState As New LicenseState
    ''' <summary>
    ''' Set by ReleaseLock and never cleared here; once True, every later RefreshStatusThrottled
    ''' call that passes the two-second gate returns False.
    ''' </summary>
    Dim lockReleased As Boolean
    ''' <summary>
    ''' Zero or negative turns off the age check in IsKeyCurrent; a positive value is the largest
    ''' allowed age of a stored activation stamp, in minutes.
    ''' </summary>
    Dim maxAgeMinutes As Integer

    Friend Sub New(ByVal db As TelvoTra.Data.IDatabase)
        database = db
    End Sub

    Public Function GetLicenseState() As LicenseState
        Return currentState
    End Function

    Public Function GetMaxAgeMinutes() As Integer
        Return maxAgeMinutes
    End Function

    Public Sub SetMaxAgeMinutes(ByVal minutes As Integer)
        maxAgeMinutes = minutes
    End Sub

    ''' <summary>
    ''' Outputs are emptied first, so a missing row or an exception leaves all three empty. Only the
    ''' first row is read, and licenseType is a fixed resource string rather than a column value.
    ''' </summary>
    Private Function LoadLicenseFromDb(ByRef licenseType As String, ByRef machineId As String, ByRef license As String) As Boolean
        Try
            licenseType = String.Empty
            machineId = String.Empty
            license = String.Empty
            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342513639))
            Using reader = database.RunQuery(TelvoTra.Data.GlobalQueryEnum.LicenseInformationQuery01)
                If (reader.Read()) Then
                    licenseType = StringResources.DecodeString(1342513613)
                    machineId = DataReaderHelper.ReadString(0, reader)
                    license = DataReaderHelper.ReadString(1, reader)
                End If
            End Using

            ' A row whose second column is empty still counts as no license.
            Return (license.Length > 0)
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342513569), ex.ToString)
        End Try

        Return False
    End Function

    Public Function ValidateLicense() As Boolean
        Dim LicenseType As String = String.Empty
        Dim MachineId As String = String.Empty
        Dim License As String = String.Empty
        ' Resetting before the load means a failed load leaves a cleared state instead of the
        ' previous license.
        currentState.Reset()

        If (LoadLicenseFromDb(LicenseType, MachineId, License)) Then
            If (currentState.Decode(LicenseType, MachineId, License)) Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Decrypts the text with the access name's bytes as key and requires exactly two plaintext
    ''' characters. The first flag records whether the text starts with a resource marker and the
    ''' last flag whether it ends with it. On the wrong length or an exception the ByRef flags are
    ''' left untouched and False is returned.
    ''' </summary>
    Friend Overloads Shared Function DecodeStatusFlags(ByVal encrypted As String, ByVal accessName As String, ByRef firstFlag As Boolean, ByRef lastFlag As Boolean) As Boolean
        Try
            Dim decrypted As String = Encoding.ASCII.GetString(TelvoTra.Utils.Encryption.DecryptB(encrypted, Encoding.ASCII.GetBytes(accessName)))

            If (decrypted.Length = 2) Then
                firstFlag = decrypted.StartsWith(StringResources.DecodeString(1342543304))
                lastFlag = decrypted.EndsWith(StringResources.DecodeString(1342543304))

                Return True
            Else
                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342513550), accessName)
            End If
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342513758), accessName, ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Both flags are cleared first, so callers see False/False whenever this returns False. The
    ''' special name short-circuits to regular without touching the database.
    ''' </summary>
    Private Function ReadAccessFlags(ByVal accessName As String, ByRef isRegular As Boolean, ByRef isExtra As Boolean) As Boolean

        isRegular = False
        isExtra = False

        If (accessName.Equals(StringResources.DecodeString(1342556795))) Then
            isRegular = True
            isExtra = False
            Return True
        End If

        Try
            Using dr = database.RunQuery(TelvoTra.Data.GlobalQueryEnum.LicenseInformationQuery08, accessName)
                If dr.Read Then
                    Dim Password As String = DataReaderHelper.ReadString(0, dr)
                    ' Only the first column of the first row is decoded; a name with no row falls
                    ' through to False.
                    Return DecodeStatusFlags(Password, accessName, isRegular, isExtra)
                End If
            End Using
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342513684), accessName, ex.ToString)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' A failed flag read is treated as not enabled rather than raising.
    ''' </summary>
    Public Function IsEnabled(ByVal accessName As String) As Boolean
        Dim RegularCustomer As Boolean
        Dim ExtraCustomer As Boolean

        If (ReadAccessFlags(accessName, RegularCustomer, ExtraCustomer)) Then
            Return RegularCustomer
        End If

        Return False
    End Function

    Public Function IsSecondaryFlagSet(ByVal accessName As String) As Boolean
        Dim RegularCustomer As Boolean
        Dim ExtraCustomer As Boolean

        If (ReadAccessFlags(accessName, RegularCustomer, ExtraCustomer)) Then
            Return ExtraCustomer
        End If

        Return False
    End Function

    ''' <summary>
    ''' Two key layouts are accepted. A 10-character key decrypts the six characters at indexes 2 to
    ''' 7. An 18-character key decrypts indexes 1 to 6, and whatever follows index 6 of the
    ''' decrypted text becomes extra. In both cases, regular means the upper-cased plaintext differs
    ''' from the resource string that SaveLicenseRecord encrypts for non-regular records. An empty
    ''' key succeeds as not regular; any other length is logged and fails.
    ''' </summary>
    Friend Overloads Shared Function DecodeKeyPayload(ByVal accessName As String, ByVal key As String, ByRef isRegular As Boolean, ByRef extra As String) As Boolean
        Dim result As Boolean = False
        isRegular = False
        extra = String.Empty

        Try

            If (key.Length = 10) Then
                key = Encoding.ASCII.GetString(TelvoTra.Utils.Encryption.DecryptB(key.Substring(2, 6), Encoding.ASCII.GetBytes(accessName)))

                If (Not key.ToUpper.Equals(StringResources.DecodeString(1342513902))) Then
                    isRegular = True
                End If

                result = True
                Return result
            End If

            If (key.Length = 18) Then

                key = Encoding.ASCII.GetString(TelvoTra.Utils.Encryption.DecryptB(key.Substring(1, 6), Encoding.ASCII.GetBytes(accessName)))

                If (Not key.ToUpper.Equals(StringResources.DecodeString(1342513902))) Then
                    isRegular = True
                End If

                ' Taken from the decrypted text, because key was reassigned above; plaintext of
                ' six characters or fewer throws and ends in the catch.
                extra = key.Substring(6)
                result = True
                Return result
            End If

            If (key.Length = 0) Then
                result = True
            Else
                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342513880), accessName)
            End If

        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342513853), accessName, ex.ToString)
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Counts regular payloads in two independent passes, so a failure in the first still lets the
    ''' second add to Count, which starts at zero.
    ''' </summary>
    Public Function CountActiveLicenses(ByVal accessName As String) As Integer
        Dim Count As Integer
        Dim LocalPassword As String
        Dim Password As String
        Dim isRegular As Boolean
        Try
            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342513639))
            Using dr = database.RunQuery(TelvoTra.Data.GlobalQueryEnum.LicenseInformationQuery02)
                If dr.Read Then
                    ' The single row from the first query is decoded with the special name as key,
                    ' and only when the caller is not that name.
                    If (Not accessName.Equals(StringResources.DecodeString(1342556795))) Then
                        LocalPassword = DataReaderHelper.ReadString(2, dr)
                        Password = String.Empty
                        If (DecodeKeyPayload(StringResources.DecodeString(1342556795), LocalPassword, isRegular, Password)) Then
                            If (isRegular) Then
                                Count += 1
                            End If
                            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342513799), StringResources.DecodeString(1342556795), Password)
                        Else
                            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342514002), StringResources.DecodeString(1342556795))
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342513996), ex.ToString)
        End Try
        Try
            Using dr = database.RunQuery(TelvoTra.Data.GlobalQueryEnum.LicenseInformationQuery03)
                ' Every row except the one matching accessName is decoded with its own name as
                ' key; each regular payload adds one.
                While dr.Read
                    Dim LicenseTypeString = DataReaderHelper.ReadString(1, dr)
                    If (Not accessName.Equals(LicenseTypeString)) Then
                        LocalPassword = DataReaderHelper.ReadString(1, dr)
                        Password = String.Empty

                        If (DecodeKeyPayload(LicenseTypeString, LocalPassword, isRegular, Password)) Then
                            If (isRegular) Then
                                Count += 1
                            End If
                            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342513799), LicenseTypeString, Password)
                        End If
                    Else
                        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342514002), LicenseTypeString)
                    End If
                End While
            End Using
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342513923), ex.ToString)
        End Try

        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342514139), Count)
        Return Count
    End Function

    ''' <summary>
    ''' The flag is set before the delete, so RefreshStatusThrottled stops reporting even when the
    ''' database call fails.
    ''' </summary>
    Public Sub ReleaseLock(ByVal accessName As String)
        lockReleased = True
        Try
            If (accessName.Equals(StringResources.DecodeString(1342556795))) Then
                database.ExecuteNonQuery(TelvoTra.Data.GlobalNonQueryEnum.RemoveLock01)
            Else
                database.ExecuteNonQuery(TelvoTra.Data.GlobalNonQueryEnum.RemoveLock02, accessName)
            End If
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342514106), ex.ToString, accessName)
        End Try
    End Sub

    ''' <summary>
    ''' The flag text chosen here is what DecodeKeyPayload later compares against to recover
    ''' isRegular.
    ''' </summary>
    Public Function SaveLicenseRecord(ByVal accessName As String, ByVal machineId As String, ByVal licenseKey As String, ByVal ownerInfo As String, _
                        ByVal isRegular As Boolean) As Boolean
        Dim affected As Integer = 0
        Try
            Dim flagText As String
            If (isRegular) Then
                flagText = StringResources.DecodeString(1342514058)
            Else
                flagText = StringResources.DecodeString(1342513902)
            End If

            Dim storedKey As String
            If (accessName.Equals(StringResources.DecodeString(1342556795))) Then
                ' The special name wraps the encrypted flag in a prefix and suffix; other names
                ' add a separator and two formatted renderings of the current time.
                storedKey = StringResources.DecodeString(1342514292) + TelvoTra.Utils.Encryption.EncryptB(Encoding.ASCII.GetBytes(flagText), Encoding.ASCII.GetBytes(accessName)) + StringResources.DecodeString(1342514301)
                affected = database.ExecuteNonQuery(TelvoTra.Data.GlobalNonQueryEnum.AddUGGKey03, accessName, machineId, licenseKey, ownerInfo, storedKey)
            Else
                storedKey = StringResources.DecodeString(1342514278) + TelvoTra.Utils.Encryption.EncryptB(Encoding.ASCII.GetBytes(flagText), Encoding.ASCII.GetBytes(accessName)) + _
                    StringResources.DecodeString(1342514278) + Now.ToString(StringResources.DecodeString(1342514286)) + Now.ToString(StringResources.DecodeString(1342514267))
                affected = database.ExecuteNonQuery(TelvoTra.Data.GlobalNonQueryEnum.AddUGGKey02, machineId, licenseKey, ownerInfo, storedKey, accessName)
            End If
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342514246), ex.ToString, accessName)
        End Try

        ' Success needs exactly one affected row; an exception leaves affected at 0, so zero or
        ' several rows both yield False.
        Return affected = 1
    End Function
    Dim refreshCount As Integer
    ''' <summary>
    ''' lastCheck is per instance and is initialised on the first call. That call therefore sees
    ''' almost no elapsed time and returns False, and later calls return False unless at least 2
    ''' seconds passed since the last accepted one.
    ''' </summary>
    Public Function RefreshStatusThrottled(ByVal accessName As String, ByVal isExtra As Boolean) As Boolean

        Static lastCheck As Date = Now
        Dim current = Now
        Dim elapsed = current.Subtract(lastCheck)
        If (elapsed.TotalSeconds < 2) Then
            Return False
        End If

        lastCheck = Now
        ' Counts only calls that passed the two-second gate, including those that then stop on
        ' lockReleased.
        refreshCount += 1

        If (lockReleased) Then
            Return False
        End If

        ' Stays True when the query returns no row; otherwise it is True only when the first
        ' column is empty.
        Dim RightNow As Boolean = True

        Try

            If (accessName.Equals(StringResources.DecodeString(1342556795))) Then
                Using dr = database.RunQuery(TelvoTra.Data.GlobalQueryEnum.LicenseInformationQuery04)
                    If (dr.Read) Then
                        RightNow = (DataReaderHelper.ReadString(0, dr).Length = 0)
                    End If
                End Using
            Else

                Using dr = database.RunQuery(TelvoTra.Data.GlobalQueryEnum.SelectFeltetelFromLice, accessName)
                    If (dr.Read) Then
                        RightNow = (DataReaderHelper.ReadString(0, dr).Length = 0)
                    End If
                End Using

            End If

            Using dr = database.RunQuery(TelvoTra.Data.GlobalQueryEnum.LicenseInformationQuery06)
                If (dr.Read) Then
                    isExtra = DataReaderHelper.ReadString(0, dr).StartsWith(StringResources.DecodeString(1342543304))
                End If
            End Using
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342514195), ex.ToString)
        End Try

        Return RightNow
    End Function

    ''' <summary>
    ''' machineNumber is always filled first. The other outputs are assigned only when the result is
    ''' True; otherwise they keep the caller's values.
    ''' </summary>
    Public Function LoadLicenseInfo(ByVal accessName As String, ByRef machineNumber As String, ByRef licenseKey As String, ByRef licenseType As String, ByRef ownerInfo As String) As Boolean
        Dim Allowed As Boolean = False
        Try

            machineNumber = MachineIdentity.GetMachineNumber()
            Dim dr As IDataReader = Nothing
            If (accessName.Equals(StringResources.DecodeString(1342556795))) Then
                dr = database.RunQuery(TelvoTra.Data.GlobalQueryEnum.LicenseInformationQuery07)
            Else
                dr = database.RunQuery(TelvoTra.Data.GlobalQueryEnum.SelectFromLice, accessName)
            End If
            If (dr.Read) Then
                Dim LiceType = DataReaderHelper.ReadString(0, dr)
                ' An empty type leaves Allowed False, so the row is rejected.
                If (LiceType.Length > 0) Then
                    If (MachineIdentity.IsSerialLicense(LiceType)) Then
                        Try

                            Dim UGG_MachineId = TextHelper.GetMachineId()
                            ' The third column is split on the bar, with the owner before it and
                            ' the allowed machine id after it. For example, "Owner|ABC" allows
                            ' machine "ABC". With no bar, index 1 throws, which the inner catch
                            ' logs, and the record is not allowed.
                            Dim AllowedMachineId = DataReaderHelper.ReadString(2, dr).Split("|"c)(1)
                            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342514423), UGG_MachineId)
                            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342514387), AllowedMachineId)
                            Allowed = ((Not String.IsNullOrEmpty(UGG_MachineId)) AndAlso UGG_MachineId.Equals(AllowedMachineId))
                        Catch ex As Exception
                            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342514352), ex.ToString)
                        End Try
                    Else
                        ' Non-serial types are accepted without any machine-id comparison.
                        Allowed = True
                    End If
                End If

                If Allowed Then
                    licenseKey = DataReaderHelper.ReadString(1, dr)
                    ownerInfo = DataReaderHelper.ReadString(2, dr).Split("|"c)(0)
                    licenseType = LiceType
                End If
                dr.Close()
                dr.Dispose()
            End If

        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342514330), ex.ToString)
        End Try

        Return Allowed
    End Function

    ''' <summary>
    ''' A stamp must be non-empty, exactly as long as the resource format string StoreActivation
    ''' formats Now with, and parse as a Long.
    ''' </summary>
    Private Function IsValidStamp(ByVal value As String) As Boolean
        Dim SixDigitLength As Integer = (StringResources.DecodeString(1342552907)).Length
        If (Not String.IsNullOrEmpty(value)) AndAlso (value.Length = SixDigitLength) Then
            Dim Number As Long = 0
            Return Long.TryParse(value, Number)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Throws on shorter input or out-of-range fields; IsKeyCurrent only calls it after
    ''' IsValidStamp accepted the value.
    ''' </summary>
    Private Function ParseTimestamp(ByVal value As String) As Date

        ' "YYYYMMDDHHMMSS" - 14
        Dim result = New Date(Convert.ToInt32(value.Substring(0, 4)), Convert.ToInt32(value.Substring(4, 2)), Convert.ToInt32(value.Substring(6, 2)), _
                        Convert.ToInt32(value.Substring(8, 2)), Convert.ToInt32(value.Substring(10, 2)), Convert.ToInt32(value.Substring(12, 2)))

        Return result
    End Function

    ''' <summary>
    ''' expired is written only when the age limit is exceeded; every other path leaves the caller's
    ''' value. For example, with maxAgeMinutes at 30 and a stamp 45 minutes old, expired becomes
    ''' True and the result is False.
    ''' </summary>
    Public Function IsKeyCurrent(ByVal accessName As String, ByVal key As String, ByRef expired As Boolean) As Boolean
        Dim LocalPassword As String = String.Empty
        Dim DecryptedPassword = Me.FetchKeySuffix(accessName, LocalPassword)
        If (IsValidStamp(LocalPassword)) Then
            ' The comparison is ordinal and case-sensitive against the stored suffix.
            If (key.Equals(DecryptedPassword)) Then
                If (maxAgeMinutes > 0) Then
                    Dim dbTime = ParseTimestamp(LocalPassword)
                    Dim DiffTime = (Date.Now - dbTime)
                    If (DiffTime.TotalMinutes > maxAgeMinutes) Then
                        expired = True
                        Return False
                    End If
                End If

                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Splits the stored value into its leading stamp and the key after it. Both stay empty unless
    ''' the leading part passes IsValidStamp. A value shorter than the stamp length throws inside
    ''' Substring and is caught, giving an empty result.
    ''' </summary>
    Public Function FetchKeySuffix(ByVal accessName As String, ByRef stamp As String) As String
        Dim DecryptedAndStamped As String = String.Empty
        Dim SixDigitLength As Integer = (StringResources.DecodeString(1342552907)).Length
        Dim DecryptedPassword As String = String.Empty
        stamp = String.Empty

        Try
            AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342514529), accessName)
            Using dr = database.RunQuery(TelvoTra.Data.GlobalQueryEnum.SelectRunningExamByPublicKey, accessName)
                If (dr.Read) Then
                    DecryptedAndStamped = DataReaderHelper.ReadString(0, dr)
                    If (Not String.IsNullOrEmpty(DecryptedAndStamped)) Then
                        Dim SixDigit As String = DecryptedAndStamped.Substring(0, SixDigitLength)
                        If (IsValidStamp(SixDigit)) Then
                            stamp = SixDigit
                            DecryptedPassword = DecryptedAndStamped.Substring(SixDigitLength)
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342514480), ex.ToString)
        End Try
        Return DecryptedPassword
    End Function

    ''' <summary>
    ''' Re-activates the already stored key, which rewrites it with a fresh stamp if IsKeyCurrent
    ''' still accepts it, so each successful call restarts the age window.
    ''' </summary>
    Public Function VerifyKey(ByVal accessName As String) As Boolean
        AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342514461), accessName)
        Dim PasswordKey As String = String.Empty
        Dim DecryptedPassword = FetchKeySuffix(accessName, PasswordKey)
        If (Not String.IsNullOrEmpty(DecryptedPassword)) Then
            Return ActivateKey(accessName, DecryptedPassword)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Always checks the existing stamp before storing.
    ''' </summary>
    Public Function ActivateKey(ByVal accessName As String, ByVal key As String) As Boolean
        Return StoreActivation(accessName, key, True)
    End Function

    ''' <summary>
    ''' With checkTime False the key is stored without comparison to the existing record, which lets
    ''' a first activation succeed.
    ''' </summary>
    Public Function StoreActivation(ByVal accessName As String, ByVal key As String, ByVal checkTime As Boolean) As Boolean
        Try
            AppLogger.Logger.LogMessage(3, StringResources.DecodeString(1342514667), accessName, "***")
            If (checkTime) Then
                Dim IsExpired As Boolean
                If (Not IsKeyCurrent(accessName, key, IsExpired)) Then
                    AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342514623))
                    Return False
                End If
            End If

            If (key.Length > 0) Then

                ' Stored as the current time in the stamp format followed by the key, which is the
                ' layout FetchKeySuffix splits.
                Dim Cnt As Integer = database.ExecuteNonQuery(TelvoTra.Data.GlobalNonQueryEnum.UpdateLocalKey, accessName, _
                                                                           Now.ToString((StringResources.DecodeString(1342552907))) + key)
                Return True
            Else
                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342562176))
                Return False
            End If

        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342514800), ex.ToString)
        End Try

        Return False
    End Function
End Class
