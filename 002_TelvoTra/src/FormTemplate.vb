' Holds a form template made of page images, rectangular zones, validation rules on those zones,
' descriptive text and flags, and stores it as one binary file. SaveTemplate turns the settings
' into an XML string and parses it as a check. WriteToFile and WriteToStream then write that
' string, a 16-bit page count and each page as a length-prefixed PNG, through GZip when
' useCompression is set. LoadTemplate reverses the path: Reset, ReadFromFile and ReadFromStream,
' then XPath lookups that rebuild pages, zones and rules. Rules name their zone by id in the file,
' so zones must be parsed before rules.
Imports System.Drawing
Imports System.Xml

Friend NotInheritable Class FormTemplate

    ''' <summary>
    ''' Page order matters: the element at list index i is written as page number i + 1 in the XML.
    ''' </summary>
    Private pages As List(Of TemplatePage)
    Private templateName As String
    Private templateDescription As String
    Private header As String
    Private footer As String
    Private author As String
    ''' <summary>
    ''' Five slots, indexes 0 to 4; Reset replaces the array with five empty strings.
    ''' </summary>
    Private fieldNames(4) As String
    Private category As String
    Private subject As String
    Private keywords As String
    Private owner As String
    ''' <summary>
    ''' Persisted in the XML properties block and restored on load; only Reset clears it.
    ''' </summary>
    Private changed As Boolean
    Private isProtected As Boolean
    Private hidden As Boolean
    Private isReadOnly As Boolean
    Private enabled As Boolean
    ''' <summary>
    ''' Loaded from an attribute of the general-info node; Reset does not change it.
    ''' </summary>
    Private revision As Integer
    Private rules As New List(Of ValidationRule)
    ''' <summary>
    ''' Keyed by the generated name from NextZoneName, not by the zone id, so two zones with the
    ''' same id can coexist here.
    ''' </summary>
    Private zones As New Dictionary(Of String, Zone)
    ''' <summary>
    ''' Read by both WriteToFile and ReadFromFile, so a file can only be read back with the setting
    ''' it was written with.
    ''' </summary>
    Private useCompression As Boolean = True
    ''' <summary>
    ''' Starts True so a new or reset template can be saved. LoadTemplate sets it to its readPics
    ''' argument, and SaveTemplate refuses to run while it is False.
    ''' </summary>
    Private picturesLoaded As Boolean = True
    ''' <summary>
    ''' The page list must exist before Reset, because Reset walks and clears it.
    ''' </summary>
    Public Sub New()
        pages = New List(Of TemplatePage)
        Reset()
    End Sub
    ''' <summary>
    ''' Throws ArgumentException when LoadTemplate returns False, for example when the file does not
    ''' exist or its content fails to parse.
    ''' </summary>
    Public Sub New(ByVal fileName As String, ByVal readContent As Boolean)
        MyClass.New()
        If (Not (MyClass.LoadTemplate(fileName, readContent))) Then Throw New ArgumentException(String.Format(StringResources.DecodeString(1342516941), fileName))
    End Sub
    ''' <summary>
    ''' The Static counter is shared by every FormTemplate and is never reset, so names stay unique
    ''' across templates in the process. The first call returns the decoded prefix followed by 1,
    ''' the next by 2, and so on.
    ''' </summary>
    Public Shared Function NextZoneName() As String
        Static zoneCounter As Integer
        zoneCounter += 1
        Return StringResources.DecodeString(1342509861) & zoneCounter
    End Function
    ''' <summary>
    ''' Values without a case fall back to Enum.ToString. An undefined value such as 5 yields the
    ''' text "5".
    ''' </summary>
    Public Shared Function RegionTypeName(ByVal value As RegionType) As String
        Select Case value
            Case RegionType.RegionTypeText : Return StringResources.DecodeString(1342509871)
            Case RegionType.RegionTypeNumericText : Return StringResources.DecodeString(1342509850)
            Case RegionType.RegionTypeBarcode : Return StringResources.DecodeString(1342509839)
        End Select
        Return value.ToString()
    End Function
    ''' <summary>
    ''' BarcodeTypeNothing has no case here, so it returns its member name through value.ToString().
    ''' </summary>
    Public Shared Function BarcodeTypeName(ByVal value As BarcodeType) As String
        Select Case value
            Case BarcodeType.BarcodeTypeCodabar : Return StringResources.DecodeString(1342510077)
            Case BarcodeType.BarcodeTypeCode128 : Return StringResources.DecodeString(1342510059)
            Case BarcodeType.BarcodeTypeCode39 : Return StringResources.DecodeString(1342510042)
            Case BarcodeType.BarcodeTypeCode25 : Return StringResources.DecodeString(1342510024)
            Case BarcodeType.BarcodeTypeEAN13 : Return StringResources.DecodeString(1342510006)
            Case BarcodeType.BarcodeTypeEAN8 : Return StringResources.DecodeString(1342509987)
            Case BarcodeType.BarcodeTypeCode25ni : Return StringResources.DecodeString(1342509999)
            Case BarcodeType.BarcodeTypePatchCodes : Return StringResources.DecodeString(1342509965)
            Case BarcodeType.BarcodeTypeUPCA : Return StringResources.DecodeString(1342510205)
            Case BarcodeType.BarcodeTypeUPCE : Return StringResources.DecodeString(1342510185)
            Case BarcodeType.BarcodeTypePDF417 : Return StringResources.DecodeString(1342510165)
        End Select
        Return value.ToString()
    End Function
    ''' <summary>
    ''' Same pattern as the other name helpers: a decoded display text for known members and
    ''' ToString for anything else.
    ''' </summary>
    Public Shared Function CompareTypeName(ByVal value As CompareType) As String
        Select Case value
            Case CompareType.CompareTypeEquals : Return StringResources.DecodeString(1342510147)
            Case CompareType.CompareTypeContains : Return StringResources.DecodeString(1342510135)
            Case CompareType.CompareTypeEndsWith : Return StringResources.DecodeString(1342510115)
            Case CompareType.CompareTypeHasLength : Return StringResources.DecodeString(1342510101)
            Case CompareType.CompareTypeIsNumeric : Return StringResources.DecodeString(1342510322)
            Case CompareType.CompareTypeStartsWith : Return StringResources.DecodeString(1342510308)
        End Select
        Return value.ToString()
    End Function
    Public Function GetTemplateName() As String
        Return templateName
    End Function
    Public Sub SetTemplateName(ByVal value As String)
        templateName = value
    End Sub
    Public Function GetReadOnly() As Boolean
        Return isReadOnly
    End Function
    Public Sub SetReadOnly(ByVal value As Boolean)
        isReadOnly = value
    End Sub
    Public Function GetProtected() As Boolean
        Return isProtected
    End Function
    Public Sub SetProtected(ByVal value As Boolean)
        isProtected = value
    End Sub
    Public Function GetHidden() As Boolean
        Return hidden
    End Function
    Public Sub SetHidden(ByVal value As Boolean)
        hidden = value
    End Sub
    Public Function GetEnabled() As Boolean
        Return enabled
    End Function
    Public Sub SetEnabled(ByVal value As Boolean)
        enabled = value
    End Sub
    Public Function GetChanged() As Boolean
        Return changed
    End Function
    Public Sub SetChanged(ByVal value As Boolean)
        changed = value
    End Sub
    Public Function GetPageCount() As Integer
        Return pages.Count
    End Function
    Public Function GetRevision() As Integer
        Return revision
    End Function
    Public Sub SetRevision(ByVal value As Integer)
        revision = value
    End Sub
    Public Function GetZoneCount() As Integer
        Return zones.Count
    End Function
    Public Function GetPages() As List(Of TemplatePage)
        Return pages
    End Function
    Public Function GetRules() As List(Of ValidationRule)
        Return rules
    End Function
    Public Function GetZones() As Dictionary(Of String, Zone)
        Return zones
    End Function
    Public Function GetHeader() As String
        Return header
    End Function
    Public Sub SetHeader(ByVal value As String)
        header = value
    End Sub
    Public Function GetFooter() As String
        Return footer
    End Function
    Public Sub SetFooter(ByVal value As String)
        footer = value
    End Sub
    Public Function GetAuthor() As String
        Return author
    End Function
    Public Sub SetAuthor(ByVal value As String)
        author = value
    End Sub
    ''' <summary>
    ''' The index must be 0 to 4; anything else raises IndexOutOfRangeException from the array
    ''' access.
    ''' </summary>
    Public Function GetFieldName(ByVal index As Integer) As String
        Return fieldNames(index)
    End Function
    Public Sub SetFieldName(ByVal index As Integer, ByVal value As String)
        fieldNames(index) = value
    End Sub
    Public Function GetCategory() As String
        Return category
    End Function
    Public Sub SetCategory(  ByVal   value As String)
        category = value
    End Sub
    Public Function GetSubject() As String
        Return subject
    End Function
    Public Sub SetSubject(  ByVal   value As String)
        subject = value
    End Sub
    Public Function GetKeywords() As String
        Return keywords
    End Function
    Public Sub SetKeywords(  ByVal   value As String)
        keywords = value
    End Sub
    Public Function GetOwner() As String
        Return owner
    End Function
    Public Sub SetOwner(  ByVal   value As String)
        owner = value
    End Sub
    ''' <summary>
    ''' Clears names, descriptive text, zones, rules and pages, and marks the template unchanged.
    ''' The protected, hidden, read-only and enabled flags and the revision are left as they were.
    ''' </summary>
    Public Sub Reset()
        picturesLoaded = True
        templateName = String.Empty
        header = String.Empty
        footer = String.Empty
        author = String.Empty
        fieldNames = New String() {String.Empty, String.Empty, String.Empty, String.Empty, String.Empty}
        category = String.Empty
        subject = String.Empty
        keywords = String.Empty
        owner = String.Empty
        zones.Clear()
        rules.Clear()
        ' Each page image is disposed before the list is cleared so its GDI+ resources are
        ' released. Placeholder pages with no image are skipped.
        For Each bitmap As TemplatePage In pages
            If (bitmap.GetImage() IsNot Nothing) Then bitmap.GetImage().Dispose()
        Next
        pages.Clear()
        changed = False
    End Sub
    ''' <summary>
    ''' Zones are matched by generated name, not by reference or id. Any exception while reading a
    ''' rule's zone is swallowed, and that rule counts as no match.
    ''' </summary>
    Public Function HasRuleForZone(ByVal template As Zone) As Boolean
        For Each cpt As ValidationRule In rules
            Try
                If cpt.GetZone().GetName().Equals(template.GetName()) Then Return True
            Catch ex As Exception
            End Try
        Next
        Return False
    End Function
    ''' <summary>
    ''' Linear scan over the zones that returns the first one with the id, or Nothing when none
    ''' matches. Rule loading relies on this to resolve zone references.
    ''' </summary>
    Public Function FindZoneById(ByVal searchId As Integer) As Zone
        For Each template As Zone In zones.Values
            If template.GetId() = searchId Then Return template
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Stream layout: the XML as a length-prefixed string, an Int16 page count, then for each page
    ''' an Int32 byte count followed by that many PNG bytes. ReadFromStream expects exactly this
    ''' order.
    ''' </summary>
    Private Function WriteToStream(ByVal stream As IO.Stream, ByVal xml As String) As Boolean
        ' Disposing the BinaryWriter also closes the stream passed in, which may be the GZip
        ' wrapper in WriteToFile.
        Using writer As New IO.BinaryWriter(stream)
            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342510293))
            Using memstream As New IO.MemoryStream
                ' BinaryWriter.Write(String) writes a 7-bit encoded length before the UTF-8 bytes,
                ' and BinaryReader.ReadString reads it back the same way.
                writer.Write(xml)
                writer.Flush()
                memstream.Close()
            End Using
            ' Convert.ToInt16 throws OverflowException when there are more than 32767 pages.
            ' ReadFromStream reads this field with ReadInt16.
            writer.Write(Convert.ToInt16(pages.Count))
            Dim tmpIdx As Integer = 0
            For Each bitmap As TemplatePage In pages
                Dim img As Drawing.Image = bitmap.GetImage()
                tmpIdx += 1
                AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342510281), tmpIdx)
                Using imgstream As New IO.MemoryStream
                    ' Every page must have an image here. Pages are re-encoded as PNG whatever
                    ' format they were loaded from.
                    img.Save(imgstream, Drawing.Imaging.ImageFormat.Png)
                    ' The size goes before the bytes so the reader knows how many bytes belong to
                    ' this page before the next length field.
                    writer.Write(Convert.ToInt32(imgstream.Length))
                    AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342510249), tmpIdx, Convert.ToInt32(imgstream.Length))
                    writer.Write(imgstream.ToArray())
                    writer.Flush()
                    imgstream.Close()
                End Using
            Next
            writer.Close()
        End Using
        Return True
    End Function
    ''' <summary>
    ''' Returns the WriteToStream result. Exceptions from opening or writing the file propagate to
    ''' the caller of SaveTemplate.
    ''' </summary>
    Private Function WriteToFile(ByVal fileName As String, ByVal xml As String) As Boolean
        Dim retVal As Boolean = False
        Dim compressed As Boolean = useCompression
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342510220), Convert.ToInt32(compressed))
        ' FileMode.Create truncates an existing file, so a failure during the write leaves a
        ' partial file.
        Using fileStream As New IO.FileStream(fileName, IO.FileMode.Create)
            If (compressed) Then
                ' The GZip stream must be disposed before fileStream so its final compressed block
                ' is flushed into the file.
                Using compressStream As New IO.Compression.GZipStream(fileStream, IO.Compression.CompressionMode.Compress)
                    retVal = WriteToStream(compressStream, xml)
                End Using
            Else
                retVal = WriteToStream(fileStream, xml)
            End If
            fileStream.Close()
        End Using
        Return retVal
    End Function
    ''' <summary>
    ''' Logs, checks picturesLoaded, builds the XML, then hands the text to WriteToFile. The stored
    ''' template name comes from templateName, but LoadTemplate later takes the name from the file
    ''' name instead.
    ''' </summary>
    Public Function SaveTemplate(ByVal fileName As String) As Boolean
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342510438))
        ' After a load with readPics False, pages hold only sizes. WriteToStream would fail saving
        ' their missing images, so saving is refused first.
        If Not picturesLoaded Then Throw New ApplicationException(StringResources.DecodeString(1342510431))

        ' Build XML document
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342510377))
        Dim retVal As Boolean = False
        Dim xml As New XmlDocument
        ' The document is assembled as text from decoded format strings. The pieces must nest
        ' correctly, or the LoadXml check below throws.
        Dim sb As New System.Text.StringBuilder(StringResources.DecodeString(1342510367))
        sb.AppendFormat(StringResources.DecodeString(1342510572), templateName, StringResources.DecodeString(1342509510))
        sb.AppendFormat(StringResources.DecodeString(1342510518), GetPageCount(), GetRevision())
        ' One-based page numbers in the XML map to zero-based list indexes. Page 1 is pages(0).
        For imgIndex As Integer = 1 To pages.Count
            sb.AppendFormat(StringResources.DecodeString(1342510495), imgIndex)
            sb.AppendFormat(StringResources.DecodeString(1342510713), pages(imgIndex - 1).GetSize().Width)
            sb.AppendFormat(StringResources.DecodeString(1342510674), pages(imgIndex - 1).GetSize().Height)
            sb.Append(StringResources.DecodeString(1342510669))
        Next
        sb.Append(StringResources.DecodeString(1342510651))
        sb.Append(StringResources.DecodeString(1342510634))
        ' Zones are written in dictionary enumeration order. Only id, page number, types, location
        ' and size are stored; the generated names are not.
        For Each template As Zone In zones.Values
            sb.AppendFormat(StringResources.DecodeString(1342510618), template.GetId())
            sb.AppendFormat(StringResources.DecodeString(1342510837), template.GetPageNumber())
            sb.AppendFormat(StringResources.DecodeString(1342510828), Convert.ToInt32(template.GetRegionType()))
            sb.AppendFormat(StringResources.DecodeString(1342510787), Convert.ToInt32(template.GetBarcodeType()))
            sb.Append(StringResources.DecodeString(1342510760))
            sb.AppendFormat(StringResources.DecodeString(1342510743), template.GetLocation().X)
            sb.AppendFormat(StringResources.DecodeString(1342510734), template.GetLocation().Y)
            sb.AppendFormat(StringResources.DecodeString(1342510713), template.GetSize().Width)
            sb.AppendFormat(StringResources.DecodeString(1342510674), template.GetSize().Height)
            sb.Append(StringResources.DecodeString(1342510947))
            sb.Append(StringResources.DecodeString(1342510931))
        Next
        sb.Append(StringResources.DecodeString(1342510915))
        sb.Append(StringResources.DecodeString(1342510900))
        ' A rule is saved with its zone's id, which FindZoneById resolves on load. The zone must
        ' be set here, because GetZone().GetId() is called unguarded.
        For Each cpt As ValidationRule In rules
            sb.Append(StringResources.DecodeString(1342510885))
            sb.AppendFormat(StringResources.DecodeString(1342510869), cpt.GetZone().GetId())
            sb.AppendFormat(StringResources.DecodeString(1342511098), Convert.ToInt32(cpt.GetCompareType()))
            sb.AppendFormat(StringResources.DecodeString(1342511071), cpt.GetCheckValue())
            sb.AppendFormat(StringResources.DecodeString(1342511038), cpt.GetAreaCode())
            ' Convert.ToInt32 of a Boolean writes 1 for True and 0 for False.
            sb.AppendFormat(StringResources.DecodeString(1342511005), Convert.ToInt32(cpt.GetAcceptInverted()))
            sb.Append(StringResources.DecodeString(1342515306))
        Next
        sb.Append(StringResources.DecodeString(1342515291))
        sb.Append(StringResources.DecodeString(1342515277))
        ' XmlConvert.EncodeName escapes characters that are not valid in XML names. For example,
        ' "Page Header" becomes "Page_x0020_Header"; LoadTemplate reverses this with DecodeName.
        sb.AppendFormat(StringResources.DecodeString(1342515262), XmlConvert.EncodeName(GetHeader()))
        sb.AppendFormat(StringResources.DecodeString(1342515221), XmlConvert.EncodeName(GetFooter()))
        sb.AppendFormat(StringResources.DecodeString(1342515212), XmlConvert.EncodeName(GetFieldName(0)))
        sb.AppendFormat(StringResources.DecodeString(1342515429), XmlConvert.EncodeName(GetFieldName(1)))
        sb.AppendFormat(StringResources.DecodeString(1342515422), XmlConvert.EncodeName(GetFieldName(2)))
        sb.AppendFormat(StringResources.DecodeString(1342515383), XmlConvert.EncodeName(GetFieldName(3)))
        sb.AppendFormat(StringResources.DecodeString(1342515344), XmlConvert.EncodeName(GetFieldName(4)))
        sb.AppendFormat(StringResources.DecodeString(1342515337), XmlConvert.EncodeName(GetCategory()))
        sb.AppendFormat(StringResources.DecodeString(1342515558), XmlConvert.EncodeName(GetSubject()))
        sb.Append(StringResources.DecodeString(1342515549))
        sb.Append(StringResources.DecodeString(1342515535))
        ' Booleans are formatted as "True" or "False", which Convert.ToBoolean parses back on
        ' load.
        sb.AppendFormat(StringResources.DecodeString(1342515519), GetProtected())
        sb.AppendFormat(StringResources.DecodeString(1342515458), GetHidden())
        sb.AppendFormat(StringResources.DecodeString(1342515709), GetReadOnly())
        sb.AppendFormat(StringResources.DecodeString(1342515666), GetChanged())
        sb.AppendFormat(StringResources.DecodeString(1342515637), GetEnabled())
        sb.Append(StringResources.DecodeString(1342515606))
        sb.Append(StringResources.DecodeString(1342515591))

        ' Parsing before writing means malformed XML throws XmlException before the target file is
        ' opened, so an existing file is not truncated in that case.
        xml.LoadXml(sb.ToString())
        retVal = WriteToFile(fileName, xml.OuterXml)
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342515833))
        Return retVal
    End Function
    ''' <summary>
    ''' Always fills xml. Images are decoded and appended to pages only when readPics is True;
    ''' otherwise reading stops after the XML.
    ''' </summary>
    Private Function ReadFromStream(ByVal stream As IO.Stream, ByRef xml As String, ByVal readPics As Boolean) As Boolean
        Using reader As New IO.BinaryReader(stream)
            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342515821))
            xml = reader.ReadString()
            If readPics Then
                ' A zero or negative count skips the loop, so no pages are added.
                Dim length As Integer = reader.ReadInt16()
                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342515786), length)
                For picIdx As Integer = 0 To length - 1
                    Dim bytes As Integer = reader.ReadInt32()
                    AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342515736), picIdx + 1, bytes)
                    ' A negative byte count ends the read with InvalidDataException, which
                    ' LoadTemplate catches; it then resets the template and returns False.
                    If (bytes < 0) Then Throw New IO.InvalidDataException()
                    ' An 81920-byte buffer, so each image is copied in chunks of at most that size
                    ' instead of being read in one call.
                    Dim buffer(81919) As Byte
                    Dim imgstream As New IO.MemoryStream
                    Dim readBytes As Integer = 0
                    Do While readBytes < bytes
                        ' Read may return fewer bytes than asked, especially through GZip, so the
                        ' loop continues until the declared size is reached or the stream ends.
                        Dim count As Integer = reader.Read(buffer, 0, Math.Min(buffer.Length, bytes - readBytes))
                        If (count <= 0) Then Exit Do
                        imgstream.Write(buffer, 0, count)
                        readBytes += count
                    Loop
                    ' A short read is only logged. The bytes that did arrive are still passed to
                    ' the image decoder below.
                    If (readBytes <> bytes) Then AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342515943), picIdx, readBytes, bytes)
                    Try
                        ' Rewinds the stream so Image.FromStream starts at the first PNG byte.
                        imgstream.Position = 0
                        ' The memory stream is left open because GDI+ images created by
                        ' Image.FromStream need their source stream for as long as the image
                        ' lives.
                        Dim img As Drawing.Image = Drawing.Image.FromStream(imgstream)
                        pages.Add(New TemplatePage(img))
                    Catch ex As Exception
                        ' An image that fails to decode is logged and skipped. The page list can
                        ' then be shorter than the stored count, which shifts later page numbers.
                        AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342515864), ex.ToString)
                    End Try
                Next
            End If
            reader.Close()
        End Using
        Return True
    End Function
    ''' <summary>
    ''' Mirrors WriteToFile: it picks GZip decompression from the same flag and returns
    ''' ReadFromStream's result.
    ''' </summary>
    Private Function ReadFromFile(ByVal fileName As String, ByRef xml As String, ByVal readBitmaps As Boolean) As Boolean
        Dim retVal As Boolean = False
        Dim compressed As Boolean = useCompression
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342510220), Convert.ToInt32(compressed))
        ' FileMode.Open throws FileNotFoundException when the file is missing. LoadTemplate checks
        ' existence first, and its catch handles the race.
        Using fileStream As New IO.FileStream(fileName, IO.FileMode.Open)
            If (compressed) Then
                Using compressStream As New IO.Compression.GZipStream(fileStream, IO.Compression.CompressionMode.Decompress)
                    retVal = ReadFromStream(compressStream, xml, readBitmaps)
                End Using
            Else
                retVal = ReadFromStream(fileStream, xml, readBitmaps)
            End If
            fileStream.Close()
        End Using
        Return retVal
    End Function
    ''' <summary>
    ''' Returns True once the file has been read and its fields applied, and False when the file is
    ''' missing or any step throws. On failure the template is reset first.
    ''' </summary>
    Public Function LoadTemplate(ByVal fileName As String, ByVal readPics As Boolean) As Boolean
        AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342516086), fileName)
        ' Clearing first means a failed load never leaves pieces of the previous template mixed
        ' with the new one.
        Reset()

        ' read and  parse file
        If (IO.File.Exists(fileName)) Then
            Try
                Dim xmlDoc As String = String.Empty
                Dim xml As New XmlDocument
                ' With no resolver, the parser does not fetch external DTDs or entities named in
                ' the file.
                xml.XmlResolver = Nothing
                If (ReadFromFile(fileName, xmlDoc, readPics)) Then
                    ' Recorded only after a successful read. With readPics False this blocks
                    ' SaveTemplate until a full load or Reset.
                    picturesLoaded = readPics
                    Try
                        xml.LoadXml(xmlDoc)
                    Catch ex As Exception
                        AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342509689), ex.ToString)
                        ' XML that does not parse is logged, the partial state is cleared and the
                        ' method returns False.
                        Reset()
                        Return False
                    End Try
                End If

                ' read parsed data
                Dim templateTemplate As XmlNode = xml.SelectSingleNode(StringResources.DecodeString(1342516054))
                ' When the root node is missing, only a message is logged. Execution falls through
                ' to set the name and return True, giving an empty template.
                If (templateTemplate Is Nothing) Then
                    AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342516039))
                Else
                    AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342516006))
                    Dim generalInfos As XmlNode = templateTemplate.SelectSingleNode(StringResources.DecodeString(1342515979))
                    revision = Convert.ToInt32(generalInfos.Attributes(StringResources.DecodeString(1342516215)).Value)
                    ' Without pictures, the page sizes written by SaveTemplate are used to build
                    ' placeholder pages. Each has a size but no image, OCR content or selections.
                    If Not readPics Then                'if there should be no Pictures then create a fake Bitmap-list
                        Dim imgIdx As Integer = 1
                        Dim imgCount As Integer = Convert.ToInt32(generalInfos.Attributes(StringResources.DecodeString(1342516198)).Value)
                        Dim imgSize As Size
                        ' Each child of the general-info node is taken as one page entry, in
                        ' order. imgSize is reused across iterations and filled completely each
                        ' time.
                        For Each child As XmlNode In generalInfos.ChildNodes
                            AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342516178), imgIdx)
                            imgSize.Width = Convert.ToInt32(child.SelectSingleNode(StringResources.DecodeString(1342516133)).InnerText)
                            imgSize.Height = Convert.ToInt32(child.SelectSingleNode(StringResources.DecodeString(1342516113)).InnerText)
                            imgIdx += 1
                            pages.Add(New TemplatePage(imgSize, Nothing, Nothing))
                        Next
                    End If

                    ' Templates
                    AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342516126))
                    ' Each child of the zones node becomes one Zone, keyed by a freshly generated
                    ' name because the file stores no name.
                    For Each templateNode As XmlNode In templateTemplate.SelectSingleNode(StringResources.DecodeString(1342516343)).ChildNodes
                        Dim template As New Zone
                        template.SetName(NextZoneName())
                        Try
                            template.SetId(Convert.ToInt32(templateNode.Attributes(StringResources.DecodeString(1342512942)).Value))
                            template.SetPageNumber(Convert.ToInt32(templateNode.SelectSingleNode(StringResources.DecodeString(1342516325)).InnerText))
                            template.SetRegionType(CType(Convert.ToInt32(templateNode.SelectSingleNode(StringResources.DecodeString(1342516304)).InnerText), RegionType))
                            template.SetBarcodeType(CType(Convert.ToInt32(templateNode.SelectSingleNode(StringResources.DecodeString(1342516315)).InnerText), BarcodeType))
                            template.SetLocation(New PointF(Convert.ToSingle(templateNode.SelectSingleNode(StringResources.DecodeString(1342516301)).InnerText), Convert.ToSingle(templateNode.SelectSingleNode(StringResources.DecodeString(1342516287)).InnerText)))
                            template.SetSize(New SizeF(Convert.ToSingle(templateNode.SelectSingleNode(StringResources.DecodeString(1342516240)).InnerText), Convert.ToSingle(templateNode.SelectSingleNode(StringResources.DecodeString(1342516227)).InnerText)))
                        Catch ex As Exception
                            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342516471), zones.Count, ex.ToString())
                        End Try
                        zones.Add(template.GetName(), template)
                    Next
                    AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342516418), zones.Count)

                    ' Conditions
                    AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342516409))
                    ' Rules are read after all zones exist, so FindZoneById can resolve each
                    ' stored zone id.
                    For Each conditionNode As XmlNode In templateTemplate.SelectSingleNode(StringResources.DecodeString(1342516371)).ChildNodes
                        Dim condition As New ValidationRule
                        Try
                            'Template
                            condition.SetZone(FindZoneById(Convert.ToInt32(conditionNode.SelectSingleNode(StringResources.DecodeString(1342516354)).InnerText)))
                            If (condition.GetZone() Is Nothing) Then
                                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342516596), conditionNode.SelectSingleNode(StringResources.DecodeString(1342516354)).InnerText)
                            End If
                            'Operator
                            condition.SetCompareType(CType(Convert.ToInt32(conditionNode.SelectSingleNode(StringResources.DecodeString(1342513046)).InnerText), CompareType))
                            'CheckValue
                            condition.SetCheckValue(conditionNode.SelectSingleNode(StringResources.DecodeString(1342513032)).InnerText)
                            'AreaCode
                            condition.SetAreaCode(Convert.ToInt32(conditionNode.SelectSingleNode(StringResources.DecodeString(1342516552)).InnerText))
                            'AcceptInverted
                            condition.SetAcceptInverted(Not conditionNode.SelectSingleNode(StringResources.DecodeString(1342516535)).InnerText.Equals(StringResources.DecodeString(1342543254)))
                        Catch ex As Exception
                            ' Like zones, a rule that fails part-way is kept with the values
                            ' parsed so far and defaults for the rest.
                            AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342516525), rules.Count, ex.ToString())
                        End Try
                        rules.Add(condition)
                    Next
                    AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342516729), zones.Count)

                    ' other general infos
                    AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342516689))
                    SetHeader(XmlConvert.DecodeName(templateTemplate.SelectSingleNode(StringResources.DecodeString(1342513129)).InnerText))
                    SetFooter(XmlConvert.DecodeName(templateTemplate.SelectSingleNode(StringResources.DecodeString(1342513117)).InnerText))
                    ' Field-name nodes are looked up by a decoded prefix plus a suffix of 1 to 5,
                    ' which fill slots 0 to 4.
                    For i As Integer = 0 To 5 - 1
                        SetFieldName(i, XmlConvert.DecodeName(templateTemplate.SelectSingleNode(StringResources.DecodeString(1342516683) & (i + 1)).InnerText))
                    Next
                    SetCategory(XmlConvert.DecodeName(templateTemplate.SelectSingleNode(StringResources.DecodeString(1342516671)).InnerText))
                    SetSubject(XmlConvert.DecodeName(templateTemplate.SelectSingleNode(StringResources.DecodeString(1342516630)).InnerText))

                    ' within Properties
                    AppLogger.Logger.LogMessage(2, StringResources.DecodeString(1342516618))
                    ' Convert.ToBoolean accepts "True" and "False", case-insensitive. Any other
                    ' text throws, which resets the whole load through the outer catch.
                    SetProtected(Convert.ToBoolean(templateTemplate.SelectSingleNode(StringResources.DecodeString(1342516835)).InnerText))
                    SetHidden(Convert.ToBoolean(templateTemplate.SelectSingleNode(StringResources.DecodeString(1342516828)).InnerText))
                    SetReadOnly(Convert.ToBoolean(templateTemplate.SelectSingleNode(StringResources.DecodeString(1342516785)).InnerText))
                    SetChanged(Convert.ToBoolean(templateTemplate.SelectSingleNode(StringResources.DecodeString(1342516771)).InnerText))
                    SetEnabled(Convert.ToBoolean(templateTemplate.SelectSingleNode(StringResources.DecodeString(1342516764)).InnerText))
                End If
                ' The template name always comes from the file path, not from the XML. For
                ' "forms/Invoice.tpl" it becomes "Invoice".
                SetTemplateName(IO.Path.GetFileNameWithoutExtension(fileName))
                Return True
            Catch ex As Exception
                AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342516980), ex.ToString)
                Reset()
                Return False
            End Try
        End If

        ' Reached only when the file does not exist, since every path inside the existence check
        ' returns.
        AppLogger.Logger.LogMessage(1, StringResources.DecodeString(1342516951))
        Return False
    End Function

#Region "Enumeration"
    ''' <summary>
    ''' Each member is a distinct power of two. Values are saved as integers through
    ''' Convert.ToInt32, so renumbering a member changes what existing files mean.
    ''' </summary>
    Public Enum BarcodeType
        BarcodeTypeNothing = 0
        BarcodeTypeCodabar = 1
        BarcodeTypeCode128 = 2
        BarcodeTypeCode25 = 4
        BarcodeTypeCode25ni = 8
        BarcodeTypeCode39 = 16
        BarcodeTypeEAN13 = 32
        BarcodeTypeEAN8 = 64
        BarcodeTypePatchCodes = 128
        BarcodeTypePDF417 = 256
        BarcodeTypeUPCA = 512
        BarcodeTypeUPCE = 1024
    End Enum
#End Region

#Region "Classes"
    Partial Public NotInheritable Class ValidationRule
        ''' <summary>
        ''' Holds the Zone object itself. Saving and ToString dereference it without checking for
        ''' Nothing.
        ''' </summary>
        Private ruleZone As Zone
        Private ruleCompareType As CompareType
        Private checkValue As Object
        Private areaCode As Integer
        Private acceptInverted As Boolean
        ''' <summary>
        ''' Defaults for a new rule: no zone, Contains comparison, empty check value, area code 100,
        ''' not inverted.
        ''' </summary>
        Public Sub New()
            SetZone(Nothing)
            SetCompareType(CompareType.CompareTypeContains)
            SetCheckValue(String.Empty)
            SetAreaCode(100)
            SetAcceptInverted(False)
        End Sub
        ''' <summary>
        ''' Picks a display format by comparison type. HasLength shows the check value as an
        ''' integer, IsNumeric omits it, and the four text comparisons show it unchanged.
        ''' </summary>
        Public Overrides Function ToString() As String
            Select Case GetCompareType()
                Case CompareType.CompareTypeHasLength
                    Dim tmpValue  As  Integer
                    ' A length check value that does not parse as an integer, such as "ab", falls
                    ' back to the same decoded text used for unknown comparison types.
                    If (Integer.TryParse(GetCheckValue().ToString(), tmpValue)) Then
                        Return String.Format(StringResources.DecodeString(1342509729), GetZone().ToString(), CompareTypeName(GetCompareType()), tmpValue, GetAreaCode())
                    Else
                        Return StringResources.DecodeString(1342509701)
                    End If
                Case CompareType.CompareTypeIsNumeric
                    Return String.Format(StringResources.DecodeString(1342509951), GetZone().ToString(), CompareTypeName(GetCompareType()), GetAreaCode())
                Case CompareType.CompareTypeEquals, CompareType.CompareTypeContains, CompareType.CompareTypeStartsWith, CompareType.CompareTypeEndsWith
                    Return String.Format(StringResources.DecodeString(1342509919), GetZone().ToString(), CompareTypeName(GetCompareType()), GetCheckValue(), GetAreaCode())
                Case Else
                    Return StringResources.DecodeString(1342509701)
            End Select
        End Function
    End Class
    Partial Public NotInheritable Class Zone
        ''' <summary>
        ''' The generated name is the key in FormTemplate's zone dictionary. The id is what the file
        ''' stores and what rules refer to.
        ''' </summary>
        Private zoneName As String
        Private zoneRegionType As RegionType
        Private zoneBarcodeType As BarcodeType
        Private zoneId As Integer
        Private caption As String
        Private content As String
        Private pageNumber As Integer
        Private zoneLocation As PointF
        Private zoneSize As SizeF
        ''' <summary>
        ''' Shows a decoded prefix followed by the id, so zones with the same id display the same
        ''' text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return StringResources.DecodeString(1342509748) & GetId()
        End Function
    End Class
    Partial Public NotInheritable Class TemplatePage
        ''' <summary>
        ''' pageSize is fixed at construction and is what SaveTemplate writes as the page size, even
        ''' for placeholder pages without an image.
        ''' </summary>
        Private pageSize As Size
        Private pageImage As Drawing.Image
        Private ocrContent As TelvoTra.FTR.OCRContent
        Private selections As PreparedSelection
        ''' <summary>
        ''' Builds a page with only a size. LoadTemplate uses it for placeholders when pictures are
        ''' not read.
        ''' </summary>
        Public Sub New(ByVal size As Size, ByVal ocrtext As TelvoTra.FTR.OCRContent, ByVal preparSelections As PreparedSelection)
            pageSize = size
            SetImage(Nothing)
            SetOcrContent(ocrtext)
            SetSelections(preparSelections)
        End Sub
        ''' <summary>
        ''' The image must not be Nothing, because its Size is read first. The page then holds a
        ''' reference to this image, and Reset disposes it.
        ''' </summary>
        Public Sub New(ByVal image As Drawing.Image, ByVal ocrtext As TelvoTra.FTR.OCRContent, ByVal preparSelections As PreparedSelection)
            pageSize = image.Size
            SetImage(image)
            SetOcrContent(ocrtext)
            SetSelections(preparSelections)
        End Sub
        Public Sub New(ByVal image As Drawing.Image)
            MyClass.New(image, Nothing, Nothing)
        End Sub
        ''' <summary>
        ''' Produces an empty placeholder with Size.Empty, meaning zero width and zero height.
        ''' </summary>
        Public Sub New()
            MyClass.New(Size.Empty, Nothing, Nothing)
        End Sub
    End Class
#End Region

#Region "Enumeration"
    ''' <summary>
    ''' Stored in files as integers, so the numbers must stay stable. The value 5 is not used.
    ''' </summary>
    Public Enum CompareType
        CompareTypeEquals = 1
        CompareTypeContains = 2
        CompareTypeStartsWith = 3
        CompareTypeEndsWith = 4
        CompareTypeIsNumeric = 6
        CompareTypeHasLength = 7
    End Enum
#End Region

#Region "Enumeration"
    ''' <summary>
    ''' Saved as integers through Convert.ToInt32 and cast back on load. A stored number without a
    ''' member still loads and displays as its digits.
    ''' </summary>
    Public Enum RegionType
        RegionTypeText = 1
        RegionTypeNumericText = 2
        RegionTypeBarcode = 3
    End Enum
#End Region
End Class
