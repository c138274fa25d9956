Imports System.IO
Imports NClassifier
Imports NClassifier.Bayesian
Imports TelvoTra.Utils

''' <summary>
''' The classifier of the tray: a Bayesian classifier over the words that CachedDataSource keeps in
''' the target database, one category per folder (by its id). The text given to Classify for an item
''' is kept, so that a later Train teaches it to the item's folder.
''' </summary>
Friend NotInheritable Class ClassifierEngine

    Private m_objLog As Log
    Private m_strSourceDatabase As String = String.Empty
    Private m_strTargetDatabase As String = String.Empty
    Private m_strControlDatabase As String = String.Empty
    Private m_objConnectionManager As FastSQLiteConnectionManager
    Private m_objDataSource As CachedDataSource
    Private m_objClassifier As BayesianClassifier
    Private m_objTexts As New Dictionary(Of Integer, String)
    Private m_blnDirty As Boolean = False

    Public Sub New(ByVal objLog As Log)
        m_objLog = objLog
    End Sub

    ''' <summary>
    ''' The archive's data, which the jobs are about.
    ''' </summary>
    Public Sub SetSourceDatabase(ByVal connection As String)
        m_strSourceDatabase = connection
    End Sub

    ''' <summary>
    ''' The SQLite database of the words, read by the next Load.
    ''' </summary>
    Public Sub SetTargetDatabase(ByVal connection As String)
        m_strTargetDatabase = connection
    End Sub

    ''' <summary>
    ''' The database of the queue.
    ''' </summary>
    Public Sub SetControlDatabase(ByVal connection As String)
        m_strControlDatabase = connection
    End Sub

    ''' <summary>
    ''' Opens the target database, reads its categories and words, and builds the classifier.
    ''' </summary>
    Public Sub Load()
        m_objLog.LogMessage(2, "Loading the classifier from {0}", m_strTargetDatabase)
        m_objConnectionManager = New FastSQLiteConnectionManager(m_strTargetDatabase)
        m_objDataSource = New CachedDataSource(m_objConnectionManager)
        LoadCategories()
        LoadDictionary()
    End Sub

    ''' <summary>
    ''' Reads the categories and their words from the database again.
    ''' </summary>
    Public Sub LoadCategories()
        m_objDataSource.Init()
    End Sub

    ''' <summary>
    ''' Builds the classifier with the default stop-word list (004's WordList); where that list
    ''' cannot be read, no word is left out.
    ''' </summary>
    Public Sub LoadDictionary()
        Dim objStopWords As WordList = Nothing
        Try
            objStopWords = New WordList()
        Catch ex As IOException
            m_objLog.LogMessage(1, "Stop words not read from {0}: {1}", WordList.DefaultPath, ex.Message)
        End Try
        m_objClassifier = New BayesianClassifier(m_objDataSource, New DefaultTokenizer(), objStopWords, New PorterStemmer())
    End Sub

    Public Sub Unload()
        m_objDataSource = Nothing
        m_objClassifier = Nothing
        m_blnDirty = False
        If m_objConnectionManager IsNot Nothing Then
            m_objConnectionManager.Close()
        End If
    End Sub

    Public Function IsLoaded() As Boolean
        Return m_objDataSource IsNot Nothing AndAlso m_objDataSource.IsInitialized()
    End Function

    ''' <summary>
    ''' Whether any category has been taught.
    ''' </summary>
    Public Function HasModel() As Boolean
        Return IsLoaded() AndAlso m_objDataSource.GetCachedCategoryCount() > 0
    End Function

    ''' <summary>
    ''' Ready to classify: loaded, with a model.
    ''' </summary>
    Public Function IsReady() As Boolean
        Return HasModel()
    End Function

    ''' <summary>
    ''' While the words load, the seconds the load still takes (-1 when unknown); 0 once loaded.
    ''' </summary>
    Public Function GetStatus() As Integer
        If m_objDataSource Is Nothing Then
            Return -1
        End If
        Return m_objDataSource.SecondsRemaining()
    End Function

    ''' <summary>
    ''' The folder whose words fit the text best (by the log ratio, which does not round off as the
    ''' probability does), as its id, or empty where it does not reach the match cut-off or two
    ''' folders fit alike.
    ''' </summary>
    Public Function Classify(ByVal itemId As Integer, ByVal text As String) As String
        Dim strBest As String = String.Empty
        Dim dblBest As Double = Double.MaxValue
        Dim blnTie As Boolean = False
        m_objTexts(itemId) = text
        For Each strCategory As String In GetCategories()
            Dim dblLogRatio As Double = m_objClassifier.GetLogRatio(strCategory, text)
            If dblLogRatio < dblBest Then
                strBest = strCategory
                dblBest = dblLogRatio
                blnTie = False
            ElseIf dblLogRatio = dblBest Then
                blnTie = True
            End If
        Next
        Dim dblProbability As Double = 1 / (1 + Math.Exp(dblBest))
        If blnTie OrElse Not m_objClassifier.IsMatch(dblProbability) Then
            strBest = String.Empty
        End If
        m_objLog.LogMessage(3, "Item {0} classified as '{1}' ({2})", itemId, strBest, dblProbability)
        Return strBest
    End Function

    Private Function GetCategories() As List(Of String)
        Dim lstCategories As New List(Of String)
        Dim objCategories As IDictionaryEnumerator = m_objDataSource.GetAll()
        Do While objCategories.MoveNext()
            lstCategories.Add(objCategories.Key.ToString)
        Loop
        Return lstCategories
    End Function

    ''' <summary>
    ''' Readies the classifier for a job: loads it where it is not.
    ''' </summary>
    Public Sub Prepare()
        If m_objDataSource Is Nothing Then
            Load()
        End If
    End Sub

    ''' <summary>
    ''' Teaches the text last classified for the item as a match of category, the item's folder, and
    ''' as a non-match of every other folder, in a transaction that SaveChanges commits.
    ''' </summary>
    Public Sub Train(ByVal itemId As Integer, ByVal category As String, ByVal saveNow As Boolean)
        Dim strText As String = Nothing
        If Not m_objTexts.TryGetValue(itemId, strText) Then
            Throw New ClassifierException(String.Format("No text known for item {0}", itemId))
        End If
        m_objDataSource.BeginTransaction()
        m_blnDirty = True
        Dim lstOthers As List(Of String) = GetCategories()
        If Not lstOthers.Remove(category) Then
            ' A new folder: the words taught to the others count against it, as if it had been there.
            Dim lstTaught As New List(Of String)
            Dim objCategories As IDictionaryEnumerator = m_objDataSource.GetAll()
            Do While objCategories.MoveNext()
                For Each objWord As DictionaryEntry In DirectCast(objCategories.Value, Hashtable)
                    lstTaught.AddRange(Enumerable.Repeat(objWord.Key.ToString, CInt(DirectCast(objWord.Value, Long())(0))))
                Next
            Loop
            For Each strWord As String In lstTaught
                m_objDataSource.AddNonMatch(category, strWord)
            Next
        End If
        m_objClassifier.TeachMatch(category, strText)
        For Each strOther As String In lstOthers
            m_objClassifier.TeachNonMatch(strOther, strText)
        Next
        If saveNow Then
            SaveChanges()
        End If
    End Sub

    ''' <summary>
    ''' Makes the folder a classifiable category; where the classifier does not hold it yet, its
    ''' words are read from the database.
    ''' </summary>
    Public Sub Rebuild(ByVal folderId As Integer, ByVal saveNow As Boolean)
        m_objDataSource.SetClassifiable(folderId, True)
        If saveNow Then
            SaveChanges()
        End If
    End Sub

    Public Function IsDirty() As Boolean
        Return m_blnDirty
    End Function

    ''' <summary>
    ''' Commits the changes of Train.
    ''' </summary>
    Public Sub SaveChanges()
        If m_blnDirty Then
            m_objDataSource.CommitTransaction()
            m_blnDirty = False
        End If
    End Sub

    Public Sub Flush()
        SaveChanges()
    End Sub

    ''' <summary>
    ''' Stops a load of the words that is under way.
    ''' </summary>
    Public Sub Cancel()
        If m_objDataSource IsNot Nothing Then
            m_objDataSource.Cancel()
        End If
    End Sub

    Public Sub [Stop]()
        Cancel()
    End Sub

    ''' <summary>
    ''' Whether the folder is classifiable: 1 yes, 0 no or unknown, 2 when the database fails.
    ''' </summary>
    Public Function GetResult(ByVal folderId As Integer) As Integer
        Return m_objDataSource.IsClassifiable(folderId)
    End Function

    ''' <summary>
    ''' Sets whether the folder is classifiable; its words join or leave the classifier.
    ''' </summary>
    Public Function UpdateItem(ByVal folderId As Integer, ByVal classifiable As Boolean) As Boolean
        Return m_objDataSource.SetClassifiable(folderId, classifiable)
    End Function

End Class
