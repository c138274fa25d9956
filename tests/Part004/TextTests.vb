Imports TelvoTra.DrasaRel

Namespace Part004
    ''' <summary>The classifier's text tools: the stop-word list, the Dutch stemmer and the summariser.</summary>
    Public Class TextTests

        <Fact>
        Public Sub StopWordListReadsItsFile()
            Dim file As String = Path.GetTempFileName()
            Try
                IO.File.WriteAllLines(file, {"  de", "het", "", "een  ", "Aan"})
                Dim stopWords As IFileChecker = New WordList(file)
                Assert.True(stopWords.IsStopWord("de"))
                Assert.True(stopWords.IsStopWord("een"))
                Assert.True(stopWords.IsStopWord("Aan"))
                ' Exact and case-sensitive; a blank line counts as a word.
                Assert.False(stopWords.IsStopWord("aan"))
                Assert.False(stopWords.IsStopWord("factuur"))
                Assert.True(stopWords.IsStopWord(""))
            Finally
                IO.File.Delete(file)
            End Try
        End Sub

        ' The endings the stemmer cuts (en, heid, lijk ...) are hidden strings, so with the stand-in
        ' only its plain-text steps show: accents go, and a doubled vowel before a final consonant is
        ' halved in words over four letters.
        <Theory>
        <InlineData("spaan", "span")>
        <InlineData("maan", "maan")>
        <InlineData("naäst", "naast")>
        <InlineData("ééndraad", "eendrad")>
        Public Sub StemmerStripsAccentsAndHalvesDoubledVowels(ByVal word As String, ByVal stem As String)
            Dim stemmer As ITextNormalizer = New PorterStemmer()
            Assert.Equal(stem, stemmer.Normalize(word))
        End Sub

        <Fact>
        Public Sub SuggesterKeepsTheSentencesOfTheMostFrequentWordsInTextOrder()
            Dim text As String = "Dogs bark. Invoice one arrived late. Payment for invoice two follows. Invoice three waits for payment! Payment pending."
            Dim separator As String = StringResources.crv(264851297)
            Dim terminator As String = StringResources.crv(264851036)
            ' "invoice" and "payment" (3 times each) win, each with the first sentence holding it.
            Assert.Equal("Invoice one arrived late" & terminator & separator & "Payment for invoice two follows" & terminator,
                         New PorterSuggester().Format(text, 2))
            ' A sentence that an earlier word took is not taken again.
            Assert.Equal("Payment pending" & terminator,
                         New PorterSuggester().Format("Payment pending. Payment payment.", 2))
            Assert.Equal(String.Empty, New PorterSuggester().Format("...", 3))
        End Sub

    End Class
End Namespace
