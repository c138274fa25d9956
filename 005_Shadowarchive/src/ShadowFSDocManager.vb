' Serves archived document pages from a secondary OleDb database whose number the main database
' reports for each document id. Every page operation first calls OpenShadowDatabase, which looks
' up that number and reuses or replaces the single shadow connection held in shadowDb and
' shadowDbNumber. Page bytes come from the GetShadowDocument query. Image results go through a
' temporary file handed to the shared ImageRenderer under a lock. Folder-list overrides add rights
' to the base class's results, and Login loads the license once the main connection opens.
Imports System.IO

Friend NotInheritable Class ShadowFSDocManager : Inherits WebSessionClient
    ''' <summary>
    ''' The one open shadow connection, replaced whenever a document lives in a different shadow
    ''' database.
    ''' </summary>
    Private shadowDb As OleDbDataAccess
    ''' <summary>
    ''' Number of the database shadowDb is connected to; stays 0 after a failed connect so the next
    ''' call tries again.
    ''' </summary>
    Private shadowDbNumber As Integer

    Public Sub New(source As AdapterSource, gateway As IQueryGateway)
        MyBase.New(source, gateway)
    End Sub

    ''' <summary>
    ''' Returns a fixed 255 for any id, without querying.
    ''' </summary>
    Public Overrides Function DocCountGet(id As Integer) As Integer
        Return 255
    End Function

    Public Overrides Function GetScaledImage(id As Integer, sizeKind As IconSizeKind, keepRatio As Boolean) As Image
        Return Nothing
    End Function

    ''' <summary>
    ''' Connecting by address is refused; connections are made through Login and OpenShadowDatabase
    ''' instead.
    ''' </summary>
    Public Overrides Function Connect(address As String) As LoginResult
        Throw New NotSupportedException(StringTable.GetString(1423686868))
    End Function

    Private Function OpenShadowDatabase(id As Integer) As Boolean
        If DataAccess.IsConnected() Then
            ' Starts from the current number, so a failed or empty lookup keeps the existing
            ' connection.
            Dim dbNumber As Integer = shadowDbNumber
            Dim reader As IDataReader = Nothing
            Try
                reader = DataAccess.ExecuteSql(String.Format(StringTable.GetString(1423686297), id))
                If reader IsNot Nothing Then
                    If reader.Read() Then
                        dbNumber = DataReaderHelper.ReadIntColumn(0, reader)
                    End If
                End If
            Catch ex As Exception
                AppContext.Logger.LogMessage(1, StringTable.GetString(1423686253), ex.ToString)
            Finally
                If reader IsNot Nothing Then reader.Dispose()
            End Try
            If dbNumber = shadowDbNumber AndAlso shadowDb IsNot Nothing AndAlso shadowDb.IsConnected() Then
                AppContext.Logger.LogMessage(2, StringTable.GetString(1423686194), shadowDbNumber)
            Else
                If shadowDb IsNot Nothing Then shadowDb.Close2()
                shadowDbNumber = 0
                Dim mainConnection As String = DataAccess.GetConnectionString()
                ' The prefix keeps the main connection string up to and including the last
                ' separator. If that separator sits at index 10, Substring(0, 11) is used. If it
                ' is absent, LastIndexOf gives -1 and the prefix is empty. The file name and
                ' dbNumber are then formatted in.
                Dim shadowConnection As String = String.Format(StringTable.GetString(1423686159), mainConnection.Substring(0, mainConnection.LastIndexOf(StringTable.GetString(1423696480)) + 1), Path.GetFileNameWithoutExtension(mainConnection), dbNumber)
                shadowDb = New OleDbDataAccess
                shadowDb.SetDataSource(shadowConnection)
                shadowDb.SetDatabaseName(DataAccess.GetDatabaseName())
                Dim status As LoginResult = shadowDb.Connect()
                AppContext.Logger.LogMessage(2, StringTable.GetString(1423686128), shadowConnection, status)
                ' The number is recorded only after a successful connect, so a failed attempt
                ' leaves shadowDbNumber at 0 and forces a reconnect later.
                If shadowDb.IsConnected() Then shadowDbNumber = dbNumber
            End If
        End If
        ' Also reached when the main connection is down, in which case an earlier shadow
        ' connection that is still open is reused.
        If shadowDb IsNot Nothing AndAlso shadowDb.IsConnected() Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function ReadPageBytes(id As Integer, ByRef data() As Byte, sequential As Boolean) As Integer
        AppContext.Logger.LogMessage(2, StringTable.GetString(1423686092), id.ToString)
        ' Starting with an empty array means every failure path returns 0.
        data = New Byte(-1) {}
        If Not OpenShadowDatabase(id) Then
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423686049), id.ToString)
        Else
            Dim reader As IDataReader = Nothing
            Try
                ' The sequential flag only chooses the reader kind and is passed on so the binary
                ' column is read the same way.
                If sequential Then
                    reader = shadowDb.ExecuteSequentialQueryReader(QueryId.GetShadowDocument, New Object() {id.ToString})
                Else
                    reader = shadowDb.ExecuteQueryReader(QueryId.GetShadowDocument, New Object() {id.ToString})
                End If
                If reader.Read() Then
                    DataReaderHelper.ReadBinaryColumn(reader, data, sequential, 0)
                End If
            Catch ex As Exception
                AppContext.Logger.LogMessage(1, StringTable.GetString(1423685994), id.ToString)
            Finally
                If reader IsNot Nothing Then reader.Dispose()
            End Try
        End If
        ' The byte count is the result; 0 means no row, no shadow database or an error.
        Return data.Length
    End Function

    ''' <summary>
    ''' Always reads sequentially.
    ''' </summary>
    Public Overrides Function LoadPageBytes(id As Integer, ByRef data() As Byte) As Integer
        Return ReadPageBytes(id, data, True)
    End Function

    Public Overrides Function SavePageText(id As Integer, fileName As String) As Boolean
        ' An existing non-empty file is never overwritten, but an existing empty file is.
        If File.Exists(fileName) AndAlso New FileInfo(fileName).Length > 0 Then
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423685947))
            Return False
        End If
        Dim data() As Byte = New Byte(-1) {}
        ' Nothing is written when the page has no bytes, so no empty file is created.
        If ReadPageBytes(id, data, True) > 0 Then
            File.WriteAllBytes(fileName, data)
            ' After a write, success is judged by whether the file exists.
            Return File.Exists(fileName)
        End If
        Return False
    End Function

    Public Overrides Function RenderPageImage(id As Integer, targetSize As Size, format As ImageFormat2) As Image
        AppContext.Logger.LogMessage(2, StringTable.GetString(1423685926), id.ToString)
        Dim result As Image = Nothing
        Dim tempFile As String = Nothing
        Try
            If Not OpenShadowDatabase(id) Then
                AppContext.Logger.LogMessage(1, StringTable.GetString(1423686049), id.ToString)
            Else
                Using reader As IDataReader = shadowDb.ExecuteSequentialQueryReader(QueryId.GetShadowDocument, New Object() {id.ToString})
                    If reader.Read() Then
                        ' The temp file is only created when a row exists; otherwise tempFile
                        ' stays Nothing for the Finally block.
                        tempFile = FilePathUtil.BuildTimestampedPath(Host.GetTempFolder(), StringTable.GetString(1423677356), id.ToString)
                        DataReaderHelper.SaveColumnBytesToFile(0, reader, tempFile, 131072)
                        ' SetFile and GetThumbnail share renderer state, so both run under one
                        ' lock to keep another thread from swapping the file between them.
                        SyncLock ImageTools.ConversionController.Lock
                            ImageRenderer.SetFile(tempFile)
                            ' An empty size selects the renderer's own default size overload.
                            If targetSize.IsEmpty Then
                                result = ImageRenderer.GetThumbnail(format)
                            Else
                                result = ImageRenderer.GetThumbnail(targetSize, format)
                            End If
                        End SyncLock
                    End If
                End Using
            End If
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423685883), id.ToString, ex.ToString)
        Finally
            ' Runs after success or an exception, so the extracted page file does not linger in
            ' the temp folder.
            DeleteTempFile(tempFile)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Both wrappers render at the renderer's default size; GetImage fixes the format to JPEG.
    ''' </summary>
    Public Overrides Function GetPageImage(id As Integer, format As ImageFormat2) As Image
        Return RenderPageImage(id, Size.Empty, format)
    End Function

    Public Overrides Function GetImage(id As Integer) As Image
        Return RenderPageImage(id, Size.Empty, ImageFormat2.Jpeg)
    End Function

    ''' <summary>
    ''' Same path as RenderPageImage, but the renderer writes into the caller's stream and the
    ''' Boolean it returns is the result.
    ''' </summary>
    Public Overrides Function ExportPageToStream(id As Integer, target As Stream, targetSize As Size, format As ImageFormat2) As Boolean
        AppContext.Logger.LogMessage(2, StringTable.GetString(1423685839), id.ToString)
        Dim result As Boolean = False
        Dim tempFile As String = Nothing
        Dim reader As IDataReader = Nothing
        Try
            If Not OpenShadowDatabase(id) Then
                AppContext.Logger.LogMessage(1, StringTable.GetString(1423686049), id.ToString)
            Else
                reader = shadowDb.ExecuteSequentialQueryReader(QueryId.GetShadowDocument, New Object() {id.ToString})
                If reader.Read() Then
                    tempFile = FilePathUtil.BuildTimestampedPath(Host.GetTempFolder(), StringTable.GetString(1423677356), id.ToString)
                    DataReaderHelper.SaveColumnBytesToFile(0, reader, tempFile, 131072)
                    SyncLock ImageTools.ConversionController.Lock
                        ImageRenderer.SetFile(tempFile)
                        If targetSize.IsEmpty Then
                            result = ImageRenderer.GetThumbnail(target, format)
                        Else
                            result = ImageRenderer.GetThumbnail(target, targetSize, format)
                        End If
                    End SyncLock
                End If
            End If
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423685883), id.ToString, ex.ToString)
        Finally
            ' The reader is declared outside the Try here, so it is closed and disposed by hand
            ' instead of by Using.
            If reader IsNot Nothing Then
                reader.Close()
                reader.Dispose()
            End If
            DeleteTempFile(tempFile)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Both wrappers export at default size; WritePageToStream fixes the format to JPEG.
    ''' </summary>
    Public Overrides Function ExportPage(id As Integer, target As Stream, format As ImageFormat2) As Boolean
        Return ExportPageToStream(id, target, Size.Empty, format)
    End Function

    Public Overrides Function WritePageToStream(id As Integer, target As Stream) As Boolean
        Return ExportPageToStream(id, target, Size.Empty, ImageFormat2.Jpeg)
    End Function

    ''' <summary>
    ''' Shadow documents have no path parts, so all four outputs are cleared to empty.
    ''' </summary>
    Public Overrides Sub SplitPathParts(ByRef part1 As String, ByRef part2 As String, ByRef part3 As String, ByRef part4 As String)
        part1 = String.Empty
        part2 = String.Empty
        part3 = String.Empty
        part4 = String.Empty
    End Sub

    ''' <summary>
    ''' Takes the base descriptor and sets its rights from the folder key looked up by the
    ''' descriptor's own id.
    ''' </summary>
    Public Overrides Function DocFolderlistGet(id As Integer) As FileDescriptor
        Dim descriptor As FileDescriptor = MyBase.DocFolderlistGet(id)
        ' The page count on the descriptor is read with the base class's count query.
        descriptor.SetRights(MyBase.FolderdockeyGet(descriptor.GetId()))
        Return descriptor
    End Function

    ''' <summary>
    ''' Sets rights on each item the same way as DocFolderlistGet, then returns the list the base
    ''' produced.
    ''' </summary>
    Public Overrides Function DocFolderListasabm(id As Integer) As ItemList
        Dim list As ItemList = MyBase.DocFolderListasabm(id)
        Dim items() As FileDescriptor = list.ToArray()
        For index As Integer = 0 To items.Length - 1
            Dim item As FileDescriptor = items(index)
            item.SetRights(MyBase.FolderdockeyGet(item.GetId()))
        Next
        Return list
    End Function

    Public Overrides Function Login() As LoginResult
        AppContext.Logger.LogMessage(2, StringTable.GetString(1423685788))
        Dim result As LoginResult
        ' An already logged-in session returns AlreadyLoggedIn, which skips the license step
        ' below.
        If IsLoggedIn Then
            result = LoginResult.AlreadyLoggedIn
        Else
            result = DataAccess.Open()
        End If
        ' Only a fresh Connected result loads the license with the session token and marks the
        ' session logged in.
        If result = LoginResult.Connected Then
            Dim str_pwd As String = String.Empty
            Dim db_passwd As Boolean = False
            LicenseChecker.LoadLicense(DataAccess.GetSessionToken(), str_pwd, db_passwd)
            IsLoggedIn = True
        End If
        Return result
    End Function
End Class
