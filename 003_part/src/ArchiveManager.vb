Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Readers in this class expect this layout: a three-byte file count, then for each file a 255-byte
''' name field, a 10-byte hex length field, the raw contents and the 16-byte MD5 of those contents.
''' The write side must produce exactly these widths, or every later record is misread.
''' </summary>
Public NotInheritable Class ArchiveManager

#Region "Events"

  '#########################################################################
  ' Progress event
  '#########################################################################

  'Event raised by this class to transmit the current
  'progress of file archiving/unarchiving.
  Public Event Progress As ProgressCallback

#End Region

#Region "Variables"

  '***************** Logging *****************
  'Instance of Logger this class uses to write log information.
  Private mlog As New Logger(StringResources.wd(221364684), StringResources.wd(221366269))

#End Region

#Region "Methods"

#Region "Static Methods"

#Region "Directory/File Methods"

  ''' <summary>
  ''' Leading separators are stripped so Path.Combine does not treat FileName as rooted and drop
  ''' DirectoryPath. For example, "\a.txt" with "C:\out" gives "C:\out\a.txt". A name that is still
  ''' rooted, such as one with a drive letter, throws instead. An empty FileName ends the loop at
  ''' once.
  ''' </summary>
  Friend Shared Function CombinePaths(ByVal DirectoryPath As String, ByVal FileName As String) As String

    Dim file As String

    'Remove \ from beginning of FileName (if one is present so FileName won't look like absolute file reference.)
    Do Until Not FileName.StartsWith(Path.DirectorySeparatorChar)
      FileName = FileName.Substring(1)
    Loop

    'Throw an exception if the file name is still a rooted path.
    If Path.IsPathRooted(FileName) Then
      Throw New ArgumentException(StringResources.wd(221366151) + FileName)
    End If

    'Combine the two to get file name.
    file = Path.Combine(DirectoryPath, FileName)

    'Return the value.
    Return file

  End Function

  'Returns true if the file path resolves to a location inside the directory.
  Private Shared Function IsInsideDirectory(ByVal DirectoryPath As String, ByVal FilePath As String) As Boolean

    ' An empty directory means the current directory. Both paths go through GetFullPath, so ".."
    ' segments are resolved before comparing.
    Dim base As String = Path.GetFullPath(If(String.IsNullOrEmpty(DirectoryPath), ".", DirectoryPath))
    ' The trailing separator keeps a sibling such as "C:\out2\x" from passing as inside "C:\out".
    If Not base.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
      base &= Path.DirectorySeparatorChar
    End If

    ' Case is ignored, as in Windows path comparison.
    Return Path.GetFullPath(FilePath).StartsWith(base, StringComparison.OrdinalIgnoreCase)

  End Function

  ''' <summary>
  ''' Returns the path unchanged when no file exists there. Otherwise it tries counter 1, 2, ...
  ''' with the counter formatted into the suffix resource between base name and extension. Each try
  ''' starts from the original name, so suffixes never pile up.
  ''' </summary>
  Friend Shared Function GetUniqueFileName(ByVal FullFilePath As String) As String

    'Set counter.
    Dim counter As Integer = 1

    'Set current file.
    Dim current_file As String = FullFilePath

    If File.Exists(current_file) Then

      'Define path to file, its name, and extension.
      Dim directory_path As String = Path.GetDirectoryName(FullFilePath)
      Dim ext As String = Path.GetExtension(FullFilePath)
      Dim base_name As String = Path.GetFileNameWithoutExtension(FullFilePath)

      Do While File.Exists(current_file) 'Loop until a unique filepath is found

        Dim new_name As String = base_name & String.Format(StringResources.wd(221364722), counter) & ext

        current_file = CombinePaths(directory_path, new_name)

        counter = counter + 1
      Loop
    End If

    'Return the value.
    Return current_file

  End Function

  ''' <summary>
  ''' Each candidate is the original path plus the formatted counter, starting at 1. Trailing
  ''' backslashes are trimmed first so the suffix joins the folder name instead of forming a child
  ''' folder.
  ''' </summary>
  Friend Shared Function GetUniqueDirectoryName(ByVal DirectoryPath As String) As String

    'Set counter.
    Dim counter As Integer = 1

    'Set current directory.
    Dim current_dir As String = DirectoryPath

    Do While Directory.Exists(current_dir)

      'Set new path by appending the counter value.
      current_dir = DirectoryPath.TrimEnd("\"c) + String.Format(StringResources.wd(221364722), counter)

      'Increase the counter.
      counter += 1

    Loop

    'Return the value.
    Return current_dir

  End Function

  Friend Shared Function GetTempFolder() As String

    'Set temp directory path.
    Dim tempdir As String = CombinePaths(RegistryHelper.GetRegisteredCompany(), StringResources.wd(221364709))

    'Return the value.
    Return tempdir

  End Function

  ''' <summary>
  ''' The loop runs at least once, so the result always ends in a random segment. If that folder
  ''' already exists, the next segment is appended beneath it, not in place of it. CreateDirectory
  ''' also creates any missing parent folders.
  ''' </summary>
  Friend Shared Function CreateTempDirectory(ByVal TempFolderName As String) As String

    'Combine the temp folder and temp folder name.
    Dim foldername As String = CombinePaths(GetTempFolder(), TempFolderName)

    Do

      'Append a random string to the folder name.
      foldername = CombinePaths(foldername, Path.GetRandomFileName())

    Loop While Directory.Exists(foldername) ' Until a new folder name that doesn't exist is reached.

    'Create the directory.
    Directory.CreateDirectory(foldername)

    'Return the value.
    Return foldername

  End Function

  'Deletes file and directory if necessary if file is in temp folder created by this program.
  Friend Shared Sub DeleteTempFile(ByVal FilePath As String)

    ' Only paths that start with the temp folder are deleted; anything else throws. The match is a
    ' case-sensitive string prefix, so the path must be spelled exactly as GetTempFolder returns
    ' it.
    If FilePath.StartsWith(GetTempFolder()) Then

      'Delete file.
      File.Delete(FilePath)

      'Delete directory if necessary.
      Dim dir As String = Path.GetDirectoryName(FilePath)
      ' The folder is removed only once no files remain. Directory.Delete without recursion also
      ' fails if subfolders remain.
      If Directory.GetFiles(dir).Length = 0 Then
        Directory.Delete(dir)
      End If
    Else
      Throw New Exception(String.Format(StringResources.wd(221364712), FilePath, GetTempFolder()))
    End If
  End Sub

#End Region

#Region "String Methods"

  'Strips off invalid file characters and replaces them with the characters specified
  'by replacementCharacters.
  Friend Shared Function ReplaceInvalidFileNameChars(ByVal input As String, ByVal replacementCharacters As String) As String

    'Set temp string.
    Dim tempstring As String = input

    'Scan through the temp string replacing invalid characters.
    For Each c As Char In Path.GetInvalidFileNameChars()
      ' Each invalid character is replaced by the whole replacement string; an empty replacement
      ' just removes it.
      tempstring = tempstring.Replace(c.ToString, replacementCharacters)
    Next c

    'Return the value.
    Return tempstring

  End Function

  ''' <summary>
  ''' Whitespace is trimmed first. Then one character is removed for as long as the string ends with
  ''' the separator resource. An empty result ends the loop.
  ''' </summary>
  Friend Shared Function TrimTrailingSeparators(ByVal input As String) As String

    'Set working string.
    Dim working_string As String = input.Trim

    'Loop while the string ends with a separator.
    Do Until Not working_string.EndsWith(StringResources.wd(221364992))
      working_string = working_string.Substring(0, working_string.Length - 1)
    Loop

    'Set return value.
    Return working_string

  End Function

  'Converts an array of bytes to a string.
  Friend Shared Function ToHexString(ByVal bytes() As Byte) As String

    ' One formatted string per byte, in array order; an empty array gives an empty string.
    Dim sb As New StringBuilder

    For i As Integer = 0 To bytes.Length - 1
      sb.Append(bytes(i).ToString(StringResources.wd(221365019)))
    Next

    Return sb.ToString()

  End Function

#End Region

#End Region

#Region "Functions"

#Region "Archive Functions"

  'Creates an archive containing files passed as a parameter.
  'Parameters: Archive string (name of archive to create), array of strings (names of files to add to archive).
  Friend Function CreateArchive(ByVal ArchiveName As String, _
                                ByVal Files() As String) As Boolean

    Return CreateArchive(ArchiveName, Files, String.Empty)

  End Function

  'Creates an archive containing files passed as a parameter.
  'Parameters: Archive string (name of archive to create), array of strings (names of files to add to archive),
  'password (string).
  Friend Function CreateArchive(ByVal ArchiveName As String, _
                                ByVal Files() As String, _
                                ByVal Password As String) As Boolean

    'Progress tracker.
    Dim oprog As New ProgressTracker2()

    'Set return value.
    Dim Result As Boolean = True

    'Create encoder to write header and miscellaneous information to archive.
    Dim enc As New System.Text.ASCIIEncoding

    'Counter.
    Dim filecounter_total As Integer = 0

    'Flag to halt creation of archive.
    Dim cancel As Boolean = False

    ' Any failure below is logged at level 3 only and becomes a False result rather than an
    ' exception for the caller. The partial archive is then deleted.
    Try

      '************ Log information if level 3 logging is turned on ************
      If mlog.GetLevel() = 3 Then
        'Logging turned on, log that we are archiving files.
        mlog.WriteLog(3, StringResources.wd(221364315), New Object() {ArchiveName})
      End If

      '******************* Get total length of files to be archived **************
      '#########################################################################
      ' Archive Length
      '#########################################################################
      ' This section gets the number of 4,096 byte blocks in all
      ' of the files that are going to be archived so we can measure progress
      ' at 4,096 byte intervals.
      '#########################################################################

      Dim totallengthoffiles As Long = 0

      ' Empty entries are skipped here and in the write loop alike, so the count in the header
      ' matches the records written. Each file adds Length/4096, rounded to nearest by
      ' Convert.ToInt32: 6000 bytes adds 1, 10240 (2.5) adds 2, and anything under 2048 bytes adds
      ' 0. A missing file makes Length throw before the archive exists, so the call returns False.
      For Each item In Files
        If Not String.IsNullOrEmpty(item) Then

          'Increment file count counter.
          filecounter_total += 1

          'Create instance of FileInfo to retrieve information related to the current file.
          Dim file As New FileInfo(item)

          'Add the number of blocks of this file.
          totallengthoffiles += Convert.ToInt32(file.Length / 4096)

        End If
      Next

      'Set the initial length.
      oprog.Restart(Convert.ToInt32(totallengthoffiles))

      '******************** CREATE THE ARCHIVE ***********************************

      Using archivestrm As FileStream = File.Create(ArchiveName)

        'Write the number of files to the archive.
        Dim header As String = String.Format(StringResources.wd(221364351), filecounter_total)
        ' ASCII gives one byte per character, so header.Length is the byte count. The readers take
        ' exactly three bytes as the file count, so this header must be three characters wide.
        archivestrm.Write(enc.GetBytes(header.ToCharArray), 0, header.Length)

        'Loop for each file that is to be added to the archive.
        For Each item In Files

          'Skip file if it is nothing.
          If Not String.IsNullOrEmpty(item) Then

            'Write file to archive.
            WriteFileToArchive(item, archivestrm, oprog, cancel)

          End If

          'If the user cancelled the operation stop archiving.
          If cancel Then Exit For

        Next
      End Using

    Catch ex As Exception

      '*********************** HANDLE EXCEPTION **********************************

      'There was an error archiving files, set result to false and log the error.
      If mlog.GetLevel() = 3 Then
        mlog.WriteLog(3, StringResources.wd(221364323), New Object() {ex.ToString})
      End If

      'Set return value to false.
      Result = False

    End Try

    '******************* Delete archive if user cancelled operation ************
    '#########################################################################
    ' Delete Incomplete Archive If Cancel and/or Error
    '#########################################################################
    If cancel Or (Not Result) Then

      ' Runs when the handler cancelled or anything failed, so no truncated archive is left under
      ' ArchiveName. A failed delete is only logged; the result is False either way.
      Try

        'The archive was not completed so delete the archive.
        If File.Exists(ArchiveName) Then

          'Delete the file.
          File.Delete(ArchiveName)

        End If

      Catch ex As Exception

        '*********************** HANDLE EXCEPTION **********************************

        'There was an error deleting an incomplete archive, log the error.
        If mlog.GetLevel() = 3 Then
          mlog.WriteLog(3, StringResources.wd(221364241), New Object() {ArchiveName, ex.ToString})
        End If

      End Try

      'Set result to false.
      Result = False

    End If

    '******************* Return result *****************************************
    'Set the return value.
    Return Result

  End Function

  'Writes a single file to the archive stream: its name, its length in hex, its contents
  'and the MD5 hash of its contents.
  Private Sub WriteFileToArchive(ByVal FilePath As String, _
                                 ByVal ArchiveStream As Stream, _
                                 ByVal OutputProgress As ProgressTracker2, _
                                 ByRef Cancel As Boolean)

    'Path to a temporary copy of the file, if one is needed.
    Dim temp_file As String = String.Empty
    ' Cancel is set by the Progress handler through ByRef. On cancel the copy loop stops and the
    ' caller deletes the archive.
    Dim file_info As FileInfo

    ' Files with this extension are read from a temporary copy instead of in place; the copy is
    ' deleted after writing.
    If Path.GetExtension(FilePath).ToLower.Equals(StringResources.wd(221364280)) Then

      If mlog.GetLevel() = 3 Then
        mlog.WriteLog(3, StringResources.wd(221364271), New Object() {})
      End If

      'Work on a temporary copy of the file.
      temp_file = Path.GetTempFileName()
      ' GetTempFileName creates an empty file at that path, which is removed here before the copy.
      If File.Exists(temp_file) Then
        File.Delete(temp_file)
      End If
      File.Copy(FilePath, temp_file, True)
      file_info = New FileInfo(temp_file)
    Else
      file_info = New FileInfo(FilePath)
    End If

    'Length of the file as hex string.
    Dim hex_length As String = Hex(file_info.Length)

    Dim enc As New ASCIIEncoding
    Dim hasher As MD5 = MD5.Create()

    If mlog.GetLevel() = 3 Then
      mlog.WriteLog(3, StringResources.wd(221364475), New Object() {FilePath})
    End If

    'Write the file name.
    Dim name_header As String = String.Format(StringResources.wd(221364378), Path.GetFileName(FilePath))
    ' ASCII maps each character to one byte, and non-ASCII ones to "?". So name_header.Length is
    ' also the byte count written. The readers take a fixed 255-byte name field.
    ArchiveStream.Write(enc.GetBytes(name_header.ToCharArray), 0, name_header.Length)

    'The length must fit into its header.
    If hex_length.Length > 10 Then
      ' Hex output has no padding: 5000 bytes becomes "1388". A hex string longer than 10
      ' characters would not fit the 10-byte length field the readers take.
      Throw New Exception(String.Format(StringResources.wd(221364364), FilePath))
    End If

    'Write the file length.
    Dim length_header As String = String.Format(StringResources.wd(221365079), hex_length)
    ' The readers parse this field as a base-16 Int64.
    ArchiveStream.Write(enc.GetBytes(length_header.ToCharArray), 0, length_header.Length)

    Dim buffer() As Byte
    Dim bytesread As Integer
    Dim nPercentProgress As Integer

    Using input_strm As FileStream = file_info.OpenRead()

      ' The buffer size matches the 4,096-byte progress blocks counted in CreateArchive.
      buffer = New Byte(4095) {}

      ' The loop ends on the read that returns 0 bytes. That pass writes and hashes nothing but
      ' still advances progress once. nPercentProgress starts at 0, so no event fires until the
      ' percentage leaves 0.
      Do
        'Copy a chunk of the file to the archive and add it to the hash.
        bytesread = input_strm.Read(buffer, 0, buffer.Length)
        ArchiveStream.Write(buffer, 0, bytesread)
        hasher.TransformBlock(buffer, 0, bytesread, buffer, 0)

        'Increment the output progress count.
        OutputProgress.Advance()

        'Fire the progress event when the percentage changes.
        If nPercentProgress <> OutputProgress.GetPercent() Then
          ' The handler may set Cancel, which the loop condition checks.
          RaiseEvent Progress(OutputProgress.GetPercent(), Cancel)
          nPercentProgress = OutputProgress.GetPercent()
        End If

      Loop While bytesread > 0 And Not Cancel

      'Write the hash of the file after its contents.
      hasher.TransformFinalBlock(buffer, 0, bytesread)
      ' Without a cancel, bytesread is 0 here, so the final block adds nothing and the 16-byte
      ' digest covers exactly the copied contents.
      ArchiveStream.Write(hasher.Hash, 0, hasher.Hash.Length)
      input_strm.Close()

    End Using

    'Remove the temporary copy.
    Try
      ' temp_file stays empty when no copy was made, and File.Exists then returns False. Delete
      ' errors are ignored so a leftover copy does not fail the archive.
      If File.Exists(temp_file) Then
        File.Delete(temp_file)
      End If
    Catch ex As Exception
    End Try

  End Sub

#End Region

#Region "Unarchive Functions"

  'Extracts all files from the archive into the output directory, adding the prefix to each file name.
  Friend Function ExtractArchive(ByVal FileNamePrefix As String, _
                                 ByVal Archive As String, _
                                 ByVal OutputDirectory As String) As String

    Return ExtractArchive(FileNamePrefix, Archive, OutputDirectory, String.Empty)

  End Function

#Region "Unarchive single file from archive"

  '#########################################################################
  ' Unarchive From Archive
  '#########################################################################
  'Extracts the files of the specified archive into the output directory.
  'Returns the path of the extracted file whose extension matches, or empty string.
  '#########################################################################
  Friend Function ExtractMainFile(ByRef NewFileName As String, _
                                  ByVal Archive As String, _
                                  ByVal OutputDirectory As String, _
                                  ByVal Password As String) As String

    'Set return value.
    Dim Result As String = String.Empty

    ' NewFileName is ByRef. The first record sets it through GetAvailableFileName, and every later
    ' record reuses it, so all files share one chosen name with their own base names and
    ' extensions.
    Dim enc As New ASCIIEncoding

    'Path of the last extracted file.
    Dim current_file As String = String.Empty

    'Flag to halt the unarchiving of the file.
    Dim cancel As Boolean = False

    '***************************** Write File From Archive *****************************
    Try

      'Create the progress tracker.
      Dim oprogress As New ProgressTracker2()

      'Set initial progress value.
      Dim archive_info As New FileInfo(Archive)
      ' Total progress is the archive length in 4,096-byte blocks, rounded to nearest. It includes
      ' the header, names and digests, so it only approximates the per-chunk advances.
      oprogress.Restart(Convert.ToInt32(archive_info.Length / 4096))

      'Create a file stream to read the archive.
      Using archive_stream As FileStream = archive_info.OpenRead()

        'Create an array of bytes to read the header information into.
        Dim header(2) As Byte

        'Read the initial 3 bytes of the header into the array.
        archive_stream.Read(header, 0, header.Length)

        'Get a string from the three bytes.  This should indicate the number of files stored in the archive.
        Dim filecount As Integer = Convert.ToInt32(enc.GetString(header).Trim)

        ' A non-numeric count header throws and yields an empty result. Files written before a
        ' failure or cancel stay on disk, but the result is reset to empty.
        For i As Integer = 0 To filecount - 1

          'Write file from archive.
          current_file = UnarchiveFileFromArchive(i = 0, NewFileName, archive_stream, OutputDirectory, oprogress, cancel)

          'If the file name is empty string then the archive file is corrupt or the user
          'cancelled, set the result to empty string and stop.
          If String.IsNullOrEmpty(current_file) Or cancel Then

            'Set return value to empty string.
            Result = String.Empty

            'Break from loop.
            Exit For
          End If

          'Check the extension of the file, if it matches set the return value to it.
          If Path.GetExtension(current_file).ToLower.Equals(StringResources.wd(221365080)) Then
            ' If several files match, the last one wins.
            Result = current_file
          End If
        Next
      End Using

    Catch ex As Exception

      '******************************** Handle Exception *********************************
      Result = String.Empty

    End Try

    Return Result

  End Function

  ''' <summary>
  ''' Picks a NewFileName whose prefix, separator and name pattern has no match in OutputDirectory.
  ''' It tries NewFileName first, then the numbered format resource with i = 1, 2, .... After 1,000
  ''' tries the last candidate is returned even if it is still taken. A missing OutputDirectory
  ''' makes GetFiles throw.
  ''' </summary>
  Private Function GetAvailableFileName(ByVal OutputDirectory As String, _
                                        ByVal FileNamePrefix As String, _
                                        ByVal NewFileName As String) As String

    Dim file As String = NewFileName
    Dim profile As String = FileNamePrefix + StringResources.wd(221365071) + file
    Dim i As Integer = 0
    Do While i < 1000 AndAlso Directory.GetFiles(OutputDirectory, profile + StringResources.wd(221365092)).Length > 0 'Allows a thousand files named the same thing before giving up.
      i += 1
      file = String.Format(StringResources.wd(221365111), NewFileName, i)
      profile = FileNamePrefix + StringResources.wd(221365071) + file
    Loop

    'Return the value.
    Return file

  End Function

  'Reads a file from an archive stream.
  'Parameters: True/False value (True for the first file of the archive), string (new name for the file), stream (archive),
  'string (output directory for file), ProgressTracker2 (contains progress information), boolean (value representing if
  'extraction should be cancelled, should be set to False on call.)
  'The function returns the path to the extracted file; EMPTY STRING SHOULD ALWAYS BE ASSUMED WAS AN ERROR.
  Private Function UnarchiveFileFromArchive(ByVal SingleFile As Boolean, _
                                            ByRef NewFileName As String, _
                                            ByVal ByteStream As Stream, _
                                            ByVal OutputDirectory As String, _
                                            ByVal OutputProgress As ProgressTracker2, _
                                            ByRef Cancel As Boolean) As String

    '****************** Get filename and extension *********************************
    'Create an Ascii encoder to read information from output stream.
    Dim enc As New ASCIIEncoding

    'Create new array of bytes to write new filename information to.
    Dim FileNameFromArchive(254) As Byte

    'Read the filename from the output stream.
    ByteStream.Read(FileNameFromArchive, 0, FileNameFromArchive.Length)

    'Create a string from the array of bytes and trim the padding off the string.
    Dim filename As String = enc.GetString(FileNameFromArchive).Trim

    '*************** Get the length of the file *********************************
    'Create a new array of bytes to put length of file into.
    Dim FileLengthFromArchive(9) As Byte

    'Read the length from the stream.
    ByteStream.Read(FileLengthFromArchive, 0, FileLengthFromArchive.Length)

    'Create a string variable from the file length and trim the padding off the string.
    Dim str_length As String = enc.GetString(FileLengthFromArchive).Trim

    'Set the actual file length.
    Dim filelength As Long = Convert.ToInt64(str_length, 16)

    'Create an array of bytes that will store the hash stored after the file.
    Dim eofmarker(15) As Byte

    'Find the extension of the file.
    Dim ext As String = Path.GetExtension(filename).ToLower

    'Check for a compound extension.
    If ext.Equals(StringResources.wd(221365100)) Then
      ' For this extension, the extension is taken from the last marker occurrence instead, so
      ' basename excludes the whole compound ending.
      ext = filename.Substring(filename.LastIndexOf(StringResources.wd(221365011)))
    End If

    'Create a variable to store the file name minus the extension.
    Dim basename As String = filename.Substring(0, (filename.Length - ext.Length))

    'We only want to call get available file name for the first file of the archive.
    If SingleFile Then

      'Get an available file name.
      NewFileName = GetAvailableFileName(OutputDirectory, basename, NewFileName)

    End If

    'Set full path the filename
    Dim OutputFilePath As String = CombinePaths(OutputDirectory, basename + StringResources.wd(221365071) + NewFileName + ext)

    'The file must be written inside the output directory.
    If Not IsInsideDirectory(OutputDirectory, OutputFilePath) Then
      ' A stored name with ".." segments could resolve outside OutputDirectory. The empty result
      ' makes the caller stop.
      Return String.Empty
    End If

    'Check to see if file exists.
    If File.Exists(OutputFilePath) Then
      ' Existing files are never overwritten; returning empty also stops the extraction.
      Return String.Empty
    End If

    'Buffer to read extracted file information into.
    Dim out() As Byte
    Dim chunksize As Integer
    Dim bytesread As Integer
    Dim nPercentProgress As Integer

    'Create filestream to write new file to.
    Using istrm As FileStream = File.Create(OutputFilePath)

      '*************************** Write the output stream to the file ********************

      out = New Byte(4095) {}

      ' The bound is inclusive, so there are filelength\4096 + 1 passes. 5000 bytes are read as
      ' 4096 then 904; 8192 bytes as 4096, 4096, then 0; an empty file makes one 0-byte pass.
      ' Every pass advances progress once.
      For i As Long = 0 To filelength Step out.Length

        'Set the size of this chunk.
        chunksize = out.Length

        'The last chunk may be smaller than the buffer.
        If (filelength - i) < out.Length Then
          ' Limiting the last chunk keeps the read from taking bytes of the digest that follows.
          chunksize = (filelength - i)
        End If

        'Read input from input stream.
        bytesread = ByteStream.Read(out, 0, chunksize)

        'Write the input to the output stream.
        istrm.Write(out, 0, bytesread)

        'Increment the output progress count.
        OutputProgress.Advance()

        'Check to see if there was a change in the current percentage progress.
        If nPercentProgress <> OutputProgress.GetPercent() Then

          'Fire the progress event.
          RaiseEvent Progress(OutputProgress.GetPercent(), Cancel)

          'Set the current progress.
          nPercentProgress = OutputProgress.GetPercent()

        End If

        'If the extraction is cancelled we will find out here.
        If Cancel Then Exit For

      Next

      'Read the hash stored after the file.
      ByteStream.Read(eofmarker, 0, eofmarker.Length)

    End Using

    ' istrm is closed by this point; ComputeMd5Hash opens the same file, which File.Create's
    ' exclusive stream would not allow. After a cancel the hash is not checked and the path is
    ' returned, but the caller stops on Cancel.
    If Not Cancel Then

      'Retrieve MD5 hash for the extracted file.
      Dim currfilehash() As Byte = ComputeMd5Hash(OutputFilePath)

      'Check to see if hash in stream matches that of file.  If not set return value to empty string.
      If Not compareHashes(eofmarker, currfilehash) Then
        ' On a mismatch the written file stays on disk, but the empty result stops the extraction.
        OutputFilePath = String.Empty
      End If
    End If

    'Return the value.
    Return OutputFilePath

  End Function

#End Region

#Region "Unarchive All Files"

  'Unarchives each file from the archive.
  'Parameters: string (prefix for file names), string (archive name), string (output directory), string (password)
  'Returns the path of the extracted file whose extension matches, or empty string.
  Friend Function ExtractArchive(ByVal FileNamePrefix As String, _
                                 ByVal Archive As String, _
                                 ByVal OutputDirectory As String, _
                                 ByVal Password As String) As String

    'Set return value.
    Dim Result As String = String.Empty

    '**************** Create the ASCII encoder. ****************
    Dim enc As New System.Text.ASCIIEncoding

    'Path of the last extracted file.
    Dim current_file As String = String.Empty

    'Flag to halt the extraction of files from the archive.
    Dim cancel As Boolean = False

    ' Same flow as ExtractMainFile, except every file is named FileNamePrefix plus its stored
    ' name. Any exception, including a non-numeric count header, gives an empty result.
    Try

      'Create progress information.
      Dim oprogress As New ProgressTracker2()

      'Set initial progress value.
      Dim archive_info As New FileInfo(Archive)
      oprogress.Restart(Convert.ToInt32(archive_info.Length / 4096))

      '*************************** Read data from stream. ****************************

      'Create file stream to read data from archive.
      Using archive_strm As FileStream = archive_info.OpenRead()

        'Create an array to read the header into.
        Dim header(2) As Byte

        'Read three bytes into the array.
        archive_strm.Read(header, 0, header.Length)

        'Get the number of files in the archive that is being unarchived.
        Dim filecount As Integer = Convert.ToInt32(enc.GetString(header).Trim)

        '************************ Extract data from archive stream. *********************

        For i As Integer = 0 To filecount - 1

          '**************** Get the extracted file from the archive. **************
          current_file = UnarchiveFileFromArchive(FileNamePrefix, archive_strm, OutputDirectory, oprogress, cancel)

          '***************** Handle results of extraction. ***********************
          'If the filepath is equal to empty string there has been an error somewhere
          'along the line and we should stop.
          If String.IsNullOrEmpty(current_file) Or cancel Then

            ' Files extracted before the failing one stay in OutputDirectory.
            Result = String.Empty
            Exit For

          End If

          'Check the extension of the file, if it matches set the return value to it.
          If Path.GetExtension(current_file).ToLower.Equals(StringResources.wd(221365080)) Then
            ' If several files match, the last one wins.
            Result = current_file
          End If

        Next

      End Using

    Catch ex As Exception

      '******************************** Handle Exception *********************************
      Result = String.Empty

    End Try

    Return Result

  End Function

  'Reads a file from an archive stream and writes it to the output directory, adding the prefix to its name.
  'The function returns the path to the extracted file; EMPTY STRING SHOULD ALWAYS BE ASSUMED WAS AN ERROR.
  Private Function UnarchiveFileFromArchive(ByVal FileNamePrefix As String, _
                                            ByVal ByteStream As Stream, _
                                            ByVal OutputDirectory As String, _
                                            ByVal OutputProgress As ProgressTracker2, _
                                            ByRef Cancel As Boolean) As String

    ' Reads the fixed-width fields in record order, a 255-byte name and then a 10-byte hex length,
    ' trimming the padding.
    Dim enc As New ASCIIEncoding

    'Read the filename from the stream.
    Dim FileNameFromArchive(254) As Byte
    ByteStream.Read(FileNameFromArchive, 0, FileNameFromArchive.Length)
    Dim filename As String = enc.GetString(FileNameFromArchive).Trim

    'Read the length of the file from the stream.
    Dim FileLengthFromArchive(9) As Byte
    ByteStream.Read(FileLengthFromArchive, 0, FileLengthFromArchive.Length)
    Dim str_length As String = enc.GetString(FileLengthFromArchive).Trim
    ' Non-hex text throws FormatException, which ExtractArchive turns into an empty result.
    Dim filelength As Long = Convert.ToInt64(str_length, 16)

    'Create an array of bytes that will store the hash stored after the file.
    Dim eofmarker(15) As Byte

    'Set full path the filename
    Dim OutputFilePath As String = CombinePaths(OutputDirectory, FileNamePrefix + filename)

    'The file must be written inside the output directory.
    If Not IsInsideDirectory(OutputDirectory, OutputFilePath) Then
      ' A stored name with ".." segments could resolve outside OutputDirectory; refusing it stops
      ' the extraction.
      Return String.Empty
    End If

    'Check to see if file exists.
    If File.Exists(OutputFilePath) Then
      ' Existing files are never overwritten.
      Return String.Empty
    End If

    Dim out() As Byte
    Dim chunksize As Integer
    Dim bytesread As Integer
    Dim nPercentProgress As Integer

    Using istrm As FileStream = File.Create(OutputFilePath)

      out = New Byte(4095) {}

      ' Inclusive bound: filelength\4096 + 1 passes, the last possibly of 0 bytes.
      For i As Long = 0 To filelength Step out.Length

        'Set the size of this chunk.
        chunksize = out.Length

        ' Limiting the last chunk leaves the 16 digest bytes in the stream for the read below.
        If (filelength - i) < out.Length Then
          chunksize = (filelength - i)
        End If

        'Copy a chunk from the archive to the file.
        bytesread = ByteStream.Read(out, 0, chunksize)
        istrm.Write(out, 0, bytesread)

        'Increment the output progress count.
        OutputProgress.Advance()

        'Fire the progress event when the percentage changes.
        If nPercentProgress <> OutputProgress.GetPercent() Then
          RaiseEvent Progress(OutputProgress.GetPercent(), Cancel)
          nPercentProgress = OutputProgress.GetPercent()
        End If

        If Cancel Then Exit For

      Next

      'Read the hash stored after the file.
      ByteStream.Read(eofmarker, 0, eofmarker.Length)

    End Using

    ' The hash is checked only after istrm is closed, because ComputeMd5Hash must open the same
    ' file. After a cancel the unchecked path is returned and the caller stops on Cancel.
    If Not Cancel Then

      'Check to see if hash in stream matches that of file.  If not set return value to empty string.
      Dim currfilehash() As Byte = ComputeMd5Hash(OutputFilePath)
      If Not compareHashes(eofmarker, currfilehash) Then
        OutputFilePath = String.Empty
      End If
    End If

    Return OutputFilePath

  End Function

#End Region

#End Region

#Region "Hash Functions"

#Region "Function ComputeMd5Hash(ByVal FilePath As String)"

  ''' <summary>
  ''' Opens with FileMode.Open, so a missing file throws. hash.Hash holds the same 16 bytes that
  ''' ComputeHash returned.
  ''' </summary>
  Private Function ComputeMd5Hash(ByVal FilePath As String) As Byte()

    'Open the file.
    Dim fst As New FileStream(FilePath, System.IO.FileMode.Open)

    'Hash provider.
    Dim hash As New MD5CryptoServiceProvider

    'Byte value that will contain the hash value for the file
    Dim hashValue() As Byte

    'Read the input file, and compute its hash.
    hashValue = hash.ComputeHash(fst)

    'Close the file.
    fst.Close()

    'Return hash for file.
    Return hash.Hash

  End Function

#End Region

#Region "Compare hashes."

  'Returns true iff hashes are identical.
  'Parameters: Byte array for first MD5 hash, second byte array to be compared.
  Private Function compareHashes(ByVal OrigHash() As Byte, _
                                 ByVal CompHash() As Byte) As Boolean

    'Set initial return value.
    Dim retvalue As Boolean = True

    'First check to see if the two hashes are the same length.
    If OrigHash.Length <> CompHash.Length Then
      'Hashes are of different lengths, the files probably aren't the same.
      retvalue = False
    Else

      'Next check to see if the values are the same in the two byte arrays.
      For i As Integer = 0 To OrigHash.Length - 1
        ' Stops at the first differing byte; arrays of different lengths are never equal.
        If OrigHash(i) <> CompHash(i) Then
          'We found at least one value that is different, set the value and exit.
          retvalue = False
          Exit For
        End If
      Next
    End If

    'Return the value.
    Return retvalue

  End Function

#End Region

#End Region

#End Region

#End Region

  'Signature of the progress event.
  Public Delegate Sub ProgressCallback(ByVal PercentProgress As Integer, ByRef Cancel As Boolean)

End Class
