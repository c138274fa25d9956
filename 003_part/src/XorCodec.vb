Friend NotInheritable Class XorCodec


    ''' <summary>
    ''' encrypt the array of the bytes and using a single key
    ''' </summary>
    ''' <param name="toEncrypt">the array of bytes to be encrypted</param>
    ''' <returns>an encrypted array of the given bytes</returns>
    Public Shared Function EncodeBytes(toEncrypt As Byte()) As Byte()
        'Establish number to add or subtract
        Dim previousValue As Integer = UBound(toEncrypt) + 73

        'Container for the results
        Dim result(toEncrypt.GetUpperBound(0)) As Byte

        For i As Integer = 0 To toEncrypt.GetUpperBound(0)
            result(i) = CByte((((toEncrypt(i) - previousValue - (i * 3)) Mod 256) + 256) Mod 256)
            previousValue = result(i)
        Next

        Return result
    End Function

    ''' <summary>
    ''' decrypt a given array of bytes using a singke key
    ''' </summary>
    ''' <param name="toDecrypt">the array of bytes to decrypt</param>
    ''' <returns>the decrypted byte array</returns>
    Public Shared Function DecodeBytes(toDecrypt As Byte()) As Byte()
        Dim result(toDecrypt.GetUpperBound(0)) As Byte
        Dim previousValue As Integer = toDecrypt.GetUpperBound(0) + 73

        For i As Integer = 0 To CInt(UBound(toDecrypt))
            result(i) = CByte(((toDecrypt(i) + previousValue) + (i * 3)) Mod 256)
            previousValue = toDecrypt(i)
        Next

        Return result
    End Function

    ''' <summary>
    ''' decrypt a string using a specific key
    ''' </summary>
    ''' <param name="toDecrypt">the string to decrypt</param>
    ''' <returns>the decrypted string</returns>
    Public Shared Function DecodeHexText(toDecrypt As String) As String
        Dim key(11) As Byte
        key(0) = Asc("P")
        key(1) = Asc("L")
        key(2) = Asc("A")
        key(3) = Asc("C")
        key(4) = Asc("E")
        key(5) = Asc("H")
        key(6) = Asc("O")
        key(7) = Asc("L")
        key(8) = Asc("D")
        key(9) = Asc("E")
        key(10) = Asc("R")
        key(11) = Asc("S")

        Dim decrypted() As Byte = DecodeHexToBytes(toDecrypt, key)
        Dim result As String = System.Text.Encoding.ASCII.GetString(decrypted)

        Return result
    End Function

    ''' <summary>
    ''' decrypt an encrypted string
    ''' </summary>
    ''' <param name="toDecrypt">the string to decrypt</param>
    ''' <param name="Key">bytes array used as simplified keys</param>
    ''' <returns>decrypted bytes</returns>
    Public Shared Function DecodeHexToBytes(toDecrypt As String, key As Byte()) As Byte()
        Dim result As Byte() = New Byte() {}
        If Not TextHelper.IsHexString(toDecrypt) Then
            Return result
        End If

        ' Define variables
        Dim keyPos As Integer = 0
        Dim keyValue As Integer
        Dim strPos As Integer
        Dim strValue As Integer
        Dim valueValue As Integer

        ' Do for all of the encrypted string characters
        For strPos = 1 To toDecrypt.Length Step 2
            ' Get the next value for the key
            keyValue = key(keyPos)

            ' Increment the key counter
            keyPos += 1

            ' Check if not past last key char
            If keyPos > UBound(key) Then
                keyPos = 0
            End If

            ' Convert the numeric representation of the ASCII hex char
            ' to an actual ASCII value in the range of 0..255
            strValue = Val("&H" & Mid(toDecrypt, strPos, 2))

            ' Decrypt the value by using the Xor operator
            valueValue = (keyValue Xor strValue)

            ' Store the value to resultant array
            ReDim Preserve result(strPos \ 2)
            result(strPos \ 2) = CByte(valueValue)
        Next
        Return result
    End Function

    ''' <summary>
    ''' decrypt an array of bytes with a simplified key
    ''' </summary>
    ''' <param name="toDecrypt">bytes to decrypt</param>
    ''' <param name="key">bytes array used as simplified keys</param>
    ''' <returns>decrypted string</returns>
    Public Shared Function XorToHexText(toDecrypt As Byte(), key As Byte()) As String
        Dim result As Byte() = New Byte() {0}
        Dim keyPos As Integer = 0
        Dim keyValue As Integer
        Dim strPos As Integer
        Dim strValue As Integer
        Dim valueValue As Integer

        ' Do for all of the encrypted string characters
        For strPos = 0 To UBound(toDecrypt)
            ' Get the next value for the key
            keyValue = key(keyPos)

            ' Increment the key counter
            keyPos += 1

            ' Check if not past last key char
            If keyPos > UBound(key) Then
                keyPos = 0
            End If

            ' Get the decrypted string
            strValue = toDecrypt(strPos)

            ' Decrypt the value by using the Xor operator
            valueValue = (keyValue Xor strValue)

            ' Store the value to resultant array
            ReDim Preserve result(strPos)
            result(strPos) = CByte(valueValue)
        Next

        Return ToHexString(result)
    End Function

    ''' <summary>
    ''' convert an array of bytes in its hex rappresentation, used by tracing functions 
    ''' </summary>
    ''' <param name="bytesArray">bytes to convert</param>
    ''' <returns>string containing hex bytes</returns>
    Public Shared Function ToHexString(bytesArray As Byte()) As String
        Dim values As String = String.Empty
        Dim Result As String

        For i As Integer = 0 To UBound(bytesArray)
            ' Convert the byte in Hex number
            Result = IIf(bytesArray(i) < 16, ("0" + Hex(bytesArray(i))).ToString, Hex(bytesArray(i))).ToString
            values &= Result
        Next

        Return values
    End Function

End Class
