Namespace Utils
    ''' <summary>
    ''' Helpers<br/>
    ''' Contains general purpose functions
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class Helpers

        ''' <summary>
        ''' Generates unique file name from the source one
        ''' </summary>
        ''' <param name="sFileName">Source file name</param>
        ''' <param name="bIncreaseExistingPostFix">Settings it to true or false depending 
        ''' on if you want to increase the file name if it already exists 
        ''' (e.g. file.ext => file (1).ext => file (2).ext)</param>
        ''' <returns>Unique file name</returns>
        Public Shared Function UniqueFileName(ByVal sFileName As String, ByVal bIncreaseExistingPostFix As Boolean) As String
            Return PathUtil.GetUniqueFilePath(sFileName, bIncreaseExistingPostFix)
        End Function

        Public Shared Function UniqueFileName(ByVal sFileName As String) As String
            Return UniqueFileName(sFileName, False)
        End Function

        Public Shared Function UniqueDirectoryName(ByVal sDirectoryName As String) As String
            Return PathUtil.GetUniqueDirectoryPath(sDirectoryName)
        End Function

        Public Shared Function ValidateFileName(ByVal sFileName As String) As String
            Return PathUtil.SanitizeFileName(sFileName)
        End Function

        ''' <summary>
        ''' Trying to delete one file
        ''' </summary>
        ''' <param name="sFileName">File to delete</param>
        ''' <returns>True, if file is deleted, False - otherwise</returns>
        Public Shared Function TryDelete(ByVal sFileName As String) As Boolean
            Return PathUtil.TryDeleteFile(sFileName)
        End Function

        Public Shared Function GetTempFileName(ByVal sDirectoryName As String, ByVal sPrefix As String, ByVal sPostfix As String) As String
            Return PathUtil.CreateTimestampedFilePath(sDirectoryName, sPrefix, sPostfix)
        End Function

        ''' <summary>
        ''' Converts date srtored using ISO specifications to Date (use it to convert the date sored using
        ''' Date.ToString("yyyy-MM-dd HH:mm:ss") calla to Date.Parse - for invariant culture it'll throw 
        ''' an exception) 
        ''' </summary>
        ''' <returns>Date</returns>
        ''' <remarks>
        ''' It does not use Date.Parse function, suitable if the date is stored in the ISO format but not 
        ''' in the invariant culture
        ''' </remarks>
        Public Shared Function IsoDateToDate(ByVal sIsoDate As String) As Date
            Return ValueChecker.IsoDateToDate(sIsoDate)
        End Function

        ''' <summary>
        ''' Converts any object to integer
        ''' </summary>
        ''' <param name="value">Object to convert</param>
        ''' <returns>Returns int</returns>
        ''' <remarks>Values that are not whole numbers convert to 0</remarks>
        Public Shared Function SafeToInt(ByVal value As Object) As Integer
            Try
                Dim res As Integer = 0
                If value IsNot Nothing AndAlso Integer.TryParse(value.ToString, res) Then Return res
            Catch
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Converts any object to string
        ''' </summary>
        ''' <param name="value">Object which needs converting</param>
        ''' <returns>String rep of the object</returns>
        Public Shared Function EStr(ByVal value As Object) As String
            Try
                If value IsNot Nothing Then Return value.ToString
            Catch
            End Try
            Return String.Empty
        End Function

        ''' <summary>
        ''' Method that allows the sharing of a single session id among tasks originating from the same web page being loaded
        ''' </summary>
        ''' <returns>String contains a session id</returns>
        Public Shared Function GetSessionId() As String
            Return TextHelper.ParseDouble()
        End Function

        Public Class CommandLine

            Protected m_args As List(Of String)
            Protected m_parameters As New Dictionary(Of String, String)

            Private m_originalArgs As String = String.Empty

            Public Sub New(ByVal commandLineArgs As List(Of String))
                setValues(commandLineArgs)
            End Sub

            Public Sub New(ByVal sCommandLine As String)
                Dim args As New List(Of String)
                Dim currArg As String = String.Empty
                Dim quoteChar As Char

                m_originalArgs = sCommandLine

                Dim characters() As Char = sCommandLine.ToCharArray()

                Dim inQuotes As Boolean = False

                For Each character As Char In characters
                    If (character.Equals("'"c) Or character.Equals(""""c)) And Not inQuotes Then
                        quoteChar = character
                        inQuotes = True
                    ElseIf inQuotes Then
                        If character.Equals(quoteChar) Then
                            args.Add(currArg)
                            currArg = String.Empty
                            inQuotes = False
                        Else
                            currArg &= character
                        End If
                    ElseIf character.Equals(" "c) Or character.Equals(ControlChars.Tab) Then
                        If currArg.Length > 0 Then args.Add(currArg)
                        currArg = String.Empty
                    Else
                        currArg &= character
                    End If
                Next

                If inQuotes Then
                    args.AddRange((quoteChar.ToString() & currArg).Split(New String() {StringResources.DecodeString(1342540520)}, StringSplitOptions.RemoveEmptyEntries))
                ElseIf currArg.Length > 0 Then
                    args.Add(currArg)
                End If

                setValues(args)
            End Sub

            Public ReadOnly Property Values() As List(Of String)
                Get
                    Return m_args
                End Get
            End Property

            Public Overridable Function HasArgument(ByVal sArgument As String) As Boolean
                If Not sArgument.StartsWith(StringResources.DecodeString(1342540214)) Then sArgument = StringResources.DecodeString(1342540214) & sArgument

                For Each item As String In m_args
                    If item.Equals(sArgument) Then Return True
                Next

                Return False
            End Function

            Public Overridable Function GetParameter(ByVal sArgument As String) As String
                If Not sArgument.StartsWith(StringResources.DecodeString(1342540214)) Then sArgument = StringResources.DecodeString(1342540214) & sArgument

                For ix As Integer = 0 To m_args.Count - 1
                    If m_args(ix).Equals(sArgument) Then
                        If ix < m_args.Count - 1 Then
                            Return m_args(ix + 1)
                        Else    ' value not determined, so return empty string:
                            Return String.Empty
                        End If
                    End If
                Next

                Return String.Empty
            End Function

            ''' <summary>
            ''' Returns the original command line, or else the arguments joined
            ''' </summary>
            ''' <returns>Argument list</returns>
            Public Overrides Function ToString() As String
                Try
                    If Not String.IsNullOrEmpty(m_originalArgs) Then Return m_originalArgs
                    If m_args.Count > 0 Then Return String.Join(StringResources.DecodeString(1342540520), m_args.ToArray())
                Catch
                End Try

                Return String.Empty
            End Function

            Private Sub setValues(ByVal a As List(Of String))
                m_args = a
            End Sub
        End Class

    End Class
End Namespace
