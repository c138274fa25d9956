''' <summary>
''' Facts of the running system for the log.
''' </summary>
Friend NotInheritable Class SystemInfo

    Friend Shared Function GetCurrentDateTimeString() As String
        Return Now.ToString("yyyy-MM-dd HH:mm:ss")
    End Function

End Class
