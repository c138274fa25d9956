' Builds a name-to-value map from a sequence of tokens, splitting each token with one regex into
' at most three parts. The part count decides the token's role: a lone value, a name alone, or a
' name with its value. A name waits in curParam until a value arrives or another name replaces it.
' GetValue and ContainsKey then read the finished map.
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions

Public NotInheritable Class KeyValueParser
    ''' <summary>
    ''' StringDictionary stores keys in lower case, so lookups ignore case, and its indexer gives
    ''' Nothing for a missing name.
    ''' </summary>
    Private dbParams As StringDictionary = New StringDictionary()

    Friend Sub New(ByVal parameters() As String)
        InitDBParams(parameters)
    End Sub

    Private Sub InitDBParams(ByVal parameters() As String)
        Dim re As Regex = New Regex(StringTable.GetString(1423653554), RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Dim onlyName As Regex = New Regex(StringTable.GetString(1423653543), RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Dim curParam As String = Nothing

        For Each p As String In parameters
            ' The limit of 3 means any text after the second split point stays inside the last
            ' part.
            Dim pp() As String = re.Split(p, 3)

            Select Case pp.Length
                ' No split: the token is a value for the pending name, if there is one; a value
                ' with no pending name is dropped.
                Case 1
                    If Not curParam Is Nothing Then
                        If (Not dbParams.ContainsKey(curParam)) Then
                            pp(0) = onlyName.Replace(pp(0), StringTable.GetString(1423653519))
                            dbParams.Add(curParam, pp(0))
                        End If
                        curParam = Nothing
                    End If

                ' Name only: a pending name that got no value takes the default. For example,
                ' tokens N1 then N2 leave N1 with the default and N2 pending.
                Case 2
                    If Not curParam Is Nothing AndAlso Not dbParams.ContainsKey(curParam) Then
                        dbParams.Add(curParam, StringTable.GetString(1423653508))
                    End If
                    curParam = pp(1)

                Case 3
                    If Not curParam Is Nothing AndAlso Not dbParams.ContainsKey(curParam) Then
                        dbParams.Add(curParam, StringTable.GetString(1423653508))
                    End If

                    curParam = pp(1)
                    ' The first value for a name wins; later duplicates are ignored.
                    If (Not dbParams.ContainsKey(curParam)) Then
                        pp(2) = onlyName.Replace(pp(2), StringTable.GetString(1423653519))
                        dbParams.Add(curParam, pp(2))
                    End If
                    curParam = Nothing
            End Select
        Next

        ' A name still pending after the last token gets the default value, so every name seen
        ' ends up present.
        If Not curParam Is Nothing AndAlso Not dbParams.ContainsKey(curParam) Then
            dbParams.Add(curParam, StringTable.GetString(1423653508))
        End If
    End Sub

    Public Function GetValue(ByVal v As String) As String
        Return dbParams(v)
    End Function


    Friend Function ContainsKey(ByVal paramName As String) As Boolean
        Return dbParams.ContainsKey(paramName)
    End Function

    Public Overrides Function ToString() As String
        ' StringDictionary does not override ToString, so this yields its type name, not the
        ' pairs.
        Return dbParams.ToString()
    End Function
End Class
