' Holds word counts in memory, with no database or transaction behind the session methods, which
' do nothing. AddSpam and Open both look a word up, create a WordProbability the first time it is
' seen or raise one of its counts in place, and store it back through Put.
Imports NClassifier.Bayesian

''' <summary>
''' Keeps WordProbability objects in a Hashtable keyed by prob.GetWord(), so Put replaces any entry with
''' the same key. ReadValue and Seek always throw here.
''' </summary>
Public NotInheritable Class InMemoryWordStore
    Implements IDocumentSession

    Private _words As Hashtable = New Hashtable()

    Public Sub New()
    End Sub

    Public Function GetName() As String
        Return String.Empty
    End Function

    Public Sub Reset()
    End Sub

    Public Sub Close2() Implements IDocumentSession.Close2
    End Sub

    Public Sub Flush() Implements IDocumentSession.RollbackTransaction
    End Sub

    Public Sub CloseConnection() Implements IDocumentSession.CloseConnection
    End Sub

    Public Sub Put(ByVal prob As WordProbability)
        ' Hashtable rejects a Nothing key, so a probability whose GetWord() returns Nothing makes
        ' Put throw.
        _words(prob.GetWord()) = prob
    End Sub

    Public Function Find(ByVal word As String) As WordProbability
        If _words.ContainsKey(word) Then
            Return DirectCast(_words(word), WordProbability)
        End If
        Return Nothing
    End Function

    Public Function AllWords() As ICollection
        ' Hashtable.Values is a live view, so later Put calls show up in the returned collection.
        Return _words.Values
    End Function

    Public Sub AddSpam(ByVal word As String)
        ' The Hashtable indexer yields Nothing for an unknown word, which selects the (word, 1, 0)
        ' start. A known word has its matching count raised on the same object, and Put then
        ' stores that object again.
        Dim prob As WordProbability = DirectCast(_words(word), WordProbability)
        If prob Is Nothing Then
            prob = New WordProbability(word, 1L, 0L)
        Else
            prob.SetMatchingCount(prob.GetMatchingCount() + 1L)
        End If
        Put(prob)
    End Sub

    Public Sub Open(ByVal word As String) Implements IDocumentSession.Open
        ' Same pattern for the non-matching count: the first sighting gives (word, 0, 1).
        Dim prob As WordProbability = DirectCast(_words(word), WordProbability)
        If prob Is Nothing Then
            prob = New WordProbability(word, 0L, 1L)
        Else
            prob.SetNonMatchingCount(prob.GetNonMatchingCount() + 1L)
        End If
        Put(prob)
    End Sub

    Public Function ReadValue(ByVal id As Integer) As Integer Implements IDocumentSession.ReadValue
        Throw New MissingMethodException()
    End Function

    Public Function Seek(ByVal id As Integer, ByVal enabled As Boolean) As Boolean Implements IDocumentSession.Seek
        Throw New MissingMethodException()
    End Function

End Class
