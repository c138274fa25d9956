Imports System.Text
Imports System.IO
Imports TelvoTra.Utils

Friend NotInheritable Class LicenseValidator

    ''' <summary>
    ''' Every method here uses it for error messages; only GetRegisteredTitle checks it for Nothing
    ''' before use.
    ''' </summary>
    Private m_pLog As Log

    Friend Sub New(ByVal logger As Log)
        m_pLog = logger
    End Sub

    ''' <summary>
    ''' Writes a BLOB column of the current row to a file in chunks.
    ''' </summary>
    Friend Sub ExportBlob(ByVal rdr As IDataReader, ByVal index As Integer, ByVal filename As String, ByVal chunkSize As Integer)
        Dim outbyte(chunkSize - 1) As Byte
        ' The file is created or truncated before the null check, so a DBNull column still leaves
        ' an empty file behind.
        Dim fs As FileStream = New FileStream(filename, FileMode.Create, FileAccess.Write)
        Dim writer As BinaryWriter = New BinaryWriter(fs)
        Try
            If IsDBNull(rdr(index)) Then
                m_pLog.LogMessage(1, StringTable.GetString(1423697575), filename)
            Else
                Dim iBlob As Int32 = 0
                Dim size As Int32 = Convert.ToInt32(rdr.GetBytes(index, iBlob, outbyte, 0, chunkSize))
                ' A full chunk means more data may follow. With a 2500-byte value and chunkSize
                ' 1000, the reads return 1000, 1000 and 500, and the loop exits on the 500, which
                ' the write after the loop handles.
                Do While size = chunkSize
                    writer.Write(outbyte)
                    writer.Flush()
                    iBlob = iBlob + chunkSize
                    size = Convert.ToInt32(rdr.GetBytes(index, iBlob, outbyte, 0, chunkSize))
                Loop
                ' Writes only the bytes of the last short read. When the length is an exact
                ' multiple of chunkSize, this read returned 0 and nothing more is written.
                writer.Write(outbyte, 0, size)
            End If
            writer.Flush()
        Finally
            writer.Close()
            fs.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Consumes the input two characters at a time, so a 6-character string yields 3 bytes. Each
    ''' pair is parsed with Val after the string-table prefix and XORed with the next key byte; the
    ''' key index wraps to 0 after its last element.
    ''' </summary>
    Private Function Decipher(ByVal dataToDecipher As String, ByVal key As Byte()) As Byte()
        ' Starts with one element, so an empty input returns a single zero byte instead of an
        ' empty array.
        Dim dataArray As Byte() = New Byte(0) {}
        Dim j As Integer = 0
        Dim count As Integer = 0
        For i As Integer = 1 To Len(dataToDecipher) Step 2
            Dim kbyte As Byte = key(j)
            j += 1

            If j > UBound(key) Then
                j = 0
            End If

            Dim dbyte As Integer = CInt(Val(StringTable.GetString(1423638837) & Mid(dataToDecipher, i, 2)))
            Dim dataXORKey As Integer = kbyte Xor dbyte
            ' Grows the result by one byte per pair, keeping the bytes already written.
            ReDim Preserve dataArray(count)
            dataArray(count) = CByte(dataXORKey)
            count += 1
        Next

        Return dataArray
    End Function

    Private Function Decipher(ByVal dataToDecipher As String) As String
        ' key bytes (placeholder)
        Dim keyArray As Byte() = New Byte() {0, 0, 0, 0, 0, 0, _
            0, 0, 0, 0, 0, 0}
        Dim dataArray As Byte() = Decipher(dataToDecipher, keyArray)
        ' Each deciphered byte becomes one ASCII character.
        Return Encoding.ASCII.GetString(dataArray)
    End Function

    ''' <summary>
    ''' Takes the ciphered key from the first column of the first row and the user from the
    ''' registry. Both outputs are cleared first, and True is returned whenever no exception occurs,
    ''' even if no row or a null column leaves key empty.
    ''' </summary>
    Private Function GetConfigLicenseKey(ByVal connection As Database, ByRef key As String, ByRef user As String) As Boolean
        key = String.Empty
        user = String.Empty
        Try
            Dim selectSQL As String = StringTable.GetString(1423697534)
            Using reader As IDataReader = connection.ExecuteReader(selectSQL)
                If reader.Read() Then
                    'Maybe the database license information has not been installed and the first column value could be null
                    If reader.GetValue(0) IsNot DBNull.Value Then
                        key = Decipher(reader.GetString(0))
                    End If
                End If
            End Using
            user = RegistryHelper.ReadDefaultValue(False)
            Return True
        Catch ex As Exception
            m_pLog.LogMessage(1, StringTable.GetString(1423697464), ex)
        Finally
            ' The connection is closed whatever the outcome, so the caller cannot reuse it after
            ' this call.
            If connection IsNot Nothing Then
                connection.Close()
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same contract as GetConfigLicenseKey, but both values come from one row: column 0 is the
    ''' plain user and column 1 the ciphered key.
    ''' </summary>
    Private Function GetNewerLicense(ByVal connection As Database, ByRef key As String, ByRef user As String) As Boolean
        key = String.Empty
        user = String.Empty
        Try
            Dim selectSQL As String = StringTable.GetString(1423697410)
            Using reader As IDataReader = connection.ExecuteReader(selectSQL)
                If reader.Read() Then
                    If reader.GetValue(0) IsNot DBNull.Value Then
                        user = reader.GetString(0)
                    End If
                    If reader.GetValue(1) IsNot DBNull.Value Then
                        key = Decipher(reader.GetString(1))
                    End If
                End If
            End Using
            Return True
        Catch ex As Exception
            m_pLog.LogMessage(1, StringTable.GetString(1423697374), ex)
        Finally
            If connection IsNot Nothing Then
                connection.Close()
            End If
        End Try
        Return False
    End Function

    'This part of the security system determines if the appropriate license information
    'is in the database.
    Friend Function IsLicenseValid(ByVal connection As Database) As Boolean
        Dim dbKey As String = String.Empty
        Dim dbUser As String = String.Empty
        ' The primary edition reads key and user from the GetNewerLicense query; other editions
        ' read the key from the database and the user from the registry. Either way the connection
        ' is closed afterward.
        Dim useConfig As Boolean = Not RegistryHelper.IsPrimaryEdition()
        If useConfig Then
            GetConfigLicenseKey(connection, dbKey, dbUser)
        Else
            GetNewerLicense(connection, dbKey, dbUser)
        End If
        ' The check fails only when a key was found and differs from the user. An empty key,
        ' including one left by a failed lookup, counts as valid.
        If Not String.IsNullOrEmpty(dbKey) AndAlso Not dbKey.Equals(dbUser) Then
            Return False
        End If
        Return True
    End Function

    Friend Function GetProductTitle() As String
        ' GetRegisteredTitle reuses this format string with the decoded name, so both titles share
        ' one layout.
        Dim res As String = String.Format(StringTable.GetString(1423697319), StringTable.GetString(1423697283))
        Return res
    End Function

    Friend Function GetRegisteredTitle() As String
        Dim res As String = GetProductTitle()
        Try
            ' Falls back to the plain product title when no stored value exists, when decryption
            ' yields nothing, or when any step throws.
            Dim storedValue As String = RegistryHelper.ReadUserTertiaryValue()
            If Not String.IsNullOrEmpty(storedValue) Then
                Dim decoded As String = TextCipher.Decrypt(storedValue, StringTable.GetString(1423697276), StringTable.GetString(1423697261), 2, StringTable.GetString(1423697235), 256)
                If Not String.IsNullOrEmpty(decoded) Then
                    res = String.Format(StringTable.GetString(1423697319), decoded)
                End If
            End If

        Catch ex As Exception
            If m_pLog IsNot Nothing Then
                m_pLog.LogMessage(1, StringTable.GetString(1423697210), ex)
            End If
        End Try
        Return res
    End Function
End Class
