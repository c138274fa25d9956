''' <summary>
''' Collects static conversion helpers and a nested command-line parser. The path, file-name, date
''' and id methods forward to FilePathUtil, DateHelper and TextSystemHelpers, while ToInt and ToText
''' turn any object into a value without throwing. CommandLine turns either a ready token list or
''' one raw text into tokens, passes both through ParseArguments, and keeps the raw text so ToString
''' can return it unchanged.
''' </summary>
Public NotInheritable Class ValueConverter

    Public Shared Function ResolveText(ByVal path As String, ByVal flag As Boolean) As String
        Return FilePathUtil.MakeUniqueFilePath(path, flag)
    End Function

    Public Shared Function ResolveText(ByVal path As String) As String
        Return ResolveText(path, False)
    End Function

    Public Shared Function NormalizeText(ByVal path As String) As String
        Return FilePathUtil.GetUniqueDirectoryPath(path)
    End Function

    Public Shared Function EncodeText(ByVal fileName As String) As String
        Return FilePathUtil.SanitizeFileName(fileName)
    End Function

    Public Shared Function IsEnabled(ByVal path As String) As Boolean
        Return FilePathUtil.TryDeleteFile(path)
    End Function

    Public Shared Function ResolveText(ByVal folder As String, ByVal name As String, ByVal extension As String) As String
        Return FilePathUtil.BuildTimestampedPath(folder, name, extension)
    End Function

    Public Shared Function ParseDate(ByVal text As String) As DateTime
        Return DateHelper.ParseDate(text)
    End Function

    ''' <summary>
    ''' Null, non-integer text and out-of-range numbers all give 0: "42" gives 42, while "3.5" and
    ''' "3000000000" fail Integer.TryParse and give 0.
    ''' </summary>
    Public Shared Function ToInt(ByVal value As Object) As Integer
        Try
            Dim result As Integer = 0
            If value IsNot Nothing AndAlso Integer.TryParse(value.ToString(), result) Then
                Return result
            End If
        Catch ex As Exception
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Null, or a ToString that throws, gives an empty string rather than an exception.
    ''' </summary>
    Public Shared Function ToText(ByVal value As Object) As String
        Try
            If value IsNot Nothing Then
                Return value.ToString()
            End If
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    Public Shared Function GetCurrentId() As String
        Return TextSystemHelpers.GetMachineFingerprint()
    End Function

    Partial Public NotInheritable Class CommandLine
        Protected _arguments As List(Of String)
        Protected _switches As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        ''' <summary>
        ''' Holds the text given to the string constructor and stays empty for the list constructor;
        ''' ToString prefers it when set.
        ''' </summary>
        Private _rawText As String

        Public Sub New(ByVal args As List(Of String))
            _rawText = String.Empty
            ParseArguments(args)
        End Sub

        ''' <summary>
        ''' Splits on spaces and tabs outside quotes; a single or double quote opens a run that only
        ''' the same character closes, and closing adds the run as a token even if it is empty. For
        ''' -x 'a b' the tokens are -x and a b.
        ''' </summary>
        Public Sub New(ByVal text As String)
            Dim parts As New List(Of String)()
            Dim current As String = String.Empty
            _rawText = text
            Dim chars As Char() = text.ToCharArray()
            Dim index As Integer
            Dim ch As Char
            Dim inQuotes As Boolean
            Dim quoteChar As Char
            For index = 0 To chars.Length - 1
                ch = chars(index)
                If (ch.Equals("'"c) Or ch.Equals(""""c)) And Not inQuotes Then
                    quoteChar = ch
                    inQuotes = True
                ElseIf inQuotes Then
                    If ch.Equals(quoteChar) Then
                        parts.Add(current)
                        current = String.Empty
                        inQuotes = False
                    Else
                        current &= ch
                    End If
                ElseIf ch.Equals(" "c) Or ch.Equals(ControlChars.Tab) Then
                    parts.Add(current)
                    current = String.Empty
                Else
                    current &= ch
                End If
            Next
            ' An unclosed quote puts the quote character back in front of the remaining text and
            ' splits it on a fixed separator, dropping empty pieces, instead of keeping it as one
            ' quoted token.
            If inQuotes Then
                parts.AddRange(String.Concat(quoteChar.ToString(), current).Split(New String() {StringTable.GetString(1423652405)}, StringSplitOptions.RemoveEmptyEntries))
            ElseIf current.Length > 0 Then
                parts.Add(current)
            End If
            ParseArguments(parts)
        End Sub

        ''' <summary>
        ''' Returns the raw text when there is one, otherwise rebuilds it by joining _arguments with
        ''' a fixed separator; any exception, such as _arguments being Nothing, yields an empty
        ''' string.
        ''' </summary>
        Public Overrides Function ToString() As String
            Try
                If Not String.IsNullOrEmpty(_rawText) Then
                    Return _rawText
                End If
                If _arguments.Count > 0 Then
                    Return String.Join(StringTable.GetString(1423652405), _arguments.ToArray())
                End If
                Return String.Empty
            Catch ex As Exception
            End Try
            Return String.Empty
        End Function
    End Class

End Class
