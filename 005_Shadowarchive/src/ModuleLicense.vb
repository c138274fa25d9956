Friend NotInheritable Class ModuleLicense

    Private licenseQueries As IQueryGateway
    Private valid As Boolean
    Private modulesList As System.Collections.Generic.List(Of Integer)
    Private modulesPlainText As String
    Private modulesId As Integer

    Friend Sub New(ByVal aLicQueries As IQueryGateway)
        Me.licenseQueries = aLicQueries

        Me.modulesPlainText = String.Empty
        Me.modulesList = New System.Collections.Generic.List(Of Integer)()
        Me.valid = False

        Me.modulesId = 0
    End Sub

    Friend Function IsUnlimited() As Boolean
        Return Me.valid
    End Function

    Friend Function GetBitString() As String
        Return Me.modulesPlainText
    End Function

    Friend Function GetBitIndexes() As System.Collections.Generic.List(Of Integer)
        Return Me.modulesList
    End Function

    Friend Function GetLicenseId() As Integer
        Return Me.modulesId
    End Function

    Friend Function ComputeFeatureByte(ByVal sysID As Long, ByVal modulesId_ As Long) As Byte
        Dim moduleData As Byte = Convert.ToByte(0)

        Try

            If (Me.valid) Then
                moduleData = Convert.ToByte(&HFF)
            Else
                Using reader As Data.IDataReader = Me.licenseQueries.ExecuteQueryReader(QueryId.LicenseInformationQuery05, sysID.ToString(), Me.modulesId.ToString(), Me.modulesPlainText)
                    While reader.Read()
                        moduleData = moduleData Or Convert.ToByte(DataReaderHelper.ReadIntColumn(1, reader))
                    End While
                End Using
            End If
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423575271), sysID.ToString(), _
                           moduleData.ToString(), Me.modulesId.ToString(), ex.ToString())
        End Try

        Return moduleData
    End Function

    Friend Function LoadLicense(ByVal strSysID As String, ByRef demoSysID As String, ByRef dataObsolete As Boolean) As Boolean
        dataObsolete = False

        Me.modulesList.Clear()
        Me.modulesId = 0
        Me.valid = False

        Dim sysID As Integer

        Try
            If (strSysID.ToLower().Equals(StringTable.GetString(1423698444).ToLower())) Then
                Me.modulesList.Add(0)
                Me.valid = True

                AppContext.Logger.LogMessage(2, StringTable.GetString(1423575188))

                Return True
            Else
                sysID = -1

                Using reader As Data.IDataReader = Me.licenseQueries.ExecuteQueryReader(QueryId.ModuleInformationQuery, strSysID)
                    If (reader.Read()) Then
                        sysID = DataReaderHelper.ReadIntColumn(0, reader)
                        strSysID = DataReaderHelper.ReadStringColumn(1, reader)

                        Dim obsoleteString As String = DataReaderHelper.ReadStringColumn(4, reader)

                        Me.modulesList = DecodeBitIndexes(sysID, obsoleteString, Me.modulesPlainText)
                        Me.modulesId = sysID

                        If (Me.modulesList.Count > 0) Then
                            Me.valid = (Me.modulesList(0) = 0)
                        End If

                        AppContext.Logger.LogMessage(2, StringTable.GetString(1423575149), strSysID)
                    Else
                        AppContext.Logger.LogMessage(1, StringTable.GetString(1423575118), strSysID)
                    End If
                End Using

                Return (sysID >= 0)
            End If
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423575086), ex.ToString(), strSysID)

            dataObsolete = True
        End Try

        Return False
    End Function


    Friend Shared Function DecodeBitIndexes(ByVal moduleId As Integer, ByVal modules As String, ByRef plainModules As String) As System.Collections.Generic.List(Of Integer)

        Dim modulesList As New System.Collections.Generic.List(Of Integer)()

        plainModules = String.Empty

        Try
            Dim key() As Byte
            Dim decModules() As Byte

            If (Len(modules) > 0) Then
                key = System.Text.Encoding.ASCII.GetBytes(moduleId.ToString())

                decModules = CipherUtil.DecodeHexToBytes(modules, key)

                If (decModules.Length > 0) Then
                    For x As Integer = 0 To decModules(0) - 1
                        If (decModules(CInt(1 + Math.Floor(x / 8))) And CLng(Math.Pow(2, x Mod 8))) = Math.Pow(2, x Mod 8) Then
                            modulesList.Add(x)
                        End If
                    Next
                End If
            End If

            For i As Integer = 0 To modulesList.Count - 1
                plainModules = plainModules + modulesList(i).ToString()

                If (i < modulesList.Count - 1) Then
                    plainModules = plainModules + StringTable.GetString(1423651863)
                End If
            Next

        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423575027), moduleId, ex.ToString())
            modulesList.Clear()
        End Try

        Return modulesList
    End Function

End Class
