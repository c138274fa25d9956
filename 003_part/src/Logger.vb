Imports System.IO

'Writes log messages to a log file.
Public NotInheritable Class Logger

#Region "Variable"

  'String that holds the prefix for the current log.
  Protected _logPrefix As String

  'Level of logging to occur in this program.
  Private mlevel As Integer

  'String containing the current file path that data will be logged to.
  Private logFilePath As String

#End Region

#Region "Constructor"

  'Constructor that sets the log file in the registered log folder with the given prefix.
  Public Sub New(ByVal Prefix As String, Optional ByVal FileName As String = "TelvoTraArchive.log")

    'Catches errors when trying to start the log.
    Try

      'Strings containing path to log file and log file name.
      Dim path_to_log_file As String = String.Empty
      ' The log folder comes from RegistryHelper.GetRegisteredUser. If that folder does not exist,
      ' the path stays empty and WriteLog writes nothing.
      Dim full_log_file_path As String = String.Empty

      'Get the folder of the log file.
      path_to_log_file = RegistryHelper.GetRegisteredUser()

      'Get a full file path to the log file.
      If Directory.Exists(path_to_log_file) Then
        'Create the full file path to the log file.
        full_log_file_path = Path.Combine(path_to_log_file, FileName)

        'Check to see if the log file exists.
        If File.Exists(full_log_file_path) And GetFileSize(full_log_file_path) / 1024 > 2048 Then
          'The log file exists and is greater than two megabytes, delete the file.
          Try
            ' A log over 2,048 KiB (2,097,152 bytes) is deleted at construction: 3,000,000 bytes
            ' is about 2,930 KiB and goes. "And" evaluates both sides, but GetFileSize returns 0
            ' for a missing file, so that case never passes.
            File.Delete(full_log_file_path)
          Catch
            'Do nothing because nothing can be done.
          End Try

        End If
      End If

      'Set the log level.
      SetLevel(RegistryHelper.GetCounter())

      'Set the path to the log file.
      'Do not create the file until something needs to be written to it.
      SetLogPath(full_log_file_path)

      'Set the log prefix.
      SetLogPrefix(Prefix)

    Catch ex As Exception
      'Start empty logging session if current one has trouble starting.

      'Set default prefix.
      SetLogPrefix(StringResources.wd(221365763))

      'Set the path to the log file to empty string.
      SetLogPath(String.Empty)

      'Set log level to 0.
      SetLevel(0)

    End Try

  End Sub

  'Constructor that sets the log file to the path value with the Prefix as the prefix for all
  'log messages.
  Public Sub New(ByVal Prefix As String, ByVal LogPath As String, ByVal FileName As String, ByVal Level As Integer)

    'Set the log level.
    SetLevel(Level)

    'Set the name of the log file.
    SetLogPath(CombinePaths(LogPath, FileName))

    'Set the log prefix.
    SetLogPrefix(Prefix)

  End Sub

  Public Sub New()

    Me.New(StringResources.wd(221365769), StringResources.wd(221366269))

  End Sub

#End Region

#Region "Properties"

  'Returns the log level this log is currently logging to.
  Public Function GetLevel() As Integer
    Return mlevel
  End Function

  'Sets the log level.
  Public Sub SetLevel(ByVal Level As Integer)
    mlevel = Level
  End Sub

  'Returns the prefix all messages logged will have.
  Friend Function GetLogPrefix() As String
    Return _logPrefix
  End Function

  'Sets the prefix all messages logged will have, always three characters long.
  Friend Sub SetLogPrefix(ByVal Prefix As String)
    Try
      ' Uppercases, pads with the appended resource, then keeps the first three characters. A null
      ' prefix, or one still under three characters after padding, is reported as
      ' ApplicationException.
      _logPrefix = (Prefix.ToUpper() + StringResources.wd(221366234)).Substring(0, 3)
    Catch ex As Exception
      Throw New ApplicationException(StringResources.wd(221366208))
    End Try
  End Sub

  'Returns the path to the log file.
  Friend Function GetLogPath() As String
    Return logFilePath
  End Function

  'Sets the path to the log file.
  Friend Sub SetLogPath(ByVal Value As String)
    logFilePath = Value
  End Sub

#End Region

#Region "Methods"

#Region "Miscellaneous Methods"

  'Returns the default path of the log file.
  Friend Shared Function GetDefaultLogPath(ByVal FileName As String) As String

    ' Returns the bare file name unless the edition's version is above 0 and the
    ' registered folder exists. In that case the name is placed in that folder.
    Dim log_path As String = FileName
    Dim version As Integer

    If RegistryHelper.GetEditionName().Equals(StringResources.wd(221366162)) Then
      version = RegistryHelper.GetLocalMajorVersion()
    Else
      version = RegistryHelper.GetLocalMinorVersion()
    End If

    If version > 0 Then
      Dim level As Integer = RegistryHelper.GetCounter()
      Dim folder As String = RegistryHelper.GetRegisteredUser()
      If Directory.Exists(folder) Then
        log_path = Path.Combine(folder, FileName)
      End If
    End If

    Return log_path

  End Function

  ''' <summary>
  ''' Same rules as ArchiveManager.CombinePaths: leading separators are dropped and rooted names
  ''' throw.
  ''' </summary>
  Friend Shared Function CombinePaths(ByVal DirectoryPath As String, _
                                      ByVal FileName As String) As String

    Dim FilePath As String

    'Remove separators from the beginning of the file name.
    Do Until Not FileName.StartsWith(Path.DirectorySeparatorChar)
      FileName = FileName.Substring(1)
    Loop

    'The file name must not be a rooted path.
    If Path.IsPathRooted(FileName) Then
      Throw New ArgumentException(StringResources.wd(221366151) + FileName)
    End If

    'Combine the two to get file name.
    FilePath = Path.Combine(DirectoryPath, FileName)

    'Return the value.
    Return FilePath

  End Function

  'Returns the size of the file in bytes, or 0 if it can't be read.
  Private Shared Function GetFileSize(ByVal path As String) As Long

    'Declare temporary variables.
    Dim file_info As FileInfo
    Dim defaultSize As Long
    Dim defaultSizeAsInt As Long

    ' Any failure, including a missing file, gives 0.
    Try
      'Create new instance of FileInfo to extract file size information.
      file_info = New FileInfo(path)

      'Get the length of the file from the FileInfo object.
      defaultSize = file_info.Length

      'Return the value.
      defaultSizeAsInt = defaultSize

    Catch ex As Exception
      defaultSizeAsInt = 0
    End Try

    Return defaultSizeAsInt

  End Function

#End Region

#Region "Logging Methods"

  'Writes a formatted message to the log file if the log level allows it.
  Public Sub WriteLog(ByVal level As Integer, _
                      ByVal Message As String, _
                      ByVal ParamArray args() As Object)

    'Create input string to store results of formatted log messages.
    Dim LogData As String = String.Empty

    ' A message is written only when the configured level is at least its level and a path is set.
    ' Formatting happens only when args is non-empty, so a message with literal braces and no args
    ' never reaches String.Format. A null args array or a bad format throws here, and the message
    ' is dropped without notice.
    Try

      'Create new formatted log message.
      LogData = Message.Replace(StringResources.wd(221365848), Environment.NewLine)

      'Check to see if the argument array contains any parameters that need to be put in the output string.
      If args.Length > 0 Then LogData = String.Format(LogData, args)

      'Write to log if target log level is >= the message level and the log path is not equal to empty string.
      If (GetLevel() >= level) And (GetLogPath().Length > 0) Then

        'Write data to file.
        Using fstr As New StreamWriter(GetLogPath(), True)

          'Build the prefix from the log prefix, date and time.
          Dim prefix As String = _logPrefix & StringResources.wd(221365838) & Now.ToString(StringResources.wd(221365879)) & StringResources.wd(221365860) & Now.ToString(StringResources.wd(221365866)) & StringResources.wd(221365789)

          ' Every line of a multi-line message gets the prefix, so each line in the file carries
          ' prefix, date and time.
          LogData = LogData.Replace(Environment.NewLine, Environment.NewLine + prefix)
          ' The StreamWriter appends and creates the file on first write, so the constructor never
          ' has to create it.
          fstr.WriteLine(prefix + LogData)
          fstr.Flush()
          fstr.Close()
        End Using

      End If

    Catch ex As Exception
      'Do nothing because we don't care if logging throws an exception.
    End Try

  End Sub

#End Region

#End Region

End Class
