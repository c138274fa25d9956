''' <summary>
''' Gathers shared string, formatting and small system helpers. The text helpers cover
''' case-insensitive search, HTML encoding line by line, splitting a command line into arguments
''' with double-quote grouping, and parsing numbers that accept either ',' or '.' as the decimal
''' mark. Other members hash a file with MD5 and write bytes as hex, check hex strings, wrap values
''' in single or double quotes, read the machine name, hand out one id per process and move a form
''' to the top through ShellNative.SetWindowPos. Several members only forward to another, such as
''' ParseDouble(text) to ParseDecimal.
''' </summary>
Friend NotInheritable Class TextHelper

    Public Shared Function ContainsIgnoreCase(ByVal text As String, ByVal value As String) As Boolean

        ' An empty value counts as found, since IndexOf returns 0 for it; a null text throws.
        Return (text.IndexOf(value, StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

    Public Shared Function HtmlEncode(ByVal text As String) As String

        Dim builder As New System.Text.StringBuilder(text.Length + Convert.ToInt32(text.Length * 0.1))
        Dim reader As System.IO.StringReader = New System.IO.StringReader(text)
        Dim writer As System.IO.StringWriter = New System.IO.StringWriter

        ' Each line read gets "<br />" and a newline, so "a" and "b" on two lines give "a<br />"
        ' and "b<br />" on two lines; empty text gives an empty string, and one trailing line
        ' break adds no extra "<br />".
        While reader.Peek > -1

            Dim line As String = reader.ReadLine

            'Initially set the last character to Nothing
            Dim lastChar As Char = Nothing

            Dim ch As Char
            For Each ch In line

                'Convert the current character into it's unicode ASCII value
                Select Case Convert.ToInt32(ch)

                    Case 38 ' &
                        writer.Write("&amp;")

                    Case 60 ' <
                        writer.Write("&lt;")

                    Case 62 ' >
                        writer.Write("&gt;")

                    ' Only the second and later spaces of a run become &nbsp;, e.g. "a   b" gives
                    ' "a &nbsp;&nbsp;b". lastChar starts fresh on each line.
                    Case 32 ' " "
                        If lastChar.Equals(" "c) Then
                            writer.Write("&nbsp;")
                        Else : writer.Write(ch)
                        End If

                    Case 34 ' "
                        writer.Write("&quot;")

                    Case 33 To 126 ' Other readable chars
                        writer.Write(ch)

                    ' Tabs, control characters and non-ASCII characters become numeric references,
                    ' e.g. a tab is "&#9;" and "é" is "&#233;".
                    Case Else ' Character isn't readable, make it into a unicode value
                        writer.Write("&#" & AscW(ch).ToString(Globalization.NumberFormatInfo.InvariantInfo) & ";")

                End Select

                lastChar = ch
            Next

            writer.WriteLine("<br />")
        End While

        Return writer.GetStringBuilder.ToString

    End Function

    ''' <summary>
    ''' Spaces outside quotes and every double quote end a token; tokens are trimmed and empty ones
    ''' dropped. For example copy "a b" c gives {copy, a b, c}, and ab"cd" gives {ab, cd}. The last
    ''' character also ends a token, so the text after an unclosed quote is still returned.
    ''' </summary>
    Public Shared Function SplitArguments(ByVal text As String) As String()
        Dim count As Integer = 0
        Dim parts() As String = New String() {}
        Dim inQuotes As Boolean = False
        Dim current As String = String.Empty

        For i As Integer = 0 To text.Length - 1
            Dim isEnd As Boolean = (i = text.Length - 1)
            Select Case text(i)
                Case """"c
                    isEnd = True
                    inQuotes = Not inQuotes
                Case Else
                    If inQuotes Then
                        current += text(i)
                    Else
                        Select Case text(i)
                            Case " "c
                                isEnd = True
                            Case Else
                                current += text(i)
                        End Select
                    End If
            End Select
            If isEnd And current.Trim.Length > 0 Then
                ' The array grows by one slot for each token.
                ReDim Preserve parts(count)
                parts(count) = current.Trim
                count = count + 1
                current = String.Empty
            End If
        Next
        Return parts
    End Function

    Public Shared Function ParseDecimal(ByVal text As String) As Double
        Dim source As String = text
        ' The last ',' or '.' is taken as the decimal mark whatever the culture, e.g. "1.234,5"
        ' splits at the comma into "1.234" and "5".
        Dim separatorIndex As Integer = source.LastIndexOfAny(New Char(1) {","c, "."c})
        If separatorIndex > 0 Then
            ' Whatever MainForm reports as thousands and decimal separators is removed from the
            ' whole-number part before it is converted.
            Dim integerPart As String = text.Substring(0, separatorIndex).Replace(MainForm.GetThousendSeparator, String.Empty).Replace(MainForm.GetDecimalSeparator, String.Empty)
            Dim fractionPart As String = text.Substring(separatorIndex + 1)
            Dim integerValue As Double = Convert.ToDouble(integerPart)
            ' The fraction digits are scaled by their count, e.g. "05" gives 5 / 100 = 0.05.
            Dim fractionValue As Double = Convert.ToDouble(fractionPart) / Math.Pow(10, fractionPart.Length)
            ' The sign is read from the text, not from the value, so "-0.5" gives 0 - 0.5 = -0.5
            ' instead of +0.5, and "-2.5" gives -2 - 0.5 = -2.5.
            If integerPart.TrimStart.StartsWith("-") Then
                Return integerValue - fractionValue
            End If
            Return integerValue + fractionValue
        Else
            Return Convert.ToDouble(text)
        End If
    End Function

    Public Shared Function Quote(ByVal value As Object) As String
        Return "'" & value.ToString & "'"
    End Function

    ''' <summary>
    ''' Removes at most one single quote from each end, so "'a'" gives "a", "''x''" gives "'x'" and
    ''' a lone "'" becomes empty. Any exception, such as from a null text, is swallowed and the text
    ''' is returned as it was.
    ''' </summary>
    Public Shared Function TrimQuotes(ByVal text As String) As String
        Try
            If text.StartsWith("'") Then
                text = text.Substring(1)
            End If
            If text.EndsWith("'") Then
                text = text.Substring(0, text.Length - 1)
            End If
        Catch ex As Exception

        End Try
        Return text
    End Function

    Public Shared Sub SetTopMost(ByVal form As System.Windows.Forms.Form)
        ' Reading Handle creates the window handle if the form has none yet.
        Dim handle As IntPtr = form.Handle
        ' An insert-after handle of -1 puts the window in the topmost band, while the current
        ' position and size are passed through unchanged.
        Dim insertAfter As IntPtr = New IntPtr(-1)
        ShellNative.SetWindowPos(handle, insertAfter, form.Left, form.Top, form.Width, form.Height, 96)
    End Sub

    Public Shared Function ToHexString(ByVal data As Byte()) As String
        Dim builder As New System.Text.StringBuilder
        For index As Integer = 0 To data.Length - 1
            ' Two lowercase hex digits per byte, e.g. {255, 1} gives "ff01"; an empty array gives
            ' an empty string.
            builder.Append(data(index).ToString("x2"))
        Next
        Return builder.ToString()
    End Function

    Public Shared Function ComputeFileMd5(ByVal path As String) As Byte()
        ' FileShare.Read lets other readers open the file while it is being hashed.
        Using stream As New System.IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Using md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
                Dim hash As Byte() = md5.ComputeHash(stream)
                stream.Close()
                ' Hash holds the 16-byte result of the ComputeHash call above.
                Return md5.Hash
            End Using
        End Using
    End Function

    Public Shared Function GetMachineName() As String
        Return System.Environment.MachineName
    End Function

    Public Shared Function IsHexString(ByVal text As String) As Boolean
        Try
            'Der String muss mindestens ein Zeichen lang sein
            If text.Length > 0 Then
                ' Upper-casing lets "ff" pass; empty text falls through to False, and null text
                ' reaches False through the swallowed exception.
                text = text.ToUpper
                For Each ch As Char In text
                    'Alle Zeichen != A-F,0-9 --> Kein HEX String
                    If Not "0123456789ABCDEF".Contains(ch) Then
                        Return False
                    End If
                Next
                'OK, HEX String 
                Return True
            End If
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The number in text, read as ParseDecimal reads it.
    ''' </summary>
    Public Shared Function ParseDouble(ByVal text As String) As Double
        Return ParseDecimal(text)
    End Function

    ''' <summary>
    ''' Created once when the class is first used, as 32 hex digits with no dashes ("N" format), so
    ''' every caller in the process gets the same string.
    ''' </summary>
    Private Shared ReadOnly processSessionId As String = Guid.NewGuid().ToString("N")

    ''' <summary>
    ''' One id for the whole process, the same for every task that asks for it.
    ''' </summary>
    Public Shared Function ParseDouble() As String
        Return processSessionId
    End Function

    Public Shared Function ContainsText(ByVal text As String, ByVal value As String) As Boolean
        Return ContainsIgnoreCase(text, value)
    End Function

    Public Shared Function HasValue(ByVal text As String) As Boolean
        ' Only null and "" count as having no value; " " has one.
        Return Not String.IsNullOrEmpty(text)
    End Function

    Public Shared Function GetMachineId() As String
        Return GetMachineName()
    End Function

    ''' <summary>
    ''' A phrase as the full-text (FTS3) syntax writes it: in double quotes.
    ''' </summary>
    Public Shared Function FromFts3Syntax(ByVal phrase As String) As String
        Return ControlChars.Quote & phrase & ControlChars.Quote
    End Function

End Class
