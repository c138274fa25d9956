Imports System.IO

''' <summary>
''' PipeClient's partner in service mode (AppEnvironment.getAppExecutionMode), where no tray
''' program is started: the log moves into the profile folder, and the scheduling calls that would
''' go to the tray over the pipe are taken in the caller's process, where they are logged.
''' </summary>
Friend NotInheritable Class ClassifierClient

    Private m_log As Logger2

    Public Sub New(ByVal objLog As Logger2)
        m_log = objLog
    End Sub

    Public Sub getRsSettingPath(ByVal strPath As String)
        m_log.LogMessage(2, "Settings folder: {0}", strPath)
    End Sub

    ''' <summary>
    ''' Moves the log into the folder, under its own file name.
    ''' </summary>
    Public Sub setLogFilePath(ByVal strPath As String)
        m_log.LogFile = Path.Combine(strPath, Path.GetFileName(m_log.LogFile))
    End Sub

    ''' <summary>
    ''' Keeps the log in the folder below 2 MB: a larger log is deleted so that a new one begins.
    ''' </summary>
    Public Sub setLogFileSize(ByVal strPath As String)
        Dim objLogFile As New FileInfo(Path.Combine(strPath, Path.GetFileName(m_log.LogFile)))
        If objLogFile.Exists AndAlso objLogFile.Length > 2048 * 1024 Then
            objLogFile.Delete()
        End If
    End Sub

    ''' <summary>
    ''' Nothing waits for a reply in process, so it is empty, as after a normal end over the pipe.
    ''' </summary>
    Public Function RequestScheduleNewEvent(ByVal sch_event As Integer, ByVal sch_event_detail As String) As String
        m_log.LogMessage(2, "Schedule event {0}: {1}", sch_event, sch_event_detail)
        Return String.Empty
    End Function

    Public Sub CompleteSchJob()
        m_log.LogMessage(2, "Schedule job completed")
    End Sub

    Public Sub cleanup()
        m_log.LogMessage(2, "Clean up")
    End Sub

End Class
