Imports NClassifier
Imports NClassifier.Bayesian
Imports TelvoTra.DrasaRel
Imports TelvoTra.Utils

Namespace Part001
    ''' <summary>
    ''' The tray's classifier: the engine over a SQLite words database, and the probability rules of
    ''' the Bayesian classifier it runs on.
    ''' </summary>
    Public Class ClassifierTests

        Friend Shared Function NewEngine(ByVal folder As String) As ClassifierEngine
            Dim engine As New ClassifierEngine(New Log())
            engine.SetTargetDatabase("Data Source=" & Path.Combine(folder, "words.db"))
            engine.Load()
            Return engine
        End Function

        <Fact>
        Public Sub TrainsOnTheTextsOfItemsAndClassifiesNewTextIntoTheirFolder()
            Dim folder As String = NewTempFolder()
            Dim engine As ClassifierEngine = NewEngine(folder)
            Try
                Assert.False(engine.HasModel())
                Assert.Equal(String.Empty, engine.Classify(1, "Apple, pear and plum from the orchard"))
                Assert.Equal(String.Empty, engine.Classify(2, "The engine, the wheel and the brake of a car"))
                engine.Prepare()
                engine.Train(1, "10", False)
                engine.Train(2, "20", False)
                Assert.True(engine.IsDirty())
                engine.SaveChanges()
                Assert.True(engine.HasModel())
                Assert.Equal("10", engine.Classify(3, "pear and plum"))
                Assert.Equal("20", engine.Classify(4, "brake and wheel"))
                Assert.Equal(String.Empty, engine.Classify(5, "nothing known here"))
                ' An item whose text was never given cannot be trained.
                Assert.Throws(Of ClassifierException)(Sub() engine.Train(6, "10", True))
                ' The words stay in the database: a new engine on it classifies alike.
                engine.Unload()
                engine = NewEngine(folder)
                Assert.Equal("20", engine.Classify(7, "a car wheel"))
                ' Each load stores the word count in one row of its own, not in one more each time.
                engine.Unload()
                engine = NewEngine(folder)
                Using connection As New System.Data.SQLite.SQLiteConnection("Data Source=" & Path.Combine(folder, "words.db")),
                      command As New System.Data.SQLite.SQLiteCommand("SELECT COUNT(*) FROM words WHERE match_count = 0 AND non_match_count = 0", connection)
                    connection.Open()
                    Assert.Equal(1L, CLng(command.ExecuteScalar()))
                End Using
            Finally
                engine.Unload()
                Directory.Delete(folder, True)
            End Try
        End Sub

        ''' <summary>
        ''' Words that both folders were taught weigh nothing, so a long text, whose words would each
        ''' push both folders to 1.0, goes to the folder whose own words it holds.
        ''' </summary>
        <Fact>
        Public Sub ALongTextGoesToTheFolderWhoseWordsFitItBest()
            Dim folder As String = NewTempFolder()
            Dim engine As ClassifierEngine = NewEngine(folder)
            Dim taught() As String = {
                "The team won the match and the fans sang in the stadium",
                "The striker scored a goal and the keeper saved a penalty",
                "The coach and the players trained on the pitch for the league",
                "The referee stopped the match and the team lost the game",
                "The cook stirred the soup and the bread baked in the oven",
                "The recipe needs flour and sugar and the butter for the cake",
                "The chef chopped the onions and the garlic for the sauce",
                "The kitchen smelled of the bread and the soup on the stove"}
            Try
                For nItem As Integer = 0 To taught.Length - 1
                    engine.Classify(nItem, taught(nItem))
                    engine.Train(nItem, If(nItem < 4, "101", "202"), True)
                Next
                Assert.Equal("101", engine.Classify(10, "The fans and the team saw the striker score a goal and the keeper miss the penalty as the coach and the players won the league match in the stadium"))
                Assert.Equal("202", engine.Classify(11, "The chef and the cook baked the bread and the cake in the oven as the soup and the sauce of onions and garlic stood on the stove in the kitchen"))
                ' Words of both folders alone fit neither.
                Assert.Equal(String.Empty, engine.Classify(12, "the and the and the"))
            Finally
                engine.Unload()
                Directory.Delete(folder, True)
            End Try
        End Sub

        <Fact>
        Public Sub FoldersAreMadeClassifiableAndTheirStateIsRead()
            Dim folder As String = NewTempFolder()
            Dim engine As ClassifierEngine = NewEngine(folder)
            Try
                Assert.Equal(0, engine.GetResult(10))
                Assert.True(engine.UpdateItem(10, True))
                Assert.Equal(1, engine.GetResult(10))
                Assert.True(engine.UpdateItem(10, False))
                Assert.Equal(0, engine.GetResult(10))
                Assert.Equal(0, engine.GetStatus())
            Finally
                engine.Unload()
                Directory.Delete(folder, True)
            End Try
        End Sub

        <Fact>
        Public Sub WordsCountByTheirShareOfMatchesWithinBoundsAndCombine()
            Dim folder As String = NewTempFolder()
            Dim manager As New FastSQLiteConnectionManager("Data Source=" & Path.Combine(folder, "words.db"))
            Try
                Dim source As New CachedDataSource(manager)
                source.Init()
                Dim classifier As New BayesianClassifier(source, New DefaultTokenizer(), Nothing, New PorterStemmer())
                For i As Integer = 1 To 3
                    classifier.TeachMatch("1", "kat hond")
                Next
                classifier.TeachNonMatch("1", "kat hond")
                classifier.TeachMatch("1", "vis")
                classifier.TeachNonMatch("1", "muis")
                ' A word never taught is neutral; a text without words too.
                Assert.Equal(0.5, classifier.Classify("1", "paard"), 6)
                Assert.Equal(0.5, classifier.Classify("1", ""), 6)
                ' 3 matches of 4.
                Assert.Equal(0.75, classifier.Classify("1", "kat"), 6)
                ' Only matches or only non-matches stop at 0.99 and 0.01.
                Assert.Equal(0.99, classifier.Classify("1", "vis"), 6)
                Assert.Equal(0.01, classifier.Classify("1", "muis"), 6)
                ' 0.75 and 0.75: 0.5625 / (0.5625 + 0.0625).
                Assert.Equal(0.9, classifier.Classify("1", "kat hond paard"), 6)
                ' Another category knows none of them.
                Assert.Equal(0.5, classifier.Classify("2", "kat hond"), 6)
                Assert.True(classifier.IsMatch(0.9))
                Assert.False(classifier.IsMatch(0.8999))
                Assert.True(classifier.IsMatch("1", "vis"))
                Assert.False(classifier.IsMatch("1", "kat"))
            Finally
                manager.Close()
                Directory.Delete(folder, True)
            End Try
        End Sub

    End Class
End Namespace
