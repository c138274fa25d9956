''' <summary>
''' Checks and converts the values the archive stores as text; dates are ISO "yyyyMMdd".
''' </summary>
Friend NotInheritable Class ValueChecker

    Public Shared Function HasValue(ByVal value As String) As Boolean
        Return Not String.IsNullOrEmpty(value)
    End Function

    ''' <summary>
    ''' Eight digits that make a real date; time parts after them are not allowed.
    ''' </summary>
    Public Shared Function IsValidIsoDate(ByVal value As String) As Boolean
        Dim result As Date
        Return value IsNot Nothing AndAlso value.Length = 8 AndAlso
            Date.TryParseExact(value, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, result)
    End Function

    ''' <summary>
    ''' Reads "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd" or "yyyyMMdd" whatever the culture; anything else
    ''' throws a FormatException.
    ''' </summary>
    Public Shared Function IsoDateToDate(ByVal sIsoDate As String) As Date
        Return Date.ParseExact(sIsoDate, New String() {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd", "yyyyMMdd"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
    End Function
End Class
