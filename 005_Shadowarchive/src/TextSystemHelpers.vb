''' <summary>
''' Shared, stateless helpers: HTML-encoding text line by line, splitting search input into terms
''' with quoted phrases kept whole, parsing numbers that use either comma or dot as the decimal
''' mark, adding and removing surrounding quotes, hex and MD5 conversions, and reading identity
''' values of the current Windows user and session. Methods need no setup and no particular call
''' order. Only a few depend on each other: GetMachineFingerprint hashes the results of GetSessionId
''' and GetUserSid, and SplitArguments and TrimQuotes write to AppContext.Logger.
''' </summary>
Friend NotInheritable Class TextSystemHelpers

    Public Shared Function ContainsIgnoreCase(ByVal text As String, ByVal value As String) As Boolean
        ' The comparison is ordinal and so does not depend on culture; an empty value is found at
        ' index 0, so it yields True.
        Return (text.IndexOf(value, System.StringComparison.OrdinalIgnoreCase) <> -1)
    End Function

    Public Shared Function HtmlEncode(ByVal text As String) As String
        Dim builder As New System.Text.StringBuilder(text.Length + System.Convert.ToInt32(text.Length * 0.1))

        ' Because of multiline issues, convert text to HTML in individual lines.
        Dim reader As New System.IO.StringReader(text)
        Dim writer As New System.IO.StringWriter()
        ' Every line, including the last, ends with "<BR/>" plus a newline, and ReadLine accepts
        ' CR, LF or CRLF endings; empty text yields an empty string.
        While reader.Peek() > -1
            Dim line As String = reader.ReadLine()
            ' Resetting previous for each line means a space at the start of a line is written as
            ' a plain space.
            Dim previous As Char = Convert.ToChar(0)
            Dim current As Char
            For Each cch As Char In line
                current = Convert.ToChar(cch)
                Select Case Convert.ToInt32(current)
                    Case 38 '&
                        writer.Write("&amp;")
                    Case 60 '<
                        writer.Write("&lt;")
                    Case 62 '>
                        writer.Write("&gt;")
                    Case 32 ' space
                        ' Only the second and later spaces in a run become &nbsp;, so "a   b"
                        ' gives "a &nbsp;&nbsp;b" and stays breakable.
                        If previous.Equals(Convert.ToChar(32)) Then
                            writer.Write("&nbsp;")
                        Else
                            writer.Write(current)
                        End If
                    Case 34 '"
                        writer.Write("&quot;")
                    Case Else
                        ' Printable ASCII passes through, and anything else becomes a numeric
                        ' reference, such as "&#233;" for é.
                        If current > " "c And current <= "~"c Then
                            writer.Write(current)
                        Else
                            writer.Write("&#" & AscW(current).ToString(System.Globalization.NumberFormatInfo.InvariantInfo) & ";")
                        End If
                End Select
                ' The raw character is kept, not the written entity, so a run of spaces is still
                ' detected after the first one.
                previous = current
            Next cch
            writer.WriteLine("<BR/>")
        End While
        Return writer.GetStringBuilder().ToString()
    End Function

    ''' <summary>
    ''' Splits a search string into its terms; quoted phrases stay together.
    ''' </summary>
    Public Shared Function SplitArguments(ByVal text As String) As String()
        Dim count As Integer = 0
        Dim parts() As String = New String(-1) {}
        Dim inQuotes As Boolean = False
        Dim term As String = String.Empty
        Dim lastIndex, index As Integer
        For index = 0 To text.Length - 1
            ' The last character forces a flush, so a final term needs no trailing space; for
            ' example, foo "a b" c gives foo, a b and c.
            Dim flush As Boolean = (index = text.Length - 1)
            Dim ch As Char = text(index)
            ' A quote both toggles the mode and flushes, so ab"cd" splits into ab and cd. An
            ' unclosed quote gathers the rest of the text as one term.
            If ch = """"c Then
                flush = True
                inQuotes = Not inQuotes
            ElseIf inQuotes Then
                term += ch
            ElseIf ch = " "c Then
                flush = True
            Else
                term += ch
            End If
            ' Blank terms are dropped, so repeated spaces or "" add nothing, and empty text
            ' returns an empty array.
            If flush And term.Trim().Length > 0 Then
                ReDim Preserve parts(count)
                parts(count) = term.Trim()
                count += 1
                term = String.Empty
            End If
        Next index
        AppContext.Logger.LogMessage(2, "Search Terms: ""{0}"" [{1}]", text, String.Join(", ", parts))
        Return parts
    End Function

    Public Shared Function ParseDecimal(ByVal text As String) As Double
        ' The last comma or dot counts as the decimal mark and earlier ones are dropped as
        ' grouping: "1.234,5" gives whole "1234", fraction "5", 1234.5.
        Dim separatorIndex As Integer = text.LastIndexOfAny(New Char() {","c, "."c})
        If separatorIndex > 0 Then
            Dim wholePart As String = text.Substring(0, separatorIndex).Replace(".", String.Empty).Replace(",", String.Empty)
            Dim fractionPart As String = text.Substring(separatorIndex + 1)
            ' The fraction is scaled by its digit count and takes the sign of the whole part:
            ' "-2,05" gives -2 + -1 * 5/100 = -2.05.
            Return (Convert.ToDouble(wholePart) + If(wholePart.Trim().StartsWith("-"), -1, 1) * (Convert.ToDouble(fractionPart) / 10 ^ fractionPart.Length))
        Else
            Return Convert.ToDouble(text)
        End If
    End Function

    Public Shared Function QuoteValue(ByVal value As Object) As String
        ' Quotes inside the value stay as they are; TrimQuotes removes one quote from each end.
        Return ControlChars.Quote & value.ToString & ControlChars.Quote
    End Function

    Public Shared Function TrimQuotes(ByVal text As String) As String
        Try
            ' Each end loses at most one quote; a lone quote becomes an empty string. Null input
            ' throws inside the Try, is logged, and returns Nothing.
            If text.StartsWith(ControlChars.Quote) Then text = text.Substring(1)
            If text.EndsWith(ControlChars.Quote) Then text = text.Substring(0, text.Length - 1)
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, "Unquote error {0}", ex.ToString)
        End Try
        Return text
    End Function

    Public Shared Sub SetFormTopMost(ByVal form As System.Windows.Forms.Form)
        ' The form's current bounds are passed, so its position and size stay the same.
        NativeWindow.SetWindowPos(form.Handle, New System.IntPtr(-1L), form.Left, form.Top, form.Width, form.Height, 96)
    End Sub

    Public Shared Function ToHexString(ByVal bytes() As Byte) As String
        Dim builder As New System.Text.StringBuilder
        For index As Integer = 0 To bytes.Length - 1
            ' Each byte becomes two lowercase digits, so {255, 1} gives "ff01".
            builder.Append(bytes(index).ToString("x2"))
        Next
        Return builder.ToString()
    End Function

    Public Shared Function ComputeFileMd5(ByVal path As String) As Byte()
        ' The file is opened read-only, and other readers may keep it open.
        Using stream As New System.IO.FileStream(path, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
            Using md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
                Dim hash As Byte() = md5.ComputeHash(stream)
                stream.Close()
                ' Hash holds the 16-byte digest that ComputeHash just set.
                Return md5.Hash
            End Using
        End Using
    End Function

#Region "Environment Utils"

    Public Shared Function GetMachineName() As String
        Return Environment.MachineName
    End Function

    Public Shared Function GetSessionId() As Integer
        Return System.Diagnostics.Process.GetCurrentProcess().SessionId
    End Function

    Public Shared Function GetUserSid() As String
        Return System.Security.Principal.WindowsIdentity.GetCurrent().User.ToString()
    End Function

    Public Shared Function GetUserName() As String
        Return System.Security.Principal.WindowsIdentity.GetCurrent.Name
    End Function

    Public Shared Function GetMachineFingerprint() As String
        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
        ' The input is the session id and the user SID, such as "1-S-1-5-...", so the value
        ' changes with the logon session and does not change with the machine.
        Dim hash As Byte() = md5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(GetSessionId() & "-" & GetUserSid()))
        Return CipherUtil.ToHexString(hash)
    End Function

    Public Shared Function IsHexString(ByVal text As String) As Boolean
        Try
            ' Empty input, and null input caught below, both return False; otherwise each
            ' upper-cased character must occur in the StringTable entry.
            If text.Length > 0 Then
                text = text.ToUpper
                For Each c As Char In text
                    If Not StringTable.GetString(1423698275).Contains(CStr(c)) Then Return False
                Next
                Return True
            End If
        Catch
        End Try
        Return False
    End Function

#End Region

End Class
