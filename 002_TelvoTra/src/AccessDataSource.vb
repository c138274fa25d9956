' Serves archive documents whose file bytes are kept in separate Access databases, one for each
' ARD id, stored next to the main database. Each document read first calls ConnectArd, which looks
' up the ARD id in the main database. It keeps one AccessData connection open in ardData and
' switches it only when the id changes, so ardId and ardData are the state shared between calls.
' The byte blob is then read into memory (getOneDocument) or into a timestamped temp file. From
' that file the shared image converter builds an Image or writes one into a stream.
Imports TelvoTra.Data
Imports TelvoTra.ImageHandling
Imports System.Drawing
Imports System.IO


Friend NotInheritable Class AccessDataSource
    Inherits ArchiveRepository

    ''' <summary>
    ''' Connection to the per-ARD database opened last; it is replaced with a new instance whenever
    ''' a different ARD id has to be opened.
    ''' </summary>
    Private ardData As AccessData
    ''' <summary>
    ''' ARD id that ardData is connected to; it is reset to 0 before each switch and set again only
    ''' after the new connection succeeds, so it never names a database that failed to open.
    ''' </summary>
    Private ardId As Integer

    Public Sub New(ByVal archive As TelvoTra.Archive, ByVal database As IDatabase)
        MyBase.New(archive, database)
    End Sub

    ''' <summary>
    ''' Returns the same fixed count whatever data type is passed.
    ''' </summary>
    Public Overrides Function SetPageCount(ByVal oDataType As Integer) As Integer
        Return 255
    End Function

    Public Overrides Function GetThumbnailOfSize(ByVal recId As Integer, ByVal thumbsize As ThumbSizeEnum, ByVal isStriped As Boolean) As Image
        Return Nothing
    End Function

    Public Overrides Function ConnectTo(ByVal rsa As String) As ConnectResultEnum
        ' Connecting through this overload is not supported here; the exception message carries
        ' the archive path.
        Throw New NotSupportedException(ArchivePath)
    End Function

    ''' <summary>
    ''' Returns True when ardData is connected after the call. The lookup query is given the
    ''' document id. If it throws or returns no row, newArdId stays equal to the current ardId, so a
    ''' live connection is reused. When the main database is not connected, no lookup or switch
    ''' happens and the result depends only on the existing ardData.
    ''' </summary>
    Private Function ConnectArd(ByVal vArdId As Integer) As Boolean
        If Database.Connected Then
            Dim newArdId As Integer = ardId
            Dim dr As IDataReader = Nothing
            Try
                dr = Database.RunQuery(String.Format(GetSQL(659), vArdId))
                If Not dr Is Nothing AndAlso dr.Read Then
                    newArdId = DataReaderHelper.dataGetInt32OrDefault(0, dr)
                End If
            Catch ex As Exception
                AppLogger.Logger.LogMessage(1, "ERROR GETTING ARD ID: {0} " & vbCrLf & "{1}", ex.ToString)
            Finally
                If Not dr Is Nothing Then
                    dr.Dispose()
                End If
            End Try
            ' Reuse happens only when the id is unchanged and the old connection is still live;
            ' otherwise the old database is disconnected and a new one is opened.
            If newArdId = ardId AndAlso ardData IsNot Nothing AndAlso ardData.Connected Then
                AppLogger.Logger.LogMessage(2, "ALREADY CONNECTED TO CURRENT ARD {0}", ardId)
            Else
                If Not ardData Is Nothing Then
                    ardData.Disconnect()
                End If
                ardId = 0
                Dim sDbName, sNewDbName As String
                ' The new name is built through the format string from GetSQL(671) from three
                ' parts: the main database's name up to and including the last dd, its file name
                ' without extension, and the ARD id. The password is copied from the main
                ' database.
                sDbName = Database.DatabaseName
                'make new db name
                sNewDbName = String.Format(GetSQL(671), sDbName.Substring(0, sDbName.LastIndexOf(dd) + 1), _
                    Path.GetFileNameWithoutExtension(sDbName), newArdId)
                'create a new access data 
                ardData = New AccessData()
                ardData.DatabaseName = sNewDbName
                ardData.Password = Database.Password
                'connect
                Dim resConnect As ConnectResultEnum = ardData.Connect()
                AppLogger.Logger.LogMessage(2, "DB NAME: {0} CONNECT RESULT: {1}", sNewDbName, resConnect)
                If ardData.Connected Then
                    'save selected ard id
                    ardId = newArdId
                End If
            End If
        End If
        If ardData Is Nothing OrElse Not ardData.Connected Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fills retrievedData with one document's file bytes and returns their length. retrievedData
    ''' is set to an empty array first, so a failed connection, a missing row or a read error each
    ''' return 0 instead of Nothing. isSequential picks the sequential-access query and is passed on
    ''' to dataReadByteArray so both sides agree.
    ''' </summary>
    Private Function getOneDocument(ByVal docId As Integer, _
     ByRef retrievedData As Byte(), ByVal isSequential As Boolean) As Integer
        AppLogger.Logger.LogMessage(2, "RETRIEVING DOCUMENT DATA FROM DOC. {0}", docId.ToString())
        retrievedData = New Byte() {}
        If Not ConnectArd(docId) Then
            AppLogger.Logger.LogMessage(1, "COULD NOT CONNECT TO THE ARD {0}", docId.ToString())
        Else
            Try
                Dim reader As IDataReader
                If isSequential Then
                    reader = ardData.RunQuerySequentialAccess(GlobalQueryEnum.SelectFileDataByDocId, docId.ToString)
                Else
                    reader = ardData.RunQuery(GlobalQueryEnum.SelectFileDataByDocId, docId.ToString)
                End If
                Try
                    If reader.Read() Then
                        DataReaderHelper.dataReadByteArray(reader, retrievedData, isSequential, 0)
                    End If
                Finally
                    ' Closing in Finally releases the reader even when reading the bytes throws.
                    reader.Close()
                    reader.Dispose()
                End Try
            Catch ex As Exception
                AppLogger.Logger.LogMessage(1, "ERROR LOADING DOCUMENT ID {0}", docId.ToString())
            End Try
        End If
        Return retrievedData.Length
    End Function

    ''' <summary>
    ''' Image data is always read with sequential access.
    ''' </summary>
    Public Overrides Function ReadImageData(ByVal recId As Integer, ByRef retrievedData As Byte()) As Integer
        Return getOneDocument(recId, retrievedData, True)
    End Function

    ''' <summary>
    ''' Writes the document's bytes to fileName. A file that already exists with content is left
    ''' alone and False is returned. A missing or empty file is written only when at least one byte
    ''' was read. The result is whether the file exists afterwards, so a pre-existing empty file
    ''' gives True even when nothing was read.
    ''' </summary>
    Public Overrides Function SetKeyword(ByVal docId As Integer, ByVal fileName As String) As Boolean
        If File.Exists(fileName) AndAlso New FileInfo(fileName).Length > 0L Then
            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342561118))
            Return False
        End If
        Dim retrievedData As Byte() = New Byte() {}
        If getOneDocument(docId, retrievedData, True) > 0 Then
            File.WriteAllBytes(fileName, retrievedData)
        End If
        Return File.Exists(fileName)
    End Function

    ''' <summary>
    ''' Streams the document blob to a timestamped file in the archive temp directory and lets the
    ''' converter load it from there. An empty szImg asks for the image at its own size, otherwise
    ''' at szImg. Any failure is logged and Nothing is returned.
    ''' </summary>
    Public Overrides Function GetImage(ByVal docId As Integer, ByVal szImg As Size, ByVal eImgFmt As ImageTypeEnum) As Image
        AppLogger.Logger.LogMessage(2, "START RETRIEVE DOC. {0}", docId.ToString)
        Dim img As Image = Nothing
        Try
            If Not ConnectArd(docId) Then
                AppLogger.Logger.LogMessage(1, "COULD NOT CONNECT TO THE ARD {0}", docId.ToString())
                Return Nothing
            End If
            Using dr As IDataReader = _
                ardData.RunQuerySequentialAccess(GlobalQueryEnum.SelectFileDataByDocId, docId.ToString)
                If dr.Read Then
                    Dim fName As String = PathUtil.CreateTimestampedFilePath(Archive.TempDirectory, ImgTemp, docId.ToString)
                    DataReaderHelper.dataReadByteArray(0, dr, fName, 131072)
                    ' The converter holds its source between SetImageSource and GetImageDest, so
                    ' both run under the shared lock to keep another thread from replacing the
                    ' source in between.
                    SyncLock TelvoTra.ImageHandling.ImageConverter.LockObject
                        Converter.SetImageSource(fName)
                        If szImg.IsEmpty Then
                            img = Converter.GetImageDest(eImgFmt)
                        Else
                            img = Converter.GetImageDest(szImg, eImgFmt)
                        End If
                    End SyncLock
                End If
            End Using
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "ERROR GETTING IMAGE FOR DOC {0} : {1}", docId.ToString, ex.ToString)
        Finally
        End Try
        Return img
    End Function

    Public Overrides Function GetImageOfType(ByVal docId As Integer, ByVal eImgFmt As ImageTypeEnum) As Image
        Return GetImage(docId, Size.Empty, eImgFmt)
    End Function

    Public Overrides Function GetThumbnail(ByVal docId As Integer) As Image
        Return GetImage(docId, Size.Empty, ImageTypeEnum.ImageTypeAuto)
    End Function

    ''' <summary>
    ''' Follows the same path as GetImage, but the converter writes into fStream and its success
    ''' flag is returned; a connect or read failure gives False. The reader is closed in Finally
    ''' because the early Return and the Catch both leave through it.
    ''' </summary>
    Public Overrides Function SaveImage(ByVal docId As Integer, ByVal fStream As Stream, _
     ByVal szImg As Size, ByVal eImgFmt As ImageTypeEnum) As Boolean
        AppLogger.Logger.LogMessage(2, "START RETRIEVE DOC. {0}", docId.ToString)
        Dim bRes As Boolean = False
        Dim dr As IDataReader = Nothing
        Try
            If Not ConnectArd(docId) Then
                AppLogger.Logger.LogMessage(1, "COULD NOT CONNECT TO THE ARD {0}", docId.ToString())
                Return False
            End If
            dr = ardData.RunQuerySequentialAccess(GlobalQueryEnum.SelectFileDataByDocId, docId.ToString)
            If dr.Read Then
                Dim fName As String = PathUtil.CreateTimestampedFilePath(Archive.TempDirectory, ImgTemp, docId.ToString)
                DataReaderHelper.dataReadByteArray(0, dr, fName, 131072)
                SyncLock TelvoTra.ImageHandling.ImageConverter.LockObject
                    Converter.SetImageSource(fName)
                    If szImg.IsEmpty Then
                        bRes = Converter.GetImageDest(fStream, eImgFmt)
                    Else
                        bRes = Converter.GetImageDest(fStream, szImg, eImgFmt)
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "ERROR GETTING IMAGE FOR DOC {0} : {1}", docId.ToString, ex.ToString)
        Finally
            If Not dr Is Nothing Then
                dr.Close()
                dr.Dispose()
            End If
        End Try
        Return bRes
    End Function

    Public Overrides Function SaveImageOfType(ByVal docId As Integer, ByVal fStream As Stream, ByVal eImgFmt As ImageTypeEnum) As Boolean
        Return SaveImage(docId, fStream, Size.Empty, eImgFmt)
    End Function

    Public Overrides Function SaveToStream(ByVal docId As Integer, ByVal fStream As Stream) As Boolean
        Return SaveImage(docId, fStream, Size.Empty, ImageTypeEnum.ImageTypeAuto)
    End Function

    ''' <summary>
    ''' This source has no drawer, folder, subfolder or title data, so all four outputs are empty
    ''' strings.
    ''' </summary>
    Public Overrides Sub GetCredentials(ByRef sDrawerName As String, ByRef sFolderName As String, _
                                        ByRef sSubFolderName As String, ByRef sDocTitle As String)
        sDrawerName = String.Empty
        sFolderName = String.Empty
        sSubFolderName = String.Empty
        sDocTitle = String.Empty
    End Sub

    ''' <summary>
    ''' The page count is filled from the base class's file size value for the document id.
    ''' </summary>
    Public Overrides Function GetDocument(ByVal docId As Integer) As Document
        Dim res As Document = MyBase.GetDocument(docId)
        res.SetPageCount(MyBase.GetFileSize(res.Id))
        Return res
    End Function

    Public Overrides Function GetDocuments(ByVal recId As Integer) As DocumentCollection
        Dim res As DocumentCollection = MyBase.GetDocuments(recId)
        ' Each document in the collection gets its page count from the base class's file size
        ' value for its id.
        Dim arr() As Document = res.ToArray
        For Each doc As Document In arr
            doc.SetPageCount(MyBase.GetFileSize(doc.Id))
        Next
        Return res
    End Function

    ''' <summary>
    ''' When already logged in, AlreadyLoggedIn is returned and the main database is not connected
    ''' again. Only a Connected result loads the scope item for the database user name, whose two
    ''' outputs are discarded, and marks the source as logged in.
    ''' </summary>
    Public Overrides Function Connect() As ConnectResultEnum
        AppLogger.Logger.LogMessage(2, "CONNECTING TO ACCESS")
        Dim res As ConnectResultEnum
        If IsLoggedIn Then
            res = ConnectResultEnum.AlreadyLoggedIn
        Else
            res = Database.Connect()
        End If
        If res = ConnectResultEnum.Connected Then
            Dim un As String = String.Empty
            Dim ch As Boolean = False
            Scope.LoadItem(Database.UserName, un, ch)
            IsLoggedIn = True
        End If
        Return res
    End Function

End Class
