' Holds a form template (pages, named regions, conditions on those regions, descriptive fields and
' flags) and saves and loads it as one binary file. SaveXml builds an XML description and checks
' that it parses. It then hands the XML to WriteBinaryFile, which optionally gzips a stream
' holding the XML string, a page count, and each page as length-prefixed PNG bytes. LoadTemplate
' reverses this through ReadBinaryFile and ReadBinaryData, rebuilds the regions, and then rebuilds
' the conditions, which find their region by index, so regions must be read first. Reset empties
' all shared state and disposes page images; it runs at construction, before every load and after
' a failed one.
Imports System.Xml
Imports System.Text

''' <summary>
''' Regions are kept in a dictionary keyed by a generated name, while conditions and the saved file
''' refer to a region by its index. The keys are never saved, so every load assigns new ones.
''' </summary>
Friend NotInheritable Class FormTemplate
	Private mPages As List(Of PageImage)
	Private mName As String
	Private mId As String
	Private mCategory As String
	Private mDescription As String
	''' <summary>
	''' Five free-text values at indices 0 to 4. Reset replaces the array with five empty strings,
	''' and both save and load always walk all five.
	''' </summary>
	Private mFieldValues As String() = New String(4) {}
	Private mSource As String
	Private mChecksum As String
	Private mSignature As String
	Private mFormat As String
	Private mIsLoaded As Boolean
	Private mUseGrayscale As Boolean
	Private mUseInvert As Boolean
	Private mAllowRotation As Boolean
	''' <summary>
	''' Only written to and read from the XML settings. Whether the file itself is gzipped is
	''' decided by mCompressFile instead.
	''' </summary>
	Private mCompressed As Boolean
	Private mRevision As Integer

	Private mConditions As List(Of RegionCondition)
	Private mRegions As Dictionary(Of String, Region)

	''' <summary>
	''' Read by both WriteBinaryFile and ReadBinaryFile, so a file is read back with the same gzip
	''' choice it was written with. Nothing here changes it, so files are gzipped.
	''' </summary>
	Private mCompressFile As Boolean = True
	''' <summary>
	''' False after a load that skipped the page images, and SaveXml refuses to run then, since it
	''' would write a file with no images. Reset sets it back to True.
	''' </summary>
	Private mContentLoaded As Boolean = True

	''' <summary>
	''' Shared by all instances, so names from NextName keep rising across templates and loads
	''' within one process.
	''' </summary>
	Private Shared mNameCounter As Integer

	Public Sub New()

		mConditions = New List(Of RegionCondition)
		mRegions = New Dictionary(Of String, Region)

		'Init the variables
		Me.mPages = New List(Of PageImage)

		' Reset clears mRegions, mConditions and mPages, so all three must be created before it is
		' called.
		Me.Reset()

	End Sub

	Public Sub New(ByVal fileName As String, ByVal readContent As Boolean)

		Me.New()


		' LoadTemplate returns False for a missing file or failed parse instead of throwing, so
		' the constructor turns that into an ArgumentException naming the file.
		If Me.LoadTemplate(fileName, readContent) = False Then
			Throw New ArgumentException(String.Format(StringTable.GetString(1423599451), fileName))
		End If


	End Sub


#Region "Class Variables Get/Set Methods"
	''' <summary>
	''' Returns the string-table prefix plus the incremented counter. After two earlier calls, the
	''' third call returns the prefix followed by 3.
	''' </summary>
	Public Shared Function NextName() As String
		mNameCounter += 1
		Return StringTable.GetString(1423602366) & CStr(mNameCounter)
	End Function

	''' <summary>
	''' Values without a case fall to Enum.ToString, which gives the member name, or the number for
	''' a value that is not defined.
	''' </summary>
	Public Shared Function RegionTypeName(ByVal e As RegionType) As String
		Select Case e
			Case RegionType.RegionTypeText : Return StringTable.GetString(1423602356)
			Case RegionType.RegionTypeNumericText : Return StringTable.GetString(1423602339)
			Case RegionType.RegionTypeBarcode : Return StringTable.GetString(1423602324)
			Case Else : Return e.ToString()
		End Select
	End Function

	''' <summary>
	''' BarcodeType values are powers of two. A combined value such as 3 has no case and no member,
	''' so ToString returns "3", and BarcodeTypeNothing returns its member name.
	''' </summary>
	Public Shared Function BarcodeTypeName(ByVal e As BarcodeType) As String
		Select Case e
			Case BarcodeType.BarcodeTypeCodabar : Return StringTable.GetString(1423602310)
			Case BarcodeType.BarcodeTypeCode128 : Return StringTable.GetString(1423602288)
			Case BarcodeType.BarcodeTypeCode39 : Return StringTable.GetString(1423602275)
			Case BarcodeType.BarcodeTypeCode25 : Return StringTable.GetString(1423602269)
			Case BarcodeType.BarcodeTypeEAN13 : Return StringTable.GetString(1423602255)
			Case BarcodeType.BarcodeTypeEAN8 : Return StringTable.GetString(1423602232)
			Case BarcodeType.BarcodeTypeCode25ni : Return StringTable.GetString(1423602228)
			Case BarcodeType.BarcodeTypePatchCodes : Return StringTable.GetString(1423602198)
			Case BarcodeType.BarcodeTypeUPCA : Return StringTable.GetString(1423602182)
			Case BarcodeType.BarcodeTypeUPCE : Return StringTable.GetString(1423602162)
			Case BarcodeType.BarcodeTypePDF417 : Return StringTable.GetString(1423602158)
			Case Else : Return e.ToString()
		End Select
	End Function


	Public Shared Function CompareTypeName(ByVal e As CompareType) As String
		Select Case e
			Case CompareType.CompareTypeEquals : Return StringTable.GetString(1423602136)
			Case CompareType.CompareTypeContains : Return StringTable.GetString(1423602124)
			Case CompareType.CompareTypeEndsWith : Return StringTable.GetString(1423602104)
			Case CompareType.CompareTypeHasLength : Return StringTable.GetString(1423602094)
			Case CompareType.CompareTypeIsNumeric : Return StringTable.GetString(1423602059)
			Case CompareType.CompareTypeStartsWith : Return StringTable.GetString(1423602041)
			Case Else : Return e.ToString()
		End Select
	End Function


	Public Function GetName() As String
		Return Me.mName
	End Function
	Public Sub SetName(ByVal e As String)
		Me.mName = e
	End Sub


	Public Function GetAllowRotation() As Boolean
		Return Me.mAllowRotation
	End Function
	Public Sub SetAllowRotation(ByVal e As Boolean)
		Me.mAllowRotation = e
	End Sub


	Public Function GetUseGrayscale() As Boolean
		Return Me.mUseGrayscale
	End Function


	Public Sub SetUseGrayscale(ByVal e As Boolean)
		Me.mUseGrayscale = e
	End Sub

	Public Function GetUseInvert() As Boolean
		Return Me.mUseInvert
	End Function


	Public Sub SetUseInvert(ByVal e As Boolean)
		Me.mUseInvert = e
	End Sub

	Public Function GetCompressed() As Boolean
		Return Me.mCompressed
	End Function


	Public Sub SetCompressed(ByVal e As Boolean)
		Me.mCompressed = e
	End Sub

	Public Function GetIsLoaded() As Boolean
		Return Me.mIsLoaded
	End Function


	Public Sub SetIsLoaded(ByVal e As Boolean)
		Me.mIsLoaded = e
	End Sub


	Public Function GetPageCount() As Integer
		Return Me.mPages.Count
	End Function
	Public Function GetRevision() As Integer
		Return Me.mRevision
	End Function
	Public Sub SetRevision(ByVal e As Integer)
		Me.mRevision = e
	End Sub
	Public Function GetRegionCount() As Integer
		Return Me.mRegions.Count
	End Function
	''' <summary>
	''' Returns the stored list itself, so changes by callers change the template, and Reset later
	''' disposes any images added to it.
	''' </summary>
	Public Function GetPages() As List(Of PageImage)
		Return Me.mPages
	End Function
	Public Function GetConditions() As List(Of RegionCondition)
		Return Me.mConditions
	End Function
	Public Function GetRegions() As Dictionary(Of String, Region)
		Return Me.mRegions
	End Function

	Public Function GetId() As String
		Return Me.mId
	End Function


	Public Sub SetId(ByVal e As String)
		Me.mId = e
	End Sub


	Public Function GetCategory() As String
		Return Me.mCategory
	End Function


	Public Sub SetCategory(ByVal e As String)
		Me.mCategory = e
	End Sub

	Public Function GetDescription() As String
		Return Me.mDescription
	End Function


	Public Sub SetDescription(ByVal e As String)
		Me.mDescription = e
	End Sub

	''' <summary>
	''' Index must be 0 to 4; any other value raises IndexOutOfRangeException.
	''' </summary>
	Public Function GetFieldValue(ByVal index As Integer) As String
		Return mFieldValues(index)
	End Function
	Public Sub SetFieldValue(ByVal index As Integer, ByVal e As String)
		mFieldValues(index) = e
	End Sub

	Public Function GetSource() As String
		Return Me.mSource
	End Function

	Public Sub SetSource(ByVal e As String)
		Me.mSource = e
	End Sub

	Public Function GetChecksum() As String
		Return Me.mChecksum
	End Function
	Public Sub SetChecksum(ByVal e As String)
		Me.mChecksum = e
	End Sub


	Public Function GetSignature() As String
		Return Me.mSignature
	End Function
	Public Sub SetSignature(ByVal e As String)
		Me.mSignature = e
	End Sub


	Public Function GetFormat() As String
		Return Me.mFormat
	End Function
	Public Sub SetFormat(ByVal e As String)
		Me.mFormat = e
	End Sub

#End Region


	Public Sub Reset()
		' Set back to True so an empty template counts as saveable again.
		Me.mContentLoaded = True
		Me.mName = String.Empty
		Me.mId = String.Empty
		Me.mCategory = String.Empty
		Me.mDescription = String.Empty
		Me.mFieldValues = New String() {String.Empty, String.Empty, String.Empty, String.Empty, String.Empty}
		Me.mSource = String.Empty
		Me.mChecksum = String.Empty
		Me.mSignature = String.Empty
		Me.mFormat = String.Empty

		Me.mRegions.Clear()

		Me.mConditions.Clear()

		' dispose all images
		For Each doc As PageImage In Me.mPages
			If doc.GetImage() IsNot Nothing Then
				doc.GetImage().Dispose()
			End If
		Next
		Me.mPages.Clear()

		Me.mIsLoaded = False
	End Sub

	''' <summary>
	''' Answers whether any condition points at a region with the same name as rd. A condition whose
	''' region is Nothing throws inside the loop, and that throw is caught and counted as no match.
	''' </summary>
	Public Function ContainsRegion(ByVal rd As Region) As Boolean

		For Each sard As RegionCondition In Me.mConditions

			Try
				If sard.GetRegion().GetRegionName().Equals(rd.GetRegionName()) Then
					Return True
				End If
			Catch ex As Exception
			End Try

		Next
		Return False
	End Function


	''' <summary>
	''' Linear search over the region values. Returns the first region with that index in dictionary
	''' order, or Nothing, which LoadTemplate relies on when a saved index is -1 or unknown.
	''' </summary>
	Public Function FindRegion(ByVal index As Integer) As Region

		For Each rd As Region In Me.mRegions.Values

			If rd.GetIndex() = index Then
				Return rd
			End If

		Next

		Return Nothing
	End Function

	''' <summary>
	''' Writes the XML as a length-prefixed string from BinaryWriter.Write(String), then an Int16
	''' page count, then for each page an Int32 byte length followed by that many PNG bytes.
	''' ReadBinaryData reads in the same order.
	''' </summary>
	Private Function WriteBinaryData(ByVal stream As IO.Stream, ByVal strXml As String) As Boolean
		Using b As IO.BinaryWriter = New IO.BinaryWriter(stream)

			AppContext.Log.LogMessage(2, StringTable.GetString(1423602030))

			Using temp As IO.MemoryStream = New IO.MemoryStream

				b.Write(strXml)
				b.Flush()
				temp.Close()
			End Using

			' Convert.ToInt16 throws OverflowException above 32767 pages.
			b.Write(System.Convert.ToInt16(Me.mPages.Count))

			' One-based page number used only in the log messages.
			Dim bildchen As Integer = 0
			Dim doc As PageImage
			For Each doc In Me.mPages
				Dim currTempImage As Image = doc.GetImage()
				bildchen += 1
				AppContext.Log.LogMessage(2, StringTable.GetString(1423602002), bildchen)

				Using temp As IO.MemoryStream = New IO.MemoryStream()
					' Every page is re-encoded as PNG whatever its source format. SaveXml's
					' mContentLoaded check keeps this from running on pages loaded without images.
					currTempImage.Save(temp, System.Drawing.Imaging.ImageFormat.Png)

					' The length goes before the bytes so ReadBlock knows how much to take. For
					' example, a 50,000-byte PNG writes the Int32 50000 and then 50,000 bytes.
					b.Write(System.Convert.ToInt32(temp.Length))
					AppContext.Log.LogMessage(2, StringTable.GetString(1423601970), bildchen, System.Convert.ToInt32(temp.Length))

					b.Write(temp.ToArray)
					b.Flush()
					temp.Close()
				End Using

			Next
			' Closing the writer also closes the stream it was given. For gzip, that writes the
			' compressed trailer before the file stream closes.
			b.Close()
		End Using
		Return True
	End Function

	Private Function WriteBinaryFile(ByVal sFileName As String, ByVal strXml As String) As Boolean
		Dim ok As Boolean = False
		Dim doGZip As Boolean = Me.mCompressFile

		AppContext.Log.LogMessage(2, StringTable.GetString(1423601937), System.Convert.ToInt32(doGZip))

		' FileMode.Create replaces any existing file of that name.
		Using binFile As IO.FileStream = New IO.FileStream(sFileName, IO.FileMode.Create)

			' With gzip on, every byte goes through the compressor, the XML string included.
			If doGZip Then
				Using zipf As IO.Compression.GZipStream = New IO.Compression.GZipStream(binFile, IO.Compression.CompressionMode.Compress)
					ok = WriteBinaryData(zipf, strXml)
				End Using
			Else
				ok = WriteBinaryData(binFile, strXml)
			End If

			binFile.Close()
		End Using

		Return ok
	End Function

	''' <summary>
	''' Returns whatever writing the file returns. An XmlException from LoadXml propagates if the
	''' assembled text is not well-formed.
	''' </summary>
	Public Function SaveXml(ByVal fileName As String) As Boolean

		AppContext.Log.LogMessage(2, StringTable.GetString(1423601919))

		If Not Me.mContentLoaded Then
			Throw New ApplicationException(StringTable.GetString(1423601892))
		End If

		AppContext.Log.LogMessage(2, StringTable.GetString(1423601842))
		Dim retVal As Boolean = False

		Dim xDoc As XmlDocument = New XmlDocument
		' The XML is assembled as text from string-table fragments and only parsed at the end,
		' which checks it before anything is written to disk.
		Dim sb As StringBuilder = New StringBuilder(StringTable.GetString(1423601828))


		' The name is escaped with SecurityElement.Escape. The id, category, field values, source
		' and checksum further down use XmlConvert.EncodeName, which LoadTemplate undoes with
		' DecodeName. The name is not read back on load.
		sb.AppendFormat(StringTable.GetString(1423601777), System.Security.SecurityElement.Escape(Me.mName), StringTable.GetString(1423602783))

		sb.AppendFormat(StringTable.GetString(1423601743), Me.GetPageCount(), Me.GetRevision())

		' Page elements are numbered from 1 while the list is 0-based, hence i - 1.
		For i As Integer = 1 To Me.mPages.Count
			sb.AppendFormat(StringTable.GetString(1423601700), i)
			sb.AppendFormat(StringTable.GetString(1423601666), Me.mPages(i - 1).GetSize().Width)
			sb.AppendFormat(StringTable.GetString(1423601643), Me.mPages(i - 1).GetSize().Height)
			sb.Append(StringTable.GetString(1423601622))
		Next

		sb.Append(StringTable.GetString(1423601600))

		sb.Append(StringTable.GetString(1423601587))

		' Each region is written with its index, not its dictionary key, and enums are stored as
		' Integer values. Renumbering an enum would therefore misread existing files.
		For Each ardef As Region In Me.mRegions.Values
			sb.AppendFormat(StringTable.GetString(1423601571), ardef.GetIndex())
			sb.AppendFormat(StringTable.GetString(1423601550), ardef.GetRegionId())
			sb.AppendFormat(StringTable.GetString(1423601521), Convert.ToInt32(ardef.GetRegionType()))
			sb.AppendFormat(StringTable.GetString(1423601496), Convert.ToInt32(ardef.GetBarcodeType()))
			sb.Append(StringTable.GetString(1423601469))
			sb.AppendFormat(StringTable.GetString(1423601452), ardef.GetPosition().X)
			sb.AppendFormat(StringTable.GetString(1423601431), ardef.GetPosition().Y)
			' Region size reuses the same format strings as page width and height.
			sb.AppendFormat(StringTable.GetString(1423601666), ardef.GetRegionSize().Width)
			sb.AppendFormat(StringTable.GetString(1423601643), ardef.GetRegionSize().Height)
			sb.Append(StringTable.GetString(1423601400))
			sb.Append(StringTable.GetString(1423601384))
		Next
		sb.Append(StringTable.GetString(1423601368))

		sb.Append(StringTable.GetString(1423601353))
		For Each sarta As RegionCondition In Me.mConditions
			sb.Append(StringTable.GetString(1423601342))
			' A condition kept without a region on load is written with index -1, which no region
			' has, so it loads again without one.
			sb.AppendFormat(StringTable.GetString(1423601326), If(sarta.GetRegion() Is Nothing, -1, sarta.GetRegion().GetIndex()))
			sb.AppendFormat(StringTable.GetString(1423601283), Convert.ToInt32(sarta.GetCompareType()))
			sb.AppendFormat(StringTable.GetString(1423601252), System.Security.SecurityElement.Escape(Convert.ToString(sarta.GetStringValue())))
			sb.AppendFormat(StringTable.GetString(1423601223), sarta.GetThreshold())
			' Convert.ToInt32 writes True as 1 and False as 0.
			sb.AppendFormat(StringTable.GetString(1423601190), Convert.ToInt32(sarta.GetCaseSensitive()))
			sb.Append(StringTable.GetString(1423601139))
		Next
		sb.Append(StringTable.GetString(1423601120))

		sb.Append(StringTable.GetString(1423601110))
		sb.AppendFormat(StringTable.GetString(1423601095), XmlConvert.EncodeName(Me.GetId()))
		sb.AppendFormat(StringTable.GetString(1423601070), XmlConvert.EncodeName(Me.GetCategory()))
		sb.AppendFormat(StringTable.GetString(1423601041), XmlConvert.EncodeName(Me.GetFieldValue(0)))
		sb.AppendFormat(StringTable.GetString(1423601022), XmlConvert.EncodeName(Me.GetFieldValue(1)))
		sb.AppendFormat(StringTable.GetString(1423600999), XmlConvert.EncodeName(Me.GetFieldValue(2)))
		sb.AppendFormat(StringTable.GetString(1423600972), XmlConvert.EncodeName(Me.GetFieldValue(3)))
		sb.AppendFormat(StringTable.GetString(1423600949), XmlConvert.EncodeName(Me.GetFieldValue(4)))
		sb.AppendFormat(StringTable.GetString(1423600914), XmlConvert.EncodeName(Me.GetSource()))
		sb.AppendFormat(StringTable.GetString(1423600895), XmlConvert.EncodeName(Me.GetChecksum()))
		sb.Append(StringTable.GetString(1423600870))

		sb.Append(StringTable.GetString(1423600852))
		' Booleans format as True or False, which Convert.ToBoolean reads back in LoadTemplate.
		sb.AppendFormat(StringTable.GetString(1423600836), Me.GetUseGrayscale())
		sb.AppendFormat(StringTable.GetString(1423600795), Me.GetUseInvert())
		sb.AppendFormat(StringTable.GetString(1423600774), Me.GetAllowRotation())
		sb.AppendFormat(StringTable.GetString(1423600747), Me.GetIsLoaded())
		sb.AppendFormat(StringTable.GetString(1423600718), Me.GetCompressed())
		sb.Append(StringTable.GetString(1423600687))

		sb.Append(StringTable.GetString(1423600668))

		' Parses the assembled text; the file then receives the parser's OuterXml rather than the
		' raw builder text.
		xDoc.LoadXml(sb.ToString())

		retVal = Me.WriteBinaryFile(fileName, xDoc.OuterXml)

		AppContext.Log.LogMessage(2, StringTable.GetString(1423600642))

		Return retVal
	End Function

	''' <summary>
	''' With read_content False it stops after the XML string, and the page data stays unread in the
	''' stream.
	''' </summary>
	Private Function ReadBinaryData(ByVal stream As IO.Stream, ByRef strXml As String, ByVal read_content As Boolean) As Boolean
		Using b As IO.BinaryReader = New IO.BinaryReader(stream)
			AppContext.Log.LogMessage(2, StringTable.GetString(1423600630))

			strXml = b.ReadString()

			If (read_content) Then
				' Page count is read as Int16 to match the writer.
				Dim numDocs As Integer = b.ReadInt16()
				AppContext.Log.LogMessage(1, StringTable.GetString(1423600595), numDocs)

				For bildchen As Integer = 0 To numDocs - 1
					Dim cnt As Integer = b.ReadInt32()
					AppContext.Log.LogMessage(2, StringTable.GetString(1423600557), bildchen + 1, cnt)

					' ReadBlock may return fewer bytes than cnt at end of stream. That is only
					' logged, and the short data is still tried as an image.
					Dim byta() As Byte = ReadBlock(b, cnt)
					Dim read As Integer = byta.Length

					If read <> cnt Then
						AppContext.Log.LogMessage(1, StringTable.GetString(1423600508), bildchen, read, cnt)
					End If

					' A page that fails to decode is left out, so later pages shift down and
					' GetPageCount can end below numDocs.
					Try
						' The MemoryStream is not disposed because Image.FromStream needs its
						' stream open for as long as the image is used.
						Dim tempStream As IO.MemoryStream = New IO.MemoryStream(byta)
						Dim tempImage As Image = Image.FromStream(tempStream)

						Me.mPages.Add(New PageImage(tempImage))
					Catch ex As Exception
						AppContext.Log.LogMessage(1, StringTable.GetString(1423600429), ex.ToString())
						' DONT ADD IF THERE WAS NOT AN IMAGE
					End Try
				Next
			End If
			b.Close()
		End Using
		Return True
	End Function

	''' <summary>
	''' Reads up to count bytes in 81,920-byte chunks and stops early when Read returns 0. For
	''' example, count 200,000 reads 81,920, then 81,920, then 36,160. A count of 0 returns an empty
	''' array, and a negative count throws InvalidDataException.
	''' </summary>
	Private Shared Function ReadBlock(ByVal reader As IO.BinaryReader, ByVal count As Integer) As Byte()
		If count < 0 Then
			Throw New IO.InvalidDataException()
		End If

		Using buffer As IO.MemoryStream = New IO.MemoryStream()
			Dim chunk As Byte() = New Byte(81919) {}
			Dim remaining As Integer = count
			While remaining > 0
				Dim n As Integer = reader.Read(chunk, 0, Math.Min(chunk.Length, remaining))
				If n <= 0 Then
					Exit While
				End If
				buffer.Write(chunk, 0, n)
				remaining -= n
			End While
			Return buffer.ToArray()
		End Using
	End Function

	''' <summary>
	''' Mirrors WriteBinaryFile. FileMode.Open throws if the file cannot be opened, and LoadTemplate
	''' catches that.
	''' </summary>
	Private Function ReadBinaryFile(ByVal sFileIn As String, ByRef strXml As String, ByVal read_content As Boolean) As Boolean
		Dim retVal As Boolean = False
		Dim IsZipped As Boolean = Me.mCompressFile

		AppContext.Log.LogMessage(2, StringTable.GetString(1423601937), System.Convert.ToInt32(IsZipped))

		Using binFile As IO.FileStream = New IO.FileStream(sFileIn, IO.FileMode.Open)

			If IsZipped Then
				Using zipf As IO.Compression.GZipStream = New IO.Compression.GZipStream(binFile, IO.Compression.CompressionMode.Decompress)
					retVal = ReadBinaryData(zipf, strXml, read_content)
				End Using
			Else
				retVal = ReadBinaryData(binFile, strXml, read_content)
			End If

			binFile.Close()
		End Using

		Return retVal
	End Function

	''' <summary>
	''' Returns False for a missing file, unparsable XML or any exception, after a Reset, so a
	''' failed load leaves an empty template. Returns True otherwise.
	''' </summary>
	Public Function LoadTemplate(ByVal fileName As String, ByVal read_content As Boolean) As Boolean
		Dim ok As Boolean = False

		Dim size As Size

		Dim ardef As Region

		Dim sarta As RegionCondition

		AppContext.Log.LogMessage(2, StringTable.GetString(1423600399), fileName)

		' Resets first so pages, regions and conditions from an earlier load never mix with this
		' one.
		Me.Reset()

		If IO.File.Exists(fileName) Then
			Try
				Dim data As String = String.Empty
				Dim xDoc As XmlDocument = New XmlDocument

				If ReadBinaryFile(fileName, data, read_content) Then
					' Recorded before parsing so SaveXml will refuse to write a template whose
					' images were not read.
					mContentLoaded = read_content

					Try
						xDoc.LoadXml(data)
					Catch ex As Exception
						AppContext.Log.LogMessage(1, StringTable.GetString(1423602690), ex.ToString())
						Me.Reset()
						Return False
					End Try
				End If

				' If this root node is missing, the load still counts as ok, with only the name
				' set.
				Dim nodSAR As XmlNode = xDoc.SelectSingleNode(StringTable.GetString(1423600367))

				If nodSAR Is Nothing Then
					AppContext.Log.LogMessage(1, StringTable.GetString(1423600348))
				Else

					AppContext.Log.LogMessage(2, StringTable.GetString(1423600319))

					Dim nodRD As XmlNode = nodSAR.SelectSingleNode(StringTable.GetString(1423600272))

					Me.mRevision = Convert.ToInt32(nodRD.Attributes(StringTable.GetString(1423600268)).Value)

					Dim num As Integer
					Dim countx As Integer

					' Without content no images were read, so placeholder pages with only the
					' saved width and height are built from the XML. With content, the pages
					' already came from ReadBinaryData and these nodes are ignored.
					If read_content = False Then
						num = 1

						Dim tempSize As Integer
						countx = Convert.ToInt32(nodRD.Attributes(StringTable.GetString(1423600255)).Value)

						Dim nodThumb As XmlNode
						For Each nodThumb In nodRD.ChildNodes
							AppContext.Log.LogMessage(2, StringTable.GetString(1423600235), num)

							tempSize = Convert.ToInt32(nodThumb.SelectSingleNode(StringTable.GetString(1423600190)).InnerText)
							size.Width = tempSize

							tempSize = Convert.ToInt32(nodThumb.SelectSingleNode(StringTable.GetString(1423600170)).InnerText)
							size.Height = tempSize

							num += 1

							Me.mPages.Add(New PageImage(size, Nothing, Nothing))
						Next
					End If

					AppContext.Log.LogMessage(2, StringTable.GetString(1423600167))

					Dim sarArd As XmlNodeList = nodSAR.SelectSingleNode(StringTable.GetString(1423600140)).ChildNodes
					Dim sard As XmlNode

					' Each region gets a fresh generated name as its key before parsing, so keys
					' never collide even when indexes repeat.
					For Each sard In sarArd

						ardef = New Region

						ardef.SetRegionName(NextName())

						' A node that is missing or fails to convert is logged and parsing of this
						' region stops there. The region is still added with the fields set so
						' far.
						Try
							ardef.SetIndex(Convert.ToInt32(sard.Attributes(StringTable.GetString(1423603371)).Value))
							ardef.SetRegionId(Convert.ToInt32(sard.SelectSingleNode(StringTable.GetString(1423652099)).InnerText))
							ardef.SetRegionType(CType(Convert.ToInt32(sard.SelectSingleNode(StringTable.GetString(1423600126)).InnerText), RegionType))
							ardef.SetBarcodeType(CType(Convert.ToInt32(sard.SelectSingleNode(StringTable.GetString(1423600117)).InnerText), BarcodeType))
							ardef.SetPosition(New PointF(Convert.ToSingle(sard.SelectSingleNode(StringTable.GetString(1423600091)).InnerText), Convert.ToSingle(sard.SelectSingleNode(StringTable.GetString(1423600073)).InnerText)))
							ardef.SetRegionSize(New SizeF(Convert.ToSingle(sard.SelectSingleNode(StringTable.GetString(1423600062)).InnerText), Convert.ToSingle(sard.SelectSingleNode(StringTable.GetString(1423600045)).InnerText)))
						Catch ex As Exception
							AppContext.Log.LogMessage(1, StringTable.GetString(1423600017), Me.mRegions.Count, ex.ToString())
						End Try

						Me.mRegions.Add(ardef.GetRegionName(), ardef)
					Next

					AppContext.Log.LogMessage(2, StringTable.GetString(1423599980), Me.mRegions.Count)

					AppContext.Log.LogMessage(2, StringTable.GetString(1423599959))

					' Conditions are read after all regions because each one looks up its region
					' by index through FindRegion.
					Dim definitions As XmlNodeList = nodSAR.SelectSingleNode(StringTable.GetString(1423599933)).ChildNodes

					For Each defines As XmlNode In definitions
						sarta = New RegionCondition

						Try
							' An index with no matching region, such as the -1 written for a
							' condition without one, leaves the region Nothing. This is logged and
							' the condition is kept.
							sarta.SetRegion(Me.FindRegion(Convert.ToInt32(defines.SelectSingleNode(StringTable.GetString(1423599916)).InnerText)))
							If sarta.GetRegion() Is Nothing Then
								AppContext.Log.LogMessage(1, StringTable.GetString(1423599890), defines.SelectSingleNode(StringTable.GetString(1423599916)).InnerText)
							End If
							sarta.SetCompareType(CType(Convert.ToInt32(defines.SelectSingleNode(StringTable.GetString(1423603227)).InnerText), CompareType))
							sarta.SetStringValue(defines.SelectSingleNode(StringTable.GetString(1423603209)).InnerText)
							sarta.SetThreshold(Convert.ToInt32(defines.SelectSingleNode(StringTable.GetString(1423599846)).InnerText))
							' Case sensitivity is False only when the text equals that one
							' string-table value; any other text gives True.
							sarta.SetCaseSensitive(Not defines.SelectSingleNode(StringTable.GetString(1423599825)).InnerText.Equals(StringTable.GetString(1423638818)))
						Catch ex As Exception
							AppContext.Log.LogMessage(1, StringTable.GetString(1423599803), Me.mConditions.Count, ex.ToString())
						End Try

						' As with regions, a condition that failed part-way is still added,
						' keeping constructor defaults for the fields not read.
						Me.mConditions.Add(sarta)
					Next

					AppContext.Log.LogMessage(2, StringTable.GetString(1423599767), Me.mRegions.Count)

					AppContext.Log.LogMessage(2, StringTable.GetString(1423599743))

					Me.SetId(XmlConvert.DecodeName(nodSAR.SelectSingleNode(StringTable.GetString(1423603310)).InnerText))

					Me.SetCategory(XmlConvert.DecodeName(nodSAR.SelectSingleNode(StringTable.GetString(1423603282)).InnerText))

					' Field elements are named with the prefix plus 1 to 5, matching field indexes
					' 0 to 4.
					For i As Integer = 0 To 4
						Me.SetFieldValue(i, XmlConvert.DecodeName(
									 nodSAR.SelectSingleNode(StringTable.GetString(1423599717) & CStr(i + 1)).InnerText))
					Next

					Me.SetSource(XmlConvert.DecodeName(nodSAR.SelectSingleNode(StringTable.GetString(1423599689)).InnerText))

					Me.SetChecksum(XmlConvert.DecodeName(nodSAR.SelectSingleNode(StringTable.GetString(1423599664)).InnerText))

					AppContext.Log.LogMessage(2, StringTable.GetString(1423599652))

					Me.SetUseGrayscale(Convert.ToBoolean(nodSAR.SelectSingleNode(StringTable.GetString(1423599629)).InnerText))
					Me.SetUseInvert(Convert.ToBoolean(nodSAR.SelectSingleNode(StringTable.GetString(1423599594)).InnerText))
					Me.SetAllowRotation(Convert.ToBoolean(nodSAR.SelectSingleNode(StringTable.GetString(1423599583)).InnerText))
					Me.SetIsLoaded(Convert.ToBoolean(nodSAR.SelectSingleNode(StringTable.GetString(1423599565)).InnerText))
					Me.SetCompressed(Convert.ToBoolean(nodSAR.SelectSingleNode(StringTable.GetString(1423599530)).InnerText))
				End If

				' The name always comes from the file name without extension, whatever name the
				' XML holds.
				Me.SetName(IO.Path.GetFileNameWithoutExtension(fileName))

				ok = True
			Catch ex As Exception
				AppContext.Log.LogMessage(1, StringTable.GetString(1423599506), ex.ToString())
				Me.Reset()
				ok = False
			End Try

		Else
			AppContext.Log.LogMessage(1, StringTable.GetString(1423599473))
			Return False
		End If

		Return ok
	End Function

	Partial Public NotInheritable Class RegionCondition
		''' <summary>
		''' A test on one region's text. The compare type picks the test, mStringValue is its
		''' operand held as Object, and mThreshold is saved and shown alongside.
		''' </summary>
		Private mRegion As Region
		Private mCompareType As CompareType
		Private mStringValue As Object
		Private mThreshold As Integer
		Private mCaseSensitive As Boolean

		''' <summary>
		''' Defaults are no region, Contains, empty value, threshold 100 and case-insensitive.
		''' LoadTemplate keeps these for any field it fails to read.
		''' </summary>
		Public Sub New()
			SetRegion(Nothing)
			SetCompareType(CompareType.CompareTypeContains)
			SetStringValue(String.Empty)
			SetThreshold(100)
			SetCaseSensitive(False)
		End Sub

		''' <summary>
		''' HasLength shows the value only when it parses as an integer. For example, "12" shows 12,
		''' while "abc" falls back to the same fixed text used for unknown compare types.
		''' </summary>
		Public Overrides Function ToString() As String
			Dim length As Integer
			Select Case GetCompareType()
				Case CompareType.CompareTypeHasLength
					If Integer.TryParse(GetStringValue().ToString(), length) Then
						Return String.Format(StringTable.GetString(1423602490), GetRegion().ToString(), FormTemplate.CompareTypeName(GetCompareType()), length, GetThreshold())
					End If
					Return StringTable.GetString(1423602462)
				Case CompareType.CompareTypeIsNumeric
					Return String.Format(StringTable.GetString(1423602436), GetRegion().ToString(), FormTemplate.CompareTypeName(GetCompareType()), GetThreshold())
				Case CompareType.CompareTypeEquals, CompareType.CompareTypeContains, CompareType.CompareTypeStartsWith, CompareType.CompareTypeEndsWith
					Return String.Format(StringTable.GetString(1423602404), GetRegion().ToString(), FormTemplate.CompareTypeName(GetCompareType()), GetStringValue(), GetThreshold())
				Case Else
					Return StringTable.GetString(1423602462)
			End Select
		End Function
	End Class

	Partial Public NotInheritable Class Region
		''' <summary>
		''' Key in the owning template's dictionary, set from NextName on load.
		''' </summary>
		Private mRegionName As String
		Private mRegionType As RegionType
		Private mBarcodeType As BarcodeType
		Private mIndex As Integer
		Private mValue As String
		Private mDisplayValue As String
		Private mRegionId As Integer
		Private mPosition As PointF
		Private mRegionSize As SizeF

		Public Sub New()
		End Sub

		''' <summary>
		''' Uses a string-table prefix plus the index, so two regions with the same index display
		''' alike.
		''' </summary>
		Public Overrides Function ToString() As String
			Return StringTable.GetString(1423602505) & CStr(GetIndex())
		End Function
	End Class

	Partial Public NotInheritable Class PageImage
		''' <summary>
		''' The given size when there is no image, otherwise the image's size. SaveXml writes this
		''' as the page width and height.
		''' </summary>
		Private mSize As Size
		Private mImage As Image
		Private mOcrContent As TelvoTra.FTR.OCRContent
		Private mLayout As PageLayout2

		''' <summary>
		''' Used for pages loaded without content: size only, with the image Nothing.
		''' </summary>
		Public Sub New(ByVal pageSize As Size, ByVal ocrContent As TelvoTra.FTR.OCRContent, ByVal layout As PageLayout2)
			mSize = pageSize
			SetImage(Nothing)
			SetOcrContent(ocrContent)
			SetLayout(layout)
		End Sub

		Public Sub New(ByVal pageImage As Image, ByVal ocrContent As TelvoTra.FTR.OCRContent, ByVal layout As PageLayout2)
			mSize = pageImage.Size
			SetImage(pageImage)
			SetOcrContent(ocrContent)
			SetLayout(layout)
		End Sub

		Public Sub New(ByVal pageImage As Image)
			Me.New(pageImage, Nothing, Nothing)
		End Sub

		''' <summary>
		''' Size.Empty gives a 0 by 0 page with no image.
		''' </summary>
		Public Sub New()
			Me.New(Size.Empty, Nothing, Nothing)
		End Sub
	End Class

	''' <summary>
	''' Each value is a power of two and is saved as an integer in the template XML.
	''' </summary>
	Public Enum BarcodeType As Integer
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

	''' <summary>
	''' There is no value 5. Values are saved as integers, so renumbering them would misread
	''' existing files.
	''' </summary>
	Public Enum CompareType As Integer
		CompareTypeEquals = 1
		CompareTypeContains = 2
		CompareTypeStartsWith = 3
		CompareTypeEndsWith = 4
		CompareTypeIsNumeric = 6
		CompareTypeHasLength = 7
	End Enum

	Public Enum RegionType As Integer
		RegionTypeText = 1
		RegionTypeNumericText = 2
		RegionTypeBarcode = 3
	End Enum

End Class
