Imports TelvoTra.Utils

''' <summary>
''' Singleton date helper
''' </summary>
Friend NotInheritable Class DateValidator

    Private Shared _logic As DateValidator
    Private _log As Log

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates the single instance on the first call, but every call replaces its logger. Later
    ''' messages from any caller go to the logger passed most recently.
    ''' </summary>
    Friend Shared Function GetInstance(ByVal logger As Log) As DateValidator
        If _logic Is Nothing Then
            _logic = New DateValidator()
        End If
        _logic._log = logger
        Return _logic
    End Function

    ''' <summary>
    ''' if value is correct date in format YYYYMMDD
    ''' </summary>
    Friend Function IsValidDate(ByVal value As String) As Boolean
        Dim res As Boolean = False
        Try
            Dim _year As Integer = 0
            Dim _month As Integer = 0
            Dim _day As Integer = 0
            ' A Nothing value throws at value.Length. The Catch logs that and False is returned,
            ' as for any string that fails the length or numeric checks.
            If value.Length = 8 AndAlso _
               Int32.TryParse(value.Substring(0, 4), _year) AndAlso _year > 0 AndAlso _
               Int32.TryParse(value.Substring(4, 2), _month) AndAlso _month < 13 AndAlso _
               Int32.TryParse(value.Substring(6, 2), _day) AndAlso _day < 32 Then
                res = True
            End If
        Catch ex As System.Exception
            _log.LogMessage(1, StringTable.GetString(1423697189), ex)
        End Try
        Return res
    End Function

    Public Function FormatDate(ByVal source As String) As String
        Dim res As String
        Dim dt As DateTime
        Try
            ' Parses using the current culture. If parsing fails, the current time is formatted
            ' instead, so callers always get a string in the configured format and never an
            ' exception.
            dt = Convert.ToDateTime(source)
            res = dt.ToString(StringTable.GetString(1423652045))
        Catch ex As System.Exception
            _log.LogMessage(1, StringTable.GetString(1423697146), source, ex.ToString())
            dt = Now
            res = dt.ToString(StringTable.GetString(1423652045))
        End Try
        Return res
    End Function
End Class
