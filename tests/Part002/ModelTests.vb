Imports System.Reflection
Imports System.Windows.Forms
Imports TelvoTra
Imports TelvoTra.Data

Namespace Part002
    ''' <summary>The object model's rules: id sets, sorting, paths, encryption, search terms.</summary>
    Public Class ModelTests

        Private Shared Function IdsOf(ParamArray values() As Integer) As Ids
            Return Ids.FromArray(values)
        End Function

        <Fact>
        Public Sub Ids_IntersectPairsDuplicatesAndFollowsTheOrder()
            Dim a As Ids = IdsOf(5, 2, 2, 1)
            Assert.Equal(New Integer() {2, 5}, Ids.Intersect(a, IdsOf(5, 3, 2)).ToArray())
            Assert.Equal(New Integer() {1, 2, 2, 5}, a.ToArray())
            Assert.Equal(New Integer() {9, 4}, Ids.Intersect(IdsOf(9, 7, 4), IdsOf(10, 9, 4, 1), SortOrder.Descending).ToArray())
            a.Sort(SortOrder.Descending)
            Assert.Equal(New Integer() {5, 2, 2, 1}, a.ToArray())
        End Sub

        <Fact>
        Public Sub Ids_ReadOnlyRefusesChanges()
            Dim docs As New DocumentCollection()
            docs.Add(New Document(Nothing, 4, 0, "d", "20200101", 0, False, "", False))
            Dim snapshot As Ids = docs.Ids
            Assert.Throws(Of Exception)(Sub() snapshot.Add(1))
            Assert.Throws(Of Exception)(Sub() snapshot.Insert(0, 1))
            Assert.Equal(New Integer() {4}, snapshot.ToArray())
        End Sub

        <Fact>
        Public Sub Collections_SortByTheChosenFieldAndDirection()
            Dim docs As New DocumentCollection()
            docs.Add(New Document(Nothing, 2, 0, "b", "20200102", 0, False, "", False))
            docs.Add(New Document(Nothing, 9, 0, "a", "20200101", 0, False, "", False))
            docs.Add(New Document(Nothing, 5, 0, "c", "20191231", 0, False, "", False))
            Assert.Equal(New Integer() {9, 5, 2}, docs.SortedItems(DocumentCollection.SortByEnum.SortById, DocumentCollection.SortOrderEnum.Descending).Select(Function(d) d.Id).ToArray())
            Assert.Equal(New Integer() {9, 2, 5}, docs.SortedItems(DocumentCollection.SortByEnum.SortByName, DocumentCollection.SortOrderEnum.Ascending).Select(Function(d) d.Id).ToArray())
            Dim folders As New FolderCollection()
            folders.Add(New Folder(Nothing, 1, 0, "x", "20210301", "", False))
            folders.Add(New Folder(Nothing, 3, 0, "y", "20200301", "", False))
            Assert.Equal(New Integer() {3, 1}, folders.SortedItems(FolderCollection.SortByEnum.SortByDate, FolderCollection.SortOrderEnum.Ascending).Select(Function(f) f.Id).ToArray())
        End Sub

        <Fact>
        Public Sub Document_PagesAndReadOnlyFolderGuard()
            Dim doc As New Document(Nothing, 4, 0, "d", "20200101", 2, False, "", True)
            Assert.Throws(Of ArgumentOutOfRangeException)(Function() doc.Pages(3))
            Dim f As New Folder(Nothing, 1, 0, "x", "20210301", "", True)
            Assert.Throws(Of ApplicationException)(Sub() f.Name = "y")
        End Sub

        <Fact>
        Public Sub PathUtil_MakesFreeNamesAndCleansThem()
            Dim dir As String = NewTempFolder()
            Try
                Dim taken As String = Path.Combine(dir, "a_3.txt")
                File.WriteAllText(taken, "x")
                Assert.Equal(Path.Combine(dir, "a(3).txt"), PathUtil.GetUniqueFilePath(taken, True))
                Assert.Equal(Path.Combine(dir, "a_3(1).txt"), PathUtil.GetNextUniqueFilePath(taken))
                Assert.Equal(Path.Combine(dir, "free.txt"), PathUtil.GetUniqueFilePath(Path.Combine(dir, "free.txt"), True))
                Assert.Equal(dir & "(1)", PathUtil.GetUniqueDirectoryPath(dir))
                Dim braced As String = Path.Combine(dir, "a{1}.txt")
                File.WriteAllText(braced, "x")
                Assert.Equal(Path.Combine(dir, "a{1}(1).txt"), PathUtil.GetNextUniqueFilePath(braced))
                Assert.Equal("a#b", PathUtil.SanitizeFileName(" a/b "))
                Assert.Equal(Path.Combine(dir, "x"), PathUtil.CombineRelativePath(dir, "/x".Replace("/"c, Path.DirectorySeparatorChar)))
                Assert.StartsWith(Path.Combine(dir, "scan_"), PathUtil.CreateTimestampedFilePath(dir, "scan", ".pdf"))
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub Encryption_RoundTrips()
            Dim data As Byte() = {0, 9, 10, 200, 255, 65}
            Dim key As Byte() = Text.Encoding.ASCII.GetBytes("key")
            Assert.Equal(data, TelvoTra.Utils.Encryption.DecryptB(TelvoTra.Utils.Encryption.EncryptB(data, key), key))
            Assert.Equal(data, TelvoTra.Utils.Encryption.DecryptA(TelvoTra.Utils.Encryption.EncryptA(data)))
            Dim longData As Byte() = Enumerable.Repeat(CByte(7), 9000).ToArray()
            Assert.Equal(longData, TelvoTra.Utils.Encryption.DecryptA(TelvoTra.Utils.Encryption.EncryptA(longData)))
        End Sub

        <Fact>
        Public Sub SearchTerms_SplitIntoWordsPhrasesAndExclusions()
            Dim a As New Archive(New Archive.ArchiveSettings(), Path.GetTempPath(), Path.GetTempPath())
            Dim args As Object() = {"alpha ""beta gamma"" -delta +eps a-b", Nothing, Nothing}
            Dim searcher As Object = New ArchiveSearcher(a)
            Assert.True(CBool(searcher.GetType().GetMethod("GetWordSearchCriteria", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(searcher, args)))
            Assert.Equal(New String() {"alpha", """beta gamma""", "eps", "a-b"}, DirectCast(args(1), String()))
            Assert.Equal(New String() {"delta"}, DirectCast(args(2), String()))
            Dim criteria As MethodInfo = searcher.GetType().GetMethod("GetSearchCriteriaValue", BindingFlags.NonPublic Or BindingFlags.Instance)
            Assert.Equal("12", criteria.Invoke(searcher, {"$pages=3 $itemid=12", "itemid"}))
            args = New Object() {"-""x y"" z", Nothing, Nothing}
            Dim search As Object = New ArchiveSearch(a)
            Assert.True(CBool(search.GetType().GetMethod("splitCriteria", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(search, args)))
            Assert.Equal(New String() {"z"}, DirectCast(args(1), String()))
            Assert.Equal(New String() {"""x y"""}, DirectCast(args(2), String()))
        End Sub
    End Class
End Namespace
