' Stores per-category word counts for a classifier in an ODBC database and builds WordProbability
' objects from them. Constructing a WordStore creates the word table and a state table when they
' are missing, so the connection must already work before New returns. AddSpam, AddNonSpam and
' Open all go through Save, which reuses lazily prepared commands tied to the shared _transaction
' field. GetWordProbability reuses the same cached select command. ReadValue and Seek run their
' own statements keyed by an integer id and only log their failures, while the word methods wrap
' failures in ClassifierException.
Imports System.Data.Odbc
Imports NClassifier.Bayesian

#Region "Word Store"

Public NotInheritable Class WordStore
    Implements IDocumentSession, IDocumentTransfer

    ''' <summary>
    ''' Connection source for every command. The constructors cast the holder to ConnectionHost, so
    ''' any other IConnectionHolder implementation raises InvalidCastException.
    ''' </summary>
    Protected Host As ConnectionHost
    ''' <summary>
    ''' Transaction of the current or most recent Save. Each cached command is attached to it just
    ''' before it runs.
    ''' </summary>
    Private _transaction As IDbTransaction
    ''' <summary>
    ''' Prepared commands are created on first use and reused afterwards. Only parameter values
    ''' change between calls, so the SQL text keeps the table and column names that were in effect
    ''' when each command was first built.
    ''' </summary>
    Private _selectCommand As OdbcCommand
    Private _incSpamCommand As OdbcCommand
    Private _incValidCommand As OdbcCommand
    Private _insertCommand As OdbcCommand

    Private _log As Logger = New Logger(StringResources.crv(264868385), StringResources.crv(264866415))
    ''' <summary>
    ''' Default table and column names come from these initializers. The one-argument constructor
    ''' keeps them, and the full constructor overwrites them before any schema or command text is
    ''' built.
    ''' </summary>
    Protected TableName As String = StringResources.crv(264839783)
    Protected CategoryColumn As String = StringResources.crv(264868395)
    Protected WordColumn As String = StringResources.crv(264868412)
    Protected FirstCountColumn As String = StringResources.crv(264868429)
    Protected SecondCountColumn As String = StringResources.crv(264868435)

    ''' <summary>
    ''' CreateTables and CreateStateTable run after the names below are assigned, so schema
    ''' creation uses these arguments.
    ''' </summary>
    Public Sub New(ByVal connectionHolder As IConnectionHolder, ByVal table As String, ByVal categoryName As String, ByVal wordName As String, ByVal firstCountName As String, ByVal secondCountName As String)
        Host = CType(connectionHolder, ConnectionHost)
        TableName = table
        CategoryColumn = categoryName
        WordColumn = wordName
        FirstCountColumn = firstCountName
        SecondCountColumn = secondCountName
        CreateTables()
        CreateStateTable()
    End Sub

    ''' <summary>
    ''' Keeps the default names from the field initializers and creates the schema with them.
    ''' </summary>
    Public Sub New(ByVal connectionHolder As IConnectionHolder)
        Host = CType(connectionHolder, ConnectionHost)
        CreateTables()
        CreateStateTable()
    End Sub

    Public Function GetName() As String
        Throw New MissingMethodException()
    End Function

    Public Sub Reset()
    End Sub

    Public Sub Close2() Implements IDocumentSession.Close2
    End Sub

    Public Sub Flush() Implements IDocumentSession.RollbackTransaction
    End Sub

    Public Sub CloseConnection() Implements IDocumentSession.CloseConnection
        Host.GetConnection().Close()
    End Sub

    ''' <summary>
    ''' Returns a WordProbability even for an unknown word. With no matching row both counts stay 0,
    ''' giving (word, 0, 0) rather than Nothing. The first count column feeds the first count and
    ''' the second column the second, matching the counters that IncSpam and IncValid raise.
    ''' </summary>
    Public Function GetWordProbability(ByVal cat As String, ByVal word As String) As WordProbability
        Dim prob As WordProbability = Nothing
        Dim spamCount As Integer = 0
        Dim validCount As Integer = 0

        Try
            Dim cmd As IDbCommand = GetSelectCommand(cat, word)
            Using reader As IDataReader = cmd.ExecuteReader()
                If reader.Read() Then
                    ' DirectCast needs the driver to return these columns as boxed Integer. Any
                    ' other type fails here and is rethrown as ClassifierException.
                    spamCount = DirectCast(reader(FirstCountColumn), Integer)
                    validCount = DirectCast(reader(SecondCountColumn), Integer)
                End If
            End Using
            prob = New WordProbability(word, CLng(spamCount), CLng(validCount))
        Catch x As System.Exception
            Throw New ClassifierException(StringResources.crv(264871841), x)
        End Try

        Return prob
    End Function

    Public Function GetWordProbability(ByVal word As String) As WordProbability
        ' Uses Categories.cmm as the category when none is given.
        Return GetWordProbability(Categories.cmm, word)
    End Function

#Region "Internal Operations"

    ''' <summary>
    ''' Builds the select once with two positional ODBC parameters, word first and category second.
    ''' The order of the Add calls must match the placeholder order in the command text, because
    ''' ODBC binds by position and not by name. Later calls only rebind the two values.
    ''' </summary>
    Private Function GetSelectCommand(ByVal cat As String, ByVal word As String) As IDbCommand
        If _selectCommand Is Nothing Then
            Dim cn As OdbcConnection = CType(Host.GetConnection(), OdbcConnection)
            _selectCommand = New OdbcCommand(StringResources.crv(264839294) & FirstCountColumn & StringResources.crv(264886981) & SecondCountColumn & StringResources.crv(264869781) & TableName & StringResources.crv(264869999) & CategoryColumn & StringResources.crv(264871820) & WordColumn & StringResources.crv(264871836), cn)
            ' The word size of 255 matches the truncation in Save. The category parameter allows
            ' 20 characters, and this class never shortens it.
            _selectCommand.Parameters.Add(New OdbcParameter(StringResources.crv(264870129), OdbcType.VarChar, 255, ParameterDirection.Input, True, CByte(0), CByte(0), String.Empty, DataRowVersion.Proposed, word))
            _selectCommand.Parameters.Add(New OdbcParameter(StringResources.crv(264869893), OdbcType.VarChar, 20, ParameterDirection.Input, True, CByte(0), CByte(0), String.Empty, DataRowVersion.Proposed, cat))
            _selectCommand.Prepare()
        Else
            _selectCommand.Parameters(0).Value = word
            _selectCommand.Parameters(1).Value = cat
        End If
        ' Reassigned on every call so the command joins whatever transaction Save most recently
        ' began.
        _selectCommand.Transaction = CType(_transaction, OdbcTransaction)
        Return _selectCommand
    End Function

    ''' <summary>
    ''' Adds a row for a category and word not yet stored, so the increment Save runs next finds a
    ''' row to change. Uses the same word-then-category parameter order as the select.
    ''' </summary>
    Private Sub Insert(ByVal cat As String, ByVal word As String)
        If _insertCommand Is Nothing Then
            Dim cn As OdbcConnection = CType(Host.GetConnection(), OdbcConnection)
            _insertCommand = New OdbcCommand(StringResources.crv(264843033) & TableName & StringResources.crv(264870068) & CategoryColumn & StringResources.crv(264886981) & WordColumn & StringResources.crv(264871925), cn)
            _insertCommand.Parameters.Add(New OdbcParameter(StringResources.crv(264870129), OdbcType.VarChar, 255, ParameterDirection.Input, True, CByte(0), CByte(0), String.Empty, DataRowVersion.Proposed, word))
            _insertCommand.Parameters.Add(New OdbcParameter(StringResources.crv(264869893), OdbcType.VarChar, 20, ParameterDirection.Input, True, CByte(0), CByte(0), String.Empty, DataRowVersion.Proposed, cat))
            _insertCommand.Prepare()
        Else
            _insertCommand.Parameters(0).Value = word
            _insertCommand.Parameters(1).Value = cat
        End If
        _insertCommand.Transaction = CType(_transaction, OdbcTransaction)
        _insertCommand.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Raises the first count column of the matching row through a cached command. IncValid is
    ''' identical except that it targets the second count column.
    ''' </summary>
    Private Sub IncSpam(ByVal cat As String, ByVal word As String)
        If _incSpamCommand Is Nothing Then
            Dim cn As OdbcConnection = CType(Host.GetConnection(), OdbcConnection)
            _incSpamCommand = New OdbcCommand(StringResources.crv(264886946) & TableName & StringResources.crv(264870298) & FirstCountColumn & StringResources.crv(264871683) & FirstCountColumn & StringResources.crv(264871701) & CategoryColumn & StringResources.crv(264871820) & WordColumn & StringResources.crv(264871836), cn)
            _incSpamCommand.Parameters.Add(New OdbcParameter(StringResources.crv(264870129), OdbcType.VarChar, 255, ParameterDirection.Input, True, CByte(0), CByte(0), String.Empty, DataRowVersion.Proposed, word))
            _incSpamCommand.Parameters.Add(New OdbcParameter(StringResources.crv(264869893), OdbcType.VarChar, 20, ParameterDirection.Input, True, CByte(0), CByte(0), String.Empty, DataRowVersion.Proposed, cat))
            _incSpamCommand.Prepare()
        Else
            _incSpamCommand.Parameters(0).Value = word
            _incSpamCommand.Parameters(1).Value = cat
        End If
        _incSpamCommand.Transaction = CType(_transaction, OdbcTransaction)
        _incSpamCommand.ExecuteNonQuery()
    End Sub

    Private Sub IncValid(ByVal cat As String, ByVal word As String)
        If _incValidCommand Is Nothing Then
            Dim cn As OdbcConnection = CType(Host.GetConnection(), OdbcConnection)
            _incValidCommand = New OdbcCommand(StringResources.crv(264886946) & TableName & StringResources.crv(264870298) & SecondCountColumn & StringResources.crv(264871683) & SecondCountColumn & StringResources.crv(264871701) & CategoryColumn & StringResources.crv(264871820) & WordColumn & StringResources.crv(264871836), cn)
            _incValidCommand.Parameters.Add(New OdbcParameter(StringResources.crv(264870129), OdbcType.VarChar, 255, ParameterDirection.Input, True, CByte(0), CByte(0), String.Empty, DataRowVersion.Proposed, word))
            _incValidCommand.Parameters.Add(New OdbcParameter(StringResources.crv(264869893), OdbcType.VarChar, 20, ParameterDirection.Input, True, CByte(0), CByte(0), String.Empty, DataRowVersion.Proposed, cat))
            _incValidCommand.Prepare()
        Else
            _incValidCommand.Parameters(0).Value = word
            _incValidCommand.Parameters(1).Value = cat
        End If
        _incValidCommand.Transaction = CType(_transaction, OdbcTransaction)
        _incValidCommand.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Each call runs the select, an optional insert and one increment inside its own transaction,
    ''' committed when all steps succeed and rolled back otherwise.
    ''' </summary>
    Private Sub Save(ByVal cat As String, ByVal word As String, ByVal isSpam As Boolean)
        ' Words longer than 255 characters are truncated
        If word.Length > 255 Then
            word = word.Substring(0, 255)
        End If

        ' Begun only after truncation. A Nothing word has already failed at word.Length with an
        ' exception that is not wrapped in ClassifierException.
        _transaction = Host.GetConnection().BeginTransaction()

        Try
            Dim cmd As IDbCommand = GetSelectCommand(cat, word)
            cmd.Transaction = _transaction
            Dim reader As IDataReader = cmd.ExecuteReader()

            ' The reader is closed in both branches before Insert or the increment runs on the
            ' same connection.
            If Not reader.Read() Then
                reader.Close()
                ' Insert the word into the database ...
                Insert(cat, word)
            Else
                reader.Close()
            End If

            ' Exactly one counter rises per call: the first count for spam, the second for
            ' everything else.
            If isSpam Then
                IncSpam(cat, word)
            Else
                IncValid(cat, word)
            End If
            _transaction.Commit()
        Catch x As System.Exception
            Try
                ' A failing rollback is ignored, so the original error x is the one reported as
                ' the inner exception.
                _transaction.Rollback()
            Catch
            End Try
            Throw New ClassifierException(StringResources.crv(264870028), x)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' The two-argument AddSpam and AddNonSpam both reject a Nothing category. The one-argument
    ''' forms use Categories.cmm instead.
    ''' </summary>
    Public Sub AddSpam(ByVal cat As String, ByVal word As String)
        If cat Is Nothing Then
            Throw New ArgumentNullException(StringResources.crv(264871719))
        End If
        Save(cat, word, True)
    End Sub

    Public Sub AddSpam(ByVal word As String)
        Save(Categories.cmm, word, True)
    End Sub

    Public Sub AddNonSpam(ByVal cat As String, ByVal word As String) Implements IDocumentTransfer.AddNonMatch
        If cat Is Nothing Then
            Throw New ArgumentNullException(StringResources.crv(264871719))
        End If
        Save(cat, word, False)
    End Sub

    ''' <summary>
    ''' Counts one non-spam occurrence of word under Categories.cmm, the same as calling AddNonSpam
    ''' with that category.
    ''' </summary>
    Public Sub Open(ByVal word As String) Implements IDocumentSession.Open
        Save(Categories.cmm, word, False)
    End Sub

#Region "Schema and Object Creation"

    ''' <summary>
    ''' Runs a probe statement against the table. Any failure of the probe, not only a missing
    ''' table, leads to the create statement. The result of Host.UsesTop() picks which probe text is
    ''' used.
    ''' </summary>
    Private Sub CreateTables()
        Dim cn As OdbcConnection = Nothing

        Try
            cn = CType(Host.GetConnection(), OdbcConnection)

            Dim x As OdbcCommand = Nothing
            If Host.UsesTop() Then
                ' The probe's result is discarded; only whether it throws matters.
                x = New OdbcCommand(StringResources.crv(264871748) & TableName, cn)
            Else
                x = New OdbcCommand(StringResources.crv(264871902) & TableName & StringResources.crv(264871769), cn)
            End If
            Try
                x.ExecuteNonQuery()
            Catch
                ' The create statement uses the same table and column names the cached commands
                ' will use. If it fails too, the outer Catch wraps the error in
                ' ClassifierException.
                x = New OdbcCommand(StringResources.crv(264839981) & TableName & StringResources.crv(264870068) & CategoryColumn & StringResources.crv(264873416) & WordColumn & StringResources.crv(264873448) & FirstCountColumn & StringResources.crv(264873217) & SecondCountColumn & StringResources.crv(264873248) & CategoryColumn & StringResources.crv(264886981) & WordColumn & StringResources.crv(264873300), cn)
                x.ExecuteNonQuery()
            End Try
        Catch criticalError As System.Exception
            Throw New ClassifierException(StringResources.crv(264869305), criticalError)
        Finally
            If cn IsNot Nothing Then
                Try
                    ' The connection is handed back through Host.SetConnection whether or not
                    ' creation succeeded, and errors from that hand-back are ignored.
                    Host.SetConnection(cn)
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads a schema collection of the connection, filters it with a fixed resource filter, and
    ''' runs the create statement only when no row matches. Unlike CreateTables, it logs each step
    ''' and logs, rather than ignores, a failure to hand the connection back.
    ''' </summary>
    Private Sub CreateStateTable()
        _log.WriteLog(2, StringResources.crv(264869095), New Object() {})
        Dim cn As OdbcConnection = Nothing

        Try
            cn = CType(Host.GetConnection(), OdbcConnection)
            Dim cmd As OdbcCommand = Nothing
            Dim rows() As DataRow = cn.GetSchema(StringResources.crv(264865212)).Select(StringResources.crv(264869116))
            If rows Is Nothing OrElse rows.Length = 0 Then
                _log.WriteLog(2, StringResources.crv(264868891), New Object() {})
                cmd = New OdbcCommand(StringResources.crv(264873311), cn)
                cmd.ExecuteNonQuery()
            End If
        Catch criticalError As System.Exception
            _log.WriteLog(1, StringResources.crv(264868722), New Object() {criticalError})
            Throw New ClassifierException(StringResources.crv(264869305), criticalError)
        Finally
            If cn IsNot Nothing Then
                Try
                    Host.SetConnection(cn)
                Catch closeError As System.Exception
                    _log.WriteLog(1, StringResources.crv(264869053), New Object() {closeError})
                End Try
            End If
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Returns the first column of the first row for id, or 0 when no row exists. It returns 2 when
    ''' anything throws, because result keeps its initial value and the error is only logged.
    ''' Example: a stored value of 5 returns 5, and a database error returns 2.
    ''' </summary>
    Public Function ReadValue(ByVal id As Integer) As Integer Implements IDocumentSession.ReadValue
        Dim result As Integer = 2
        Dim cn As OdbcConnection = Nothing

        Try
            cn = CType(Host.GetConnection(), OdbcConnection)
            Dim cmd As OdbcCommand = Nothing
            cmd = New OdbcCommand(StringResources.crv(264870363) & id & StringResources.crv(264887116), cn)
            Dim reader As IDataReader = cmd.ExecuteReader()
            If reader.Read() Then
                ' GetInt32 requires the first column to be an integer type; otherwise the error
                ' lands in the Catch and 2 is returned.
                result = reader.GetInt32(0)
            Else
                _log.WriteLog(2, StringResources.crv(264870172), New Object() {id})
                result = 0
            End If
            reader.Close()
        Catch x As System.Exception
            _log.WriteLog(1, StringResources.crv(264870217), New Object() {x})
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Stores enabled for id as 1 or 0. When a row for id exists, one statement receives the flag
    ''' and id; otherwise a different statement receives id and flag. Returns True only when both
    ''' the lookup and the write finish; any exception is logged and yields False.
    ''' </summary>
    Public Function Seek(ByVal id As Integer, ByVal enabled As Boolean) As Boolean Implements IDocumentSession.Seek
        Dim result As Boolean = False
        Dim cn As OdbcConnection = Nothing

        Try
            cn = CType(Host.GetConnection(), OdbcConnection)
            Dim cmd As OdbcCommand = Nothing
            Dim flag As Integer = If(enabled, 1, 0)
            cmd = New OdbcCommand(StringResources.crv(264873672) & id, cn)
            Dim reader As IDataReader = cmd.ExecuteReader()
            If reader.Read() Then
                cmd = New OdbcCommand(StringResources.crv(264870562) & flag & StringResources.crv(264870614) & id, cn)
            Else
                cmd = New OdbcCommand(StringResources.crv(264870639) & id & StringResources.crv(264850985) & flag & StringResources.crv(264870435), cn)
            End If
            ' Closed before ExecuteNonQuery so the write does not run while the lookup's reader is
            ' still open on the connection.
            reader.Close()
            cmd.ExecuteNonQuery()
            result = True
        Catch x As System.Exception
            _log.WriteLog(1, StringResources.crv(264870443), New Object() {x})
        End Try

        Return result
    End Function

End Class

#End Region

#Region "Exceptions"

''' <summary>
''' Raised by WordStore for failures in schema creation, lookups and saves, with the underlying
''' exception carried as InnerException.
''' </summary>
Public NotInheritable Class ClassifierException
    Inherits System.Exception

    Public Sub New()
        MyBase.New()

    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)

    End Sub

    Public Sub New(ByVal message As String, ByVal base As System.Exception)
        MyBase.New(message, base)

    End Sub
End Class

#End Region
