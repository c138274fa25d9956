' Reads a manifest in Windows profile (INI) format that names a title and two numbered lists of
' file paths, and later deletes those files and the manifest itself. Load must run before the
' getters or DeleteTempFiles, since it fills every field. Each list is read as a count key
' followed by keys formed from a shared prefix plus the index. ReadProfileString does each lookup
' through the Win32 wide-character profile API.
Imports System.Text
Imports System.IO

Public NotInheritable Class ExtractionManifest
    Private fileExtract As String
    Private imgsum As Integer
    Private imgextract As String()
    Private mulsum As Integer
    Private mulextractor As String()
    Private docextract As String

    Private Shared logger As TelvoTra.Utils.Log

    Public Function GetTitle() As String
        Return fileExtract
    End Function

    ''' <summary>
    ''' Returns the field itself, so changes a caller makes to the array show up in the manifest and
    ''' in DeleteTempFiles.
    ''' </summary>
    Public Function GetPrimaryPaths() As String()
        Return imgextract
    End Function

    Friend Sub Load(ByVal fndoc As String)
        docextract = fndoc
        logger.LogMessage(1, StringTable.GetString(1423647928), fndoc)

        fileExtract = ReadProfileString(fndoc, StringTable.GetString(1423651835), StringTable.GetString(1423652192), String.Empty)
        logger.LogMessage(1, StringTable.GetString(1423647905), fileExtract)

        ' A missing key yields the empty default, and Integer.Parse then throws FormatException,
        ' so the count key is required.
        imgsum = Integer.Parse(ReadProfileString(fndoc, StringTable.GetString(1423647875), StringTable.GetString(1423647865), String.Empty))
        logger.LogMessage(1, StringTable.GetString(1423647861), imgsum)

        ' With a count of 0 this makes an empty array and the loop is skipped; with 3 it reads the
        ' table prefix followed by 0, 1 and 2 into slots 0 to 2.
        ReDim imgextract(imgsum - 1)
        For i As Integer = 0 To imgsum - 1
            imgextract(i) = ReadProfileString(fndoc, StringTable.GetString(1423647875), StringTable.GetString(1423647832) & i, String.Empty)
            logger.LogMessage(1, StringTable.GetString(1423647831), i, imgextract(i))
        Next

        mulsum = Integer.Parse(ReadProfileString(fndoc, StringTable.GetString(1423647801), StringTable.GetString(1423647865), String.Empty))
        logger.LogMessage(1, StringTable.GetString(1423647796), mulsum)

        ReDim mulextractor(mulsum - 1)
        For i As Integer = 0 To mulsum - 1
            mulextractor(i) = ReadProfileString(fndoc, StringTable.GetString(1423647801), StringTable.GetString(1423647832) & i, String.Empty)
            logger.LogMessage(1, StringTable.GetString(1423647775), i, mulextractor(i))
        Next
    End Sub

    Friend Shared Function ReadProfileString(ByVal docD As String, ByVal structureP As String, ByVal valuekey As String, ByVal defaultValue As String) As String
        Dim src(511) As Byte
        ' The size is given in characters: 512 bytes hold 256 UTF-16 characters, the last for the
        ' terminating zero, and the unused tail is zero characters.
        Dim len As Integer = Kernel32.GetPrivateProfileStringW(structureP, valuekey, defaultValue, src, 256, docD)
        Dim tmp As String = New String(Encoding.Unicode.GetChars(src))

        ' len is the number of characters copied without the terminator, so this drops the zero
        ' tail; longer values come back cut to 255 characters.
        Return tmp.Substring(0, len)
    End Function

    Public Sub DeleteTempFiles()
        logger.LogMessage(1, StringTable.GetString(1423647750))
        ' Before Load, the lists are Nothing and For Each throws; files that no longer exist are
        ' skipped by deleteAppFile.
        For Each f As String In imgextract
            deleteAppFile(f)
        Next


        For Each f As String In mulextractor
            deleteAppFile(f)
        Next

        deleteAppFile(docextract)
    End Sub

    Private Sub deleteAppFile(ByVal fn As String)
        If (File.Exists(fn)) Then
            logger.LogMessage(1, StringTable.GetString(1423647723), fn)
            File.Delete(fn)
        End If
    End Sub

    Friend Shared Function ContainsMarker(ByVal mapKey As String) As Boolean
        ' A case-sensitive substring test against one table string.
        Return mapKey.IndexOf(StringTable.GetString(1423647708)) >= 0
    End Function

    Shared Sub New()
        logger = New TelvoTra.Utils.Log(GetType(ExtractionManifest))
    End Sub
End Class
