' Packs several files into one archive file and unpacks them again, with path helpers for a work
' directory below the cache path. CreateArchive writes a file count and then one entry per file
' through WriteFileToStream; ExtractArchiveFrom and ExtractArchiveTo read the count and pass the
' same open stream to one of the two ReadStreamToFile overloads per entry, so each entry must be
' consumed completely for the next header to line up. Every entry ends in an MD5 of its contents
' that the reader checks against the file it wrote. Both directions step a ProgressTracker in 4096
' byte blocks and call the registered progress handlers, which can cancel through their ByRef
' flag.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography

Public NotInheritable Class FilePackager
    ''' <summary>
    ''' Handlers receive the current progress value and may set cancel to True to stop packing or
    ''' unpacking after the current block.
    ''' </summary>
    Public Delegate Sub ProgressCallback(ByVal value As Integer, ByRef cancel As Boolean)

    ''' <summary>
    ''' Multicast delegate rebuilt by AddProgressHandler and RemoveProgressHandler; the copy loops
    ''' take a local copy of it before invoking it.
    ''' </summary>
    Private notifyCopyHandlers As ProgressCallback
    Private mylogger As ArchiveLogger


    Public Sub New()
        mylogger = New ArchiveLogger("logs", "common_fileman")

    End Sub

    ''' <summary>
    ''' Synchronized locks on the instance, so concurrent adds and removes cannot overwrite each
    ''' other's rebuilt delegate.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub AddProgressHandler(ByVal handler As ProgressCallback)
        notifyCopyHandlers = CType([Delegate].Combine(notifyCopyHandlers, handler), ProgressCallback)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub RemoveProgressHandler(ByVal handler As ProgressCallback)
        notifyCopyHandlers = CType([Delegate].Remove(notifyCopyHandlers, handler), ProgressCallback)
    End Sub

#Region "Path utils"
    Friend Shared Function CombineRelativePath(ByVal basePath As String, ByVal relativePath As String) As String
        ' Make sure we don't try to make a rooted path relative.
        While relativePath.StartsWith(Path.DirectorySeparatorChar)
            relativePath = relativePath.Substring(1)
        End While

        ' With leading separators stripped, a path that is still rooted, such as one starting with
        ' a drive letter, is refused, since Path.Combine would otherwise drop basePath.
        If Path.IsPathRooted(relativePath) Then
            Throw New ArgumentException("Do not specify a rooted path.: " & relativePath)
        End If

        Dim result As String = Path.Combine(basePath, relativePath)
        Return result
    End Function

    Friend Shared Function GetUniqueFileName(ByVal fullpath As String) As String
        Dim intFileNameModifier As Integer = 1
        Dim fullFilePathWithModifier As String = fullpath

        If File.Exists(fullFilePathWithModifier) Then

            Dim FileNameOnly As String = Path.GetDirectoryName(fullpath)
            Dim Extension As String = Path.GetExtension(fullpath)
            Dim PathOnly As String = Path.GetFileNameWithoutExtension(fullpath)

            'Keep looping through until we find a new filename
            Do While File.Exists(fullFilePathWithModifier)
                ' FileNameOnly holds the directory and PathOnly the bare name; numbering starts at
                ' 1, so an existing C:\d\a.txt leads to C:\d\a 1.txt, then C:\d\a 2.txt, until a
                ' free name is found.
                Dim NewFileNameOnly As String = PathOnly & " " & intFileNameModifier.ToString() & Extension
                fullFilePathWithModifier = CombineRelativePath(FileNameOnly, NewFileNameOnly)
                intFileNameModifier += 1
            Loop
        End If

        Return fullFilePathWithModifier
    End Function

    Friend Shared Function GetUniqueDirectoryName(ByVal fullpath As String) As String
        Dim intFileNameModifier As Integer = 1
        Dim incrPath As String = fullpath
        Do While Directory.Exists(incrPath)
            ' Each candidate is built from the original path, so C:\d\ becomes C:\d 1, then C:\d
            ' 2, never C:\d 1 2; a path that does not exist comes back unchanged.
            incrPath = fullpath.TrimEnd(New Char() {"\"c}) & " " & intFileNameModifier.ToString()
            intFileNameModifier += 1
        Loop
        Return incrPath
    End Function

    Friend Shared Function GetWorkDirectory() As String
        Dim r_tempfile As String = CombineRelativePath(AppDirectory.CachePath, "tempfiles")

        Return r_tempfile
    End Function

    ''' <summary>
    ''' Creates a new, uniquely named directory below the work directory.
    ''' </summary>
    Friend Shared Function CreateUniqueDirectory(ByVal customhandle As String) As String
        Dim tempDirPath As String = CombineRelativePath(GetWorkDirectory, customhandle)


        Do
            ' Each pass appends another random segment below the previous candidate, so a
            ' collision nests one level deeper; CreateDirectory then creates every missing level.
            tempDirPath = CombineRelativePath(tempDirPath, Path.GetRandomFileName())

        Loop While System.IO.Directory.Exists(tempDirPath)

        Directory.CreateDirectory(tempDirPath)


        Return tempDirPath
    End Function

    Friend Shared Sub DeleteWorkFile(ByVal tempfile As String)
        ' Only paths starting with the work directory are deleted, and the containing folder is
        ' removed as well once it holds no files.
        If tempfile.StartsWith(GetWorkDirectory()) Then
            File.Delete(tempfile)
            Dim tempFolder As String = Path.GetDirectoryName(tempfile)
            If Directory.GetFiles(tempFolder).Length = 0 Then
                Directory.Delete(tempFolder)
            End If

        Else
            Throw New Exception(String.Format("Cannot delete [{0}] from folder [{1}]", tempfile, GetWorkDirectory()))

        End If
    End Sub
#End Region


#Region "Compressing and Packing Functions"

    Friend Function CreateArchive(ByVal dest As String, ByVal incomingFiles() As String) As Boolean
        Return CreateArchive(dest, incomingFiles, String.Empty)
    End Function
    ''' <summary>
    ''' Writes the given files into one package: a three character file count, then for each file
    ''' a 255 character name field, a 10 character hex length field, the file contents
    ''' and the 16 byte MD5 hash of the contents.
    ''' </summary>
    Friend Function CreateArchive(ByVal dest As String, ByVal incomingFiles() As String, ByVal header As String) As Boolean
        Dim myprogress As New ProgressTracker
        Dim r_status As Boolean = True
        Dim r_encoder As New System.Text.ASCIIEncoding
        Dim r_count As Integer = 0
        ' Set through WriteFileToStream's ByRef argument when a progress handler asks to cancel.
        Dim r_cancel As Boolean = False

        Try
            If mylogger.GetLevel() = 3 Then mylogger.WriteLog(3, "Pack function checking file {0}.", New Object() {dest})


            Dim tempsize As Long = 0 ' virtual size of files when packed as 4096 byte blocks, not true size

            For Each item In incomingFiles
                If Not String.IsNullOrEmpty(item) Then
                    ' Empty or null entries are skipped and left out of the count written to the
                    ' header.
                    r_count += 1
                    Dim info As New FileInfo(item)
                    ' The division yields a Double that Convert.ToInt32 rounds to even, e.g. 10000
                    ' bytes gives 2.44 and counts as 2 blocks, while files up to 2048 bytes count
                    ' as 0.
                    tempsize += Convert.ToInt32(info.Length / 4096)

                End If

            Next

            myprogress.Maximum = Convert.ToInt32(tempsize)
            Using outputstream As FileStream = File.Create(dest)
                Dim header_data As Byte()
                ' D3 zero-pads the count, e.g. 7 becomes "007"; the reader takes exactly three
                ' bytes back.
                header_data = r_encoder.GetBytes(String.Format("{0,3:D3}", r_count).ToCharArray)
                outputstream.Write(header_data, 0, header_data.Length) ' holds number of files contained in stream.
                For Each fs In incomingFiles
                    If Not String.IsNullOrEmpty(fs) Then
                        WriteFileToStream(fs, outputstream, myprogress, r_cancel)
                    End If
                    ' A cancel from a handler stops after the current file, and the partial
                    ' archive is deleted below.
                    If r_cancel Then Exit For
                Next

            End Using
        Catch er As Exception
            If mylogger.GetLevel() = 3 Then mylogger.WriteLog(3, "Pack function failure: [{0}].", New Object() {er.ToString})
            r_status = False
        End Try

        ' A cancel or any exception, including the length check in WriteFileToStream, removes the
        ' destination file and returns False.
        If r_cancel Or Not r_status Then

            Try
                If File.Exists(dest) Then File.Delete(dest)
            Catch fx As Exception
                If mylogger.GetLevel() = 3 Then mylogger.WriteLog(3, "Error deleting incomplete dest file: [{0}-{1}].", New Object() {dest, fx.ToString})
            End Try

            r_status = False
        End If

        Return r_status

    End Function
    Private Sub WriteFileToStream(ByVal filepath As String, ByVal output As Stream, ByVal progressmeter As ProgressTracker, ByRef cancelled As Boolean)
        Dim tempfile As String = String.Empty
        Dim r_sourcefile As FileInfo

        ' files with a .storage extension are packed from a temporary copy
        If Path.GetExtension(filepath).ToLower.Equals(".storage") Then
            If mylogger.GetLevel() = 3 Then mylogger.WriteLog(3, "WriteFileToStream checking file {0}.", New Object() {filepath})
            ' The copy is read in place of the original, but the entry is still named after the
            ' original file.
            tempfile = Path.GetTempFileName
            If (File.Exists(tempfile)) Then File.Delete(tempfile)
            File.Copy(filepath, tempfile, True)
            r_sourcefile = New FileInfo(tempfile)
        Else
            r_sourcefile = New FileInfo(filepath)
        End If

        Dim hexlen As String = Hex(r_sourcefile.Length)
        Dim encoder As New System.Text.ASCIIEncoding
        Dim encoded As Byte()

        Dim MD5_hasher As MD5 = System.Security.Cryptography.MD5.Create

        Dim current_read As Integer
        Dim old_total_read As Integer


        If mylogger.GetLevel() = 3 Then mylogger.WriteLog(3, "Packing file [{0}].", New Object() {filepath})
        ' Alignment 255 right-aligns the name with leading spaces, which the reader removes with
        ' Trim; the D255 specifier has no effect on a string argument.
        Dim header_string As String = String.Format("{0,255:D255}", Path.GetFileName(filepath))
        Dim r_header_data As Byte() = encoder.GetBytes(header_string.ToCharArray)
        output.Write(r_header_data, 0, r_header_data.Length)

        ' Ten hex digits cover lengths below 16^10 bytes; a longer length throws and ends packing
        ' through CreateArchive's Catch.
        If hexlen.Length > 10 Then Throw New Exception(String.Format("File length of [{0}] sent for packing exceed max length of 10 bytes.", filepath))
        ' For example, a 10000 byte file gives "2710", right-aligned to ten characters with six
        ' leading spaces.
        Dim header_string2 As String = String.Format("{0,10:D10}", hexlen)
        Dim header2_data As Byte() = encoder.GetBytes(header_string2.ToCharArray)
        output.Write(header2_data, 0, header2_data.Length)
        Using input As FileStream = r_sourcefile.OpenRead
            encoded = New Byte(4095) {}
            ' Each pass copies up to 4096 bytes to the output and into the running MD5, then
            ' advances progress; handlers run only when the integer progress value changes.
            Do
                current_read = input.Read(encoded, 0, encoded.Length)
                output.Write(encoded, 0, current_read)
                MD5_hasher.TransformBlock(encoded, 0, current_read, encoded, 0)
                progressmeter.ProgressStep()

                If old_total_read <> progressmeter.ProgressValue Then
                    Dim handler As ProgressCallback = notifyCopyHandlers
                    If handler IsNot Nothing Then
                        handler.Invoke(progressmeter.ProgressValue, cancelled)
                    End If
                    old_total_read = progressmeter.ProgressValue
                End If
            Loop While current_read > 0 And cancelled = False

            ' The final call, normally with the 0 bytes of the last read, completes the hash so
            ' Hash holds the 16 bytes written after the contents.
            MD5_hasher.TransformFinalBlock(encoded, 0, current_read)
            output.Write(MD5_hasher.Hash, 0, MD5_hasher.Hash.Length)
            input.Close()
        End Using

        ' Removes the temporary copy if one was made; a failure here is ignored so the packed
        ' entry still counts.
        Try
            If File.Exists(tempfile) Then
                File.Delete(tempfile)
            End If
        Catch

        End Try

    End Sub
    Friend Function ExtractArchive(ByVal filename As String, ByVal packedfile As String, ByVal destinationFolder As String) As String
        ' The filename argument becomes the prefix placed before each stored name.
        Return ExtractArchiveFrom(filename, packedfile, destinationFolder, String.Empty)
    End Function
    ''' <summary>
    ''' Like ExtractArchiveFrom, but outputs are named stored name, underscore, then a suffix chosen
    ''' for the first entry and shared by the rest; filename returns that suffix to the caller.
    ''' </summary>
    Friend Function ExtractArchiveTo(ByRef filename As String, ByVal packedfile As String, ByVal destinationFolder As String, ByVal customhandle As String) As String
        Dim r_resultval As String = String.Empty
        Dim r_encoder As New System.Text.ASCIIEncoding
        Dim r_unpackedfile As String = String.Empty
        Dim r_cancel As Boolean = False

        Try

            Dim myProgress As New ProgressTracker
            Dim source_file As New FileInfo(packedfile)
            ' The progress maximum is the archive size in 4096 byte blocks, rounded by
            ' Convert.ToInt32.
            myProgress.Maximum = Convert.ToInt32(source_file.Length / 4096)
            Using packed_reader As FileStream = source_file.OpenRead

                ' read the file count header
                Dim envheader_data(2) As Byte
                packed_reader.Read(envheader_data, 0, envheader_data.Length)
                ' Reads the three ASCII digits written by CreateArchive; a header that is not a
                ' number throws, and the Catch returns an empty string.
                Dim content_count As Integer = Convert.ToInt32(r_encoder.GetString(envheader_data).Trim)
                For i As Integer = 0 To content_count - 1
                    ' i = 0 marks the first entry, the only one that picks a fresh suffix.
                    r_unpackedfile = ReadStreamToFile(i = 0, filename, packed_reader, destinationFolder, myProgress, r_cancel)
                    ' must return nothing or unpacked file or doesn match and has to be removed
                    If String.IsNullOrEmpty(r_unpackedfile) Or r_cancel Then
                        r_resultval = String.Empty
                        Exit For
                    End If ' else

                    ' The result is the path of the last .storage entry; an archive without one
                    ' returns an empty string even when every entry was extracted.
                    If Path.GetExtension(r_unpackedfile).ToLower.Equals(".storage") Then
                        r_resultval = r_unpackedfile
                    End If

                Next

            End Using
        Catch
            r_resultval = String.Empty
        End Try

        Return r_resultval

    End Function
    ''' <summary>
    ''' Returns a suffix for names of the form filename_suffix: basename itself if no file in
    ''' testfilepath starts with that name, else basename_1, basename_2 and so on, stopping after
    ''' 1000 tries. For filename "rep" and basename "x", an existing rep_x.txt leads to "x_1".
    ''' </summary>
    Private Function GetValidIncrementalFileName(ByVal testfilepath As String, ByVal filename As String, ByVal basename As String) As String
        Dim sanitfilename As String = basename
        Dim fullfilenameonly As String = filename & "_" & sanitfilename
        Dim sanity_count As Integer = 0
        While sanity_count < 1000 AndAlso Directory.GetFiles(testfilepath, fullfilenameonly & "*").Length > 0
            sanity_count += 1
            sanitfilename = String.Format("{0}_{1}", basename, sanity_count)
            fullfilenameonly = filename & "_" & sanitfilename
        End While

        Return sanitfilename
    End Function
    Private Function ReadStreamToFile(ByVal firstfile As Boolean, ByRef destinationfile As String, ByVal inputsteam As Stream, ByVal outputDirectory As String, ByVal progressmeter As ProgressTracker, ByRef cancel As Boolean) As String
        Dim encoder As New System.Text.ASCIIEncoding
        Dim fileheader_data(254) As Byte
        inputsteam.Read(fileheader_data, 0, fileheader_data.Length)
        Dim filename As String = encoder.GetString(fileheader_data).Trim
        Dim filelength_data(9) As Byte
        inputsteam.Read(filelength_data, 0, filelength_data.Length)
        Dim length_Str As String = encoder.GetString(filelength_data).Trim
        ' The ten characters are parsed as hexadecimal after the padding is trimmed, e.g. "
        ' 2710" gives 10000.
        Dim file_length As Long = Convert.ToInt64(length_Str, 16)
        Dim encryptdata_val(15) As Byte
        Dim filenameonly As String = Path.GetExtension(filename).ToLower

        ' A .storage extension keeps its stored case, other extensions are lower-cased, so "a.TXT"
        ' becomes a_suffix.txt while "b.STORAGE" becomes b_suffix.STORAGE.
        If filenameonly.Equals(".storage") Then
            filenameonly = filename.Substring(filename.LastIndexOf("."))
        End If
        Dim file_name As String = filename.Substring(0, filename.Length - filenameonly.Length)
        If firstfile Then
            ' Only the first entry picks a suffix; it is written back through the ByRef argument
            ' and reused for later entries.
            destinationfile = GetValidIncrementalFileName(outputDirectory, file_name, destinationfile)
        End If
        Dim unpackedPath As String = CombineRelativePath(outputDirectory, file_name & "_" & destinationfile & filenameonly)
        ' A name that resolves outside outputDirectory, for example through "..", or one that
        ' already exists is refused with an empty string, which ends the whole extraction.
        If Not IsInsideFolder(outputDirectory, unpackedPath) OrElse File.Exists(unpackedPath) Then
            Return String.Empty
        End If
        Dim old_totalRead As Integer
        Using unpackedfile As FileStream = File.Create(unpackedPath)
            Dim unpackBuffer(4095) As Byte
            Dim totalRead As Integer = 0
            ' The bound is inclusive, so 10000 bytes are read as 4096, 4096 and 1808, while 8192
            ' bytes take a third pass of 0 bytes; the value assigned to rSize is always below 4096
            ' in the short case.
            For subtotal As Long = 0 To file_length Step unpackBuffer.Length
                Dim rSize As Integer = unpackBuffer.Length
                'determine the last chunk size
                If file_length - subtotal < unpackBuffer.Length Then
                    rSize = file_length - subtotal
                End If

                totalRead = inputsteam.Read(unpackBuffer, 0, rSize)
                unpackedfile.Write(unpackBuffer, 0, totalRead)
                progressmeter.ProgressStep()
                If old_totalRead <> progressmeter.ProgressValue Then
                    Dim handler As ProgressCallback = notifyCopyHandlers
                    If handler IsNot Nothing Then
                        handler.Invoke(progressmeter.ProgressValue, cancel)
                    End If
                    old_totalRead = progressmeter.ProgressValue
                End If
                ' On a cancel the entry is left partly read, and the caller stops on the flag
                ' without reading further entries.
                If cancel Then Exit For

            Next
            ' Reads the 16 byte MD5 stored after the contents, leaving the stream at the next
            ' entry's name field.
            inputsteam.Read(encryptdata_val, 0, encryptdata_val.Length)

        End Using

        If Not cancel Then
            ' The written file is hashed from disk and compared with the stored hash, and a
            ' mismatch returns an empty string; after a cancel the path is returned unchecked.
            Dim testchecksum As Byte() = GetMDHashByFile(unpackedPath)
            If Not CompareHash(encryptdata_val, testchecksum) Then
                unpackedPath = String.Empty
            End If
        End If
        Return unpackedPath
    End Function

    ''' <summary>
    ''' Unpacks each entry into destinationFolder as fileprefix followed by the stored name,
    ''' stopping at the first entry that is refused, fails its hash or is cancelled.
    ''' </summary>
    Friend Function ExtractArchiveFrom(ByVal fileprefix As String, ByVal packedfile As String, ByVal destinationFolder As String, ByVal customhandle As String) As String
        Dim r_resultval As String = String.Empty
        Dim r_encoder As New System.Text.ASCIIEncoding
        Dim r_unpackedfile As String = String.Empty
        Dim r_cancel As Boolean = False

        Try

            Dim myProgress As New ProgressTracker
            Dim source_file As New FileInfo(packedfile)
            myProgress.Maximum = Convert.ToInt32(source_file.Length / 4096)
            Using packed_reader As FileStream = source_file.OpenRead

                ' read the file count header
                Dim envheader_data(2) As Byte
                packed_reader.Read(envheader_data, 0, envheader_data.Length)
                Dim content_count As Integer = Convert.ToInt32(r_encoder.GetString(envheader_data).Trim)
                For i As Integer = 0 To content_count - 1
                    ' Each call reads name, length, contents and hash of one entry from the shared
                    ' stream, advancing it to the next entry.
                    r_unpackedfile = ReadStreamToFile(fileprefix, packed_reader, destinationFolder, myProgress, r_cancel)
                    ' must return nothing or unpacked file or doesn match and has to be removed
                    If String.IsNullOrEmpty(r_unpackedfile) Or r_cancel Then
                        r_resultval = String.Empty
                        Exit For
                    End If ' else

                    ' Returns the last extracted .storage path, or an empty string on any failure
                    ' or cancel.
                    If Path.GetExtension(r_unpackedfile).ToLower.Equals(".storage") Then
                        r_resultval = r_unpackedfile
                    End If

                Next

            End Using
        Catch
            r_resultval = String.Empty
        End Try

        Return r_resultval
    End Function


    Private Function ReadStreamToFile(ByVal encloseFileName As String, ByVal inputsteam As Stream, ByVal outputDirectory As String, ByVal progressmeter As ProgressTracker, ByRef cancel As Boolean) As String
        Dim r_encoder As New System.Text.ASCIIEncoding

        Dim fileheader_data(254) As Byte
        inputsteam.Read(fileheader_data, 0, fileheader_data.Length)
        Dim filename As String = r_encoder.GetString(fileheader_data).Trim


        Dim filelength_data(9) As Byte
        inputsteam.Read(filelength_data, 0, filelength_data.Length)
        Dim length_Str As String = r_encoder.GetString(filelength_data).Trim

        Dim file_length As Long = Convert.ToInt64(length_Str, 16)
        Dim encryptdata_val(15) As Byte
        ' The prefix is joined to the stored name with no separator, e.g. prefix "job_" and
        ' "data.storage" give job_data.storage.
        Dim unpackedPath As String = CombineRelativePath(outputDirectory, encloseFileName & filename)
        If Not IsInsideFolder(outputDirectory, unpackedPath) OrElse File.Exists(unpackedPath) Then
            Return String.Empty
        End If
        Dim old_totalRead As Integer
        Using unpackedfile As FileStream = File.Create(unpackedPath)
            Dim unpackBuffer(4095) As Byte
            Dim totalRead As Integer = 0

            ' Same inclusive chunk loop as the other overload, ending with a zero-length read when
            ' the length is a multiple of 4096.
            For subtotal As Long = 0 To file_length Step unpackBuffer.Length
                Dim rSize As Integer = unpackBuffer.Length
                'determine the last chunk size
                If file_length - subtotal < unpackBuffer.Length Then
                    rSize = file_length - subtotal
                End If

                totalRead = inputsteam.Read(unpackBuffer, 0, rSize)
                unpackedfile.Write(unpackBuffer, 0, totalRead)
                progressmeter.ProgressStep()
                If old_totalRead <> progressmeter.ProgressValue Then
                    Dim handler As ProgressCallback = notifyCopyHandlers
                    If handler IsNot Nothing Then
                        handler.Invoke(progressmeter.ProgressValue, cancel)
                    End If
                    old_totalRead = progressmeter.ProgressValue
                End If
                If cancel Then Exit For

            Next
            inputsteam.Read(encryptdata_val, 0, encryptdata_val.Length)

        End Using

        If Not cancel Then
            Dim testchecksum As Byte() = GetMDHashByFile(unpackedPath)

            If Not CompareHash(encryptdata_val, testchecksum) Then
                unpackedPath = String.Empty
            End If
        End If
        Return unpackedPath
    End Function


    Private Shared Function IsInsideFolder(ByVal folder As String, ByVal candidate As String) As Boolean
        ' The folder, or the current directory when empty, is made absolute with exactly one
        ' trailing separator, so C:\out accepts C:\out\a.txt but not C:\outside\a.txt or
        ' C:\out\..\a.txt; case is ignored.
        Dim root As String = Path.GetFullPath(If(String.IsNullOrEmpty(folder), ".", folder)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim full As String = Path.GetFullPath(candidate)
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    Friend Shared Function ToHexString(ByVal arrInput As Byte()) As String
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 0 To arrInput.Length - 1
            ' X2 gives two upper-case hex digits per byte, e.g. {10, 255} becomes "0AFF".
            sb.Append(arrInput(i).ToString("X2"))
        Next
        Return sb.ToString()
    End Function
    Private Function GetMDHashByFile(ByVal fs As String) As Byte()

        ' FileMode.Open requires the file to exist; the returned Hash holds the same bytes as the
        ' result of ComputeHash.
        Dim objFile As New FileStream(fs, FileMode.Open)

        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider

        Dim result As Byte() = md5.ComputeHash(objFile)

        objFile.Close()

        Return (md5.Hash)

    End Function
    Private Function CompareHash(ByVal hash1 As Byte(), ByVal hash2 As Byte()) As Boolean
        Dim Success As Boolean = True
        ' Arrays of different length never match; otherwise the first differing byte ends the
        ' loop.
        If hash1.Length <> hash2.Length Then
            Success = False

        Else
            For i As Integer = 0 To hash1.Length - 1
                If (hash1(i) <> hash2(i)) Then
                    Success = False
                    Exit For
                End If
            Next
        End If

        Return Success
    End Function
    Friend Shared Function ReplaceInvalidFileNameChars(ByVal basefilename As String, ByVal replacement As String) As String

        Dim returnstring As String = basefilename
        Dim invalidChars() As Char = Path.GetInvalidFileNameChars
        For Each c In invalidChars
            ' Each invalid character is replaced in turn, e.g. "a:b?c" with "_" gives "a_b_c" on
            ' Windows.
            returnstring = returnstring.Replace(c.ToString, replacement)
        Next

        Return returnstring

    End Function
    Friend Shared Function TrimTrailingSeparator(ByVal fullpath As String) As String
        Dim trimmed As String = fullpath.Trim
        ' Whitespace at both ends is trimmed first, then every trailing dot, so "name.. " becomes
        ' "name".
        Do While trimmed.EndsWith(".")
            trimmed = trimmed.Substring(0, trimmed.Length - 1)
        Loop
        Return trimmed
    End Function
#End Region

End Class
