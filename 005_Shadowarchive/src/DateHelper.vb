#Region "Time"

''' <summary>
''' Parses, formats and checks dates stored as eight-digit year, month and day strings.
''' </summary>
Friend NotInheritable Class DateHelper

    ''' <summary>
    ''' NormalizeDate uses the same format string.
    ''' </summary>
    Public Shared Function FormatDate(ByVal datValue As DateTime) As String
        Return datValue.ToString(StringTable.GetString(1423652045))
    End Function

    ''' <summary>
    ''' Characters 0-3 are the year, 4-5 the month and 6-7 the day, and anything after position 8 is
    ''' ignored. Null, empty, short or invalid input returns Now, including the time of day, so a
    ''' failure looks like a real date.
    ''' </summary>
    Public Shared Function ParseDate(ByVal strValue As String) As DateTime
        Try
            If Not String.IsNullOrEmpty(strValue) Then
                Dim year As Integer = Convert.ToInt32(strValue.Substring(0, 4))
                Dim month As Integer = Convert.ToInt32(strValue.Substring(4, 2))
                Dim day As Integer = Convert.ToInt32(strValue.Substring(6, 2))
                Dim ret As New DateTime(year, month, day)
                Return ret
            End If
        Catch ex As System.Exception
            AppContext.Log.LogMessage(1, "Exception in GetTime for {0}: {1}", strValue, ex.ToString)
        End Try
        Return Now
    End Function

    Public Shared Function NormalizeDate(ByVal strValue As String) As String
        Dim ret As DateTime
        Try
            If Not String.IsNullOrEmpty(strValue) Then
                ' Convert.ToDateTime parses with the current culture. Null, empty or unparsable
                ' input returns the current time, formatted.
                ret = Convert.ToDateTime(strValue)
                Return ret.ToString(StringTable.GetString(1423652045))
            End If
        Catch ex As System.Exception
            AppContext.Log.LogMessage(1, "Exception in GetTimeString for {0}: {1}", strValue, ex.ToString)
        End Try
        ret = Now
        Return ret.ToString(StringTable.GetString(1423652045))
    End Function


    ''' <summary>
    ''' The value must be exactly 8 characters long. Passing here does not guarantee ParseDate
    ''' succeeds, because month 00 and day 31 in any month both pass. Null input throws inside the
    ''' Try and returns False.
    ''' </summary>
    Public Shared Function IsValidDate(ByVal value As String) As Boolean  'tries to guess if the string value is a valid datetime
        Dim is_newdate As Boolean = False

        Try
            Dim year As Integer
            Dim month As Integer
            Dim day As Integer
            If value.Length = 8 Then
                If Integer.TryParse(value.Substring(0, 4), year) AndAlso year > 0 Then
                    If Integer.TryParse(value.Substring(4, 2), month) AndAlso month < 13 Then
                        If Integer.TryParse(value.Substring(6, 2), day) AndAlso day < 32 Then
                            Return True
                        End If
                    End If
                End If
            End If
        Catch
        End Try

        Return False
    End Function

End Class

#End Region
