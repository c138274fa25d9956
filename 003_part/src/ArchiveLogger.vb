''' <summary>
''' Manages a plain-text log file and appends timestamped entries to it. The first constructor reads
''' folder, size and level settings from AppDirectory, deletes an existing log file larger than 2048
''' KB, and falls back to an empty path and level 0 if any step throws. The second constructor takes
''' folder, file name and level directly and joins them with CombineRelativePath. WriteLog reads the
''' level, path and prefix set by these constructors, and writes nothing while the level is 0 or the
''' path is empty. GetDefaultLogPath repeats the settings lookup on its own to compute the path
''' without creating an instance.
''' </summary>
Public NotInheritable Class ArchiveLogger

#Region " Class variables "

    Protected LogPrefix As String
    Private mLevel As Integer
    Private mLogPath As String
    Private mDirectory As String
    Private mSeverityName As String
    Private mTag As String
    Private mEnabled As Boolean

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Creates new instance, based on default values
    ''' </summary>
    Friend Sub New(defaultLoggerName As String,
                   Optional FolderPath As String = "TelvoTraArchive.log")
        Dim lstrLogPath As String = String.Empty
        Dim lstrLogFolder As String = String.Empty
        Dim intLoggingLevel As Integer = 0
        Dim intLogSizeInMB As Integer = 0
        Dim isUserProfile As Boolean = False

        ' Any exception from the settings lookup or file checks lands in the Catch below, which
        ' leaves the instance with no path and level 0, so later WriteLog calls write nothing.
        Try

            'Get folder and max size...
            If AppDirectory.LogLocation.Equals("APPDATA") Then
                ' The enabled flag passed on below is True only on this branch, when the log
                ' location setting is "APPDATA".
                isUserProfile = True
                intLogSizeInMB = AppDirectory.LogSizeInMB
            Else
                intLogSizeInMB = AppDirectory.DefaultLogSizeInMB
            End If

            ' A size of 0 or less skips the folder and level lookup, leaving the path empty and
            ' the level 0.
            If intLogSizeInMB > 0 Then
                intLoggingLevel = AppDirectory.LogLevel
                lstrLogFolder = AppDirectory.LogFolder
                If IO.Directory.Exists(lstrLogFolder) Then
                    lstrLogPath = IO.Path.Combine(lstrLogFolder, FolderPath)
                    ' GetFileSize returns bytes, so dividing by 1024 gives KB; for example,
                    ' 3,145,728 bytes gives 3072 KB, which exceeds 2048, so the file is deleted.
                    ' An unreadable file reports 0 and is kept.
                    If IO.File.Exists(lstrLogPath) And (GetFileSize(lstrLogPath) / 1024) > (2 * 1024) Then
                        'Delete log files that are greater than 2MB
                        Try
                            IO.File.Delete(lstrLogPath)
                        Catch
                            'Not really of worry, we tried...oh well
                        End Try
                    End If
                End If
            End If

            SetEnabled(isUserProfile)

            ' The severity name is set to the size setting written as digits, for example "5" for
            ' 5 MB.
            SetSeverityName(intLogSizeInMB.ToString)
            SetDirectory(lstrLogFolder)

            SetLevel(intLoggingLevel)

            SetLogPath(lstrLogPath)
            SetPrefix(defaultLoggerName)

        Catch ex As Exception
            ' This resource prefix replaces the caller's name, so entries from a failed setup are
            ' marked differently from normal ones.
            SetPrefix(StringResources.GetString(221365763))
            SetLogPath(String.Empty)
            SetLevel(0)

        End Try
    End Sub

    ''' <summary>
    ''' Creates new instance, based on given values
    ''' </summary>
    ''' <param name="defaultLoggerName">the default logger name</param>
    ''' <param name="lstrLogFolder">container folder for logfile</param>
    ''' <param name="filename">the logfile's name</param>
    ''' <param name="intLoggingLevel">the current logging level</param>
    Friend Sub New(defaultLoggerName As String, lstrLogFolder As String, filename As String, intLoggingLevel As Integer)
        SetLevel(intLoggingLevel)
        ' No Try here, so the ArgumentException that CombineRelativePath raises for a rooted file
        ' name reaches the caller of this constructor.
        SetLogPath(CombineRelativePath(lstrLogFolder, filename))
        SetPrefix(defaultLoggerName)

    End Sub

    ''' <summary>
    ''' Creates new instance, based on default name and file
    ''' </summary>
    Friend Sub New()
        ' Calls the first constructor with a resource name and a resource file name, so it goes
        ' through the same settings lookup and size check.
        Me.New(StringResources.GetString(221365769), StringResources.GetString(221366269))
    End Sub

#End Region

#Region " Properties "

    Friend Function GetLevel() As Integer
        Return mLevel
    End Function

    Friend Sub SetLevel(level As Integer)
        mLevel = level
    End Sub

    Friend Function GetPrefix() As String
        Return LogPrefix
    End Function

    Friend Sub SetPrefix(non As String)
        Try
            ' Converts the name to upper case, pads it with spaces and cuts it to exactly three
            ' characters, so "ab" becomes "AB " and "archive" becomes "ARC". A Nothing name fails
            ' here and is rethrown as ApplicationException.
            LogPrefix = (non.ToUpper() + "   ").Substring(0, 3)
        Catch ex As Exception
            Throw New ApplicationException(StringResources.GetString(221366208))
        End Try
    End Sub

    Friend Function GetLogPath() As String
        Return mLogPath
    End Function

    Friend Sub SetLogPath(non As String)
        mLogPath = non
    End Sub

    Friend Function GetDirectory() As String
        Return mDirectory
    End Function

    Friend Sub SetDirectory(non As String)
        mDirectory = non
    End Sub

    Friend Function GetSeverityName() As String
        Return mSeverityName
    End Function

    Friend Sub SetSeverityName(non As String)
        mSeverityName = non
    End Sub

    Friend Function GetTag() As String
        Return mTag
    End Function

    Friend Sub SetTag(non As String)
        mTag = non
    End Sub

    Friend Function IsEnabled() As Boolean
        Return mEnabled
    End Function

    Friend Sub SetEnabled(non As Boolean)
        mEnabled = non
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Returns the default logfile's path
    ''' </summary>
    ''' <param name="defaultLoggerName">the default logger name</param>
    ''' <returns>the logfile's path</returns>
    Friend Shared Function GetDefaultLogPath(defaultLoggerName As String) As String
        ' The bare resource file name is returned whenever the size setting is 0 or less or the
        ' configured folder does not exist.
        Dim result As String = StringResources.GetString(221366269)
        Dim isUserProfile As Boolean
        Dim intLogSizeInMB As Integer

        If AppDirectory.LogLocation.Equals("APPDATA") Then
            isUserProfile = True
            intLogSizeInMB = AppDirectory.LogSizeInMB
        Else
            intLogSizeInMB = AppDirectory.DefaultLogSizeInMB
        End If

        If intLogSizeInMB > 0 Then
            Dim intLoggingLevel As Integer = AppDirectory.LogLevel
            Dim lstrLogFolder As String = AppDirectory.LogFolder
            If IO.Directory.Exists(lstrLogFolder) Then
                ' Uses the same file name as the default constructor, so this matches the path
                ' that constructor builds when its checks pass.
                result = IO.Path.Combine(lstrLogFolder, StringResources.GetString(221366269))
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Combines the given filename and folder path
    ''' </summary>
    ''' <param name="applicationLogFolder">the logfolder path</param>
    ''' <param name="filename">the filename</param>
    ''' <returns>the complete logfile's path</returns>
    Friend Shared Function CombineRelativePath(applicationLogFolder As String, filename As String) As String
        ' Strips every leading separator, so on Windows "\\logs\\a.log" becomes "logs\\a.log"
        ' before the rooted check.
        While filename.StartsWith(System.IO.Path.DirectorySeparatorChar)
            filename = filename.Substring(1)
        End While

        ' A name that is still rooted after stripping, such as one starting with a drive letter,
        ' is rejected.
        If IO.Path.IsPathRooted(filename) Then
            Throw New ArgumentException("Path must be relative" & filename)
        End If

        Dim result As String = IO.Path.Combine(applicationLogFolder, filename)
        Return result
    End Function

    ''' <summary>
    ''' Writes an entry to the logfile
    ''' </summary>
    ''' <param name="lev">the entry's level</param>
    ''' <param name="str">the format string</param>
    ''' <param name="omyobj">the format arguments</param>
    Friend Sub WriteLog(lev As Integer, str As String, ParamArray omyobj As Object())
        Dim text As String = String.Empty
        Try
            ' A resource token in the message is turned into a real line break before formatting.
            text = str.Replace(StringResources.GetString(221365848), Environment.NewLine)
            ' Formatting runs only when arguments are given, so a message with no arguments keeps
            ' its braces as literal text.
            If omyobj.Length > 0 Then
                text = String.Format(text, omyobj)
            End If

            ' An entry is written only when its level is at or below the instance level; with
            ' level 2, a call with lev 3 is skipped.
            If GetLevel() >= lev And GetLogPath().Length > 0 Then
                ' The file is opened in append mode, so it is created if missing, and it is
                ' reopened and closed on every call.
                Using writer As New IO.StreamWriter(GetLogPath(), True)
                    Dim header As String = LogPrefix & StringResources.GetString(221365838) & Now.ToString(StringResources.GetString(221365879)) & StringResources.GetString(221365860) & Now.ToString(StringResources.GetString(221365866)) & StringResources.GetString(221365789)
                    ' Repeats the header after each line break, so each line of a multi-line entry
                    ' carries the prefix and timestamps.
                    text = text.Replace(Environment.NewLine, Environment.NewLine + header)
                    writer.WriteLine(header + text)
                    writer.Flush()
                    writer.Close()
                End Using
            End If

        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Returns the file size in bytes
    ''' </summary>
    ''' <param name="filePath">the file's path</param>
    ''' <returns>the file size in bytes</returns>
    Private Shared Function GetFileSize(filePath As String) As Long
        Dim result As Long

        Try
            Dim info As New System.IO.FileInfo(filePath)
            Dim size As Long = info.Length
            result = size
        Catch ex As Exception
            ' A missing or unreadable file counts as size 0.
            result = 0
        End Try
        Return result
    End Function

#End Region

End Class
