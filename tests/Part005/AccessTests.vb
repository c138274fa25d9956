Imports System.Data
Imports System.Reflection
Imports Shadowarchive

Namespace Part005
    ''' <summary>
    ''' The archive's access: the session on each kind of database as the export job sets up its
    ''' gateway, the licence gate of a session, the searchers' reading of a search text, and the
    ''' id-list, date, key/value and column rules the jobs rest on.
    ''' </summary>
    Public Class AccessTests

        ''' <summary>
        ''' A gateway as the export job sets it up: a database file, or a server database over
        ''' ODBC or SQL Server (DataSource, server, user and password).
        ''' </summary>
        Private Shared Function NewGateway(ByVal kind As String, ByVal withAll As Boolean) As IQueryGateway
            Dim gateway As IQueryGateway
            Select Case kind
                Case "OleDb" : gateway = New OleDbDataAccess()
                Case "Odbc" : gateway = New OdbcDataAccess()
                Case Else : gateway = New Shadowarchive.SqlDatabase()
            End Select
            gateway.SetDataSource(If(kind = "OleDb", "archive.mdb", "archive"))
            If kind <> "OleDb" Then
                gateway.SetServerName("localhost")
                gateway.SetSessionToken("user")
            End If
            If withAll Then gateway.SetDatabaseName("secret")
            Return gateway
        End Function

        Private Shared Function NewArchive() As AdapterSource
            Dim archive As New AdapterSource()
            archive.SetTempFolder(Path.GetTempPath())
            Return archive
        End Function

        ''' <summary>
        ''' No database opens here (no Jet under Mono; the connection strings of the servers are
        ''' hidden): each gateway fails in its own error path, keeps the error text, and the archive
        ''' keeps no session. Without a password a server gateway refuses before it tries; a database
        ''' file is opened without one.
        ''' </summary>
        <Theory>
        <InlineData("OleDb")>
        <InlineData("Odbc")>
        <InlineData("Sql")>
        Public Sub ConnectRunsEachGatewayToItsResult(ByVal kind As String)
            Dim archive As AdapterSource = NewArchive()
            Dim gateway As IQueryGateway = NewGateway(kind, True)
            Assert.Equal(LoginResult.SystemError, archive.Connect(gateway))
            Assert.NotEmpty(gateway.GetServerVersion())
            Assert.Null(archive.GetImageService())
            Assert.Null(archive.GetQueryGateway())

            Dim incomplete As IQueryGateway = NewGateway(kind, False)
            If kind = "OleDb" Then
                Assert.Equal(LoginResult.SystemError, archive.Connect(incomplete))
            Else
                Assert.Equal(LoginResult.MissingParameter, archive.Connect(incomplete))
                Assert.Empty(incomplete.GetServerVersion())
            End If
        End Sub

        ''' <summary>
        ''' A server database that opens and holds a licence row: the session reads the licence,
        ''' which is refused, and the archive keeps neither the session nor the gateway.
        ''' </summary>
        <Fact>
        Public Sub AnOpenDatabaseStopsAtTheLicence()
            Dim licence As New DataTable()
            licence.Columns.Add("system", GetType(String))
            licence.Columns.Add("content", GetType(String))
            licence.Rows.Add("SYSTEM", "0A1B2C3D4E")
            Dim gateway As New OpenGateway()
            gateway.Rows(QueryId.LicenseInformationQuery01) = licence
            Dim archive As AdapterSource = NewArchive()

            Assert.Equal(LoginResult.InvalidLicense, archive.Connect(gateway))
            Assert.Contains(QueryId.LicenseInformationQuery01, gateway.Asked)
            Assert.Null(archive.GetImageService())
            Assert.Null(archive.GetQueryGateway())
        End Sub

        ''' <summary>
        ''' The searcher each server gateway makes splits the search text: terms at spaces or line
        ''' ends, a leading minus excludes a term and a plus takes it back, quotes keep a phrase
        ''' (handed on quoted), a minus inside a word stays; "$name=value" criteria are read with or
        ''' without quotes (the blank they may skip around "=" is a hidden string). A database file
        ''' has no searcher. The searches themselves need a logged-in session: behind the licence.
        ''' </summary>
        <Fact>
        Public Sub SearchersSplitTheSearchText()
            Dim archive As AdapterSource = NewArchive()
            Dim pageLoader As Object = New Shadowarchive.SqlDatabase().GetSettingValue(archive)
            Dim queryRunner As Object = New OdbcDataAccess().GetSettingValue(archive)
            Assert.Throws(Of NotImplementedException)(Function() New OleDbDataAccess().GetSettingValue(archive))

            For Each searcher As Object In New Object() {pageLoader, queryRunner}
                Dim split As String = If(searcher Is pageLoader, "TryGetFulltextCriteria", "ExtractTerms")
                Dim read As String = If(searcher Is pageLoader, "GetOperatorCriteria", "ExtractValueAfter")
                Dim args As Object() = {"alpha -beta ""gamma delta""" & vbLf & "-+x a-b", Nothing, Nothing}
                Assert.True(CBool(CallPrivate(searcher, split, args)))
                Assert.Equal(New String() {"alpha", """gamma delta""", "x", "a-b"}, CType(args(1), String()))
                Assert.Equal(New String() {"beta"}, CType(args(2), String()))

                Assert.Equal("12", CallPrivate(searcher, read, New Object() {"find $pages=12 more", "pages"}))
                Assert.Equal("1 2", CallPrivate(searcher, read, New Object() {"$pages=""1 2"" more", "pages"}))
                Assert.Equal("", CallPrivate(searcher, read, New Object() {"$pages 12", "pages"}))
                Assert.Equal("", CallPrivate(searcher, read, New Object() {"pages = 12", "pages"}))
            Next
        End Sub

        ''' <summary>
        ''' Id lists: an unsorted intersection sorts both lists and pairs duplicates off; a
        ''' descending one walks both lists from the top; a read-only list refuses changes.
        ''' </summary>
        <Fact>
        Public Sub IdListsIntersect()
            Dim first As IntList = IntList.FromArray(New Integer() {3, 2, 1, 2})
            Dim second As IntList = IntList.FromArray(New Integer() {4, 2, 2})
            Assert.Equal(New Integer() {2, 2}, IntList.Intersect(first, second).ToArray())
            Assert.Equal(New Integer() {1, 2, 2, 3}, first.ToArray())

            first.Sort(Windows.Forms.SortOrder.Descending)
            Dim third As IntList = IntList.FromArray(New Integer() {5, 3, 1})
            Assert.Equal(New Integer() {3, 1}, IntList.Intersect(first, third, Windows.Forms.SortOrder.Descending).ToArray())

            Dim wide As IntList = IntList.FromArray(New Integer() {Integer.MaxValue, -2})
            wide.Sort(Windows.Forms.SortOrder.Ascending)
            Assert.Equal(New Integer() {-2, Integer.MaxValue}, wide.ToArray())

            Dim locked As New IntList(True)
            Assert.ThrowsAny(Of Exception)(Sub() locked.Add(1))
            Assert.ThrowsAny(Of Exception)(Sub() locked.Insert(0, 1))
        End Sub

        ''' <summary>
        ''' Stored dates are eight digits, year, month, day: a wrong length, month 13 or day 32 is
        ''' no date, nor is Nothing; a date that passes the check but does not exist still passes.
        ''' Reading one that can't be read gives the present moment.
        ''' </summary>
        <Fact>
        Public Sub DatesAreYearMonthDay()
            Assert.True(DateHelper.IsValidDate("20240131"))
            Assert.True(DateHelper.IsValidDate("20240231"))
            For Each wrong As String In New String() {"2024013", "202401311", "20241301", "20240132", "00000101", "2024ab01", Nothing}
                Assert.False(DateHelper.IsValidDate(wrong), wrong)
            Next
            Assert.Equal(New DateTime(2024, 1, 31), DateHelper.ParseDate("20240131xyz"))
            Dim before As DateTime = Now
            Assert.InRange(DateHelper.ParseDate("2024xx31"), before, Now)
        End Sub

        ''' <summary>
        ''' Switches as the command line gives them (the separator is a hidden pattern, typed as its
        ''' token): a name with its value in the same token or the next, a name alone takes the default,
        ''' a repeated name keeps its first value, a lone value is dropped; names are found whatever
        ''' their case.
        ''' </summary>
        <Fact>
        Public Sub SwitchesKeepTheirFirstValue()
            Dim sep As String = "s1423653554"
            Dim parser As New KeyValueParser(New String() {sep & "dir" & sep & "C:\out", sep & "hide", sep & "wait", "12", "loose", sep & "DIR" & sep & "D:\other"})
            Assert.Equal("C:\out", parser.GetValue("Dir"))
            Assert.Equal("s1423653508", parser.GetValue("hide"))
            Assert.Equal("12", parser.GetValue("wait"))
            Assert.False(parser.ContainsKey("loose"))
            Assert.Null(parser.GetValue("none"))
        End Sub

        ''' <summary>
        ''' Columns as the archive's readers give them: DBNull reads as 0 or empty, a column of ids
        ''' becomes an id list, and a blob comes back whole whether read at once, in chunks or
        ''' into a file.
        ''' </summary>
        <Fact>
        Public Sub ColumnsReadWithTheirDefaults()
            Dim table As New DataTable()
            table.Columns.Add("id", GetType(Integer))
            table.Columns.Add("name", GetType(String))
            table.Columns.Add("blob", GetType(Byte()))
            Dim blob(299999) As Byte
            Call New Random(5).NextBytes(blob)
            table.Rows.Add(7, "page", blob)
            table.Rows.Add(DBNull.Value, DBNull.Value, DBNull.Value)

            Using reader As IDataReader = table.CreateDataReader()
                Assert.Equal(New Integer() {7, 0}, DataReaderHelper.ReadIntColumnAll(0, reader).ToArray())
            End Using
            Dim file As String = Path.GetTempFileName()
            Try
                Using reader As IDataReader = table.CreateDataReader()
                    reader.Read()
                    Assert.Equal("page", DataReaderHelper.ReadStringColumn(1, reader))
                    Dim data() As Byte = Nothing
                    Assert.Equal(blob.Length, DataReaderHelper.ReadBinaryColumn(reader, data, True, 2))
                    Assert.Equal(blob, data)
                    Assert.Equal(blob.Length, DataReaderHelper.ReadBinaryColumn(reader, data, False, 2))
                    Assert.Equal(blob, data)
                    IO.File.WriteAllBytes(file, New Byte(399999) {})
                    DataReaderHelper.SaveColumnBytesToFile(2, reader, file, 131072)
                    Assert.Equal(blob, IO.File.ReadAllBytes(file))
                    reader.Read()
                    Assert.Equal(0, DataReaderHelper.ReadIntColumn(0, reader))
                    Assert.Equal("", DataReaderHelper.ReadStringColumn(1, reader))
                    Assert.Equal(0, DataReaderHelper.ReadBinaryColumn(reader, data, True, 2))
                End Using
            Finally
                IO.File.Delete(file)
            End Try
        End Sub

        Private Shared Function CallPrivate(ByVal target As Object, ByVal name As String, ByVal args As Object()) As Object
            Return target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args)
        End Function

        ''' <summary>
        ''' A server database that opens and answers each query with the rows given for it (none
        ''' otherwise), noting which queries it was asked.
        ''' </summary>
        Private NotInheritable Class OpenGateway
            Implements IQueryGateway

            Public ReadOnly Rows As New Dictionary(Of QueryId, DataTable)
            Public ReadOnly Asked As New List(Of QueryId)
            Private m_open As Boolean

            Private Function Answer(ByVal query As QueryId, ByVal ParamArray parameters() As Object) As IDataReader Implements IQueryGateway.ExecuteQueryReader, IQueryGateway.ExecuteSequentialQueryReader
                Asked.Add(query)
                Return If(Rows.ContainsKey(query), Rows(query), New DataTable()).CreateDataReader()
            End Function

            Private Function ExecuteSql(ByVal sql As String) As IDataReader Implements IQueryGateway.ExecuteSql
                Return New DataTable().CreateDataReader()
            End Function

            Private Function ExecuteCommand(ByVal command As SessionCommand, ByVal ParamArray parameters() As Object) As Integer Implements IQueryGateway.ExecuteCommand
                Return 0
            End Function

            Private Function Open() As LoginResult Implements IQueryGateway.Open, IQueryGateway.GetStatus
                m_open = True
                Return LoginResult.Connected
            End Function

            Private Sub Close() Implements IQueryGateway.Close
                m_open = False
            End Sub

            Private Function IsConnected() As Boolean Implements IQueryGateway.IsConnected
                Return m_open
            End Function

            Private Function IsClosed() As Boolean Implements IQueryGateway.IsClosed
                Return Not m_open
            End Function

            Private Function Text() As String Implements IQueryGateway.GetDataSource, IQueryGateway.GetSessionToken, IQueryGateway.GetDatabaseName, IQueryGateway.GetServerVersion, IQueryGateway.GetConnectionString
                Return "archive"
            End Function

            Private Sub SetText(ByVal value As String) Implements IQueryGateway.SetDataSource, IQueryGateway.SetServerName, IQueryGateway.SetSessionToken, IQueryGateway.SetDatabaseName
            End Sub

            Private Function GetPageSize() As Integer Implements IQueryGateway.GetPageSize
                Return 0
            End Function

            Private Sub SetPageSize(ByVal value As Integer) Implements IQueryGateway.SetPageSize
            End Sub

            Private Sub SetEnabled(ByVal value As Boolean) Implements IQueryGateway.SetEnabled
            End Sub

            Private Function IsBusy() As Boolean Implements IQueryGateway.IsBusy
                Return False
            End Function

            Private Function GetSettingValue(ByVal source As AdapterSource) As Object Implements IQueryGateway.GetSettingValue
                Return Nothing
            End Function
        End Class
    End Class
End Namespace
