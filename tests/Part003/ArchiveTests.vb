Imports System.Text

Namespace Part003
    ''' <summary>The archive format of FilePackager and ArchiveManager: count, then per file a name, a hex length, the data and its MD5.</summary>
    Public Class ArchiveTests
        Implements IDisposable

        Private ReadOnly folder As String = NewTempFolder()

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(folder, True)
        End Sub

        Private Function MakeFile(ByVal name As String, ByVal size As Integer) As String
            Dim filePath As String = Path.Combine(folder, name)
            File.WriteAllBytes(filePath, Enumerable.Range(0, size).Select(Function(i) CByte(i Mod 251)).ToArray())
            Return filePath
        End Function

        Private Function NewFolder(ByVal name As String) As String
            Return Directory.CreateDirectory(Path.Combine(folder, name)).FullName
        End Function

        <Fact>
        Public Sub PackedFilesComeBackWithTheirNamesAndBytes()
            Dim sources() As String = {MakeFile("a.txt", 10000), MakeFile("Doc.storage", 0), MakeFile("c.bin", 8192)}
            Dim package As String = Path.Combine(folder, "p.pkg")
            Assert.True(New FilePackager().CreateArchive(package, sources))
            Assert.Equal("003", Encoding.ASCII.GetString(File.ReadAllBytes(package), 0, 3))

            Dim target As String = NewFolder("out")
            Dim mainEntry As String = New FilePackager().ExtractArchive("x_", package, target)

            Assert.Equal(Path.Combine(target, "x_Doc.storage"), mainEntry)
            For Each source As String In sources
                Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(Path.Combine(target, "x_" & Path.GetFileName(source))))
            Next
        End Sub

        <Fact>
        Public Sub ArchiveManagerReadsTheSameFormat()
            Dim package As String = Path.Combine(folder, "p.pkg")
            Assert.True(New FilePackager().CreateArchive(package, {MakeFile("a.txt", 5000), MakeFile("b.txt", 7)}))
            Dim target As String = NewFolder("out")

            Call New ArchiveManager().ExtractArchive("y_", package, target)

            Assert.Equal(File.ReadAllBytes(Path.Combine(folder, "a.txt")), File.ReadAllBytes(Path.Combine(target, "y_a.txt")))
            Assert.Equal(File.ReadAllBytes(Path.Combine(folder, "b.txt")), File.ReadAllBytes(Path.Combine(target, "y_b.txt")))
        End Sub

        <Fact>
        Public Sub ATamperedFileStopsTheExtraction()
            Dim package As String = Path.Combine(folder, "p.pkg")
            Assert.True(New FilePackager().CreateArchive(package, {MakeFile("a.storage", 300), MakeFile("b.txt", 20)}))
            Dim bytes() As Byte = File.ReadAllBytes(package)
            bytes(3 + 255 + 10 + 5) = CByte(bytes(3 + 255 + 10 + 5) Xor &HFF)
            File.WriteAllBytes(package, bytes)
            Dim target As String = NewFolder("out")

            Assert.Equal(String.Empty, New FilePackager().ExtractArchive("", package, target))
            Assert.False(File.Exists(Path.Combine(target, "b.txt")))
            Call New ArchiveManager().ExtractArchive("m", package, target)
            Assert.False(File.Exists(Path.Combine(target, "mb.txt")))
        End Sub

        <Fact>
        Public Sub ANameOutsideTheTargetIsRefused()
            Dim package As String = Path.Combine(folder, "p.pkg")
            Assert.True(New FilePackager().CreateArchive(package, {MakeFile("a.txt", 20)}))
            Dim bytes() As Byte = File.ReadAllBytes(package)
            Encoding.ASCII.GetBytes(String.Format("{0,255}", "../evil.txt")).CopyTo(bytes, 3)
            File.WriteAllBytes(package, bytes)
            Dim target As String = NewFolder("out")

            Assert.Equal(String.Empty, New FilePackager().ExtractArchive("", package, target))
            Call New ArchiveManager().ExtractArchive("", package, target)
            Assert.False(File.Exists(Path.Combine(folder, "evil.txt")))
            Assert.Empty(Directory.GetFiles(target))
        End Sub

        <Fact>
        Public Sub TheTrayHelperWritesAndReadsTheSameFormat()
            Dim helper As New TelvoTra.Utils.CFileHelper()
            Dim package As String = Path.Combine(folder, "t.pkg")
            Assert.True(helper.CreateArchive(package, {MakeFile("a.txt", 5000)}))
            Dim target As String = NewFolder("out")
            Call New FilePackager().ExtractArchive("x_", package, target)
            Call helper.ExtractArchive("y_", package, target)
            Assert.Equal(File.ReadAllBytes(Path.Combine(folder, "a.txt")), File.ReadAllBytes(Path.Combine(target, "x_a.txt")))
            Assert.Equal(File.ReadAllBytes(Path.Combine(folder, "a.txt")), File.ReadAllBytes(Path.Combine(target, "y_a.txt")))
        End Sub

        <Fact>
        Public Sub BracesInANameDoNotStopAFreeName()
            Dim taken As String = MakeFile("a{1}.txt", 1)
            Assert.Equal(Path.Combine(folder, "a{1}s221364722.txt"), ArchiveManager.GetUniqueFileName(taken))
            Assert.Equal(Path.Combine(folder, "a{1} 1.txt"), FilePackager.GetUniqueFileName(taken))
            Assert.Equal(Path.Combine(folder, "a{1}1.txt"), TelvoTra.Utils.CFileHelper.GetUniqueFilePath(taken))
        End Sub

        <Fact>
        Public Sub AFailedPackLeavesNoPackage()
            Dim package As String = Path.Combine(folder, "p.pkg")
            Assert.False(New FilePackager().CreateArchive(package, {MakeFile("a.txt", 20), Path.Combine(folder, "missing.txt")}))
            Assert.False(File.Exists(package))
        End Sub
    End Class
End Namespace
