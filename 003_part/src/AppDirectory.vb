Imports System.IO

''' <summary>
''' Where the program keeps its files: logs and settings in the user's application data folder,
''' work files in the temp folder. A log is written only where its folder exists, so logging starts
''' once LogFolder has been made.
''' </summary>
Friend NotInheritable Class AppDirectory

    Public Shared ReadOnly Property LogLocation As String = "APPDATA"

    Public Shared ReadOnly Property LogFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TelvoTra")

    ''' <summary>
    ''' The loggers delete a log that has grown past 2 MB.
    ''' </summary>
    Public Shared ReadOnly Property LogSizeInMB As Integer = 2

    Public Shared ReadOnly Property DefaultLogSizeInMB As Integer = 2

    ''' <summary>
    ''' 1 logs errors, 2 adds information, 3 adds the archive details.
    ''' </summary>
    Public Shared ReadOnly Property LogLevel As Integer = 2

    Public Shared ReadOnly Property CachePath As String = Path.Combine(Path.GetTempPath(), "TelvoTra")

    ''' <summary>
    ''' The settings file that Localizer reads: an INI file of [section] and key=value lines.
    ''' </summary>
    Public Shared ReadOnly Property SettingsFile As String = Path.Combine(LogFolder, "Settings.ini")

End Class
