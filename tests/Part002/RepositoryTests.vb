Imports System.Data
Imports TelvoTra
Imports TelvoTra.Data

Namespace Part002
    ''' <summary>The repository's lookups and rules, over a database the test fills.</summary>
    Public Class RepositoryTests
        Implements IDisposable

        Private Const Sep As String = "s1342547527"
        Private ReadOnly m_dir As String = NewTempFolder()
        Private ReadOnly m_db As New FakeDatabase()
        Private ReadOnly m_repo As ArchiveRepository

        Public Sub New()
            m_repo = New ArchiveRepository(New Archive(New Archive.ArchiveSettings(), m_dir, Path.Combine(m_dir, "temp")), m_db)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(m_dir, True)
        End Sub

        <Fact>
        Public Sub NameList_BuildsThePathRootFirst()
            Dim parents As New Dictionary(Of String, Object()) From {{"12", {7, "C"}}, {"7", {3, "B"}}, {"3", {0, "A"}}}
            m_db.Rows(GlobalQueryEnum.GetInfoFolderParent) = Function(args) FakeDatabase.Table(parents(CStr(args(0))))
            Dim ids As List(Of Integer) = Nothing
            Assert.Equal(Sep & "A" & Sep & "B" & Sep & "C", m_repo.GetNameList(12, ids))
            Assert.Equal(New Integer() {3, 7, 12}, ids.ToArray())
        End Sub

        <Fact>
        Public Sub IdByName_WalksTheNamesAndGivesZeroForAMissingOne()
            Dim ids As New Dictionary(Of String, Integer) From {{"A", 3}, {"B", 7}}
            m_db.Rows(GlobalQueryEnum.GetInfoFolderByName) = Function(args) If(ids.ContainsKey(CStr(args(0))), FakeDatabase.Table({ids(CStr(args(0)))}), New DataTable())
            Assert.Equal(7, m_repo.GetIdByName("A\B"))
            Assert.Equal(0, m_repo.GetIdByName("A\X"))
        End Sub

        <Fact>
        Public Sub TryGetFile_TellsTheContentKind()
            Dim kind As ContentKind
            Dim redaction As String = Nothing
            Assert.True(m_repo.TryGetFile("  ", kind, redaction))
            Assert.Equal(ContentKind.Blank, kind)
            m_repo.TryGetFile("s1342562028doc", kind, redaction)
            Assert.Equal(ContentKind.ClientLink, kind)
            m_repo.TryGetFile("s1342562005x", kind, redaction)
            Assert.Equal(ContentKind.CoverPage, kind)
            Assert.True(m_repo.TryGetFile("s1342562014PDF", kind, redaction))
            Assert.Equal(ContentKind.Bitmap, kind)
            Assert.Equal("pdf", redaction)
            Assert.False(m_repo.TryGetFile("unknown", kind, redaction))
            Assert.Equal(String.Empty, redaction)
        End Sub

        <Fact>
        Public Sub ItemReads_AreRefusedWithoutALogin()
            Assert.Null(m_repo.GetFolder(5))
            Assert.Null(m_repo.GetDocuments(5))
            Assert.Equal(0, m_repo.ReadImageData(5, Nothing))
            Assert.Empty(m_db.Asked)
        End Sub
    End Class
End Namespace
