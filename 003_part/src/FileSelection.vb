Imports System.IO

''' <summary>
''' The main file of a send: a package in FilePackager's format, named on the command line (the
''' source file). Extract unpacks it into a work folder of its own; the send then takes the package
''' itself (GetArchiveFiles) or the unpacked files (GetExtractedFiles). The source file is never
''' changed: Cleanup and RestoreMainFile only remove the work folder.
''' </summary>
Friend NotInheritable Class FileSelection

    Private packager As New FilePackager()
    Private sourceFile As String = String.Empty
    Private mainFile As String = String.Empty
    Private workFolder As String = String.Empty
    Private extractedFiles() As String = New String() {}

    Public Sub SetMainFile(ByVal filePath As String)
        Cleanup()
        sourceFile = filePath
        mainFile = filePath
    End Sub

    Public Function GetSourceFile() As String
        Return sourceFile
    End Function

    ''' <summary>
    ''' The package's main entry (its .storage file) once it has been unpacked, else the source file.
    ''' </summary>
    Public Function GetMainFile() As String
        Return mainFile
    End Function

    ''' <summary>
    ''' True while another program holds the source file open without sharing it.
    ''' </summary>
    Public Function IsLocked() As Boolean
        If Not File.Exists(sourceFile) Then Return False
        Try
            Using stream As FileStream = File.Open(sourceFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End Using
            Return False
        Catch ex As IOException
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Unpacks the source file into a new work folder, in place of an earlier unpacking.
    ''' </summary>
    Public Sub Extract()
        Cleanup()
        workFolder = FilePackager.CreateUniqueDirectory("send")
        Dim mainEntry As String = packager.ExtractArchive(String.Empty, sourceFile, workFolder)
        If mainEntry.Length > 0 Then mainFile = mainEntry
        extractedFiles = Directory.GetFiles(workFolder)
    End Sub

    Public Function GetArchiveFiles() As String()
        Return New String() {sourceFile}
    End Function

    Public Function GetExtractedFiles() As String()
        Return extractedFiles
    End Function

    Public Function GetAllFiles() As String()
        Return GetArchiveFiles().Concat(extractedFiles).ToArray()
    End Function

    ''' <summary>
    ''' After a cancelled send the main file is the source file again. It was never written, so
    ''' there is nothing to overwrite.
    ''' </summary>
    Public Sub RestoreMainFile(ByVal overwrite As Boolean)
        Cleanup()
    End Sub

    Public Sub Cleanup()
        If workFolder.Length > 0 AndAlso Directory.Exists(workFolder) Then Directory.Delete(workFolder, True)
        workFolder = String.Empty
        mainFile = sourceFile
        extractedFiles = New String() {}
    End Sub

End Class
