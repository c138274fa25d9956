' Reads page images stored as binary columns in archive databases and writes them out as image
' files. ExportImages drives the work: LoadImage pulls the blob in chunks through GetImagesBytes
' and converts it, then either one file is saved or, for multipage output, the first page opens a
' multi-frame file and the linked pages are read in turn, appended with SaveAdd and also written
' one by one through SaveRawData. QueryImageRows, QueryPageById and GetLinkedWorkspacePages return
' open readers that the caller must close. Connections come from OpenDatabase or
' OpenDatabaseForId, and the one behind the linked-pages reader stays in a field until
' CloseLinkedPagesDb releases it.
Imports System.Text

''' <summary>
''' Exports page images stored as raw data in the archive databases
''' </summary>
Public NotInheritable Class ImageExporter
    ''' <summary>
    ''' Created on the first LoadImage call and reused by every later load on this instance;
    ''' ReleaseDecoder shuts it down.
    ''' </summary>
    Private m_imgprocessor As ImageConverter = Nothing

    ''' <summary>Connection behind the reader returned by GetLinkedWorkspacePages.</summary>
    Private m_linkedPagesDb As Database = Nothing

    ''' <summary>Logger</summary>
    Private m_log As TelvoTra.Utils.Log = Shadowarchive.Main.m_log

    Public Sub New()

    End Sub

    ''' <summary>Releases the image converter, if one was created.</summary>
    Friend Sub ReleaseDecoder()
        If Not m_imgprocessor Is Nothing Then
            m_imgprocessor.Shutdown()
        End If
    End Sub

    ''' <summary>factory implementation of DAL Object. Should implement singleton semantic but 
    ''' due internal TransactionScope and ODBC limitation we want to avoid singleton until 
    ''' a better API for tracking the commit of log entries will be found. factory favor its 
    ''' applicability.</summary>
    Friend Function OpenDatabase(ByVal svr As String, ByVal db As String) As Database
        ' Returns a new connection object on each call, and callers own it: GetNrOfLinkedPages
        ' closes it in its Finally, and ExportImages closes it through CloseLinkedPagesDb. The
        ' resolved text is used only in the primary edition.
        Dim pCon As String = RegistryHelper.ResolveLicenseText(False, db)
        Dim pdao As Database
        If RegistryHelper.IsPrimaryEdition Then
            pdao = New OdbcDatabaseConnection(pCon)
        Else
            ' In the other edition the db argument plays no part: the file database path comes
            ' from svr, which callers fill with the current database's name, and a fixed file
            ' name, the same one OpenDatabaseForId uses.
            pCon = DatabasePaths.BuildPath(svr, StringTable.GetString(1423653491))
            pdao = New FileDatabase(m_log, pCon)
        End If
        Return pdao
    End Function

    ''' <summary>
    ''' Resolves the name that belongs to a type key
    ''' </summary>
    ''' <param name="lType">type key</param>
    ''' <param name="lName">resolved name, out variable</param>
    ''' <returns>True - success</returns>
    Friend Function TryResolveExtension(ByVal lType As String, ByRef lName As String) As Boolean
        ' Defaults to success. Only the final Else, reached when no exact key matches and neither
        ' prefix applies, turns it False and leaves lName untouched.
        Dim bl As Boolean = True
        ' Exact keys are tried first, so a type equal to one of the ten listed keys never reaches
        ' the prefix checks below.
        Select Case lType
            Case StringTable.GetString(1423653478) : lName = StringTable.GetString(1423653462)
            Case StringTable.GetString(1423653453) : lName = StringTable.GetString(1423653437)
            Case StringTable.GetString(1423653416) : lName = StringTable.GetString(1423653400)
            Case StringTable.GetString(1423653396) : lName = StringTable.GetString(1423653380)
            Case StringTable.GetString(1423653360) : lName = StringTable.GetString(1423653344)
            Case StringTable.GetString(1423653343) : lName = StringTable.GetString(1423653327)
            Case StringTable.GetString(1423653307) : lName = StringTable.GetString(1423653291)
            Case StringTable.GetString(1423653287) : lName = StringTable.GetString(1423653271)
            Case StringTable.GetString(1423653250) : lName = StringTable.GetString(1423653234)
            Case StringTable.GetString(1423653225) : lName = StringTable.GetString(1423653209)
            Case Else
                If lType.StartsWith(StringTable.GetString(1423653205)) Then
                    lName = StringTable.GetString(1423653186)
                ElseIf lType.StartsWith(StringTable.GetString(1423653177)) Then
                    ' The name is whatever follows the prefix. When it also begins and ends with
                    ' the two delimiter strings, one character is cut from each end: a remainder
                    ' of length 6 keeps the 4 characters at positions 1 to 4.
                    lName = lType.Substring(StringTable.GetString(1423653177).Length)
                    If lName.StartsWith(StringTable.GetString(1423653161)) And lName.EndsWith(StringTable.GetString(1423653153)) Then
                        lName = lName.Substring(1, Len(lName) - 2)
                    End If
                Else
                    bl = False
                End If
        End Select
        Return bl
    End Function

    ''' <summary>
    ''' Load an image from the database. The image is store as blob.
    ''' </summary>
    ''' <param name="dw">Data source (DB result set)</param>
    ''' <param name="bsize">Size of the read buffer</param>
    ''' <param name="imgColIndex">Index of the column containing the image BLOB</param>
    ''' <returns>Image object</returns>
    Friend Function LoadImage(ByVal dw As IDataReader, ByVal bsize As Integer, ByVal imgColIndex As Integer) As Image
        Dim bvec() As Byte = Nothing, img As Image = Nothing
        'create it when first needed
        If m_imgprocessor Is Nothing Then
            m_imgprocessor = New ImageConverter
        End If
        'get raw bytes as array of bytes
        If GetImagesBytes(dw, imgColIndex, bsize, bvec) Then
            'convert into image
            img = m_imgprocessor.ConvertToImage(bvec, ImageConverter.OutputFormat.Bitmap)
        End If
        ' Returns Nothing when the column is DBNull, since GetImagesBytes then reports False and
        ' no conversion runs.
        Return img
    End Function

    Private Sub SaveRawData(ByVal img As Image, _
                            ByVal file As String, _
                            ByVal iPage As Integer)
        Dim tiff_ep As New Imaging.EncoderParameters(1)
        ' The file name is the base path, then the page number, then a suffix. Indexed 1-bit
        ' images take the second branch and get the encoder FindImageEncoder returns, with the
        ' compression GetEncoderParameter picks for them. Every other format is saved through the
        ' built-in JPEG encoder, so the parameter array is only filled and used for 1-bit pages.
        If img.PixelFormat <> Imaging.PixelFormat.Format1bppIndexed Then
            img.Save(file & iPage.ToString & StringTable.GetString(1423653145), Imaging.ImageFormat.Jpeg)
        Else
            tiff_ep.Param(0) = GetEncoderParameter(img.PixelFormat)
            Dim cie As Imaging.ImageCodecInfo = FrameImageExporter.FindImageEncoder(StringTable.GetString(1423653140))
            img.Save(file & iPage.ToString & StringTable.GetString(1423653125), cie, tiff_ep)
        End If
    End Sub

    Friend Function OpenDatabaseForId(ByVal id As Integer, ByVal dbfile As String) As Database
        ' Derives the per-id database from dbfile. The folder next to it is named after dbfile's
        ' base name plus a fixed piece, the id and another fixed piece, and inside it sits the
        ' same fixed database file name OpenDatabase uses. For id 7 and base name arch, the folder
        ' name is arch, the first piece, 7, then the second piece. Always opens a file database,
        ' whatever the edition.
        Dim dbFolder As String = IO.Path.GetDirectoryName(dbfile)
        Dim dbName As String = IO.Path.GetFileNameWithoutExtension(dbfile)
        dbName = dbName & StringTable.GetString(1423653104) & id.ToString & StringTable.GetString(1423653096)
        dbFolder = FileArchiver.CombineRelativePath(dbFolder, dbName)
        Dim dbPath As String = DatabasePaths.BuildPath(dbFolder, StringTable.GetString(1423653491))
        Return New FileDatabase(m_log, dbPath)
    End Function

    'work session for image rendering
    Friend Function ExportImages(ByVal filein As String, ByVal dwOut As IDataReader, _
                                 ByVal bstart As Integer, ByVal bsize As Integer, _
                                 ByVal dao As Database, ByVal progress As PrintProgressForm, _
                                 ByVal gin As Integer, ByVal suff As String, _
                                 ByVal CPageCounter As Boolean) As String
        Dim adddata As Boolean = False
        Dim nrun As Integer = 1
        If m_log.LogLevel > 1 Then
            m_log.LogMessage(2, StringTable.GetString(1423653095), filein, gin)
        End If
        ' A suffix beginning with this prefix asks for the linked pages to be appended into one
        ' multipage file.
        If suff.StartsWith(StringTable.GetString(1423653205)) Then
            adddata = True
        End If
        ' bstart is the column index of the image in dwOut. A DBNull column makes LoadImage return
        ' Nothing, and the export ends with an empty string, writing nothing.
        Dim img As Drawing.Image = LoadImage(dwOut, bsize, bstart)
        If img Is Nothing Then Return String.Empty
        Dim defsuff As String = StringTable.GetString(1423653186)
        ' 1-bit images and multipage output share one suffix, the same one TryResolveExtension
        ' returns for types with this prefix; everything else gets the other. The initial value is
        ' overwritten in both branches.
        If img.PixelFormat = Drawing.Imaging.PixelFormat.Format1bppIndexed OrElse adddata Then
            defsuff = StringTable.GetString(1423653186)
        Else
            defsuff = StringTable.GetString(1423653053)
        End If
        ' The case-insensitive check keeps a name that already ends in the right suffix. Otherwise
        ' the suffix is appended and FileArchiver picks a free path, so the returned name may
        ' differ from the one passed in.
        If IO.Path.GetExtension(filein).ToLower.Equals(defsuff) = False Then
            'modify current filename for the image type
            filein = FileArchiver.GetUniqueFilePath(filein & defsuff)
        End If
        If adddata Then 'append the linked pages into one multipage image
            Dim mi As Imaging.ImageCodecInfo = _
                        FrameImageExporter.FindImageEncoder(StringTable.GetString(1423653140))
            Dim tiff_ep As System.Drawing.Imaging.EncoderParameters
            tiff_ep = New Imaging.EncoderParameters(2)
            tiff_ep.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.SaveFlag, _
                        18L)
            tiff_ep.Param(1) = GetEncoderParameter(img.PixelFormat)
            'we say that img quality from scan procedure is usually the best and is the target one
            Dim target As Drawing.Image = CType(img.Clone, Drawing.Image)
            Try
                ' This Save opens the multi-frame file with the first page. Each SaveAdd below
                ' adds a frame, and the flush parameter at the end closes the file. Linked pages
                ' are appended in the order their query returns them.
                target.Save(filein, mi, tiff_ep)
                'determine number of linked pages
                Dim bstr As Integer = GetNrOfLinkedPages(gin, dao)
                Dim nbatch As New ProgressTracker
                nbatch.ResetTotal(bstr)
                Using dwO As IDataReader = GetLinkedWorkspacePages(gin, dao, CPageCounter)
                    While dwO.Read
                        ' Progress is only pushed for batches of more than ten pages.
                        If nbatch.GetTotal > 10 Then
                            progress.UpdatePartProgress(nbatch.GetPercent)
                        End If
                        'dwO is the data source, dwIn the reader the image is taken from
                        Dim dwIn As IDataReader = dwO
                        Dim auxww As Database = Nothing
                        Try
                            If Not CPageCounter Then
                                'pages are linked from another database
                                auxww = OpenDatabaseForId(dwO.GetInt32(3), dao.GetDatabaseName)
                                'external reference to original db
                                dwIn = QueryPageById(dwO.GetInt32(0), auxww)
                                ' A missing page is logged and thrown into the Catch below, which
                                ' logs again. The loop then goes on with the next row and still
                                ' counts this one.
                                If Not dwIn.Read Then
                                    m_log.LogMessage(1, _
                                       StringTable.GetString(1423653032), _
                                        dwO.GetInt32(0), auxww.GetDatabaseName)
                                    Throw New Exception(StringTable.GetString(1423652988))
                                Else
                                    ' The per-page reader holds the image in column 0. Because
                                    ' bstart is a parameter, the change sticks for every later row
                                    ' too.
                                    bstart = 0
                                End If
                            End If
                            Dim aux As Drawing.Image = LoadImage(dwIn, bsize, bstart)
                            If Not aux Is Nothing Then
                                Dim tiff_ep2 As New Imaging.EncoderParameters(2)
                                tiff_ep2.Param(0) = New Imaging.EncoderParameter( _
                                            Imaging.Encoder.SaveFlag, Convert.ToInt64(23)) ' value 23 == FrameDimensionPage
                                tiff_ep2.Param(1) = GetEncoderParameter(aux.PixelFormat)
                                ' Each frame gets compression chosen from its own pixel format, so
                                ' 1-bit and other pages can be mixed in one file.
                                target.SaveAdd(aux, tiff_ep2)
                                'write the single page as well
                                SaveRawData(aux, _
                                            filein, _
                                            nrun)
                                aux.Dispose()
                                If Not CPageCounter AndAlso Not dwIn Is Nothing Then
                                    'complete closing of linked ws data and also dao
                                    dwIn.Close()
                                    dwIn.Dispose()
                                    auxww.Close()
                                End If
                            End If
                        Catch exc As Exception
                            m_log.LogMessage(1, _
                                             StringTable.GetString(1423652936), exc)
                        Finally
                            ' Closes only the reader and connection opened for this row. In
                            ' CPageCounter mode dwIn is the outer reader, which must stay open for
                            ' the While loop.
                            If Not CPageCounter Then
                                If Not dwIn Is Nothing Then
                                    dwIn.Close()
                                End If
                                If Not dwIn Is Nothing Then
                                    dwIn.Dispose()
                                End If
                                If Not auxww Is Nothing Then
                                    auxww.Close()
                                End If
                            End If
                        End Try
                        nbatch.IncrementDone()
                        ' nrun advances for every row, including failed ones, so separate page
                        ' files are numbered from 1, with gaps where a page failed. Page 0 is
                        ' written after the loop from the first image.
                        nrun += 1
                    End While
                End Using
                ' The linked-pages reader is already closed by the Using block, so its connection
                ' can be released now.
                CloseLinkedPagesDb()
                'close the multipage image
                Dim tiff_ep3 As New Imaging.EncoderParameters
                tiff_ep3.Param(0) = New Imaging.EncoderParameter( _
                            Imaging.Encoder.SaveFlag, Convert.ToInt64(20)) ' value 20 == Flush
                target.SaveAdd(tiff_ep3)
            Catch
                ' On any error the open connection and both images are released and the exception
                ' is rethrown, so no file name is returned.
                CloseLinkedPagesDb()
                target.Dispose()
                img.Dispose()
                Throw
            End Try
            target.Dispose()
            'now write the first page again as single page
            SaveRawData(img, filein, 0)
        Else
            'save single page image using default rules
            img.Save(filein)
        End If
        'this is done for both types of saving
        img.Dispose()
        ' The path returned is the possibly renamed file.
        Return filein
    End Function

    'get image bytes from the raw column
    Private Function GetImagesBytes(ByVal dw As IDataReader, ByVal bstart As Integer, ByVal bsize As Integer, ByRef bvec() As Byte) As Boolean
        ' Reads the column in chunks of bsize bytes; bsize is expected to be positive since it
        ' sizes the buffer. Reading stops at the first chunk shorter than bsize: with a 2500-byte
        ' blob and bsize 1000 the reads return 1000, 1000 and 500, and with exactly 2000 bytes a
        ' final read returns 0.
        Dim buffer(bsize - 1) As Byte
        Dim lst As New List(Of Byte)
        Dim readFlag As Boolean = False
        Dim idx As Long = 0
        ' A DBNull column is logged and returns False, leaving bvec as passed in.
        If IsDBNull(dw.Item(bstart)) Then
            m_log.LogMessage(1, StringTable.GetString(1423652903))
        Else
            Dim nRead As Long = dw.GetBytes(bstart, idx, buffer, 0, bsize)
            lst.AddRange(buffer.Take(CInt(nRead)))
            While nRead = bsize
                idx += bsize
                nRead = dw.GetBytes(bstart, idx, buffer, 0, bsize)
                lst.AddRange(buffer.Take(CInt(nRead)))
            End While
            bvec = lst.ToArray
            readFlag = True
        End If
        Return readFlag
    End Function

    ''' <summary>
    ''' Get the number of pages for indicated gin from specified dao.
    ''' </summary>
    Private Function GetNrOfLinkedPages(ByVal gin As Integer, ByVal wDAO As Database) As Integer
        ' Opens its own connection, which the Finally always closes. Returns the first column of
        ' the first row, or 0 when there is no row or the query fails; errors are logged, not
        ' thrown.
        Dim dbres As Integer = 0
        Dim sb As New StringBuilder
        Dim wDAO2 As Database = Nothing
        Try
            wDAO2 = OpenDatabase(wDAO.GetDatabaseName, String.Empty)
            sb.Append(StringTable.GetString(1423652859))
            sb.Append(StringTable.GetString(1423652853))
            sb.Append(StringTable.GetString(1423652825))
            sb.Append(StringTable.GetString(1423652810))
            sb.Append(StringTable.GetString(1423652799))
            sb.Append(StringTable.GetString(1423652776) & gin & StringTable.GetString(1423652753))
            Using dr As IDataReader = wDAO2.ExecuteReader(sb.ToString)
                If dr.Read Then
                    dbres = dr.GetInt32(0)
                End If
            End Using
        Catch exc As Exception
            m_log.LogMessage(1, StringTable.GetString(1423652750), exc)
        Finally
            If Not wDAO2 Is Nothing Then
                wDAO2.Close()
            End If
        End Try
        Return dbres
    End Function

    Private Function GetLinkedWorkspacePages(ByVal gin As Integer, ByVal wDAO As Database, ByVal bWithindexes As Boolean) As IDataReader
        Dim sb As New StringBuilder
        ' The returned reader needs this connection open, so it is kept in m_linkedPagesDb rather
        ' than closed here. The caller must call CloseLinkedPagesDb after disposing the reader,
        ' and a second call made before that overwrites the field.
        Dim wDAO2 As Database = OpenDatabase(wDAO.GetDatabaseName, String.Empty)
        m_linkedPagesDb = wDAO2
        sb.Append(StringTable.GetString(1423652859))
        sb.Append(StringTable.GetString(1423652714))
        ' bWithindexes picks a different column list and adds extra clauses. ExportImages passes
        ' CPageCounter here, and in the other mode it reads columns 0 and 3 of each row.
        If bWithindexes Then
            sb.Append(StringTable.GetString(1423652681))
        Else
            sb.Append(StringTable.GetString(1423652671))
        End If
        sb.Append(StringTable.GetString(1423652825))
        sb.Append(StringTable.GetString(1423652810))
        If bWithindexes Then
            sb.Append(StringTable.GetString(1423652642))
            sb.Append(StringTable.GetString(1423652628))
        End If
        sb.Append(StringTable.GetString(1423652799))
        sb.Append(StringTable.GetString(1423652776) & gin & StringTable.GetString(1423652753))
        sb.Append(StringTable.GetString(1423652585))
        sb.Append(StringTable.GetString(1423652569))
        Return wDAO2.ExecuteReader(sb.ToString)
    End Function

    ''' <summary>Closes the connection opened by GetLinkedWorkspacePages, if any.</summary>
    Private Sub CloseLinkedPagesDb()
        ' Clearing the field makes repeated calls harmless. ExportImages calls this on both the
        ' normal path and the error path.
        If Not m_linkedPagesDb Is Nothing Then
            m_linkedPagesDb.Close()
            m_linkedPagesDb = Nothing
        End If
    End Sub

    Friend Function QueryImageRows(ByVal gin As Integer, ByVal wDAO As Database) As IDataReader
        Dim sb As New StringBuilder
        sb.Append(StringTable.GetString(1423652859))
        sb.Append(StringTable.GetString(1423652552))
        sb.Append(StringTable.GetString(1423652825))
        sb.Append(StringTable.GetString(1423652484))
        sb.Append(StringTable.GetString(1423652452))
        sb.Append(StringTable.GetString(1423652799))
        sb.Append(StringTable.GetString(1423652776) & gin & StringTable.GetString(1423652753))
        ' gin appears in two conditions of the query.
        sb.Append(StringTable.GetString(1423652410) & gin & StringTable.GetString(1423652405))
        sb.Append(StringTable.GetString(1423652585))
        sb.Append(StringTable.GetString(1423652569))
        ' The query runs on the caller's connection; the caller closes both the reader and that
        ' connection.
        Return wDAO.ExecuteReader(sb.ToString)
    End Function

    Friend Function LookupPageName(ByVal id As Integer, ByVal wDAO As Database) As String
        Dim sb As New StringBuilder
        Dim res As String = String.Empty
        ' Id 0 needs no query and returns the connection's database name. For any other id, wDAO
        ' is closed in the Finally, even on success, so callers cannot reuse it afterwards.
        If id = 0 Then
            res = wDAO.GetDatabaseName
        Else
            Try
                sb.Append(StringTable.GetString(1423652859))
                sb.Append(StringTable.GetString(1423652397))
                sb.Append(StringTable.GetString(1423652825))
                sb.Append(StringTable.GetString(1423652381))
                sb.Append(StringTable.GetString(1423652799))
                sb.Append(StringTable.GetString(1423652352) & id.ToString & StringTable.GetString(1423652753))
                Dim dr As IDataReader = wDAO.ExecuteReader(sb.ToString)
                If Not dr Is Nothing Then
                    If dr.Read Then
                        ' The result stays empty when no row comes back or the query fails.
                        res = dr(0).ToString
                    End If
                    dr.Close()
                End If
            Catch exc As Exception
                m_log.LogMessage(1, StringTable.GetString(1423652750), exc)
            Finally
                If Not wDAO Is Nothing Then
                    wDAO.Close()
                End If
            End Try
        End If
        Return res
    End Function

    Friend Function QueryPageById(ByVal gin As Integer, ByVal wDAO As Database) As IDataReader
        Dim sb As New StringBuilder
        sb.Append(StringTable.GetString(1423652859))
        sb.Append(StringTable.GetString(1423652338))
        sb.Append(StringTable.GetString(1423652825))
        sb.Append(StringTable.GetString(1423652321))
        sb.Append(StringTable.GetString(1423652799))
        ' The id is appended at the very end of the SQL text. ExportImages reads the image from
        ' column 0 of the returned reader and closes both the reader and the connection.
        sb.Append(StringTable.GetString(1423652309) & gin.ToString)
        Dim dwX As IDataReader = wDAO.ExecuteReader(sb.ToString)
        Return dwX
    End Function

    Private Function GetBitDepth(ByVal img As Image) As Integer
        ' Matches on the name of the pixel format and tries the checks in order, taking the first
        ' match, so a name containing several tested pieces gets the earlier depth. Unmatched
        ' formats count as 1 bit.
        Dim depth As Integer = 1
        If img.PixelFormat.ToString.Contains(StringTable.GetString(1423652293)) Then
            depth = 16
        ElseIf img.PixelFormat.ToString.Contains(StringTable.GetString(1423652273)) Then
            depth = 24
        ElseIf img.PixelFormat.ToString.Contains(StringTable.GetString(1423652269)) Then
            depth = 32
        ElseIf img.PixelFormat.ToString.Contains(StringTable.GetString(1423652249)) Then
            depth = 64
        ElseIf img.PixelFormat.ToString.Contains(StringTable.GetString(1423652245)) Then
            depth = 4
        ElseIf img.PixelFormat.ToString.Contains(StringTable.GetString(1423652224)) Then
            depth = 48
        ElseIf img.PixelFormat.ToString.Contains(StringTable.GetString(1423652220)) Then
            depth = 8
        End If
        Return depth
    End Function

    Private Function GetEncoderParameter(ByVal pf As Imaging.PixelFormat) As Imaging.EncoderParameter
        Dim ep As Imaging.EncoderParameter
        ' Shared by SaveRawData and the multipage frames, so each frame's compression follows its
        ' own pixel format. Only indexed 1-bit gets the first choice.
        If pf = Imaging.PixelFormat.Format1bppIndexed Then
            ep = New Imaging.EncoderParameter(Imaging.Encoder.Compression, Convert.ToInt64(4)) ' value 4 == CompressionCCITT4
        Else
            ep = New Imaging.EncoderParameter(Imaging.Encoder.Compression, Convert.ToInt64(2)) ' value 2 == CompressionLZW
        End If
        Return ep
    End Function
End Class
