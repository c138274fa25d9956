Imports System.Text
Imports System.Security.Cryptography

Namespace Utils
    ''' <summary>
    ''' Encryption<br/>
    ''' Encryption class.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class Encryption

        ''' <summary>
        ''' DecryptA undoes EncryptA. The running key starts at 73 plus the upper bound, and after
        ''' each byte it becomes the decoded byte, which is the plain byte EncryptA fed forward.
        ''' Adding 256 before the second Mod keeps the result in 0..255, because VB's Mod keeps the
        ''' sign of the dividend. For example, {84, 33} starts with key 74: 84-74-0=10, then with
        ''' key 10, 33-10-3=20, giving {10, 20}.
        ''' </summary>
        Public Shared Function DecryptA(ByVal btA() As Byte) As Byte()
            Dim btTmp() As Byte
            Dim bt() As Byte
            Dim KeyB As Integer = 73 + UBound(btA)

            ReDim btTmp(btA.GetUpperBound(0))
            For ix = 0 To btA.GetUpperBound(0)
                btTmp(ix) = Convert.ToByte(((((btA(ix) - KeyB) - (ix * 3)) Mod 256) + 256) Mod 256)
                KeyB = btTmp(ix)
            Next ix
            bt = btTmp
            Return bt
        End Function

        ''' <summary>
        ''' Each output byte depends on the previous plain byte, so input must be decrypted whole
        ''' and in order from index 0. For {10, 20} the key starts at 74: (10+74+0) Mod 256=84, then
        ''' key 10 gives 20+10+3=33. An empty array has upper bound -1, so the loop never runs and
        ''' an empty array is returned.
        ''' </summary>
        Public Shared Function EncryptA(ByVal btA() As Byte) As Byte()
            Dim btTmp() As Byte

            ReDim btTmp(btA.GetUpperBound(0))
            Dim KeyB As Integer = 73 + btA.GetUpperBound(0)
            For ix = 0 To UBound(btA)
                btTmp(ix) = Convert.ToByte((btA(ix) + KeyB + (ix * 3)) Mod 256)
                KeyB = btA(ix)
            Next ix
            Return btTmp
        End Function

        ''' <summary>
        ''' The fixed key array is passed to DecryptB, and the bytes are read back as ASCII, so
        ''' bytes above 127 do not come back as their original characters.
        ''' </summary>
        Public Shared Function DecryptBWithDefaultPassword(ByVal sHex As String) As String
            Dim btPwd() As Byte = {0, 0, 0, 0, 0, 0, 0, _
                                    0, 0, 0, 0, 0}
            Dim btData As Byte()
            Dim sTmp As String

            btData = DecryptB(sHex, btPwd)
            sTmp = System.Text.ASCIIEncoding.ASCII.GetString(btData)
            DecryptBWithDefaultPassword = sTmp
        End Function

        ''' <summary>
        ''' Reads the hex string two characters at a time and XORs each byte with the password,
        ''' cycled from its first byte. With the 1-based ix, ix\2 maps ix=1,3,5 to indexes 0,1,2.
        ''' When the text is odd-length, the final pair is a single digit.
        ''' </summary>
        Public Shared Function DecryptB(ByVal sHex As String, ByVal btPwd() As Byte) As Byte()
            Dim btRes() As Byte = {}
            If Not TextHelper.HasValue(sHex) Then Return btRes

            Dim nDataIdx As Integer = 0
            Dim nTmp As Integer
            Dim nTmpC As Integer
            Dim nTmpD As Integer
            For ix As Integer = 1 To sHex.Length Step 2
                nTmpC = btPwd(nDataIdx)
                nDataIdx += 1
                ' Wraps the key index so the key repeats: a 3-byte password is used as bytes
                ' 0,1,2,0,1,2 and so on.
                If nDataIdx > UBound(btPwd) Then nDataIdx = 0
                nTmp = CInt(Val("&H" & Mid$(sHex, ix, 2)))
                nTmpD = CInt(nTmpC Xor nTmp)
                ' The result grows by one element per pair, keeping the bytes already written.
                ReDim Preserve btRes(ix \ 2)
                btRes(ix \ 2) = CByte(nTmpD)
            Next ix
            Return btRes
        End Function

        ''' <summary>
        ''' Uses the same key cycling as DecryptB and then hex-encodes the result through ByteH, so
        ''' DecryptB(EncryptB(d, p), p) gives back d. With empty data the loop does not run, and the
        ''' one-element btRes is encoded as "00".
        ''' </summary>
        Public Shared Function EncryptB(ByVal btData() As Byte, ByVal btPwd() As Byte) As String
            Dim btRes(0) As Byte
            Dim nDataIdx As Integer = 0
            Dim nTmpC As Integer
            Dim nTmp As Integer
            Dim nTmpD As Integer
            For ix As Integer = 0 To UBound(btData)
                nTmpC = btPwd(nDataIdx)
                nDataIdx += 1
                If nDataIdx > UBound(btPwd) Then nDataIdx = 0
                nTmp = btData(ix)
                nTmpD = CInt(nTmpC Xor nTmp)
                ReDim Preserve btRes(ix)
                btRes(ix) = CByte(nTmpD)
            Next ix
            Dim sRes As String = ByteH(btRes)
            Return sRes
        End Function


        ''' <summary>
        ''' "{0:X}" gives one or two uppercase hex digits, so PadLeft keeps every byte at two
        ''' characters. For example, 10 becomes "A" and then "0A", which keeps DecryptB's
        ''' two-character stepping aligned.
        ''' </summary>
        Public Shared Function ByteH(ByVal btA() As Byte) As String
            Dim s As String = String.Empty
            For ix = 0 To btA.Length - 1
                s &= String.Format("{0:X}", btA(ix)).PadLeft(2, "0"c)
            Next ix
            Return s
        End Function

    End Class
End Namespace
