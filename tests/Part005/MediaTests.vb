Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports Shadowarchive
Imports Tests.Part003.Dialogs

Namespace Part005
    ''' <summary>
    ''' The exporter's media jobs on input of their own: page images from blobs, thumbnails, PDFs
    ''' built from images and rendered, text lines merged into words, layout rules, templates, mail
    ''' files, the import of page files, the automation host, the pipes, the message window, the
    ''' extraction manifest and the message resources.
    ''' </summary>
    Public Class MediaTests
        Implements IDisposable

        Private ReadOnly m_folder As String = NewTempFolder()
        Private ReadOnly m_source As New AdapterSource()

        Public Sub New()
            m_source.SetTempFolder(Path.Combine(m_folder, "temp"))
            m_source.SetApplicationPath(m_folder)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(m_folder, True)
        End Sub

        ''' <summary>A page image of the given format: a dark bar on white, or a one-bit page.</summary>
        Private Shared Function PageBlob(ByVal format As ImageFormat, Optional ByVal oneBit As Boolean = False) As Byte()
            Using page As Bitmap = If(oneBit, New Bitmap(80, 60, PixelFormat.Format1bppIndexed), New Bitmap(80, 60))
                If Not oneBit Then
                    Using g As Graphics = Graphics.FromImage(page)
                        g.Clear(Color.White)
                        g.FillRectangle(Brushes.DarkRed, 10, 20, 60, 10)
                    End Using
                End If
                Using ms As New MemoryStream()
                    page.Save(ms, format)
                    Return ms.ToArray()
                End Using
            End Using
        End Function

        ''' <summary>One row whose first column holds the blob, read at that row.</summary>
        Private Shared Function BlobRow(ByVal blob As Object) As IDataReader
            Dim table As New DataTable()
            table.Columns.Add("image", GetType(Byte()))
            table.Rows.Add(blob)
            Dim reader As IDataReader = table.CreateDataReader()
            reader.Read()
            Return reader
        End Function

        Private Shared Function FormatOf(ByVal file As String) As ImageFormat
            Using img As Image = Image.FromFile(file)
                Return img.RawFormat
            End Using
        End Function

        <Fact>
        Public Sub PageBlobsExportAsTiffAndJpeg()
            Dim exporter As New ImageExporter()
            Try
                Dim tiff As String = exporter.ExportImages(Path.Combine(m_folder, "scan"), BlobRow(PageBlob(ImageFormat.Tiff)), 0, 1000, Nothing, Nothing, 1, String.Empty, True)
                Dim jpeg As String = exporter.ExportImages(Path.Combine(m_folder, "photo"), BlobRow(PageBlob(ImageFormat.Jpeg)), 0, 1000, Nothing, Nothing, 2, String.Empty, True)
                Dim bw As String = exporter.ExportImages(Path.Combine(m_folder, "bw"), BlobRow(PageBlob(ImageFormat.Png, True)), 0, 1000, Nothing, Nothing, 3, String.Empty, True)
                ' A page keeps the format it is stored in; a one-bit page takes the first extension,
                ' any other the second.
                Assert.Equal(ImageFormat.Tiff, FormatOf(tiff))
                Assert.Equal(ImageFormat.Jpeg, FormatOf(jpeg))
                Assert.Equal(Path.Combine(m_folder, "photos1423653053"), jpeg)
                Assert.Equal(Path.Combine(m_folder, "bws1423653186"), bw)
                ' A page that is no image, or no page at all, exports nothing.
                Assert.Equal(String.Empty, exporter.ExportImages(Path.Combine(m_folder, "bad"), BlobRow(New Byte() {1, 2, 3}), 0, 1000, Nothing, Nothing, 3, String.Empty, True))
                Assert.Equal(String.Empty, exporter.ExportImages(Path.Combine(m_folder, "none"), BlobRow(DBNull.Value), 0, 1000, Nothing, Nothing, 4, String.Empty, True))
            Finally
                exporter.ReleaseDecoder()
            End Try
        End Sub

        <Fact>
        Public Sub PageOfAnImageIsSavedByItsPixelFormat()
            Dim scan As String = Path.Combine(m_folder, "scan.tif")
            IO.File.WriteAllBytes(scan, PageBlob(ImageFormat.Tiff))
            Dim page As String = ImageHelper.SavePageAsImage(scan, m_folder, 1)
            Assert.Equal(Path.Combine(m_folder, "scans1423675565"), page)
            Assert.Equal(ImageFormat.Jpeg, FormatOf(page))
            ' A page past the last one is refused before anything is written.
            Assert.Throws(Of ArgumentException)(Function() ImageHelper.SavePageAsImage(scan, m_folder, 2))
            Assert.Throws(Of ArgumentException)(Function() FrameImageExporter.SaveFrameImage(scan, 2))
            ' A one-bit image asked for as JPEG is saved as PNG.
            Using bw As Image = Image.FromStream(New MemoryStream(PageBlob(ImageFormat.Png, True)))
                Dim saved As String = ImageHelper.SaveImageAs(bw, Path.Combine(m_folder, "bw"), ImageFormat.Jpeg)
                Assert.Equal(Path.Combine(m_folder, "bws1423653053"), saved)
                Assert.Equal(ImageFormat.Png, FormatOf(saved))
            End Using
        End Sub

        <Fact>
        Public Sub ComConverterSavesTheBlobAsAFile()
            Dim converter As New ComImageConverter()
            Dim target As String = Path.Combine(m_folder, "page.tif")
            Assert.True(converter.saveImage(PageBlob(ImageFormat.Tiff), target))
            Assert.Equal(ImageFormat.Tiff, FormatOf(target))
            Assert.False(converter.saveImage(New Byte() {}, Path.Combine(m_folder, "empty.tif")))
            Assert.False(converter.saveImage(New Byte() {0, 1}, Path.Combine(m_folder, "broken.tif")))
            Assert.False(File.Exists(Path.Combine(m_folder, "broken.tif")))
        End Sub

        <Fact>
        Public Sub ControllerRendersThePageFittedToTheSize()
            Dim controller As New ImageTools.ConversionController(m_source)
            Dim file As String = Path.Combine(m_folder, "page.jpg")
            IO.File.WriteAllBytes(file, PageBlob(ImageFormat.Jpeg))
            controller.SetFile(file)
            Using thumb As Image = controller.GetThumbnail(New Size(40, 40), ImageFormat2.Fastest)
                Assert.Equal(New Size(40, 30), thumb.Size)
            End Using
            ' Written into a stream: JPEG when asked for, else PNG.
            For Each kind As ImageFormat2 In {ImageFormat2.Jpeg, ImageFormat2.LargestByPercentMultiplied}
                Using ms As New MemoryStream()
                    Assert.True(controller.GetThumbnail(ms, kind))
                    Using written As Image = Image.FromStream(ms)
                        Assert.Equal(If(kind = ImageFormat2.Jpeg, ImageFormat.Jpeg, ImageFormat.Png), written.RawFormat)
                        Assert.Equal(New Size(80, 60), written.Size)
                    End Using
                End Using
            Next
            ' No image in the file, or no file: nothing.
            IO.File.WriteAllText(file, "no image")
            Assert.Null(controller.GetThumbnail(ImageFormat2.Jpeg))
            Using ms As New MemoryStream()
                Assert.False(controller.GetThumbnail(ms, New Size(10, 10), ImageFormat2.Jpeg))
            End Using
            controller.SetFile(Path.Combine(m_folder, "missing.jpg"))
            Assert.Null(controller.GetThumbnail(New Size(10, 10), ImageFormat2.Jpeg))
        End Sub

        ''' <summary>A PDF of two page images, "total" boxed on the first, a note on the second.</summary>
        Private Function BuildPdf(ByVal pdf As String) As Boolean
            Dim builder As New PdfBuilder(m_source)
            Assert.True(builder.BeginDocument(False))
            Using first As Image = Image.FromStream(New MemoryStream(PageBlob(ImageFormat.Jpeg))), second As Image = Image.FromStream(New MemoryStream(PageBlob(ImageFormat.Png)))
                Assert.True(builder.AddImage(first, New TelvoTra.FTR.OCRContent("10" & vbTab & "20" & vbTab & "60" & vbTab & "10" & vbTab & "total" & vbCrLf)))
                Assert.True(builder.AddImage(second, New TelvoTra.FTR.OCRContent("0" & vbTab & "0" & vbTab & "5" & vbTab & "5" & vbTab & "none" & vbCrLf)))
            End Using
            Assert.True(builder.DrawTextBlock(2, "Reviewed", New TextRun(170, 102, 40, 10, "paid in full")))
            builder.SetPageLabels(New List(Of String) From {"total"})
            Return builder.SaveFile(pdf)
        End Function

        <Fact>
        Public Sub PdfBuiltFromImagesWithTextRenders()
            Dim pdf As String = Path.Combine(m_folder, "doc.pdf")
            Assert.True(BuildPdf(pdf))
            ' The file is there: a second save refuses.
            Assert.False(New PdfBuilder(m_source).SaveFile(pdf))
            Using doc As UglyToad.PdfPig.PdfDocument = UglyToad.PdfPig.PdfDocument.Open(pdf)
                Assert.Equal(2, doc.NumberOfPages)
                Dim note As UglyToad.PdfPig.Annotations.Annotation = doc.GetPage(2).ExperimentalAccess.GetAnnotations().Single()
                Assert.Equal("paid in full", note.Content)
                ' The box around "total" is drawn on the first page only.
                Assert.NotEmpty(doc.GetPage(1).ExperimentalAccess.Paths)
                Assert.Empty(doc.GetPage(2).ExperimentalAccess.Paths)
            End Using
            Dim viewer As New PdfImageExporter(m_source)
            Dim pages As List(Of Image) = viewer.RenderPageImages(pdf, New Size(80, 60))
            Assert.Equal(2, pages.Count)
            Using page As New Bitmap(pages(0))
                Assert.True(page.GetPixel(40, 25).R > 100 AndAlso page.GetPixel(40, 25).G < 60)
                Assert.True(page.GetPixel(40, 50).GetBrightness() > 0.9)
            End Using
            ' Pages are fitted into the size, their proportions kept.
            Assert.Equal(30, viewer.RenderFirstPage(pdf, New Size(30, 30)).Width)
        End Sub

        <Fact>
        Public Sub ImageOnlyPdfIsSplitIntoPageFiles()
            Dim pdf As String = Path.Combine(m_folder, "scan.pdf")
            Assert.True(BuildPdf(pdf))
            Dim viewer As New PdfImageExporter(m_source)
            Dim names As String = Nothing
            Assert.Equal(2, viewer.ConvertDocument(pdf, names, 0))
            Dim files() As String = names.Split(New String() {"s1423649735"}, StringSplitOptions.None)
            Assert.Equal({"scan1s1423675565", "scan2s1423675565"}, files)
            Assert.Equal(ImageFormat.Jpeg, FormatOf(Path.Combine(m_source.GetImagePageDir(), files(0))))
            ' A file that is no PDF gives no pages.
            IO.File.WriteAllText(pdf, "no pdf")
            Assert.Equal(0, viewer.ConvertDocument(pdf, names, 0))
            Assert.Equal(String.Empty, names)
        End Sub

        <Fact>
        Public Sub OcrLinesMergeIntoWords()
            Dim engine As New TelvoTra.hk.DocumentHandle(String.Empty)
            ' page id, _, line id, left, top, right, _, _, top, _, bottom, text: pieces that touch
            ' join into a word, a gap or a new line starts the next.
            Dim records As String = String.Join(vbCrLf, {
                """p1"",0,12,100,50,130,0,0,50,0,62,""inv""",
                """p1"",0,12,131,50,160,0,0,50,0,62,""oice""",
                """p1"",0,12,200,50,230,0,0,50,0,62,""""",
                """p1"",0,14,100,80,140,0,0,80,0,80,""total""",
                "broken,line"})
            Dim words() As String = New TextLineParser().ParseText(records, engine).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal({"100,50,60,12,invoice", "100,80,40,-16,total"}, words)
            ' The page was added to the engine once.
            Assert.Equal(1, engine.fkn())
            ' A comma in the text stays a comma; a negative decimal keeps its fraction.
            Assert.Equal("100,50,30,12,a,b" & vbCrLf, New TextLineParser().ParseText("""p1"",0,12,100,50,130,0,0,50,0,62,""a,b""", engine))
            Assert.Equal(-12.5, TextSystemHelpers.ParseDecimal("-12,5"))
            Dim parser As New TextLineParser()
            parser.CancelRequested(True)
            Assert.Equal(String.Empty, parser.ParseText(records, engine))
        End Sub

        <Fact>
        Public Sub MailFileOpensWithBodyAndAttachments()
            Dim mailFile As String = Path.Combine(m_folder, "offer.eml")
            IO.File.WriteAllText(mailFile, String.Join(vbCrLf, {
                "From: Anna <anna@example.org>", "To: bob@example.org", "Cc: carl@example.org", "Subject: Offer",
                "Message-ID: <1@example.org>", "MIME-Version: 1.0", "Content-Type: multipart/mixed; boundary=""m""", "",
                "--m", "Content-Type: multipart/alternative; boundary=""a""", "",
                "--a", "Content-Type: text/plain; charset=utf-8", "", "Please find the offer.",
                "--a", "Content-Type: text/html; charset=utf-8", "", "<html><body><p>Please find the offer.</p></body></html>", "--a--",
                "--m", "Content-Type: text/plain; name=""offer.txt""", "Content-Disposition: attachment; filename=""offer.txt""", "", "price 10",
                "--m--", ""}))
            Dim mail As New MailMessage(m_source, mailFile)
            Assert.True(MailMessage.IsMailSupported())
            Assert.Equal("Offer", mail.GetSubject())
            Assert.Equal("anna@example.org", mail.GetSender())
            Assert.Equal({"bob@example.org"}, mail.GetToAddresses())
            Assert.Equal({"carl@example.org"}, mail.GetCcAddresses())
            Assert.StartsWith("Please find the offer.", mail.GetPlainText())
            Assert.True(mail.GetHtmlBody())
            Assert.Equal(Path.Combine(m_source.GetTempFolder(), "offer_body.html"), mail.GetFilePath())
            Assert.Contains("<p>Please find the offer.</p>", mail.ReadFileText())
            Dim attachment As String = mail.GetTempFiles().Single().CurrentPath
            Assert.Equal("price 10", IO.File.ReadAllText(attachment).Trim())
            ' A file that is no mail leaves the message empty, its parked files gone.
            Dim broken As String = Path.Combine(m_folder, "broken.msg")
            IO.File.WriteAllText(broken, "no mail")
            Assert.False(mail.Open(broken))
            Assert.False(IO.File.Exists(attachment))
            Assert.Empty(mail.GetToAddresses())
        End Sub

        <Fact>
        Public Sub PageFilesImportIntoOnePdf()
            Dim pages As String = Path.Combine(m_folder, "import.tif")
            IO.File.WriteAllBytes(pages & "0s1423653145", PageBlob(ImageFormat.Jpeg))
            IO.File.WriteAllBytes(pages & "1s1423653125", PageBlob(ImageFormat.Png))
            IO.File.WriteAllBytes(pages & "3s1423653145", PageBlob(ImageFormat.Png))
            Dim importer As New FileBatchImporter()
            Dim target As String
            Using progress As New PrintProgressForm(New AppSettings())
                target = importer.ImportFiles(pages, New ArrayList From {New PageRecord(1, 170, 102, "checked"), New PageRecord(2, 170, 102, "second")}, Nothing, progress)
            End Using
            ' The pages run up to the first gap in their numbers; the note goes on its page.
            Assert.Equal(Path.Combine(m_folder, "imports1423653462"), target)
            Using doc As UglyToad.PdfPig.PdfDocument = UglyToad.PdfPig.PdfDocument.Open(target)
                Assert.Equal(2, doc.NumberOfPages)
                Assert.Equal("checked", doc.GetPage(1).ExperimentalAccess.GetAnnotations().Single().Content)
                Assert.Equal("second", doc.GetPage(2).ExperimentalAccess.GetAnnotations().Single().Content)
                Assert.Equal(1, doc.GetPage(2).GetImages().Count())
            End Using
            ' From a list: a file that is no image is left out.
            IO.File.WriteAllText(Path.Combine(m_folder, "note.txt"), "no image")
            target = importer.ImportFileList(pages, {pages & "3s1423653145", Path.Combine(m_folder, "note.txt")}, Nothing)
            Assert.Equal(Path.Combine(m_folder, "imports14236534621"), target)
            Using doc As UglyToad.PdfPig.PdfDocument = UglyToad.PdfPig.PdfDocument.Open(target)
                Assert.Equal(1, doc.NumberOfPages)
            End Using
        End Sub

        <Fact>
        Public Sub AutomationHostWithoutItsProgramIsLeftOut()
            ' No class of the program has the host's ProgID: it can't connect, and a conversion fails.
            Dim host As New ComAutomationHost()
            Assert.False(host.Connect())
            Assert.False(host.RunScript(Path.Combine(m_folder, "a.wav"), Path.Combine(m_folder, "a.mp3")))
        End Sub

        <Fact>
        Public Sub PipeClientsGetTheirReplies()
            Dim name As String = "media" & Guid.NewGuid().ToString("N")
            Dim server As New PipeServer()
            AddHandler server.OnDataCome, Sub(data As String, ByRef response As String) response = "got " & data
            server.CreateServer(name)
            server.StartListening()
            Assert.Equal("got ping", PipeServer.CallPipe(name, "ping"))
            ' An empty command goes as the default one.
            Assert.Equal("got s1423652405", PipeServer.CallPipe(name, String.Empty))
            server.StopListening()

            ' A handler that fails leaves the default reply.
            Dim second As New PipeServer2()
            second.AddMessageHandler(Sub(message As String, ByRef reply As String)
                                         If message = "fail" Then Throw New InvalidOperationException()
                                         reply = message.ToUpper()
                                     End Sub)
            second.SendMessage(name & "2")
            second.StartReading()
            Assert.Equal("PING", PipeServer2.ExchangeMessage(name & "2", "ping"))
            Assert.Equal("s1423696951", PipeServer2.ExchangeMessage(name & "2", "fail"))
            second.Stop()
        End Sub

        <Fact>
        Public Sub MessageWindowListsTheTextItIsHanded()
            Using window As New WindowMessageReceiver()
                Dim data As New Shadowarchive.NativeWindow.CopyDataStruct()
                data.Payload = Runtime.InteropServices.Marshal.StringToHGlobalUni("export done")
                data.DataSize = 24
                Dim block As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(Runtime.InteropServices.Marshal.SizeOf(data))
                Try
                    Runtime.InteropServices.Marshal.StructureToPtr(data, block, False)
                    Dim wndProc As Reflection.MethodInfo = GetType(Control).GetMethod("WndProc", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                    wndProc.Invoke(window, New Object() {Message.Create(window.Handle, &H4A, IntPtr.Zero, block)})
                    wndProc.Invoke(window, New Object() {Message.Create(window.Handle, &HC, IntPtr.Zero, IntPtr.Zero)})
                Finally
                    Runtime.InteropServices.Marshal.FreeHGlobal(data.Payload)
                    Runtime.InteropServices.Marshal.FreeHGlobal(block)
                End Try
                Assert.Equal({"export done"}, window.debugListBox.Items.Cast(Of String)())
            End Using
        End Sub

        <Fact>
        Public Sub ManifestListsTheFilesToDelete()
            Dim manifest As String = Path.Combine(m_folder, "job.ini")
            Dim files() As String = {Path.Combine(m_folder, "p1.jpg"), Path.Combine(m_folder, "p2.jpg"), Path.Combine(m_folder, "all.tif")}
            For Each f As String In files
                IO.File.WriteAllText(f, "x")
            Next
            IO.File.WriteAllLines(manifest, {"[s1423651835]", "s1423652192 = Scan job", "[S1423647875]", "s1423647865=2",
                "s14236478320=" & files(0), "s14236478321=" & files(1), "[s1423647801]", "s1423647865=1", "s14236478320=" & files(2)})
            Dim extraction As New ExtractionManifest()
            extraction.Load(manifest)
            Assert.Equal("Scan job", extraction.GetTitle())
            Assert.Equal({files(0), files(1)}, extraction.GetPrimaryPaths())
            extraction.DeleteTempFiles()
            Assert.Empty(Directory.GetFiles(m_folder))
            ' A manifest without its counts can't be read.
            IO.File.WriteAllLines(manifest, {"[s1423651835]", "s1423652192=Scan job"})
            Assert.Throws(Of FormatException)(Sub() extraction.Load(manifest))
        End Sub

        <Fact>
        Public Sub MessagesComeFromTheResourceFile()
            Using writer As New Resources.ResourceWriter(Path.Combine(m_folder, "s1423679464.resources"))
                writer.AddResource("101", "Export finished")
            End Using
            Dim loader As New ResourceLoader(m_folder, Nothing)
            Assert.Equal("Export finished", loader.GetResourceString("101"))
            Assert.Null(loader.GetResourceString("102"))
            ' Without the file, a message is its own id.
            Assert.Equal("101", New ResourceLoader(Path.Combine(m_folder, "temp"), Nothing).GetResourceString("101"))
        End Sub

        <Fact>
        Public Sub LayoutRulesPickTheFirstMatchingActiveLayout()
            Dim rules As String = Path.Combine(m_folder, "rules.xml")
            Dim layout As String = "<RSPackage cid=""{0}""><Description>{1}</Description><Reserved>{2}</Reserved><s1423603332>{3}</s1423603332>" &
                "<s1423603310>{1} title</s1423603310><s1423603282>booked</s1423603282><Formats>{4}</Formats></RSPackage>"
            Dim rule As String = "<Format cid=""0""><FormatType>{0}</FormatType><FormatId>2</FormatId><Exportable>{1}</Exportable><Data>{2}</Data></Format>"
            IO.File.WriteAllText(rules, "<s1423602663 Version=""1.15.729"">" &
                String.Format(layout, 0, "Invoices", 9, "True", String.Format(rule, 1, "False", "INV") & String.Format(rule, 2, "True", "draft")) &
                String.Format(layout, 1, "Letters", 4, "False", String.Format(rule, 1, "False", "inv")) &
                String.Format(layout, 2, "Any", 5, "True", String.Empty) & "<broken/></s1423602663>")
            Dim registry As New PageRegistry()
            Assert.Equal(3, registry.LoadFromXml(rules))
            ' Sorted by their numbers, which are then counted from 1.
            Assert.Equal({"Letters", "Any", "Invoices"}, registry.GetEntries().Select(Function(l) l.Name()))
            Assert.Equal({1, 2, 3}, registry.GetEntries().Select(Function(l) l.Index()))
            ' Every rule holds: the name contains INV (case ignored) and the text no "draft".
            Assert.Equal("Invoices", registry.FindMatchingEntry("inv_2024.pdf", "total due").Name())
            Assert.Null(registry.FindMatchingEntry("inv_2024.pdf", "Draft total"))
            Assert.Null(registry.FindMatchingEntry("letter.pdf", "total due"))
            ' An inactive layout is still found by its name.
            Assert.False(registry.FindEntryByName("letters").IsActive())
            ' Saved, the layouts keep their order, numbers and rules.
            Dim saved As String = Path.Combine(m_folder, "saved.xml")
            registry.SaveToXml(saved)
            Dim doc As New Xml.XmlDocument()
            doc.Load(saved)
            Assert.Equal("1.15.729", doc.DocumentElement.GetAttribute("Version"))
            Assert.Equal({"Letters1", "Any2", "Invoices3"}, doc.SelectNodes("/Assignments/RSPackage").Cast(Of Xml.XmlElement).Select(Function(n) n("Description").InnerText & n("Reserved").InnerText))
            Assert.Equal({"1", "2", "False", "INV", "2", "2", "True", "draft"}, doc.SelectNodes("/Assignments/RSPackage[3]/Formats/Format/*").Cast(Of Xml.XmlNode).Select(Function(n) n.InnerText))
            ' Another version is set aside under its version's name and not loaded.
            IO.File.WriteAllText(rules, "<s1423602663 Version=""1.14.0""/>")
            Assert.Equal(0, registry.LoadFromXml(rules))
            Assert.Empty(registry.GetEntries())
            Assert.True(IO.File.Exists(Path.Combine(m_folder, "rules1.14.0.xml")))
        End Sub

        <Fact>
        Public Sub TemplateLoadsItsRegionsConditionsAndPages()
            Dim xml As String = "<s1423600367><s1423600272 s1423600268=""3"" s1423600255=""1""/>" &
                "<s1423600140><r s1423603371=""4""><s1423652099>7</s1423652099><s1423600126>3</s1423600126><s1423600117>32</s1423600117>" &
                "<s1423600091>10</s1423600091><s1423600073>20</s1423600073><s1423600062>30</s1423600062><s1423600045>40</s1423600045></r></s1423600140>" &
                "<s1423599933><c><s1423599916>4</s1423599916><s1423603227>2</s1423603227><s1423603209>total</s1423603209><s1423599846>90</s1423599846>" &
                "<s1423599825>1</s1423599825></c></s1423599933><s1423603310>form_x0020_1</s1423603310><s1423603282>bills</s1423603282>" &
                String.Concat(Enumerable.Range(1, 5).Select(Function(i) String.Format("<s1423599717{0}>f{0}</s1423599717{0}>", i))) &
                "<s1423599689>scan</s1423599689><s1423599664>ab12</s1423599664><s1423599629>True</s1423599629><s1423599594>False</s1423599594>" &
                "<s1423599583>True</s1423599583><s1423599565>True</s1423599565><s1423599530>False</s1423599530></s1423600367>"
            Dim file As String = Path.Combine(m_folder, "bill.tpl")
            Using stream As New IO.Compression.GZipStream(IO.File.Create(file), IO.Compression.CompressionMode.Compress), writer As New BinaryWriter(stream)
                Dim page() As Byte = PageBlob(ImageFormat.Png)
                writer.Write(xml)
                writer.Write(CShort(1))
                writer.Write(page.Length)
                writer.Write(page)
            End Using
            Dim template As New FormTemplate(file, True)
            Assert.Equal("bill", template.GetName())
            Assert.Equal(3, template.GetRevision())
            Assert.Equal(New Size(80, 60), template.GetPages().Single().GetSize())
            Dim region As FormTemplate.Region = template.FindRegion(4)
            Assert.Equal(7, region.GetRegionId())
            Assert.Equal(FormTemplate.BarcodeType.BarcodeTypeEAN13, region.GetBarcodeType())
            Assert.Equal(New RectangleF(10, 20, 30, 40), New RectangleF(region.GetPosition(), region.GetRegionSize()))
            Dim condition As FormTemplate.RegionCondition = template.GetConditions().Single()
            Assert.Same(region, condition.GetRegion())
            Assert.True(template.ContainsRegion(region))
            ' A condition without its region is saved too, up to the hidden XML.
            condition.SetRegion(Nothing)
            Assert.Throws(Of System.Xml.XmlException)(Function() template.SaveXml(Path.Combine(m_folder, "copy.tpl")))
            Assert.Equal({"total", "90", "True"}, {condition.GetStringValue().ToString(), condition.GetThreshold().ToString(), condition.GetCaseSensitive().ToString()})
            Assert.Equal({"form 1", "bills", "f1", "f5", "scan", "ab12"}, {template.GetId(), template.GetCategory(), template.GetFieldValue(0), template.GetFieldValue(4), template.GetSource(), template.GetChecksum()})
            Assert.True(template.GetUseGrayscale() AndAlso template.GetAllowRotation() AndAlso Not template.GetUseInvert())
            ' A file that is no template leaves the template empty.
            IO.File.WriteAllText(file, "no template")
            Assert.False(template.LoadTemplate(file, True))
            Assert.Equal(0, template.GetRegionCount())
            Assert.Throws(Of ArgumentException)(Function() New FormTemplate(Path.Combine(m_folder, "none.tpl"), False))
        End Sub

        ''' <summary>True when a dark line runs level from x 30 to x 190.</summary>
        Private Shared Function HasLevelLine(ByVal page As Bitmap) As Boolean
            Return Enumerable.Range(0, page.Height).Any(Function(y) page.GetPixel(30, y).GetBrightness() < 0.5 AndAlso page.GetPixel(190, y).GetBrightness() < 0.5)
        End Function

        <Fact>
        Public Sub SkewedPageIsTurnedUpright()
            ' Text lines falling 3 degrees to the right are found and turned back.
            Using page As New Bitmap(240, 160)
                Using g As Graphics = Graphics.FromImage(page)
                    g.Clear(Color.White)
                    g.RotateTransform(3)
                    For y As Integer = 20 To 120 Step 20
                        g.FillRectangle(Brushes.Black, 20, y, 180, 4)
                    Next
                End Using
                Assert.False(HasLevelLine(page))
                Using upright As Image = ImageTools.AutoRotateImage(page)
                    Assert.True(HasLevelLine(New Bitmap(upright)))
                End Using
                Using turned As Image = ImageTools.RotateImage(page, 90)
                    Assert.Equal(New Size(160, 240), turned.Size)
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub OcrBoxesTheKeywordsInAPdf()
            Dim pdf As String = Path.Combine(m_folder, "letter.pdf")
            Dim builder As New PdfBuilder(m_source)
            builder.BeginDocument(False)
            Using page As Image = Image.FromStream(New MemoryStream(PageBlob(ImageFormat.Jpeg)))
                builder.AddImage(page)
            End Using
            Assert.True(builder.SaveFile(pdf))
            Dim content As New TelvoTra.FTR.PDFContent()
            content.AddPage("2" & vbTab & "2" & vbTab & "6" & vbTab & "2" & vbTab & "due" & vbCrLf & "2" & vbTab & "5" & vbTab & "6" & vbTab & "2" & vbTab & "date" & vbCrLf)
            Dim ocr As New PdfOcrProcessor(m_source)
            Assert.Equal(0, ocr.HighlightWithKeywords(pdf, """due"" total", content))
            Using doc As UglyToad.PdfPig.PdfDocument = UglyToad.PdfPig.PdfDocument.Open(pdf)
                Assert.NotEmpty(doc.GetPage(1).ExperimentalAccess.Paths)
            End Using
            ' The text of each page is followed by its marker.
            Using ms As New MemoryStream()
                content.WriteTo(ms, True)
                Assert.Equal("due" & vbTab & "date" & vbTab & Environment.NewLine & "s1423575698" & Environment.NewLine, ocr.ExtractText(ms.ToArray()))
            End Using
            ' The content must have as many pages as the PDF.
            content.AddPage("1" & vbTab & "1" & vbTab & "1" & vbTab & "1" & vbTab & "x" & vbCrLf)
            Assert.Equal(-2, ocr.HighlightWithKeywords(pdf, "due", content))
        End Sub

    End Class
End Namespace
