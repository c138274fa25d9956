''' <summary>
''' The access scope of the logged-in user: the flag ids (groups) decoded from the user's row, and
''' the read mask of an item under them. The fixed administration name sees everything.
''' </summary>
Friend NotInheritable Class ItemAccessInfo

    Private database As TelvoTra.Data.IDatabase
    Private unrestricted As Boolean
    Private flagIds As List(Of Integer)
    Private flagText As String
    Private itemId As Integer

    Friend Sub New(ByVal db As TelvoTra.Data.IDatabase)
        database = db
        flagText = String.Empty
        flagIds = New List(Of Integer)
        unrestricted = False
        itemId = 0
    End Sub

    ''' <summary>
    ''' True when the scope holds flag 0, the administration group: then no item is filtered.
    ''' </summary>
    Friend Function IsRestricted() As Boolean
        Return unrestricted
    End Function

    ''' <summary>
    ''' The decoded flag ids joined by the list separator, as the security queries take them.
    ''' </summary>
    Friend Function GetPassword() As String
        Return flagText
    End Function

    Friend Function GetFlagIds() As List(Of Integer)
        Return flagIds
    End Function

    Friend Function GetItemId() As Integer
        Return itemId
    End Function

    ''' <summary>
    ''' The read mask of an item: 255 for an unrestricted scope, else the Or of the rights that the
    ''' scope's flags grant on it. A failed query gives 0, which denies the read.
    ''' </summary>
    Friend Function ReadAccessMask(ByVal nItemId As Long, ByVal nScopeId As Long) As Byte
        Dim mask As Byte = 0
        Try
            If unrestricted Then
                mask = &HFF
            Else
                Using reader As IDataReader = database.RunQuery(TelvoTra.Data.GlobalQueryEnum.LicenseInformationQuery05, nItemId.ToString(), itemId.ToString(), flagText)
                    While reader.Read()
                        mask = mask Or Convert.ToByte(DataReaderHelper.AnyInt32(1, reader))
                    End While
                End Using
            End If
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "Reading the access mask of item {0} failed (mask {1}, scope {2}): {3}", nItemId.ToString(), mask.ToString(), itemId.ToString(), ex.ToString())
        End Try
        Return mask
    End Function

    ''' <summary>
    ''' Loads the scope of a user. The fixed administration name is unrestricted without a query;
    ''' any other name must have a row, whose column 4 holds its encoded flags. A failing query sets
    ''' failed and returns False.
    ''' </summary>
    Friend Function LoadItem(ByVal userName As String, ByRef logonName As String, ByRef failed As Boolean) As Boolean
        failed = False
        flagIds.Clear()
        itemId = 0
        unrestricted = False
        Dim userId As Integer
        Try
            If userName.ToLower().Equals(StringResources.DecodeString(1342556795).ToLower()) Then
                flagIds.Add(0)
                unrestricted = True
                AppLogger.Logger.LogMessage(2, "Administration login: no access restriction.")
                Return True
            End If
            userId = -1
            Using reader As IDataReader = database.RunQuery(TelvoTra.Data.GlobalQueryEnum.ModuleInformationQuery, userName)
                If reader.Read() Then
                    userId = DataReaderHelper.AnyInt32(0, reader)
                    logonName = DataReaderHelper.AnyString(1, reader)
                    flagIds = DecodeFlagBits(userId, DataReaderHelper.AnyString(4, reader), flagText)
                    itemId = userId
                    If flagIds.Count > 0 Then unrestricted = (flagIds(0) = 0)
                    AppLogger.Logger.LogMessage(2, "Access scope of {0} loaded.", userName)
                Else
                    AppLogger.Logger.LogMessage(1, "No access scope for {0}.", userName)
                End If
            End Using
            Return userId >= 0
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "Loading the access scope of {1} failed: {0}", ex.ToString(), userName)
            failed = True
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The flags are hex text, Xor-ed with the digits of the user id. The first byte counts the
    ''' flags; bit x of the bytes after it sets flag x. flagText gets the ids joined by the list
    ''' separator. Anything that cannot be decoded gives no flags.
    ''' </summary>
    Friend Shared Function DecodeFlagBits(ByVal userId As Integer, ByVal encodedFlags As String, ByRef flagText As String) As List(Of Integer)
        Dim result As New List(Of Integer)
        flagText = String.Empty
        Try
            If Len(encodedFlags) > 0 Then
                Dim bits() As Byte = TelvoTra.Utils.Encryption.DecryptB(encodedFlags, System.Text.Encoding.ASCII.GetBytes(userId.ToString()))
                If bits.Length > 0 Then
                    For x As Integer = 0 To bits(0) - 1
                        If (bits(1 + x \ 8) And (1 << (x Mod 8))) <> 0 Then result.Add(x)
                    Next
                End If
            End If
            flagText = String.Join(StringResources.DecodeString(1342564168), result)
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "Decoding the flags of user {0} failed: {1}", userId, ex.ToString())
            result.Clear()
        End Try
        Return result
    End Function
End Class
