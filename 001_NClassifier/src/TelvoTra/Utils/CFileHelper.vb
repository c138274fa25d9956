' Packs several files into one archive file and unpacks such archives, and also supplies shared
' helpers for temp folders, unique names and path checks. The archive opens with a three-digit
' ASCII entry count, and WriteToStream and ReadArchiveEntry write and read each entry. An entry
' holds a 255-character padded name, a 10-character hex length, the raw bytes and a 16-byte MD5 of
' those bytes. Archiving and extraction both count progress in 4096-byte steps and raise
' BackupProgess on each percentage change, and a handler can cancel through its ByRef flag. A
' failure, a cancellation or a digest mismatch makes CreateArchive return False and the extract
' methods return an empty string.
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO

Namespace TelvoTra.Utils
Public Class CFileHelper

#Region "Variables"

	''' <summary>
	''' Raised from the copy loops whenever the integer percentage changes; setting bCancel to True
	''' stops the current archive or extraction after the block being handled.
	''' </summary>
	Public Event BackupProgess(ByVal nPercentage As Integer, ByRef bCancel As Boolean)
	Public Const TEMP_SUBDIR As String = "temp"
	''' <summary>
	''' Resolves to "temp\HL", a folder below the temp subdirectory.
	''' </summary>
	Public Const HIGHLIGHTING_SUBDIR As String = TEMP_SUBDIR + "\HL"
	''' <summary>
	''' The log uses the CFH prefix; every message in this class is guarded by LogLevel = 3, so
	''' lower levels write nothing.
	''' </summary>
	Private m_Log As AppLog
#End Region

#Region "Constructors"

	Public Sub New()
		m_Log = New AppLog("CFH", "TelvoTraArchive.log")
	End Sub

#End Region

#Region "Properties"


#End Region

#Region "Public Functions"

#Region "Shared Methods"

	Friend Shared Function CombineRelativePath(ByVal sPath As String, ByVal sFile As String) As String

		Dim sRet As String

		' Leading separators are stripped first, so "\sub\f.txt" is combined as "sub\f.txt"
		' instead of replacing sPath.
		Do While sFile.StartsWith(System.IO.Path.DirectorySeparatorChar)
			sFile = sFile.Substring(1)
		Loop
		' disallow rooted paths
		If System.IO.Path.IsPathRooted(sFile) Then
			' Drive-qualified names such as "C:\x" are still rooted after the stripping and are
			' rejected here.
			Throw New ArgumentException("Cannot determine path based on relative path: " & sFile)
		End If
		' combine paths sPath and sFile

		sRet = System.IO.Path.Combine(sPath, sFile)
		Return sRet

	End Function

	''' <summary>
	''' Returns szName unchanged when it is free; otherwise it appends 1, 2, … to the name root,
	''' e.g. "a.txt" becomes "a1.txt", then "a2.txt", until no file has that name.
	''' </summary>
	Friend Shared Function GetUniqueFilePath(ByVal szName As String) As String
		Dim nPos As Integer = 1
		Dim f As String = szName

		If File.Exists(f) Then
			Dim szPath As String = System.IO.Path.GetDirectoryName(szName)
			Dim szExt As String = System.IO.Path.GetExtension(szName)
			Dim szFileNameRoot As String = System.IO.Path.GetFileNameWithoutExtension(szName)

			Do While File.Exists(f)
				Dim szFileName As String = szFileNameRoot + nPos.ToString() + szExt
				f = CombineRelativePath(szPath, szFileName)
				nPos = nPos + 1
			Loop
		End If

		Return f

	End Function

	Friend Shared Function GetUniqueDirectoryPath(ByVal szName As String) As String

		Dim nPos As Integer = 1

		Dim f As String = szName

		Do While Directory.Exists(f)
			' The counter goes onto the original name with trailing backslashes removed, so
			' "C:\d\" is tried as "C:\d1", then "C:\d2".
			f = szName.TrimEnd("\"c) + nPos.ToString()
			nPos = nPos + 1
		Loop

		Return f

	End Function

	Friend Shared Function GetTempRootDirectory() As String
		Dim sTempFolder As String = CFileHelper.CombineRelativePath(AppEnvironment.GetDataPath(), "temp")

		Return sTempFolder
	End Function

	''' <summary>
	''' Builds data path\temp\szName\random-name and creates it.
	''' </summary>
	Friend Shared Function CreateTempSubdirectory(ByVal szName As String) As String

		Dim szTempFolder As String = CFileHelper.CombineRelativePath(CFileHelper.GetTempRootDirectory(), szName)

		Do
			' On a collision another random segment is appended below the previous candidate, so
			' the loop ends on a path that does not exist yet.
			szTempFolder = CombineRelativePath(szTempFolder, System.IO.Path.GetRandomFileName())
		Loop While Directory.Exists(szTempFolder)

		Directory.CreateDirectory(szTempFolder)
		Return szTempFolder

	End Function

	Friend Shared Sub DeleteTempFile(ByVal sFile As String)

		Dim sDir As String

		' Only paths that start with the temp root text are deleted; the check compares strings
		' and does not resolve the path.
		If sFile.StartsWith(GetTempRootDirectory()) Then

			System.IO.File.Delete(sFile)
			sDir = System.IO.Path.GetDirectoryName(sFile)
			' The containing folder is removed once it has no files left.
			If Directory.GetFiles(sDir).Length = 0 Then
				Directory.Delete(sDir)
			End If


		Else
			Throw New Exception(String.Format("Impossibile eliminare il file {0}, in quanto non si trova in una sottodirectory di {1}!", sFile, GetTempRootDirectory()))
		End If

	End Sub
#End Region

	Friend Function CreateArchive(ByVal szDest As String, ByVal szSourceFiles() As String) As Boolean

		Return Me.CreateArchive(szDest, szSourceFiles, String.Empty)

	End Function

	''' <summary>
	''' Entries are written in array order; null or empty names are skipped both in the count and in
	''' the output.
	''' </summary>
	Friend Function CreateArchive(ByVal szDest As String, ByVal szSourceFiles() As String, ByVal sCertThumbprint As String) As Boolean
		Dim oProgress As New ProgressTracker()
		Dim bRet As Boolean = True
		Dim oBytes As New ASCIIEncoding()

		Dim nCountFiles As Integer = 0
		Dim bCancelWrite As Boolean = False
		Try

			If m_Log.LogLevel = 3 Then
				m_Log.LogMessage(3, "Archiving {0}", szDest)
			End If

			Dim lFileSize As Long = 0
			For Each f As String In szSourceFiles
				If Not String.IsNullOrEmpty(f) Then
					nCountFiles += 1
					Dim fInfo As New FileInfo(f)
					' Progress size is counted in 4096-byte blocks per file, e.g. 10000 bytes
					' gives 10000/4096 ≈ 2.44, which converts to 2.
					lFileSize += Convert.ToInt32(fInfo.Length / 4096)
				End If
			Next
			oProgress.BeginPhase(Convert.ToInt32(lFileSize))

			Using fsDest As FileStream = File.Create(szDest)
				' Archive header: the number of non-empty entries as three ASCII digits, e.g.
				' "003". Empty names are neither counted nor written.
				Dim sNumFiles As String = String.Format("{0:D3}", nCountFiles)
				fsDest.Write(oBytes.GetBytes(sNumFiles.ToCharArray()), 0, sNumFiles.Length)
				For Each f As String In szSourceFiles
					If Not String.IsNullOrEmpty(f) Then
						WriteToStream(f, fsDest, oProgress, bCancelWrite)
					End If
					If bCancelWrite Then
						Exit For
					End If
				Next
			End Using
		Catch exp As Exception
			If m_Log.LogLevel = 3 Then
				m_Log.LogMessage(3, "Error creating archive file: {0}", exp.ToString())
			End If
			bRet = False
		End Try

		' A partial archive left by a cancellation or an exception is deleted, and False is
		' returned either way.
		If bCancelWrite Or bRet = False Then
			Try
				If File.Exists(szDest) Then
					File.Delete(szDest)
				End If
			Catch ex As Exception

				If m_Log.LogLevel = 3 Then
					m_Log.LogMessage(3, "Unable to delete partial archive: {0} {1}", szDest, ex.ToString)
				End If

				'can't do a thing here
			End Try
			bRet = False
		End If

		Return bRet
	End Function

	Private Sub WriteToStream(ByVal szFileName As String, ByVal fsCipher As Stream, ByVal oProgress As ProgressTracker, ByRef bCancelWrite As Boolean)
		Dim sNewFileName As String = String.Empty
		Dim fiSourceFile As FileInfo
		Try
			' A PDF is first copied to a temp file and the copy's bytes are archived, while the
			' entry name stays the original file name.
			If Path.GetExtension(szFileName).ToLower.Equals(".pdf") Then
				If m_Log.LogLevel = 3 Then
					m_Log.LogMessage(3, "Removing sign to PDF file with the aim " + "of merging it in the archive.")
				End If
				sNewFileName = Path.GetTempFileName()
				' GetTempFileName creates an empty file, which is deleted so File.Copy can write
				' to that name.
				If File.Exists(sNewFileName) Then
					File.Delete(sNewFileName)
				End If
				File.Copy(szFileName, sNewFileName, True)

				fiSourceFile = New FileInfo(sNewFileName)
			Else
				fiSourceFile = New FileInfo(szFileName)
			End If
			'adding sFileLen to the output file...
			Dim sFileLen As String = Hex(fiSourceFile.Length)


			Dim oBytes As New ASCIIEncoding()
			Dim sh As MD5 = MD5.Create()

			If m_Log.LogLevel = 3 Then
				m_Log.LogMessage(3, "Writing file to archive {0}", szFileName)
			End If

			'saving file name to the output stream
			Dim sFN As String = String.Format("{0,255}", Path.GetFileName(szFileName))
			fsCipher.Write(oBytes.GetBytes(sFN.ToCharArray()), 0, sFN.Length)

			' Ten hex digits can hold values up to 16^10 − 1, so a file of 16^10 bytes (1 TiB) or
			' more cannot be described in the length field.
			If sFileLen.Length > 10 Then
				Throw New Exception(String.Format("Impossibile incapsulare il file {0}. Dimensione superiore a 1Tb!", szFileName))
			End If

			' The length field is always 10 characters, e.g. "      1388".
			Dim sFl As String = String.Format("{0,10}", sFileLen)
			fsCipher.Write(oBytes.GetBytes(sFl.ToCharArray()), 0, sFl.Length)

			Dim nOldPercentage As Integer
			Using fsFileToEncrypt As FileStream = fiSourceFile.OpenRead()
				Dim buffer As Byte() = New [Byte](4095) {}
				Dim nBytesRead As Integer
				Do
					' Each block is written to the archive and fed to the MD5 at the same time, so
					' the hash covers exactly the bytes that were stored.
					nBytesRead = fsFileToEncrypt.Read(buffer, 0, buffer.Length)
					fsCipher.Write(buffer, 0, nBytesRead)
					sh.TransformBlock(buffer, 0, nBytesRead, buffer, 0)
					oProgress.Advance()
					If nOldPercentage <> oProgress.GetPercent() Then
						RaiseEvent BackupProgess(oProgress.GetPercent(), bCancelWrite)
						nOldPercentage = oProgress.GetPercent()
					End If

				Loop While nBytesRead > 0 And bCancelWrite = False
				sh.TransformFinalBlock(buffer, 0, nBytesRead)

				' The 16-byte MD5 follows the data and becomes the trailer that ReadArchiveEntry
				' checks.
				fsCipher.Write(sh.Hash, 0, sh.Hash.Length)
				fsFileToEncrypt.Close()
			End Using

		Finally
			' The temp copy made for a PDF is removed even after a failure; when no copy was made,
			' the name is empty and nothing is deleted.
			Try
				If File.Exists(sNewFileName) Then
					File.Delete(sNewFileName)
				End If
			Catch
			End Try
		End Try

	End Sub

	''' <summary>
	''' Only the first entry picks the postfix, and it is passed back through sPostfix so every
	''' entry of the archive shares it.
	''' </summary>
	Friend Function ExtractArchiveUnique(ByRef sPostfix As String, ByVal szSource As String, ByVal sDestinationPath As String, ByVal sCheckCertificate As String) As String
		Dim szRet As String = String.Empty
		Dim oBytes As New System.Text.ASCIIEncoding()
		Dim szSourceFile As String = String.Empty
		Dim bCancelWrite As Boolean = False

		Try
			' Impostiamo un'oggetto per la gestione del progress
			Dim oProgress As New ProgressTracker()

			Dim fsOwnerFile As New FileInfo(szSource)

			oProgress.BeginPhase(Convert.ToInt32(fsOwnerFile.Length / 4096))

			Using fsOwner As FileStream = fsOwnerFile.OpenRead()
				Dim sNum As Byte() = New [Byte](2) {}
				fsOwner.Read(sNum, 0, sNum.Length)
				' The three header bytes give the entry count, e.g. "003" gives 3 entries.
				Dim nNum As Integer = Convert.ToInt32(oBytes.GetString(sNum).Trim)

				For nPos As Integer = 0 To nNum - 1
					szSourceFile = ReadArchiveEntry(nPos = 0, sPostfix, fsOwner, sDestinationPath, oProgress, bCancelWrite)

					' One failed, refused or cancelled entry stops extraction, and the result is
					' empty even if earlier entries were written.
					If String.IsNullOrEmpty(szSourceFile) Or bCancelWrite Then
						szRet = String.Empty
						Exit For
					End If

					' If the archive holds several PDFs, the path of the last one extracted is
					' returned; with no PDF the result is empty.
					If Path.GetExtension(szSourceFile).ToLower.Equals(".pdf") Then
						szRet = szSourceFile
					End If
				Next
			End Using
		Catch ex As Exception
			szRet = String.Empty
		End Try
		Return szRet
	End Function

	''' <summary>
	''' Tries sPostfix first, then sPostfix(1), sPostfix(2), … while any file matches
	''' base_candidate*, e.g. "doc_A*" then "doc_A(1)*"; after 1000 tries it returns the last
	''' candidate.
	''' </summary>
	Private Function GetValidFilename(ByVal sDirectory As String, ByVal sBaseName As String, ByVal sPostfix As String) As String
		Dim sFileName As String = sPostfix
		Dim sWantedName As String = sBaseName + "_" + sFileName
		Dim nPos As Integer = 0

		While nPos < 1000 AndAlso Directory.GetFiles(sDirectory, sWantedName + "*").Length > 0
			nPos += 1
			sFileName = String.Format("{0}({1})", sPostfix, nPos)
			sWantedName = sBaseName + "_" + sFileName
		End While

		Return sFileName
	End Function

	''' <summary>
	''' Reads one entry from the current stream position and writes it as base_postfix.ext in
	''' sDestinationPath, e.g. "report.pdf" with postfix "X" gives "report_X.pdf".
	''' </summary>
	Private Function ReadArchiveEntry(ByVal bFirst As Boolean, ByRef sPostfix As String, ByVal fsSorgente As Stream, ByVal sDestinationPath As String, ByVal oProgress As ProgressTracker,
		 ByRef bCancelWrite As Boolean) As String
		Dim oBytes As New System.Text.ASCIIEncoding()
		Dim bFileName() As Byte = New Byte(254) {}
		fsSorgente.Read(bFileName, 0, bFileName.Length)
		Dim sFileName As String = oBytes.GetString(bFileName).Trim
		Dim bFileSize() As Byte = New Byte(9) {}
		fsSorgente.Read(bFileSize, 0, bFileSize.Length)
		Dim sFileSize As String = oBytes.GetString(bFileSize).Trim
		Dim nFileSize As Long = Convert.ToInt64(sFileSize, 16)
		Dim buffer As Byte() = New [Byte](15) {}
		Dim szExtension As String = System.IO.Path.GetExtension(sFileName).ToLower

		If szExtension.Equals(".crlf") Then
			szExtension = sFileName.Substring(sFileName.LastIndexOf(".crl"))
		End If

		Dim sFileNoSign As String = sFileName.Substring(0, sFileName.Length - szExtension.Length)
		If bFirst Then
			sPostfix = GetValidFilename(sDestinationPath, sFileNoSign, sPostfix)
		End If

		Dim sDestFileName As String = CombineRelativePath(sDestinationPath, sFileNoSign + "_" + sPostfix + szExtension)
		' A name that would leave the destination folder, or that is already taken, is refused
		' before any data is read; the empty return makes the caller stop.
		If Not IsPathInsideDirectory(sDestinationPath, sDestFileName) OrElse File.Exists(sDestFileName) Then
			Return String.Empty
		End If
		Dim nOldPercentage As Integer
		Using fsDest As FileStream = File.Create(sDestFileName)
			Dim buffer2 As Byte() = New [Byte](4095) {}
			Dim nBytesToRead, nBytesReadFromMessage As Integer

			' The range includes nFileSize itself, e.g. 5000 bytes reads 4096 and then 904; a size
			' that is an exact multiple of 4096 ends with a 0-byte read.
			For nSizeRead As Long = 0 To nFileSize Step buffer2.Length
				nBytesToRead = buffer2.Length
				If (nFileSize - nSizeRead) < buffer2.Length Then
					nBytesToRead = CInt(nFileSize - nSizeRead)
				End If

				nBytesReadFromMessage = fsSorgente.Read(buffer2, 0, nBytesToRead)
				fsDest.Write(buffer2, 0, nBytesReadFromMessage)
				oProgress.Advance()
				If nOldPercentage <> oProgress.GetPercent() Then
					RaiseEvent BackupProgess(oProgress.GetPercent(), bCancelWrite)
					nOldPercentage = oProgress.GetPercent()
				End If
				If bCancelWrite Then
					Exit For
				End If
			Next
			' The 16-byte MD5 trailer follows the data and is read into buffer for the check
			' below.
			fsSorgente.Read(buffer, 0, buffer.Length)
		End Using

		If Not bCancelWrite Then

			Dim digest As Byte() = ComputeDigest(sDestFileName)
			' A digest mismatch turns the result into an empty string, which callers treat as a
			' failed extraction.
			If Not EquateBinary(buffer, digest) Then
				sDestFileName = String.Empty
			End If
		End If


		Return sDestFileName
	End Function

	Friend Function ExtractArchive(ByVal sPrefix As String, ByVal sSourceFile As String, ByVal sDestinationPath As String) As String
		Return Me.ExtractArchive(sPrefix, sSourceFile, sDestinationPath, String.Empty)
	End Function

	''' <summary>
	''' Works like ExtractArchiveUnique, but each file is named sPrefix followed by the stored name
	''' and no postfix is searched for.
	''' </summary>
	Friend Function ExtractArchive(ByVal sPrefix As String, ByVal sSourceFile As String, ByVal sDestinationPath As String, ByVal sCheckCertificate As String) As String
		Dim sDestFileName As String = String.Empty
		Dim oBytes As New System.Text.ASCIIEncoding()
		Dim sExtractedFile As String = String.Empty

		Dim bCancel As Boolean = False



		Try
			' Impostiamo un'oggetto per la gestione del progress
			Dim oProgress As New ProgressTracker()

			Dim fsOwnerFile As New FileInfo(sSourceFile)

			oProgress.BeginPhase(Convert.ToInt32(fsOwnerFile.Length / 4096))

			Using fsOwner As FileStream = fsOwnerFile.OpenRead()
				Dim sNum As Byte() = New [Byte](2) {}
				fsOwner.Read(sNum, 0, sNum.Length)
				Dim nNum As Integer = Convert.ToInt32(oBytes.GetString(sNum).Trim)

				For nPos As Integer = 0 To nNum - 1
					sExtractedFile = ReadArchiveEntry(sPrefix, fsOwner, sDestinationPath, oProgress, bCancel)

					If String.IsNullOrEmpty(sExtractedFile) Or bCancel Then
						sDestFileName = String.Empty
						Exit For
					End If

					If Path.GetExtension(sExtractedFile).ToLower.Equals(".pdf") Then
						sDestFileName = sExtractedFile
					End If
				Next
			End Using
		Catch ex As Exception
			sDestFileName = String.Empty
		End Try
		Return sDestFileName
	End Function

	Private Function ReadArchiveEntry(ByVal sPrefix As String, ByVal fsSorgente As Stream, ByVal sDestinationPath As String, ByVal oProgress As ProgressTracker,
		 ByRef bCancelWrite As Boolean) As String
		Dim oBytes As New System.Text.ASCIIEncoding()
		Dim bFileName() As Byte = New Byte(254) {}
		fsSorgente.Read(bFileName, 0, bFileName.Length)
		Dim sFileName As String = oBytes.GetString(bFileName).Trim
		Dim bFileSize() As Byte = New Byte(9) {}
		fsSorgente.Read(bFileSize, 0, bFileSize.Length)
		Dim sFileSize As String = oBytes.GetString(bFileSize).Trim
		Dim nFileSize As Long = Convert.ToInt64(sFileSize, 16)
		Dim buffer As Byte() = New [Byte](15) {}

		' The stored name is simply prefixed, e.g. prefix "t_" and "a.pdf" give "t_a.pdf".
		Dim sDestFileName As String = CombineRelativePath(sDestinationPath, sPrefix + sFileName)
		If Not IsPathInsideDirectory(sDestinationPath, sDestFileName) OrElse File.Exists(sDestFileName) Then
			Return String.Empty
		End If
		Dim nOldPercentage As Integer
		Using fsDest As FileStream = File.Create(sDestFileName)
			Dim buffer2 As Byte() = New [Byte](4095) {}
			Dim nBytesToRead, nBytesReadFromMessage As Integer

			For nSizeRead As Long = 0 To nFileSize Step buffer2.Length
				nBytesToRead = buffer2.Length
				If (nFileSize - nSizeRead) < buffer2.Length Then
					nBytesToRead = CInt(nFileSize - nSizeRead)
				End If

				nBytesReadFromMessage = fsSorgente.Read(buffer2, 0, nBytesToRead)
				fsDest.Write(buffer2, 0, nBytesReadFromMessage)
				oProgress.Advance()
				If nOldPercentage <> oProgress.GetPercent() Then
					RaiseEvent BackupProgess(oProgress.GetPercent(), bCancelWrite)
					nOldPercentage = oProgress.GetPercent()
				End If
				If bCancelWrite Then
					Exit For
				End If
			Next
			fsSorgente.Read(buffer, 0, buffer.Length)
		End Using

		If Not bCancelWrite Then

			Dim digest As Byte() = ComputeDigest(sDestFileName)
			If Not EquateBinary(buffer, digest) Then
				sDestFileName = String.Empty
			End If
		End If


		Return sDestFileName
	End Function

	''' <summary>
	''' Each byte is written as hex without padding, so 0x0A gives "A" and 0xFF gives "FF", and the
	''' result length varies with the values.
	''' </summary>
	Friend Shared Function ToHexString(ByVal bt() As Byte) As String
		Dim sb As New StringBuilder()

		For i As Integer = 0 To bt.Length - 1
			sb.Append(bt(i).ToString("X"))
		Next

		Return sb.ToString()
	End Function

	''' <summary>
	''' Hashes the whole extracted file so it can be compared with the MD5 that WriteToStream
	''' computed block by block over the same bytes.
	''' </summary>
	Private Function ComputeDigest(ByVal fileName As String) As Byte()
		Using fs As New FileStream(fileName, FileMode.Open)

			Dim rsp As New System.Security.Cryptography.MD5CryptoServiceProvider
			Dim dig() As Byte = rsp.ComputeHash(fs)
			fs.Close()
			Return rsp.Hash
		End Using
	End Function

	Private Function EquateBinary(ByVal signature() As Byte, ByVal decryptedSignature() As Byte) As Boolean
		Dim ret As Boolean = True
		' Arrays of different lengths never match; otherwise the bytes are compared in order up to
		' the first difference.
		If signature.Length <> decryptedSignature.Length Then
			ret = False
		Else
			For i As Integer = 0 To signature.Length - 1
				If signature(i) <> decryptedSignature(i) Then
					ret = False
					Exit For
				End If
			Next
		End If

		Return ret

	End Function

	Private Shared Function IsPathInsideDirectory(ByVal sDirectory As String, ByVal sPath As String) As Boolean
		Dim sBase As String
		If String.IsNullOrEmpty(sDirectory) Then
			sBase = Directory.GetCurrentDirectory()
		Else
			sBase = Path.GetFullPath(sDirectory)
		End If
		' Adding a trailing separator to the base keeps "C:\out" from matching "C:\output\x"; the
		' comparison ignores case.
		sBase = sBase.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
		Dim sFull As String = Path.GetFullPath(sPath)
		Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
	End Function

	Friend Shared Function SanitizeFileName(ByVal sFolderName As String, ByVal sReplacement As String) As String
		Dim sNewFolderName As String = sFolderName

		' Every character that is invalid in a file name is replaced with sReplacement, which may
		' be longer than one character.
		For Each oBadFileNameChar As Char In System.IO.Path.GetInvalidFileNameChars
			sNewFolderName = sNewFolderName.Replace(oBadFileNameChar.ToString, sReplacement)
		Next
		Return sNewFolderName
	End Function

	Friend Shared Function TrimTrailingSeparator(ByVal szName As String) As String

		' Surrounding whitespace is trimmed first, then every trailing dot, e.g. " name.. "
		' becomes "name".
		Dim sRet As String = szName.Trim()
		Do While sRet.EndsWith(".")
			sRet = sRet.Substring(0, sRet.Length - 1)
		Loop
		Return sRet

	End Function
#End Region

End Class
End Namespace
