' Loads and stores item thumbnails kept in the Item_B2 table of a database reached through OleDb,
' ODBC or SQLite, choosing the route from the server type that Connect records. Connect must run
' first, because every query helper either checks Connected or uses the connection fields it
' fills. Reads go through the GetFileBuffer overloads into GetFileBufferFromReader, which turns
' one BLOB column into a byte array. Writes fill a DataSet through a data adapter and command
' builder and push it back with Update. Image requests fetch the GOB2jpg1 column and hand it to a
' ThumbWorker, which is either the shared m_converter or a temporary one that the caller disposes.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' ComVisible(False) keeps this class out of COM type export. An instance holds one main connection
''' at a time, and Connect disconnects it before opening the next one.
''' </summary>
<ComVisible(False)>
Public Class ThumbLoader

  ''' <summary>
  ''' Main connection. It is an OleDbConnection for MSAccess, a SQLiteConnection for SQLite, and an
  ''' OdbcConnection otherwise. Helpers cast it with CType according to m_typeServer, so its
  ''' concrete type must match that field or the cast throws.
  ''' </summary>
  Private m_connection As IDbConnection
  ''' <summary>
  ''' Per-module .mdb file opened by SelectOleDbExternalConnection for MSAccess. It is replaced when
  ''' a different module ID is selected.
  ''' </summary>
  Private m_oleConnection As OleDbConnection
  ''' <summary>
  ''' For SQLite this is the same object as m_connection. For MSAccess it is a separate side file
  ''' opened by Connect, and it stays Nothing when that file does not exist.
  ''' </summary>
  Private m_sqlConnection As SQLite.SQLiteConnection

  ''' <summary>
  ''' Module ID whose .mdb is currently open in m_oleConnection, with 0 meaning none.
  ''' SelectOleDbExternalConnection compares against it so it does not reopen the same file on every
  ''' read.
  ''' </summary>
  Private m_nCachedLegacyDLLServerID As Integer
  Private m_bUseExternalDatabase As Boolean

  Private m_dictFilesDLLModified As Dictionary(Of Integer, String)

  Private m_RecordSetRecordCount As Integer

  ''' <summary>
  ''' Server, database path and password from the last successful Connect.
  ''' SelectOleDbExternalConnection takes the module folder from the database path and reuses the
  ''' password for every module file.
  ''' </summary>
  Private m_sLegacyDLLServerName As String
  Private m_sLegacyDLLDatabaseName As String
  Private m_sLegacyDLLDatabasePassword As String

  ''' <summary>
  ''' Read by CreateThumbs for non-graphical items. When False, every requested slot comes back as
  ''' Nothing instead of a loaded image.
  ''' </summary>
  Private m_bAllowCOMThumbExtraction As Boolean

  ''' <summary>
  ''' Connect sets the pattern-escape fields by server type. MSAccess, MySQL and MSSQL all get _, %
  ''' and *, and differ only in the ESCAPE clause strings.
  ''' </summary>
  Private m_cLiteralPatternEscape As Char
  Private m_cLeftPatternEscape As Char
  Private m_cRightPatternEscape As Char
  Private m_LiteralPatternEscape As String
  Private m_RightPatternEscape As String
  ''' <summary>
  ''' Chooses the branch in every read, write and reader helper. Its default value is 0, which is
  ''' MSAccess, so before any Connect the helpers take the MSAccess branches.
  ''' </summary>
  Private m_typeServer As ServerTypeEnum

  Private m_eventLoadingEvent As Object
  Private m_eventOneBestThumbLoaded As Object
  Dim m_sUsername As String
  Dim m_nWorkingThumbCount As Integer

  ''' <summary>
  ''' Optional shared worker made by CreateSharedThumbFactory. When it is Nothing, each image call
  ''' builds its own ThumbWorker and disposes it afterwards.
  ''' </summary>
  Private WithEvents m_converter As ThumbWorker

  'Thumbnail size
  Enum ThumbSizeEnum
    Small
    Medium
    Large
  End Enum

  'Image thumbnail type 
  Enum ImageTypeEnum
    ''' <summary>
    ''' Passed to ThumbWorker.SetImageFormat by the GetImage overloads. CreateThumbs always asks for
    ''' PNG.
    ''' </summary>
    ImageTypeUnknown
    ImageTypeAuto
    ImageTypePNG
    ImageTypeJPEG
    ImageTypeBitmap
    ImageTypeTIFF
  End Enum

  'Item type (it can be a Folder, no thumb or any thumb other that a single page record) 
  Enum ItemTypeEnum
    ''' <summary>
    ''' Produced by GetItemTypeFromDB from Is_Folder and GOB2_original_file. CreateThumbs uses it to
    ''' pick how each size is drawn.
    ''' </summary>
    ItemTypeFolder
    ItemTypeSinglePage
    ItemTypeMultipageHead
    ItemTypeMultipageMember
    ItemTypeNonGraphical
  End Enum

  'Server type 
  Enum ServerTypeEnum
    ''' <summary>
    ''' The running server kind. Several DBMSEnum values collapse into one entry here, for example
    ''' MySQL41 and MySQL5x both become MySQL.
    ''' </summary>
    MSAccess = 0
    MySQL = 1
    MSSQL = 2
    SQLite = 5
  End Enum

  ''' <summary>
  ''' Requested database system passed to Connect. The numeric values differ from ServerTypeEnum,
  ''' for example SQLite is 20 here but 5 there, so the two enums cannot be cast into each other.
  ''' </summary>
  Enum DBMSEnum
    MSAccess = 0
    MySQL41 = 1
    MySQL5x = 2
    MSSQL2000 = 3
    MSSQL2005 = 4
    MSSQL2008 = 5

    SQLite = 20
  End Enum

  ''' <summary>
  ''' Native image conversion import. The result buffer pointer, its size and a status word all come
  ''' back through ByRef arguments.
  ''' </summary>
  Private Declare Auto Function ConvertImg Lib "RsAxWrapperC.ocx" (ByVal pPictureStream As IntPtr, ByVal ImageFormat As Integer, ByRef lpBuferr As IntPtr, ByRef nSize As Integer, ByRef wResult As Short) As Boolean
  ''' <summary>
  ''' The Ansi declaration marshals the log file path as a single-byte string.
  ''' </summary>
  Private Declare Ansi Sub SetLogFile Lib "RsAxWrapperC.ocx" (ByVal LogFile As String)

  ''' <summary>
  ''' Win32 GlobalLock turns a global memory handle into a usable pointer, and GlobalUnlock releases
  ''' it. Both are Friend so the nested worker class can reach them.
  ''' </summary>
  Friend Declare Function GlobalLock Lib "kernel32.dll" (ByVal hMem As IntPtr) As IntPtr
  Friend Declare Function GlobalUnlock Lib "kernel32.dll" (ByVal hMem As IntPtr) As Boolean

  ''' <summary>
  ''' Any state other than Closed, Broken included, counts as connected. A Nothing connection or an
  ''' exception while reading State gives False.
  ''' </summary>
  Public ReadOnly Property Connected() As Boolean
    Get
      Try
        If Me.m_connection IsNot Nothing Then
          Return Me.m_connection.State <> ConnectionState.Closed
        End If

      Catch
      End Try
      Return False
    End Get
  End Property

  Public Property AllowCOMThumbExtraction() As Boolean
    Get
      Return Me.m_bAllowCOMThumbExtraction
    End Get
    Set(ByVal value As Boolean)
      Me.m_bAllowCOMThumbExtraction = value
    End Set
  End Property

  ''' <summary>
  ''' Copies column nFieldNumber of the current row into buffer and returns its length, so the
  ''' reader must already sit on a row. A DBNull column returns 0 with an empty buffer. Errors are
  ''' logged, not thrown.
  ''' </summary>
  Private Function GetFileBufferFromReader(ByVal recSet As System.Data.IDataReader, ByRef buffer As Byte(), ByVal bReadBlob As Boolean, ByVal nFieldNumber As Integer) As Integer
    Try
      ' Reset first, so a null column or an exception during the blob loop leaves an empty array
      ' and the method returns 0.
      buffer = New Byte(-1) {}
      If recSet.GetValue(nFieldNumber) IsNot DBNull.Value Then

        Dim nChunkSize As Integer = 1024
        Dim bytBuff As Byte() = New Byte(nChunkSize - 1) {}
        Dim memoryStream As New IO.MemoryStream()
        ' Blob mode reads in 1024-byte chunks at a growing offset until a read comes back short. A
        ' 2500-byte value takes reads of 1024, 1024 and 452. A value of exactly 2048 bytes takes a
        ' third read that returns 0.
        If bReadBlob Then
          Dim nIndex As Integer = 0
          Dim nCurrentReadingSize As Integer
          Do
            ' GetBytes returns a Long count, which is narrowed to Int32 for the offset arithmetic
            ' and the Write call.
            nCurrentReadingSize = Convert.ToInt32(recSet.GetBytes(nFieldNumber, nIndex, bytBuff, 0, nChunkSize))
            nIndex += nCurrentReadingSize
            memoryStream.Write(bytBuff, 0, nCurrentReadingSize)
          Loop While nCurrentReadingSize = nChunkSize

          buffer = memoryStream.ToArray()
          memoryStream.Dispose()
        Else
          ' Non-blob mode first asks for the total length by passing a Nothing buffer, then
          ' allocates and reads it all in one call.
          ReDim buffer(CInt(recSet.GetBytes(nFieldNumber, 0, Nothing, 0, Integer.MaxValue)))
          recSet.GetBytes(nFieldNumber, 0, buffer, 0, buffer.Length)
        End If
      End If

    Catch e As Exception
      Globals.AppLog.Write(1, "Error in GetFileBufferFromReader: {0}.", e.ToString())

    Finally

    End Try

    Return buffer.Length

  End Function

  ''' <summary>
  ''' Runs strSelect on the OleDb connection and copies field nFieldNumber of the first row only. A
  ''' Nothing connection, no row or a query error all return 0 with an empty buffer.
  ''' </summary>
  Private Function GetFileBuffer(ByVal oleConnection As OleDbConnection, ByVal strSelect As String, ByRef buffer As Byte(), ByVal bReadBlob As Boolean, ByVal nFieldNumber As Integer) As Integer

    buffer = New Byte(-1) {}

    If bReadBlob Then
      Globals.AppLog.Write(2, "Reading thumb blob")
    Else
      Globals.AppLog.Write(2, "Reading thumb partial")
    End If

    If oleConnection IsNot Nothing Then

      Try
        Dim cmd As New OleDbCommand(strSelect, oleConnection)
        ' SequentialAccess streams large BLOB columns instead of loading the whole row, but each
        ' column can then only be read in ascending order.
        Dim recSet As OleDbDataReader = cmd.ExecuteReader(System.Data.CommandBehavior.SequentialAccess)
        If recSet.Read() Then
          GetFileBufferFromReader(recSet, buffer, bReadBlob, nFieldNumber)
        Else
          Globals.AppLog.Write(1, "Empty recordset error!")
        End If
        recSet.Close()

      Catch ex As Exception
        Globals.AppLog.Write(1, "Error: {0}", ex.Message)
      End Try
    End If

    Return buffer.Length
  End Function

  ''' <summary>
  ''' ODBC twin of the OleDb overload, with the same first-row, single-field and return-0-on-failure
  ''' rules.
  ''' </summary>
  Private Function GetFileBuffer(ByVal odbcConnection As OdbcConnection, ByVal strSelect As String, ByRef buffer As Byte(), ByVal bReadBlob As Boolean, ByVal nFieldNumber As Integer) As Integer

    buffer = New Byte(-1) {}

    If bReadBlob Then
      Globals.AppLog.Write(2, "Reading thumb blob")
    Else
      Globals.AppLog.Write(2, "Reading thumb partial")
    End If

    If odbcConnection IsNot Nothing Then

      Try
        Dim cmd As New OdbcCommand(strSelect, odbcConnection)
        Dim recSet As OdbcDataReader = cmd.ExecuteReader(System.Data.CommandBehavior.SequentialAccess)
        If recSet.Read() Then
          GetFileBufferFromReader(recSet, buffer, bReadBlob, nFieldNumber)
        Else
          Globals.AppLog.Write(1, "Empty recordset error!")
        End If
        recSet.Close()

      Catch ex As Exception
        Globals.AppLog.Write(1, "Error: {0}", ex.Message)
      End Try
    End If

    Return buffer.Length
  End Function

  ''' <summary>
  ''' SQLite twin of the OleDb overload. ReadThumb uses it for both MSAccess and SQLite, so for
  ''' MSAccess it reads the side file.
  ''' </summary>
  Private Function GetFileBuffer(ByVal sqlConnection As SQLite.SQLiteConnection, ByVal strSelect As String, ByRef buffer As Byte(), ByVal bReadBlob As Boolean, ByVal nFieldNumber As Integer) As Integer

    buffer = New Byte(-1) {}

    If bReadBlob Then
      Globals.AppLog.Write(2, "Reading thumb blob")
    Else
      Globals.AppLog.Write(2, "Reading thumb partial")
    End If

    If sqlConnection IsNot Nothing Then

      Try
        Dim cmd As New SQLite.SQLiteCommand(strSelect, sqlConnection)
        Dim recSet As SQLite.SQLiteDataReader = cmd.ExecuteReader(System.Data.CommandBehavior.SequentialAccess)
        If recSet.Read() Then
          GetFileBufferFromReader(recSet, buffer, bReadBlob, nFieldNumber)
        Else
          Globals.AppLog.Write(1, "Empty recordset error!")
        End If
        recSet.Close()

      Catch ex As Exception
        Globals.AppLog.Write(1, "Error: {0}", ex.Message)
      End Try
    End If

    Return buffer.Length
  End Function

  ''' <summary>
  ''' Writes the GOB2jpg1 bytes of nId to sFileName. A non-empty file that is already there makes it
  ''' return False without touching it. The result is simply whether the file exists at the end. So
  ''' if an empty file already existed and the server returned 0 bytes, nothing is written yet True
  ''' comes back.
  ''' </summary>
  Private Function CreateThumbnailFile(ByVal nId As Integer, ByVal sFileName As String) As Boolean
    If IO.File.Exists(sFileName) AndAlso New FileInfo(sFileName).Length > 0 Then
      Globals.AppLog.Write(1, "Thumbnail file already created: ")
      Return False
    End If

    Dim btData As Byte() = New Byte(-1) {}
    If GetBestThumbnailSizeFromServer(nId, btData, True) > 0 Then
      ' File.Create truncates an existing empty file. Disposing the BinaryWriter also closes the
      ' underlying stream.
      Dim fs As Stream = File.Create(sFileName)
      Using binWriter As New BinaryWriter(fs)
        binWriter.Write(btData, 0, btData.Length)
        binWriter.Close()
      End Using
    End If

    Return File.Exists(sFileName)
  End Function

  ''' <summary>
  ''' Reads GOB2jpg1 (column 0) of nId. For MSAccess it comes from the module .mdb, for SQLite from
  ''' its database; for other servers it comes from m_connection through ODBC.
  ''' </summary>
  Private Function GetBestThumbnailSizeFromServer(ByVal nId As Integer, ByRef btData As Byte(), ByVal bReadBlob As Boolean) As Integer
    ' Three columns are selected, but only column 0 is read.
    Globals.AppLog.Write(2, "Get best thumb from server for {0}", nId)
    Dim strSelect = String.Format("SELECT GOB2jpg1,GOB2jpg2,GOB2jpg3 FROM Item_B2 WHERE Item_B2.LINK={0}", nId)
    If Me.m_typeServer = ServerTypeEnum.MSAccess Then
      ' nId is passed as the Modul_Nr to look up. The read then uses whatever m_oleConnection
      ' holds afterwards, which is the previously opened module when the lookup finds no ID.
      Me.SelectOleDbExternalConnection(nId)
      Return GetFileBuffer(Me.m_oleConnection, strSelect, btData, bReadBlob, 0)
    ElseIf Me.m_typeServer = ServerTypeEnum.SQLite Then
      Return GetFileBuffer(Me.m_sqlConnection, strSelect, btData, bReadBlob, 0)
    End If
    Return GetFileBuffer(CType(Me.m_connection, OdbcConnection), strSelect, btData, bReadBlob, 0)
  End Function

  ''' <summary>
  ''' Shorthand that always reads in blob mode.
  ''' </summary>
  Private Function GetBestThumbnailSizeFromServer(ByVal nId As Integer, ByRef btData As Byte()) As Integer
    Return GetBestThumbnailSizeFromServer(nId, btData, True)
  End Function

  ''' <summary>
  ''' Inserts or updates the GOB2_n_jpg_img, width and height columns of set nIndex for LINK = nId.
  ''' A new row is added when none exists; otherwise the first row found is changed.
  ''' </summary>
  Private Function WriteThumbBlob(ByVal nId As Integer, ByVal nIndex As Integer, ByVal btData As Byte(), ByVal nWidth As Integer, ByVal nHeight As Integer) As Boolean
    ' ODBC write path. It loads the existing row for nId, or adds one, and sends the change back
    ' with Update.
    Dim bResult As Boolean = False

    Globals.AppLog.Write(2, "Saving {0} thumb blob", nId)

    ' Data of 0 or 1 byte is skipped, as is a Nothing connection, and the method returns False.
    If Me.m_connection IsNot Nothing AndAlso btData IsNot Nothing AndAlso btData.GetLength(0) > 1 Then
      Try
        Dim strSelect As String = "Item_B2"
        ' The select list order LINK, image, width, height must match the argument order of
        ' Rows.Add below. The column names come from nIndex, so nIndex 2 targets GOB2_2_jpg_img,
        ' GOB2_2_jpg_width and GOB2_2_jpg_height.
        Dim adap As New OdbcDataAdapter(String.Format("SELECT LINK,GOB2_{1}_jpg_img,GOB2_{1}_jpg_width,GOB2_{1}_jpg_height FROM Item_B2 WHERE LINK={0}", nId, nIndex), CType(Me.m_connection, OdbcConnection))
        strSelect = "Item_B2"
        ' The command builder generates INSERT and UPDATE from the select text. It needs the
        ' primary key that AddWithKey loads on the next lines.
        Dim cmb As New OdbcCommandBuilder(adap)
        Dim dts As New DataSet()
        adap.MissingSchemaAction = MissingSchemaAction.AddWithKey
        adap.Fill(dts, strSelect)
        Dim dtt As DataTable = dts.Tables(strSelect)
        If dtt.Rows.Count = 0 Then
          ' Clone gives the row its own copy, so later changes to the caller's array do not reach
          ' the pending update.
          dtt.Rows.Add(nId, btData.Clone(), nWidth, nHeight)
        Else
          dtt.Rows(0)("GOB2_" & nIndex & "_jpg_img") = btData.Clone()
          dtt.Rows(0)("GOB2_" & nIndex & "_jpg_width") = nWidth
          dtt.Rows(0)("GOB2_" & nIndex & "_jpg_height") = nHeight
        End If
        dtt = Nothing
        ' Update sends either an INSERT for the added row or an UPDATE for the changed one. Any
        ' failure is caught below and reported as False.
        adap.Update(dts, strSelect)
        bResult = True
      Catch ex As Exception
        Globals.AppLog.Write(1, "Error writing thumb blob: {0}", ex.ToString())
      End Try
    Else
      Globals.AppLog.Write(1, "Empty thumb blob not written (size {0}).", nIndex)
    End If
    Return bResult
  End Function

  ''' <summary>
  ''' OleDb variant of the same insert-or-update pattern. It is guarded by m_sqlConnection, but its
  ''' adapter runs on m_connection cast to OleDbConnection, so the cast must succeed or the catch
  ''' returns False.
  ''' </summary>
  Private Function WriteThumbBlob2(ByVal nId As Integer, ByVal nIndex As Integer, ByVal btData As Byte(), ByVal nWidth As Integer, ByVal nHeight As Integer) As Boolean
    Dim bResult As Boolean = False

    Globals.AppLog.Write(2, "Saving {0} thumb blob", nId)

    If Me.m_sqlConnection IsNot Nothing AndAlso btData IsNot Nothing AndAlso btData.GetLength(0) > 1 Then
      Try
        Dim strSelect As String = "Item_B2"
        Dim oleDa As New OleDbDataAdapter(String.Format("SELECT LINK,GOB2_{1}_jpg_img,GOB2_{1}_jpg_width,GOB2_{1}_jpg_height FROM Item_B2 WHERE LINK={0}", nId, nIndex), CType(Me.m_connection, OleDbConnection))
        strSelect = "Item_B2"
        Dim oleCb As New OleDbCommandBuilder(oleDa)
        Dim dtsRecord As New DataSet()
        oleDa.MissingSchemaAction = MissingSchemaAction.AddWithKey
        oleDa.Fill(dtsRecord, strSelect)
        Dim dttRecord As DataTable = dtsRecord.Tables(strSelect)
        If dttRecord.Rows.Count = 0 Then
          dttRecord.Rows.Add(nId, btData.Clone(), nWidth, nHeight)
        Else
          dttRecord.Rows(0)("GOB2_" & nIndex & "_jpg_img") = btData.Clone()
          dttRecord.Rows(0)("GOB2_" & nIndex & "_jpg_width") = nWidth
          dttRecord.Rows(0)("GOB2_" & nIndex & "_jpg_height") = nHeight
        End If
        dttRecord = Nothing
        oleDa.Update(dtsRecord, strSelect)
        bResult = True
      Catch ex As Exception
        Globals.AppLog.Write(1, "Error writing thumb blob: {0}", ex.ToString())
      End Try
    Else
      Globals.AppLog.Write(1, "Empty thumb blob not written (size {0}).", nIndex)
    End If

    Return bResult
  End Function

  ''' <summary>
  ''' SQLite variant on m_sqlConnection, with no size or Nothing check before the Try. Null data or
  ''' a Nothing connection therefore surface as a caught exception, which is logged and returns
  ''' False.
  ''' </summary>
  Private Function WriteThumbBlob3(ByVal nId As Integer, ByVal nIndex As Integer, ByVal btData As Byte(), ByVal nWidth As Integer, ByVal nHeight As Integer) As Boolean
    Dim bResult As Boolean = False
    Try
      Globals.AppLog.Write(2, "Saving {0} thumb blob", nId)

      Dim strSelect As String = "Item_B2"
      Dim sqlDa As New SQLite.SQLiteDataAdapter(String.Format("SELECT LINK,GOB2_{1}_jpg_img,GOB2_{1}_jpg_width,GOB2_{1}_jpg_height FROM Item_B2 WHERE LINK={0}", nId, nIndex), Me.m_sqlConnection)
      Dim sqlCmb As New SQLite.SQLiteCommandBuilder(sqlDa)
      Dim dtsRecord As New DataSet()
      ' AddWithKey loads LINK as the key so SQLiteCommandBuilder can form an UPDATE with a WHERE
      ' clause on it.
      sqlDa.MissingSchemaAction = MissingSchemaAction.AddWithKey
      sqlDa.Fill(dtsRecord, strSelect)
      Dim dttRecord As DataTable = dtsRecord.Tables(strSelect)
      If dttRecord.Rows.Count = 0 Then
        dttRecord.Rows.Add(nId, btData.Clone(), nWidth, nHeight)
      Else
        dttRecord.Rows(0)("GOB2_" & nIndex & "_jpg_img") = btData.Clone()
        dttRecord.Rows(0)("GOB2_" & nIndex & "_jpg_width") = nWidth
        dttRecord.Rows(0)("GOB2_" & nIndex & "_jpg_height") = nHeight
      End If
      dttRecord = Nothing
      sqlDa.Update(dtsRecord, strSelect)
      Globals.AppLog.Write(2, "Write thumb information for ID={0}", nId)
      bResult = True
    Catch ex As Exception
      Globals.AppLog.Write(1, "Error writing thumb blob: {0}", ex.ToString())
    End Try
    Return bResult
  End Function

  ''' <summary>
  ''' Stores one thumb set. MSAccess goes through the SQLite side file, SQLite through its own
  ''' connection, every other server through ODBC. Data of one byte or less returns False without
  ''' touching the database.
  ''' </summary>
  Public Function WriteThumb(ByVal nId As Integer, ByVal nIndex As Integer, ByVal btData As Byte(), ByVal nWidth As Integer, ByVal nHeight As Integer) As Boolean
    ' False unless the chosen write path succeeds.
    Dim bResult As Boolean = False

    If btData IsNot Nothing AndAlso btData.GetLength(0) > 1 Then
      ' MSAccess and SQLite both write through m_sqlConnection. For MSAccess this requires the
      ' side file that Connect opens next to the .mdb.
      If Me.m_typeServer = ServerTypeEnum.MSAccess OrElse Me.m_typeServer = ServerTypeEnum.SQLite Then
        bResult = WriteThumbBlob3(nId, nIndex, btData, nWidth, nHeight)
      ElseIf WriteThumbBlob(nId, nIndex, btData, nWidth, nHeight) Then
        Dim cmd As OdbcCommand = Nothing
        If Me.m_typeServer = ServerTypeEnum.MySQL Then
          ' Both branches build the same text. With nId 42 and nIndex 2 it reads "UPDATE Item_B2
          ' SET GOB2_42_width=1".
          cmd = New OdbcCommand(String.Format("UPDATE Item_B2 SET GOB2_{0}_width={1}", nId, nIndex - 1), CType(Me.m_connection, OdbcConnection))
        Else 'MSSQL or SQLite
          cmd = New OdbcCommand(String.Format("UPDATE Item_B2 SET GOB2_{0}_width={1}", nId, nIndex - 1), CType(Me.m_connection, OdbcConnection))
        End If
        Try
          cmd.ExecuteNonQuery()
        Catch ex As Exception
          Globals.AppLog.Write(1, "Error: {0}!", ex.ToString())
        End Try
        bResult = True
      End If
    Else
      Globals.AppLog.Write(1, "No image can be obtained form (size {0}).", nIndex)
    End If
    Return bResult
  End Function

  ''' <summary>
  ''' Encodes the image as PNG and forwards it to the byte-array overload together with its width
  ''' and height. Any exception, for example from a Nothing image, is logged and gives False.
  ''' </summary>
  Public Function WriteThumb(ByVal nId As Integer, ByVal nIndex As Integer, ByVal thumb As Image) As Boolean
    Dim bResult As Boolean = False

    Try
      Using memStream As New IO.MemoryStream()
        ' Save the WIA thumbnail to memstream as a PNG.
        thumb.Save(memStream, ImageFormat.Png)

        ' Copy PNG data from the MemoryStream to our Byte array.
        Dim bData As Byte() = memStream.GetBuffer()

        ' The byte-array overload does the size check and the server routing.
        bResult = WriteThumb(nId, nIndex, bData, thumb.Width, thumb.Height)
        memStream.Close()
        bData = New Byte(-1) {}

      End Using

    Catch ex As Exception
      Globals.AppLog.Write(1, "Error writing thumb {0}: {1}.", nIndex, ex.ToString())
    End Try

    Return bResult
  End Function

  ''' <summary>
  ''' Reads and decodes GOB2_{nIndex}_jpg_img of nId, returning Nothing when the column is empty or
  ''' does not decode. For MSAccess the read goes to the SQLite side file, for SQLite to its database.
  ''' </summary>
  Public Function ReadThumb(ByVal nId As Integer, ByVal nIndex As Integer) As Image

    ' Starts empty so a failed read reaches the nResult check with length 0.
    Dim btData As Byte() = New Byte(-1) {}
    ' nIndex picks the column, so nIndex 3 with nId 10 reads GOB2_3_jpg_img of LINK 10.
    Dim strSelect As String = String.Format("SELECT GOB2_{0}_jpg_img FROM Item_B2 WHERE LINK={1}", nIndex, nId)
    Dim img As Image = Nothing

    Dim nResult As Integer = 0

    If Me.m_typeServer = ServerTypeEnum.MSAccess OrElse Me.m_typeServer = ServerTypeEnum.SQLite Then
      nResult = GetFileBuffer(Me.m_sqlConnection, strSelect, btData, True, 0)
    Else
      nResult = GetFileBuffer(CType(Me.m_connection, OdbcConnection), strSelect, btData, True, 0)
    End If

    ' An empty or null column logs and returns Nothing without trying to decode.
    If nResult > 0 Then
      Try
        ' The stream is left open because GDI+ needs the source stream for the whole lifetime of
        ' an image made by FromStream.
        Dim memStream As New IO.MemoryStream(btData)
        ' Data that does not decode throws from FromStream. That is caught below, so img stays
        ' Nothing.
        img = Drawing.Image.FromStream(memStream)
        If img IsNot Nothing Then
          Globals.AppLog.Write(2, "  Added thumb image id={0} size={1}", nId, img.Size.ToString())
        Else
          Globals.AppLog.Write(2, "  No thumb image found for id={0}", nId)
        End If

      Catch ex As Exception
        Globals.AppLog.Write(1, "Error getting thumb image for id={0}: {1}", nId, ex.ToString())
      End Try
    Else
      Globals.AppLog.Write(1, "Empty record for thumb id={0} index={1}.", nId, nIndex)
    End If

    Return img

  End Function

  ' Retrieve all thumbs (returned array holds Drawing.Image objects)
  Public Function ReadThumbs(ByVal nId As Integer) As Drawing.Image()

    ' Three slots, 0 to 2, which map to columns GOB2_1 to GOB2_3 of the single row.
    Dim thumbs(2) As Drawing.Image
    Dim btData As Byte() = New Byte(-1) {}
    Dim strSelect As String

    ' the order in which the GetBytes calls are made
    ' is important (QD-573)

    Try
      Dim rs As IDataReader
      If Me.m_typeServer = ServerTypeEnum.MSAccess OrElse Me.m_typeServer = ServerTypeEnum.SQLite Then
        strSelect = String.Format("SELECT GOB2_1_jpg_img,GOB2_2_jpg_img,GOB2_3_jpg_img FROM Item_B2 WHERE Item_B2.LINK={0}", nId)
        Dim sqliteCmd As New SQLite.SQLiteCommand(strSelect, Me.m_sqlConnection)
        ' Under SequentialAccess the columns must be read in ascending order. That is why the loop
        ' below visits 0, 1 and then 2.
        rs = sqliteCmd.ExecuteReader(System.Data.CommandBehavior.SequentialAccess)
      Else
        strSelect = String.Format("SELECT GOB2_1_jpg_img,GOB2_2_jpg_img,GOB2_3_jpg_img FROM Item_B2 WHERE Item_B2.LINK={0}", nId)
        Dim sqlCmd As New OdbcCommand(strSelect, CType(Me.m_connection, OdbcConnection))
        rs = sqlCmd.ExecuteReader(CommandBehavior.SequentialAccess)
      End If

      ' nCount is both the loop counter and the column index given to GetFileBufferFromReader.
      Dim nCount As Integer = 0
      ' The one row of nId holds all three columns.
      Dim bRow As Boolean = rs.Read()
      Do

        Dim img As Image = Nothing

        If bRow Then
          ' btData is reused on each pass. GetFileBufferFromReader resets it, so a null column
          ' cannot leave bytes from the previous pass.
          Dim nResult As Integer = GetFileBufferFromReader(rs, btData, True, nCount)

          If nResult > 0 Then
            Try
              ' Add to list of thumbs to return
              Dim stream As New System.IO.MemoryStream(btData)
              img = Drawing.Image.FromStream(stream)
            Catch ex As Exception
              Globals.AppLog.Write(1, "Error getting thumb image for id={0}: {1}", nId, ex.ToString())
            End Try
          Else
            Globals.AppLog.Write(1, "Empty record (1-3) for id={0}.", nId)
          End If
        Else
          Globals.AppLog.Write(1, "Empty recordset error!")
        End If

        ' A slot stays Nothing when there is no row, the column is empty, or the data does not
        ' decode.
        thumbs(nCount) = img

        nCount += 1
      Loop While nCount <= 2

      rs.Close()

    Catch ex As Exception
      ' An exception ends the loop, but images already decoded stay in the returned array.
      Globals.AppLog.Write(1, "Error getting thumbs 1-3: {0}", ex.Message)
    End Try

    Return thumbs
  End Function

  ''' <summary>
  ''' Fetches GOB2jpg1 once and feeds it to tcf. It returns True only when a ThumbWorker conversion
  ''' call reports success. All shown callers pass an empty filename.
  ''' </summary>
  Private Function GetThumbnailDataFromServer(ByVal nId As Integer, ByVal tcf As ThumbWorker, ByRef filename As String) As Boolean
    Try
      Dim btData As Byte() = New Byte(-1) {}
      Dim nResult As Integer = GetBestThumbnailSizeFromServer(nId, btData)
      Dim bOverrideMSLogging As Boolean = False
      Try
        ' Registry.GetValue returns Nothing when the key is missing, and Convert.ToInt32(Nothing)
        ' is 0, so a missing key or value leaves the override off.
        bOverrideMSLogging = Convert.ToInt32(Registry.GetValue(MainRegRoot, "MSLoggingCOMThumbOverride", 0)) = 1
      Catch ex As Exception
        Globals.AppLog.Write(1, "Error accessing MSLoggingCOMThumbOverride in registry: {0}.", ex.ToString())
      End Try

      ' With the override off the bytes go through a file. CreateThumbnailFile fetches GOB2jpg1
      ' again and writes it before ConvertThumbFile reads it.
      If Not bOverrideMSLogging Then
        Dim str As String = Globals.Logger.GetLogsDirectory()
        ' For id 57 the name is RsWCOM_FileID_ followed by the yyyy-MM-dd HH_mm_ss stamp, then
        ' __57.tiff. Underscores replace colons, which are not allowed in Windows file names. The
        ' stamp has one-second resolution, so a second call for the same id within that second
        ' meets the existing file and CreateThumbnailFile returns False.
        Dim sFileName As String = String.Format("RsWCOM_FileID_{0}__{1}.tiff", Now.ToString("yyyy-MM-dd HH_mm_ss"), nId)
        Dim sDestFileName As String = Path.Combine(str, sFileName)

        If CreateThumbnailFile(nId, sDestFileName) Then
          If tcf.ConvertThumbFile(sDestFileName) Then
            Return True
          End If
        Else
          Globals.AppLog.Write(1, "Error creating thumb file {0}", sDestFileName)
        End If

      ElseIf nResult > 0 Then
        If filename.Length > 0 Then
          If tcf.ConvertThumbData(btData, nResult, filename) Then
            Return True
          End If
        ElseIf tcf.ConvertThumbData(btData, nResult) Then
          Return True
        End If
      Else
        Globals.AppLog.Write(1, "Error reading fileID={0} on the server.", nId)
      End If

    Catch ex As System.Exception
      Globals.AppLog.Write(1, "Error getting thumb data from server: {0}.", ex.ToString())
    Finally

    End Try

    Return False
  End Function

  ''' <summary>
  ''' Calls Quit before Dispose. Exceptions are swallowed, so if Quit throws, Dispose is skipped and
  ''' m_converter keeps its reference.
  ''' </summary>
  Public Sub DestroySharedThumbFactory()
    If m_converter IsNot Nothing Then
      Try
        Globals.AppLog.Write(2, "Destroying couch instance")
        m_converter.Quit()
        m_converter.Dispose()
        m_converter = Nothing
      Catch ex As Exception
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Any existing shared worker is destroyed first, so at most one shared instance is kept.
  ''' </summary>
  Public Sub CreateSharedThumbFactory()
    Globals.AppLog.Write(2, "Creating couch instance")

    DestroySharedThumbFactory()
    m_converter = New ThumbWorker()
  End Sub

  ''' <summary>
  ''' Returns the shared worker when there is one, otherwise a new one. Callers must dispose the
  ''' result only when it is not m_converter, as the GetImage overloads and CreateThumbs check.
  ''' </summary>
  Private Function GetThumbFactory() As ThumbWorker
    Dim factory As ThumbWorker
    If (m_converter Is Nothing) Then
      ' Make a new temporary object because it runs on a background
      ' thread and more than one could need to run simultaneously.
      ' Note that you must dispose it once done!
      factory = New ThumbWorker()
    Else
      factory = m_converter
    End If
    Return factory
  End Function

  ''' <summary>
  ''' Full-size image in the requested format, or Nothing when the server data cannot be converted.
  ''' </summary>
  Public Function GetImage(ByVal nId As Integer, ByVal imageType As ImageTypeEnum) As Image
    Dim img As Drawing.Image = Nothing
    Dim imageFactory = GetThumbFactory()
    ' SetImageFormat is applied only after the data has been loaded into the worker.
    If GetThumbnailDataFromServer(nId, imageFactory, String.Empty) Then
      imageFactory.SetImageFormat(imageType)
      img = imageFactory.GetImage()
    End If

    ' The identity test keeps the shared worker alive while temporary ones are released.
    If imageFactory IsNot m_converter Then
      imageFactory.Dispose()
    End If

    Return img
  End Function

  ''' <summary>
  ''' Same flow as the full-size overload, but scaled by CreateThumbnail to scaledSize.
  ''' </summary>
  Public Function GetImage(ByVal nId As Integer, ByVal scaledSize As System.Drawing.Size, ByVal imageType As ImageTypeEnum) As Image
    Dim img As Drawing.Image = Nothing
    Dim imageFactory = GetThumbFactory()
    If GetThumbnailDataFromServer(nId, imageFactory, String.Empty) Then
      imageFactory.SetImageFormat(imageType)
      img = imageFactory.CreateThumbnail(scaledSize.Width, scaledSize.Height)
    End If

    If imageFactory IsNot m_converter Then
      imageFactory.Dispose()
    End If

    Return img
  End Function

  ''' <summary>
  ''' Writes the image into stream and reports success as stream.Length &gt; 0. The stream must
  ''' support Length, and a stream that already held data reports True even if nothing was added.
  ''' </summary>
  Public Function GetImage(ByVal nId As Integer, ByVal stream As IO.Stream, ByVal imageType As ImageTypeEnum) As Boolean
    Dim bResult As Boolean = False
    Dim img As Drawing.Image = Nothing
    Dim imageFactory = GetThumbFactory()

    If GetThumbnailDataFromServer(nId, imageFactory, String.Empty) Then
      imageFactory.SetImageFormat(imageType)
      imageFactory.CreateThumbnail(stream)

      bResult = (stream.Length > 0)
    End If

    If imageFactory IsNot m_converter Then
      imageFactory.Dispose()
    End If

    Return bResult
  End Function

  ''' <summary>
  ''' Scaled variant of the stream overload, with the same Length-based result.
  ''' </summary>
  Public Function GetImage(ByVal nId As Integer, ByVal stream As IO.Stream, ByVal scaledSize As System.Drawing.Size, ByVal imageType As ImageTypeEnum) As Boolean
    Dim bResult As Boolean = False
    Dim img As Drawing.Image = Nothing
    Dim imageFactory = GetThumbFactory()

    If GetThumbnailDataFromServer(nId, imageFactory, String.Empty) Then
      imageFactory.SetImageFormat(imageType)
      imageFactory.CreateThumbnail(stream, scaledSize.Width, scaledSize.Height)

      bResult = (stream.Length > 0)
    End If

    If imageFactory IsNot m_converter Then
      imageFactory.Dispose()
    End If

    Return bResult
  End Function

  ''' <summary>
  ''' Reads Is_Folder through GetGOB2String. That returns an empty string for null or for a value it
  ''' cannot read as text, and an empty result counts as an image item.
  ''' </summary>
  Private Function IsImageItem(ByVal nId As Integer) As Boolean
    Dim bResult As Boolean = False

    Try
      ' Joins Item_B1 and Item_B2 by requiring both LINK columns to equal nId.
      Dim rd As IDataReader = CreateGOB2InfoReader(String.Format("SELECT Is_Folder from Item_B2,Item_B1 WHERE Item_B2.LINK = {0} AND Item_B1.LINK = {0}", nId))
      If rd IsNot Nothing Then
        If rd.Read() Then
          Dim sOriginalFile As String = GetGOB2String(0, rd)
          If sOriginalFile.Length = 0 Or sOriginalFile.StartsWith(".multipage") Or sOriginalFile.StartsWith(".psrd") Then
            bResult = True
          End If
        End If
        rd.Close()
      End If
    Catch ex As Exception
      Globals.AppLog.Write(1, "Error checking for folder with id={0}: {1}", nId, ex.ToString())
    End Try

    Return bResult
  End Function

  ''' <summary>
  ''' The outputs are reset first, so a failed lookup leaves ItemTypeNonGraphical with an empty
  ''' extension and returns False.
  ''' </summary>
  Private Function GetItemTypeFromDB(ByVal nId As Integer, ByRef itemType As ItemTypeEnum, ByRef fileExt As String) As Boolean
    Dim bResult As Boolean = False

    Dim GOB2_original_file As String = String.Empty
    Dim bIsFolder As Boolean = False
    fileExt = String.Empty
    itemType = ItemTypeEnum.ItemTypeNonGraphical

    ' Using accepts a Nothing reader and only skips disposal, so a failed query simply falls
    ' through with bResult False.
    Using rd As IDataReader = CreateGOB2InfoReader(String.Format("SELECT Item_B1.Is_Folder,Item_B2.GOB2_original_file,Item_B2.GOB2_multipage_id FROM Item_B1,Item_B2 WHERE Item_B1.LINK = {0} AND Item_B2.LINK = {0}", nId))
      If rd IsNot Nothing Then
        If rd.Read() Then
          ' GetGOB2Int32 accepts integer, Boolean or parsable values, and any non-zero value marks
          ' a folder, whose original file column is not read.
          bIsFolder = (GetGOB2Int32(0, rd) <> 0)
          If Not bIsFolder Then
            GOB2_original_file = GetGOB2String(1, rd)
          End If
          bResult = True
        End If
        rd.Close()
      End If
    End Using

    If bResult Then
      If bIsFolder Then
        itemType = ItemTypeEnum.ItemTypeFolder
      Else
        GOB2_original_file = GOB2_original_file.Trim()
        ' An empty original file entry, after trimming, means a single-page image.
        If GOB2_original_file.Length = 0 Then
          itemType = ItemTypeEnum.ItemTypeSinglePage
        Else
          itemType = ItemTypeEnum.ItemTypeNonGraphical

          ' Exact matches map to a fixed extension, for example ".pdf" to "pdf" and ".htm" to
          ' "html".
          Select Case GOB2_original_file
            Case ".pdf"
              fileExt = "pdf"
            Case ".RTF"
              fileExt = "rtf"
            Case ".txt"
              fileExt = "txt"
            Case ".xls"
              fileExt = "xls"
            Case ".X3 Form"
              fileExt = "X3F"
            Case ".xml"
              fileExt = "xml"
            Case ".Xer Form"
              fileExt = "xer"
            Case ".doc"
              fileExt = "doc"
            Case ".htm"
              fileExt = "html"
            Case ".pages"
              fileExt = "pages"

            Case Else
              ' Prefix tests use Left with the prefix length, so ".multipage7" is a multipage head
              ' and ".psrd..." a member. Both keep bResult True and leave fileExt empty.
              If Left(GOB2_original_file, Len(".multipage")) = ".multipage" Then
                itemType = ItemTypeEnum.ItemTypeMultipageHead
              ElseIf Left(GOB2_original_file, Len(".psrd")) = ".psrd" Then
                itemType = ItemTypeEnum.ItemTypeMultipageMember
              ElseIf Left(GOB2_original_file, Len(".mimefile;")) = ".mimefile;" Then
                ' ".mimefile;" is 10 characters. For ".mimefile;.png;" Right keeps ".png;", and
                ' because it starts with a dot and ends with a semicolon, Mid strips both ends to
                ' give "png".
                fileExt = Right(GOB2_original_file, Len(GOB2_original_file) - Len(".mimefile;"))
                If Left(fileExt, 1) = "." And Right(fileExt, 1) = ";" Then
                  fileExt = Mid(fileExt, 2, Len(fileExt) - 2)
                End If
              Else
                ' Any other string makes the lookup fail, while itemType stays
                ' ItemTypeNonGraphical.
                bResult = False
              End If
          End Select
        End If
      End If

      If bResult = False Then
        Globals.AppLog.Write(1, "Unknown item type extension: " & GOB2_original_file)
      End If

      ' Lowercased last, so ".X3 Form" ends as "x3f".
      fileExt = fileExt.ToLower()
    End If

    Return bResult
  End Function

  ''' <summary>
  ''' Adds a leading backslash when missing, so "pdf" becomes "\pdf", and looks it up in
  ''' Globals.IconLibrary. Any exception is logged and gives Nothing.
  ''' </summary>
  Private Function LoadIconUsingIrfanView(ByVal sIconFullName As String) As Icon
    Dim icon As Drawing.Icon = Nothing
    If sIconFullName.StartsWith("\") = False Then
      sIconFullName = "\" & sIconFullName
    End If
    Try
      icon = Globals.IconLibrary.RecallIcon(sIconFullName, ShellNative.IconSize.Small)
    Catch e As Exception
      Globals.AppLog.Write(1, "Error loading unavailable thumb (irfanview) {0}.", e.ToString())
    End Try
    Return icon
  End Function


  ''' <summary>
  ''' Draws a white page with a grey outline and the item's icon centred on it. Folders get library
  ''' icon 4, and non-graphical items get an icon looked up by extension. Any other type, or a
  ''' failed lookup, falls back to library icon 1. If the item lookup itself fails, the system
  ''' exclamation icon is used. The caller owns the returned bitmap.
  ''' </summary>
  Public Function CreateUnavailableThumb(ByVal nId As Integer, ByVal size As Drawing.Size) As Drawing.Image
    Dim uFileExt As String = String.Empty

    Dim icon As Drawing.Icon = Nothing

    Dim iType As ItemTypeEnum
    If Me.GetItemTypeFromDB(nId, iType, uFileExt) Then
      If iType = ItemTypeEnum.ItemTypeFolder Then
        icon = Globals.IconLibrary.RecallIcon(4, ShellNative.IconSize.Small)
      ElseIf iType = ItemTypeEnum.ItemTypeNonGraphical Then
        icon = LoadIconUsingIrfanView(uFileExt)
      End If
      If icon Is Nothing Then
        Globals.AppLog.Write(1, "Unknown thumbnail type ({0}) - using IrfanView.", uFileExt)
        icon = Globals.IconLibrary.RecallIcon(1, ShellNative.IconSize.Small)
      End If
    End If

    If icon Is Nothing Then
      icon = System.Drawing.SystemIcons.Exclamation
    End If

    ' For Unavailable thumbs, makes the icon area look similar to an
    ' available thumb with a white paper background

    Dim imgOut As New Drawing.Bitmap(size.Width, size.Height, Imaging.PixelFormat.Format32bppArgb)
    ' The page width is capped at 0.71 of the height. For a 100 by 100 size, Min(100, 71) - 1 =
    ' 70, and the Double result converts to Integer.
    Dim sizeSmallerDimension As Integer = Math.Min(CType(size.Width, Double), size.Height * 0.71) - 1
    ' Continuing 100 by 100, the page rectangle is x = (100 - 70) / 2 = 15, y = 1, width 69 and
    ' height 97, which centres it horizontally.
    Dim rectPaper As New Rectangle((size.Width - sizeSmallerDimension) / 2, 1, sizeSmallerDimension - 1, size.Height - 3)

    Using g As Drawing.Graphics = Drawing.Graphics.FromImage(imgOut)

      ' Background white (same as a page = optional outline and up to 1 pixel of the icon)
      ' Don't draw outline here - looks odd for multipage item

      g.FillRectangle(Drawing.Brushes.White, New Rectangle(0, 0, size.Width - 1, size.Height - 1))

      ' A mid-grey pen outlines only the page rectangle, not the whole image.
      Using p As New Drawing.Pen(Color.FromArgb(127, 127, 127))
        g.DrawRectangle(p, rectPaper)
      End Using

      ' Icon image
      g.DrawImage(icon.ToBitmap(), New Point((size.Width - icon.Width) / 2, (size.Height - icon.Height) / 2))

    End Using

    ' For a 16 by 16 icon on 100 by 100, the icon was drawn at (42, 42).
    Return imgOut

  End Function

  ''' <summary>
  ''' Wrapper that draws no border.
  ''' </summary>
  Public Function CreateThumbs(ByVal nId As Integer, ByVal sizes() As Drawing.Size) As Drawing.Image()
    Return CreateThumbs(nId, sizes, Nothing)
  End Function

  ''' <summary>
  ''' Returns one image per entry of sizes, in the same order. A slot stays Nothing wherever its
  ''' step fails. An empty sizes array returns an empty array. The item type is read once and
  ''' decides how every size is produced.
  ''' </summary>
  Public Function CreateThumbs(ByVal nId As Integer, ByVal sizes() As Drawing.Size, ByVal borderColor As Object) As Drawing.Image()
    Dim num As Integer = sizes.Length

    Dim thumbs() As Drawing.Image = New Drawing.Image(-1) {}
    If (num > 0) Then
      Try
        Dim img As Image = Nothing
        thumbs = New Drawing.Image(num - 1) {}

        Dim sItemType As ItemTypeEnum = ItemTypeEnum.ItemTypeNonGraphical

        Dim sFileExt = String.Empty

        If GetItemTypeFromDB(nId, sItemType, sFileExt) Then
          If sItemType = ItemTypeEnum.ItemTypeFolder Then
            ' Each folder slot calls CreateUnavailableThumb, which repeats the item lookup for its
            ' own size.
            For thumbIndex As Integer = 0 To num - 1
              thumbs(thumbIndex) = CreateUnavailableThumb(nId, sizes(thumbIndex))
            Next
          ElseIf sItemType = ItemTypeEnum.ItemTypeNonGraphical Then
            Try
              ' Uses an "Item Cache" folder under the logs directory when it exists, otherwise the
              ' system temp path.
              Dim sCachedItemPath = Path.Combine(Globals.Logger.GetLogsDirectory(), "Item Cache")
              If Not Directory.Exists(sCachedItemPath) Then
                sCachedItemPath = Path.GetTempPath()
              End If

              ' For id 57 with extension pdf the file is RsTempItem_id57.pdf. An empty extension
              ' leaves a trailing dot.
              Dim sTempPath As String = Path.Combine(sCachedItemPath, String.Format("RsTempItem_id{0}.{1}", nId, sFileExt))
              If CreateThumbnailFile(nId, sTempPath) Then
                For thumbIndex As Integer = 0 To num - 1
                  If m_bAllowCOMThumbExtraction Then
                    img = Globals.LoadImage(sTempPath, sizes(thumbIndex))
                    If img Is Nothing Then
                      Globals.AppLog.Write(1, "No image created from the thumb data")
                    End If
                    thumbs(thumbIndex) = img
                  Else
                    Globals.AppLog.Write(1, "NOT loading item/document - GOB2 preview icon caught instead (no IrfanView?)!")
                    thumbs(thumbIndex) = Nothing
                  End If
                Next

                If Environment.OSVersion.Version.Major < 6 Then ' not >= Vista
                  File.Delete(sTempPath)
                End If
              Else
                Globals.AppLog.Write(1, "Error creating thumbnail file")
              End If
            Catch ex As Exception
              Globals.AppLog.Write(1, "Error getting non-graphical file from server: {0}", ex.ToString())
            End Try
          Else
            ' SinglePage, MultipageHead and MultipageMember all take this branch and render from
            ' the server data.
            Dim tcf As ThumbWorker = GetThumbFactory()

            Try
              ' The data is fetched once, then each size is rendered from the same worker.
              If GetThumbnailDataFromServer(nId, tcf, String.Empty) Then
                For thumbIndex As Integer = 0 To num - 1
                  ' PNG is set again before each CreateThumbnail call.
                  tcf.SetImageFormat(ImageTypeEnum.ImageTypePNG)
                  img = tcf.CreateThumbnail(sizes(thumbIndex).Width, sizes(thumbIndex).Height)
                  If img Is Nothing Then
                    Globals.AppLog.Write(1, "No image created from the thumb data")
                  ElseIf borderColor IsNot Nothing Then
                    ' Color border
                    Using graphics = Drawing.Graphics.FromImage(img)
                      ' borderColor arrives boxed as Object. A value that is not a Color throws
                      ' here, is caught below, and leaves the remaining slots Nothing.
                      Using pen As New Pen(CType(borderColor, Color))
                        ' Width - 1 and Height - 1 keep the outline on the last pixel column and
                        ' row inside the image.
                        graphics.DrawRectangle(pen, New Rectangle(0, 0, img.Width - 1, img.Height - 1))
                      End Using
                    End Using
                  End If
                  thumbs(thumbIndex) = img
                Next
              Else
                Globals.AppLog.Write(1, "Error reading the file on the server.")
              End If
            Catch ex As Exception
              Globals.AppLog.Write(1, "Error getting thumbnail from server: {0}", ex.ToString())
            Finally
              ' Runs even after an exception, so a temporary worker is always released while the
              ' shared one is kept.
              If tcf IsNot m_converter Then
                tcf.Dispose()
              End If
            End Try
          End If

        Else
          Globals.AppLog.Write(1, "Error reading fileID={0} from the server.", nId)
        End If

      Catch ex As Exception
        Globals.AppLog.Write(1, "Error getting thumbnail from server: {0}", ex.ToString())
      End Try
    End If

    Return thumbs
  End Function

  ''' <summary>
  ''' Single-size wrappers return element 0 of the one-element array.
  ''' </summary>
  Public Function CreateThumb(ByVal nId As Integer, ByVal size As Drawing.Size) As Drawing.Image
    Return CreateThumbs(nId, New Drawing.Size() {size}, Nothing)(0)
  End Function


  Public Function CreateThumb(ByVal nId As Integer, ByVal size As Drawing.Size, ByVal borderColor As Color) As Drawing.Image
    Return CreateThumbs(nId, New Drawing.Size() {size}, borderColor)(0)
  End Function

  ''' <summary>
  ''' Parses the numeric id from a key and returns 0 when parsing fails. Keys shorter than two
  ''' characters throw from Substring(2), because that branch is outside any Try.
  ''' </summary>
  Public Function GetIdFromKey(ByVal sKey As String) As Integer
    Dim nId As Integer = 0
    Dim nChar As Integer

    ' "S-123_4" is cut at the underscore to "S-123", and "123" is parsed to 123.
    If sKey.StartsWith("S-") Then
      nChar = sKey.IndexOf("_")
      ' Only an underscore after at least one character past "S-" trims the key. For "S-_5", "_5"
      ' is parsed, fails, and the result is 0.
      If nChar > 2 Then
        sKey = sKey.Substring(0, nChar)
      End If

      If Integer.TryParse(sKey.Substring(2), nId) = False Then
        Globals.AppLog.Write(1, "Trouble parsing ID from key: {0}", sKey)
      End If

    ElseIf sKey.StartsWith("M-<") Then

      ' The digits after the last '>' are used, so "M-<abc>77" gives 77.
      If Integer.TryParse(sKey.Substring(sKey.LastIndexOf(">"c) + 1), nId) = False Then
        Globals.AppLog.Write(1, "Trouble parsing ID from key: {0}", sKey)
      End If

    Else
      ' Any other key drops its first two characters, so "F-9" gives 9.
      If Integer.TryParse(sKey.Substring(2), nId) = False Then
        Globals.AppLog.Write(1, "Trouble parsing ID from key: {0}", sKey)
      End If
    End If
    Return nId
  End Function

  ''' <summary>
  ''' Returns the item id for a page key and sets page number and page count, all 0 when not
  ''' connected. A key of the form S-parent?page!count splits into three parts. Page 1 is the parent
  ''' itself, and later pages are looked up by multipage id and page number. "S-100?3!5" gives page
  ''' 3 of 5 and the LINK whose GOB2_multipage_id is 100 and GOB2_page_number is 3.
  ''' </summary>
  Public Function GetPageInfoFromKey(ByVal sKey As String, ByRef nPageNumber As Integer, ByRef nPageCount As Integer) As Integer
    Dim nId As Integer = 0
    nPageNumber = 0
    nPageCount = 0

    If Connected Then
      If IsMultipageKey(sKey) Then
        ' Removes the "S-" prefix before splitting on '?' and '!'.
        sKey = sKey.Substring(2)
        Dim s() As String = sKey.Split(New Char() {"?"c, "!"c}, StringSplitOptions.None)
        If s.Length = 3 Then
          Dim nParentId As Integer = 0
          ' AndAlso stops at the first failed parse, so later outputs keep the values they had
          ' before it.
          If Integer.TryParse(s(0), nParentId) AndAlso Integer.TryParse(s(1), nPageNumber) AndAlso Integer.TryParse(s(2), nPageCount) Then
          Else
            Globals.AppLog.Write(1, "GetPageInfoFromKey 2: Trouble parsing ID/page from key: {0}", sKey)
          End If

          If nParentId > 0 Then
            If nPageNumber = 1 Then
              nId = nParentId
            ElseIf nPageNumber > 1 Then
              Using rs As IDataReader = CreateGOB2InfoReader(String.Format("SELECT LINK FROM Item_B2 WHERE GOB2_multipage_id={0} AND GOB2_page_number={1}", nParentId, nPageNumber))
                If rs IsNot Nothing Then
                  If rs.Read() Then
                    nId = GetGOB2Int32(0, rs)
                  End If
                  rs.Close()
                End If
              End Using
            End If
          End If

          Globals.AppLog.Write(2, "GetPageInfoFromKey: parent={0} id={1} page={2} of {3}", nParentId, nId, nPageNumber, nPageCount)
        ElseIf s.Length = 1 AndAlso Integer.TryParse(s(0), nId) Then
          nPageCount = 1
          nPageNumber = 1
        End If
      Else
        Globals.AppLog.Write(1, "GetPageInfoFromKey 1: Trouble parsing ID/page from key: {0}", sKey)
        ' Keys without "S-" get page information 0, and their id comes from GetIdFromKey.
        nId = GetIdFromKey(sKey)
      End If

    Else
      Globals.AppLog.Write(1, "GetPageInfoFromKey: Not connected to the server!")
    End If

    Return nId
  End Function

  Public Function IsMultipageKey(ByVal sKey As String) As Boolean
    ' Every "S-" key counts, including single-page keys such as "S-57".
    Return sKey.StartsWith("S-")
  End Function


#Region " Helper functions to read info from recordset "

  ''' <summary>
  ''' Null, or any value GetString cannot read, gives an empty string after logging. It is Shared,
  ''' so it relies only on the reader passed in.
  ''' </summary>
  Private Shared Function GetGOB2String(ByVal nField As Integer, ByVal recSet As IDataReader) As String
    Try
      If recSet.GetValue(nField) IsNot DBNull.Value Then
        Return recSet.GetString(nField)
      End If

    Catch ex As Exception
      Globals.AppLog.Write(1, "Error getting GOB2 field ({0}): {1}", nField, ex.Message)
    End Try

    Return String.Empty
  End Function

  ''' <summary>
  ''' Int32 values are returned as they are, Booleans become 1 or 0, and other types are parsed from
  ''' their text, so an Int64 of 5 gives 5. Null gives 0, and so does text that Int32.Parse rejects,
  ''' such as "1.5", after a log entry.
  ''' </summary>
  Private Shared Function GetGOB2Int32(ByVal nField As Integer, ByVal recSet As IDataReader) As Integer
    Dim nReturnValue As Integer = 0
    Try
      If recSet.GetValue(nField) IsNot DBNull.Value Then
        Dim valGOB2 As Object = recSet.GetValue(nField)

        Dim sGOB2Type As String = valGOB2.GetType().ToString()

        If sGOB2Type = "System.Int32" Then
          nReturnValue = Convert.ToInt32(valGOB2)

        ElseIf sGOB2Type = "System.Boolean" Then
          nReturnValue = Convert.ToInt32(Convert.ToBoolean(valGOB2))

        Else
          nReturnValue = Int32.Parse(valGOB2.ToString())
        End If
      End If

    Catch ex As Exception
      Globals.AppLog.Write(1, "Error getting GOB2 DB information field ({0}): {1}", nField, ex.Message)
    End Try

    Return nReturnValue
  End Function

  ''' <summary>
  ''' Connected tests m_connection, not the connection passed in. A failed execute is logged and
  ''' returns Nothing. Callers must check for Nothing and close the reader. The reader is not
  ''' sequential, so its columns may be read in any order.
  ''' </summary>
  Private Function CreateGOB2InfoReader(ByVal connection As SQLite.SQLiteConnection, ByVal strGOB2Select As String) As IDataReader
    If Me.Connected Then
      Dim cmdGOB2 As New SQLite.SQLiteCommand(strGOB2Select, connection)
      Dim recGOB2 As SQLite.SQLiteDataReader = Nothing
      Try
        recGOB2 = cmdGOB2.ExecuteReader()
      Catch ex As Exception
        Globals.AppLog.Write(1, "Error CreateGOB2InfoReader: {0}", ex.ToString())
      End Try
      Return recGOB2
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' OleDb version with the same Connected gate and Nothing-on-failure rule.
  ''' </summary>
  Private Function CreateGOB2InfoReader(ByVal connection As OleDbConnection, ByVal strGOB2Select As String) As IDataReader
    If Me.Connected Then
      Dim cmdGOB2 As IDbCommand = New OleDbCommand(strGOB2Select, connection)
      Dim recGOB2 As OleDbDataReader = Nothing
      Try
        recGOB2 = CType(cmdGOB2.ExecuteReader(), OleDbDataReader)
      Catch ex As Exception
        Globals.AppLog.Write(1, "Error CreateGOB2InfoReader: {0}", ex.ToString())
      End Try
      Return recGOB2
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' ODBC version with the same Connected gate and Nothing-on-failure rule.
  ''' </summary>
  Private Function CreateGOB2InfoReader(ByVal connection As OdbcConnection, ByVal strGOB2Select As String) As IDataReader
    If Me.Connected Then
      Dim cmdGOB2 As IDbCommand = New OdbcCommand(strGOB2Select, connection)
      Dim recGOB2 As OdbcDataReader = Nothing
      Try
        recGOB2 = CType(cmdGOB2.ExecuteReader(), OdbcDataReader)
      Catch ex As Exception
        Globals.AppLog.Write(1, "Error CreateGOB2InfoReader: {0}", ex.ToString())
      End Try
      Return recGOB2
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' MSAccess reads through m_connection as OleDb, SQLite through m_sqlConnection, every other
  ''' server as ODBC.
  ''' </summary>
  Private Function CreateGOB2InfoReader(ByVal strGOB2Select As String) As IDataReader
    ' For MSAccess the query goes to the main .mdb, not to the module file held in
    ' m_oleConnection.
    If Me.m_typeServer = ServerTypeEnum.MSAccess Then
      Return CreateGOB2InfoReader(CType(Me.m_connection, OleDbConnection), strGOB2Select)
    ElseIf Me.m_typeServer = ServerTypeEnum.SQLite Then
      Return CreateGOB2InfoReader(Me.m_sqlConnection, strGOB2Select)
    End If
    Return CreateGOB2InfoReader(CType(Me.m_connection, OdbcConnection), strGOB2Select)
  End Function

#End Region

  ''' <summary>
  ''' Opens, or creates, the SQLite file and rebuilds its Item_B2 table and views. The rebuild
  ''' starts by renaming an existing Item_B2, so a file without that table fails, is logged, and
  ''' returns False.
  ''' </summary>
  Public Function CreateThumbsDatabase(ByVal sDatabaseName As String) As Boolean
    Dim bResult As Boolean = True
    Try
      Globals.AppLog.Write(1, "CreateLocalDatabase called.")
      Dim thModule1 As New SQLite.SQLiteConnection("data source=" & sDatabaseName & ";")
      ' write db lite database
      thModule1.Open()

      modifyThumbsTables(thModule1)
      AddThumbsViewTables(thModule1)

    Catch ex As Exception
      bResult = False
      Globals.AppLog.Write(1, "Error creating thumb database: {0}.", ex.ToString())
    End Try
    Return bResult
  End Function

  ''' <summary>
  ''' Renames the old table, creates the new layout with the three GOB2_n_jpg_img columns, copies
  ''' the shared columns across and drops the old table. GOB2_original_file and the GOB2_n_jpg_img
  ''' columns are not in the copy list, so they start NULL on every copied row.
  ''' </summary>
  Private Sub modifyThumbsTables(ByVal db As SQLite.SQLiteConnection)
    Dim sb As New StringBuilder

    'GOB3 - notes
    sb.Append("ALTER TABLE ""Item_B2"" RENAME TO tempItem_B2;")
    sb.Append("CREATE TABLE ""Item_B2"" ( `LINK` INTEGER AUTO_INCREMENT , ")
    sb.Append("`memory_transform_matrix` BLOB NULL , `memory_flip_x` NUMERIC NULL , `memory_flip_y` NUMERIC NULL , ")
    sb.Append("`memory_push_page` NUMERIC NULL , `memory_rip_matrix` BLOB NULL , `memory_shadow_count` NUMERIC NULL , `memory_edit_straw` NUMERIC NULL, ")
    sb.Append("`GOB2_multipage_id` NUMERIC NULL , `GOB2_page_number` NUMERIC NULL , `GOB2_total_pages` NUMERIC NULL , `GOB2_original_file` TEXT NULL , ")
    sb.Append("`GOB2jpg1` BLOB DEFAULT NULL,`GOB2_1_jpg_img` BLOB DEFAULT NULL,`GOB2_1_jpg_width` NUMERIC NULL , `GOB2_1_jpg_height` NUMERIC NULL , ")
    sb.Append("`GOB2jpg2` BLOB DEFAULT NULL,`GOB2_2_jpg_img` BLOB DEFAULT NULL,`GOB2_2_jpg_width` NUMERIC NULL , `GOB2_2_jpg_height` NUMERIC NULL , ")
    sb.Append("`GOB2jpg3` BLOB DEFAULT NULL,`GOB2_3_jpg_img` BLOB DEFAULT NULL,`GOB2_3_jpg_width` NUMERIC NULL , `GOB2_3_jpg_height` NUMERIC NULL , ")
    sb.Append("PRIMARY KEY (LINK) );")
    sb.Append("INSERT INTO ""Item_B2""(LINK,GOB2_multipage_id,GOB2_page_number,GOB2_total_pages,")
    sb.Append("GOB2jpg1,GOB2_1_jpg_width,GOB2_1_jpg_height,GOB2jpg2,GOB2_2_jpg_width,GOB2_2_jpg_height,GOB2jpg3,GOB2_3_jpg_width,GOB2_3_jpg_height,")
    sb.Append("memory_transform_matrix,memory_flip_x,memory_flip_y,memory_push_page,memory_rip_matrix,memory_shadow_count,memory_edit_straw)")
    sb.Append("SELECT LINK,GOB2_multipage_id,GOB2_page_number,GOB2_total_pages,GOB2jpg1,GOB2_1_jpg_width,GOB2_1_jpg_height,GOB2jpg2,GOB2_2_jpg_width,GOB2_2_jpg_height,GOB2jpg3,GOB2_3_jpg_width,GOB2_3_jpg_height,")
    sb.Append("memory_transform_matrix,memory_flip_x,memory_flip_y,memory_push_page,memory_rip_matrix,memory_shadow_count,memory_edit_straw FROM tempItem_B2;")
    sb.Append("DROP TABLE tempItem_B2;")
    ' All the statements are sent as one semicolon-separated command text.
    executeCommand(db, sb.ToString())
  End Sub

  ''' <summary>
  ''' Creates the three views one after another. An error in any of them stops the rest and reaches
  ''' CreateThumbsDatabase's catch.
  ''' </summary>
  Private Sub AddThumbsViewTables(ByVal db As SQLite.SQLiteConnection)
    AddReadCompleteThumb(db)
    AddReadThumbs(db)
    AddWriteThumbs(db)
  End Sub

  ''' <summary>
  ''' View over the GOB2jpg1 column, the same column GetBestThumbnailSizeFromServer reads.
  ''' </summary>
  Private Sub AddReadCompleteThumb(ByVal db As SQLite.SQLiteConnection)
    Dim sb As New StringBuilder
    sb.Append("CREATE VIEW [GetCompleteThumb] AS ")
    sb.Append("SELECT b2.GOB2jpg1 ")
    sb.Append("FROM Item_B2 b2 ")
    sb.Append("WHERE b2.LINK = @nId ")
    executeCommand(db, sb.ToString())
  End Sub

  ''' <summary>
  ''' View over the same three image columns that ReadThumbs selects.
  ''' </summary>
  Private Sub AddReadThumbs(ByVal db As SQLite.SQLiteConnection)
    Dim sb As New StringBuilder
    sb.Append("CREATE VIEW [ReadThumbs] AS ")
    sb.Append("SELECT b2.GOB2_1_jpg_img,b2.GOB2_2_jpg_img,b2.GOB2_3_jpg_img ")
    sb.Append("FROM Item_B2 b2 ")
    sb.Append("WHERE b2.LINK = @nId ")
    executeCommand(db, sb.ToString())
  End Sub

  ''' <summary>
  ''' View over the image, width and height columns of all three sets, the same columns the
  ''' WriteThumbBlob methods fill.
  ''' </summary>
  Private Sub AddWriteThumbs(ByVal db As SQLite.SQLiteConnection)
    Dim sb As New StringBuilder
    sb.Append("CREATE VIEW [WriteThumbs] AS ")
    sb.Append("SELECT b2.GOB2_1_jpg_img,b2.GOB2_2_jpg_img,b2.GOB2_3_jpg_img,b2.GOB2_1_jpg_width,b2.GOB2_2_jpg_width,b2.GOB2_3_jpg_width,b2.GOB2_1_jpg_height,b2.GOB2_2_jpg_height,b2.GOB2_3_jpg_height ")
    sb.Append("FROM Item_B2 b2 ")
    sb.Append("WHERE b2.LINK = @nId ")
    executeCommand(db, sb.ToString())
  End Sub

  ''' <summary>
  ''' Runs the SQL with no parameters, and exceptions pass to the caller.
  ''' </summary>
  Private Sub executeCommand(db As SQLite.SQLiteConnection, sql As String)
    Dim sqlite3 As New SQLite.SQLiteCommand(sql, db)
    sqlite3.ExecuteNonQuery()
  End Sub

  ''' <summary>
  ''' Builds an ODBC string for MySQL and MS SQL, a data source string for SQLite, and sets
  ''' m_typeServer for these three. An empty host or database name, or an unlisted DBMS, returns an
  ''' empty string. A port of 0 is replaced by the standard port, 1433
  ''' for SQL Server or 3306 for MySQL, and written back through the ByRef nPort.
  ''' </summary>
  Private Function GetConnectionString(ByVal eDBMS As DBMSEnum, ByVal sHostname As String, ByVal sDBName As String, ByRef nPort As Integer) As String
    ' Stays empty unless both names are non-empty and the DBMS is listed below.
    Dim strConnect As String = String.Empty

    ' Len of Nothing is 0, so a Nothing name also gives an empty string. SQLite also needs a
    ' non-empty host name even though only sDBName is used.
    If Len(sHostname) > 0 And Len(sDBName) > 0 Then
      Select Case eDBMS

        Case DBMSEnum.SQLite
          strConnect = "data source=" & sDBName & ";"
          Me.m_typeServer = ServerTypeEnum.SQLite

        ' MSAccess builds nothing here and leaves m_typeServer unchanged, because Connect builds
        ' its string itself.
        Case DBMSEnum.MSAccess

        ' All three SQL Server versions get the same driver string and the MSSQL type.
        Case DBMSEnum.MSSQL2000, DBMSEnum.MSSQL2005, DBMSEnum.MSSQL2008

          If nPort = 0 Then
            nPort = 1433
          End If

          strConnect = "Driver={SQL Server};Server=" & sHostname & ";Database=" & sDBName & ";option=16834"
          Me.m_typeServer = ServerTypeEnum.MSSQL
          Globals.AppLog.Write(1, "Starting MS SQL DS connection (port={0}).", nPort)

        Case DBMSEnum.MySQL41, DBMSEnum.MySQL5x

          If nPort = 0 Then
            nPort = 3306
          End If

          strConnect = "Driver={mySQL ODBC 5.3 Unicode Driver};Server=" & sHostname & ";Database=" & sDBName & ";option=16834"
          Me.m_typeServer = ServerTypeEnum.MySQL
          Globals.AppLog.Write(2, "Starting MySQL DS connection (port={0}).", nPort)

        Case Else
          Return String.Empty

      End Select

      ' Any positive port is appended. MSSQL with port 0 ends with ";PORT=1433;". SQLite with port
      ' 0 gets no port part.
      If nPort > 0 Then
        strConnect = strConnect & ";PORT=" & nPort & ";"
      End If

    End If

    Return strConnect
  End Function

  ''' <summary>
  ''' Closes the main connection, and for MSAccess also the module file and the side SQLite file.
  ''' For SQLite, m_connection and m_sqlConnection are the same object, so one Close covers both.
  ''' Errors are swallowed, and all three fields are set to Nothing in every case, while
  ''' m_typeServer is kept.
  ''' </summary>
  Public Sub Disconnect()
    Try
      If Me.Connected Then
        Globals.AppLog.Write(2, "Closing modem connection")
        Me.m_connection.Close()
        If (Me.m_typeServer = ServerTypeEnum.MSAccess) Then
          ' Disconnect external database
          Me.CloseOleDbExternalConnection()
          If m_sqlConnection IsNot Nothing AndAlso m_sqlConnection.State <> ConnectionState.Closed Then
            m_sqlConnection.Close()
          End If
        End If
      End If
    Catch ex As Exception
    End Try

    Me.m_connection = Nothing
    Me.m_oleConnection = Nothing
    Me.m_sqlConnection = Nothing
  End Sub


  ''' <summary>
  ''' The cached ID is reset even when Close throws, so the next selection reopens the file.
  ''' </summary>
  Private Sub CloseOleDbExternalConnection()
    Try
      If Me.m_oleConnection IsNot Nothing AndAlso Me.m_oleConnection.State <> ConnectionState.Closed Then
        Globals.AppLog.Write(2, "Closing extended OleDb connection ({0})", m_nCachedLegacyDLLServerID)
        Me.m_oleConnection.Close()
      End If
    Catch
    End Try

    m_nCachedLegacyDLLServerID = 0
  End Sub

  ''' <summary>
  ''' Finds which module database file belongs to module nNewLegacyDLLID, opens it in
  ''' m_oleConnection, and returns its ID, or 0 if none. A new file is opened only when the ID is
  ''' positive and differs from the cached one. With cache 3, a lookup of 3 does nothing, while a
  ''' lookup of 7 closes the old file and opens folder\7.mdb.
  ''' </summary>
  Private Function SelectOleDbExternalConnection(ByVal nNewLegacyDLLID As Integer) As Integer
    Dim nCurretDBLinkID As Integer = 0
    Dim sDatabaseName As String, sDatabaseFile As String

    Try
      If Me.Connected Then

        ' Folder of the main .mdb. A path without a backslash makes Substring throw, which the
        ' outer catch turns into a return of 0.
        sDatabaseName = Me.m_sLegacyDLLDatabaseName.Substring(0, Me.m_sLegacyDLLDatabaseName.LastIndexOf("\"))

        ' LEGACY_CONVERSION = -1 matches Access's stored value for True.
        Using rd As IDataReader = CreateGOB2InfoReader(String.Format("SELECT LEGACY_DLL_NR FROM tblModuleSetup WHERE Modul_Nr={0}AND LEGACY_CONVERSION = -1", nNewLegacyDLLID))
          If rd.Read() Then
            nCurretDBLinkID = GetGOB2Int32(0, rd)
          End If
          rd.Close()
        End Using

        If (nCurretDBLinkID > 0) And (Not m_nCachedLegacyDLLServerID = nCurretDBLinkID) Then
          CloseOleDbExternalConnection()

          sDatabaseFile = String.Format("{0}\{1}.mdb", sDatabaseName, nCurretDBLinkID)

          Globals.AppLog.Write(2, "Opening file modem database ({0}): {1}", nCurretDBLinkID, sDatabaseFile)

          ' A missing file still leaves the ID set, so it is cached below and later calls for that
          ' module skip the lookup until CloseOleDbExternalConnection resets the cache.
          If IO.File.Exists(sDatabaseFile) Then
            Try
              Me.m_oleConnection = New OleDbConnection(String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Jet OLEDB:Database Password={1}", sDatabaseFile, Me.m_sLegacyDLLDatabasePassword))
              Me.m_oleConnection.Open()

            Catch ex As Exception
              Globals.AppLog.Write(1, "Error mounting legacy DLL db: {0}.", ex.ToString())
              ' A failed open resets the ID to 0, so the next call tries again.
              nCurretDBLinkID = 0
            End Try
          End If

        End If
      Else
        Globals.AppLog.Write(1, "Trying to select modem DB connection when not connected to the server.")
      End If

    Catch ex As Exception
      Globals.AppLog.Write(1, "Error selecting modem DB: {0}", ex.ToString())
    End Try

    ' Cached on every path, including 0 after an error.
    m_nCachedLegacyDLLServerID = nCurretDBLinkID
    Return nCurretDBLinkID
  End Function


  ''' <summary>
  ''' Closes any open connection, then opens m_connection as OleDb for MSAccess, as SQLite (also
  ''' m_sqlConnection) for SQLite, or ODBC otherwise.
  ''' On success it keeps server, database and password for SelectOleDbExternalConnection and sets
  ''' the pattern escapes for the server type. Returns False when the open fails.
  ''' </summary>
  Public Function Connect(ByVal Username As String, ByVal Password As String, ByVal DBMS As DBMSEnum, ByVal Server As String, ByVal DatabaseName As String, ByVal Port As Integer) As Boolean
    ' Stays empty when GetConnectionString rejects the input, and the later Open then fails and
    ' returns False.
    Dim strConnect As String = String.Empty
    Dim bResult As Boolean = False
    Globals.AppLog.Write(2, "Trying to connect to database '{0}'.", DatabaseName)
    Globals.AppLog.Write(3, "Server = '{0}', user = '{1}', logs dir = {2}", DBMS.ToString(), Server, Globals.Logger.GetLogFilePath())

    Select Case DBMS

      Case DBMSEnum.MSAccess
        ' The Access string carries the password in the Jet database password setting.
        strConnect = String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Jet OLEDB:Database Password={1}", DatabaseName, Password)

        ' For Access, create a SQLite db and connect to it to have the SQLite console support operations
        ' the Access db doesn't support very well (union and if functions)
        Me.m_typeServer = ServerTypeEnum.MSAccess

      Case Else
        ' GetConnectionString also sets m_typeServer for MySQL, MSSQL and SQLite.
        strConnect = Me.GetConnectionString(DBMS, Server, DatabaseName, Port)
        If strConnect.Length > 0 Then
          ' Credentials are appended only to a non-empty string.
          strConnect = strConnect & ";UID=" & Username & ";PWD=" & Password & ";"
        End If

    End Select

    ' m_typeServer already holds the new server type here, so Disconnect chooses its MSAccess-only
    ' cleanup by the new type, not the old one.
    If Me.Connected Then
      Me.Disconnect()
    End If

    Try
      ' The connection class is chosen from DBMS, while the later branches use m_typeServer.
      If DBMS = DBMSEnum.MSAccess Then
        Me.m_connection = New OleDbConnection(strConnect)
      ElseIf DBMS = DBMSEnum.SQLite Then
        Me.m_sqlConnection = New SQLite.SQLiteConnection(strConnect)
        Me.m_connection = Me.m_sqlConnection
      Else
        Me.m_connection = New OdbcConnection(strConnect)
      End If
      Me.m_connection.Open()
    Catch ex As Exception
      ' A failed open is only logged. The Connected check below then decides the result.
      Globals.AppLog.Write(1, "Error connecting to the DBMS: {0}.", ex.ToString())
    End Try

    If Me.Connected Then

      ' Save last connection string to use MODEM db and images from it
      Me.m_sLegacyDLLServerName = Server
      Me.m_sLegacyDLLDatabaseName = DatabaseName
      Me.m_sLegacyDLLDatabasePassword = Password

      If Me.m_typeServer = ServerTypeEnum.MSAccess Then
        ' The side file sits in a folder named after the database. "data\main.mdb" becomes
        ' "data\main\.db", since the second format slot is an empty string.
        Dim dbName As String = String.Format("{0}\{1}.db", Path.Combine(Path.GetDirectoryName(Me.m_sLegacyDLLDatabaseName), Path.GetFileNameWithoutExtension(Me.m_sLegacyDLLDatabaseName)), "")
        Globals.AppLog.Write(2, "Opening file database ({0})", dbName)
        If File.Exists(dbName) Then
          Try
            Me.m_sqlConnection = New SQLite.SQLiteConnection("data source=" & dbName & ";")
            Me.m_sqlConnection.Open()
          Catch ex As Exception
            Globals.AppLog.Write(1, "Error intializing SQLite and opening database ({0}).", ex.ToString())
          End Try
        Else
          ' m_sqlConnection then stays Nothing, so SQLite-side reads and writes for this Access
          ' connection fail and are logged.
          Globals.AppLog.Write(1, "Database file is registered but missing - re-creation is needed.")
        End If
        m_cRightPatternEscape = "_"c
        m_cLeftPatternEscape = "%"c
        m_cLiteralPatternEscape = "*"c
        m_LiteralPatternEscape = "ESCAPE '*'"
        m_RightPatternEscape = "ESCAPE '\'"

      ElseIf Me.m_typeServer = ServerTypeEnum.MySQL Then
        m_cRightPatternEscape = "_"c
        m_cLeftPatternEscape = "%"c
        m_cLiteralPatternEscape = "*"c
        m_LiteralPatternEscape = String.Empty
        m_RightPatternEscape = "ESCAPE '_'"

      ElseIf Me.m_typeServer = ServerTypeEnum.MSSQL Then

        ' Set session options for the queries that follow
        Dim command As New OdbcCommand("SET ANSI_WARNINGS ON;SET ARITHABORT ON;SET ANSI_NULL_DFLT_ON ON;SET ANSI_NULLS ON;SET ANSI_PADDING ON;SET ANSI_WARNINGS ON;SET ZEROTIME_OFF;SET DATEFIRST 1;SET DATEFORMAT DMY;SET LOCK_TIMEOUT -1;SET NOCOUNT OFF;SET QUOTED_IDENTIFIER ON;SET RECCOUNT ON;SET CONCAT_NULL_YIELDS_NULL ON;SET CURSOR_CLOSE_ON_COMMIT ON;SET CURSOR_CLOSE_ON_COMMIT OFF;SET DEFAULT_TO_LOCAL_CURSOR ON;SET DEFAULT_TO_LOCAL_CURSOR OFF;SET IMPLICIT_TRANSACTIONS ON;SET IMPLICIT_TRANSACTIONS OFF;SET MULTIPLE_RESULTSETS ON;SET MULTIPLE_RESULTSETS OFF;SET QUERY_GOVERNOR_COST_LIMIT 60;SET QUERY_GOVERNOR_COST_LIMIT 0;SET QUOTED_IDENTIFIER ON;SET ROWCOUNT 0;", CType(Me.m_connection, OdbcConnection))

        Try
          ' A failing statement is only logged, and Connect still returns True.
          command.ExecuteNonQuery()
        Catch e As Exception
          Globals.AppLog.Write("1", e.ToString())
        End Try

        m_cRightPatternEscape = "_"c
        m_cLeftPatternEscape = "%"c
        m_cLiteralPatternEscape = "*"c
        m_LiteralPatternEscape = String.Empty
        m_RightPatternEscape = "ESCAPE '\'"

      End If

      ' For SQLite no escape field is assigned, so they keep whatever an earlier connection set.
      Return True

    End If


    Globals.AppLog.Write(1, "Connection failed!")
    Return False

  End Function

  Partial Private NotInheritable Class ThumbWorker
    Implements IDisposable

    ''' <summary>
    ''' Thumbnail data held by the worker and its size, both empty until conversion data arrives.
    ''' </summary>
    Private data As Byte()
    Private size As Integer
    Private thumbWithBackground As Byte()
    Private sizeWithBackground As Integer
    Private img As Image
    Private formato As ImageTypeEnum
    Private pagina As Integer
    Private formataux As ImageTypeEnum
    Private sFileName As String
    Private nId As Integer
    Private lockObject As Object
    ''' <summary>
    ''' Initialised by the constructor only where shown. The other fields start at their type
    ''' defaults.
    ''' </summary>
    Private bcanceling As Boolean
    Private nFormatReadFromWIA As Integer
    Private attemptedToConnect As Boolean
    Private m_bUseWIA As Boolean
    Private m_bMSLogging As Boolean
    Private threadErrorMessage As String
    Private bCustomDirCreated As Boolean = False

    ''' <summary>
    ''' Reads the two registry flags and, when MSLoggingCOMThumbOverride is 1, starts a
    ''' single-threaded apartment thread. That is the same flag that makes
    ''' GetThumbnailDataFromServer take the in-memory path. A registry error leaves both flags
    ''' False.
    ''' </summary>
    Public Sub New()
      Me.data = Nothing
      Me.thumbWithBackground = Nothing
      Me.size = 0
      Me.sizeWithBackground = 0
      Me.sFileName = String.Empty
      Me.formato = ImageTypeEnum.ImageTypeAuto
      ' Created per instance, so each worker locks only its own state.
      Me.lockObject = New Object()
      Me.attemptedToConnect = False
      Me.threadErrorMessage = String.Empty

      Try
        ' A missing key or value reads as Nothing, which converts to 0, so the flag stays off.
        Me.m_bMSLogging = Convert.ToInt32(Registry.GetValue(MainRegRoot, "MSLogging", 0)) = 1
        Me.m_bUseWIA = Convert.ToInt32(Registry.GetValue(MainRegRoot, "MSLoggingCOMThumbOverride", 0)) = 1
      Catch ex As Exception
        Globals.AppLog.Write(1, "Error accessing MSLoggingCOMThumbOverride in registry: {0}.", ex.ToString())
      End Try
      Globals.AppLog.Write(2, "MSLogging={0}", Me.m_bMSLogging)
      Globals.AppLog.Write(2, "UltraCouch={0}", Me.m_bUseWIA)

      If Me.m_bUseWIA Then
        Dim threadCoinit As New Thread(New ThreadStart(AddressOf threadProcAxRIAGOB2_Thumb))
        ' COM components that need a single-threaded apartment must be created on a thread set to
        ' STA before it starts.
        threadCoinit.SetApartmentState(ApartmentState.STA)
        threadCoinit.Start()

        ' Spins without sleeping until the thread reports alive, so the constructor does not
        ' return before the thread has started.
        Do
        Loop While Not threadCoinit.IsAlive

        Globals.AppLog.Write(1, "COINIT thread started.")
      Else
        Globals.AppLog.Write(2, "thumb catcher form not created")
      End If

    End Sub

#Region "IDisposable Members"

    ''' <summary>
    ''' Standard pattern: Dispose(True) releases resources, then SuppressFinalize stops the
    ''' finalizer from running a second cleanup.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

#End Region

  End Class

End Class
