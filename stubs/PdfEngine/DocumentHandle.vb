' Stand-in for the native PDF engine (PDFAccess.dll, vc10elib.dll, ftrExApi.dll, the engine beside
' rsocr.dll) and its wrapper class, which 002 calls hk.DocumentHandle and 005 PdfEngine. The DLLs are
' not in the repository. This class holds the members that those callers use, under each name they
' use, and does the work on served packages: PdfPig reads documents (pages, sizes, rotation, text,
' fonts, images and where they lie), PDFsharp writes them (pages, images, notes, highlight boxes,
' document information, saving to a file or to bytes).
' Rendering a page is a renderer's work, and no served package renders here: RenderPage is a plain
' stand-in that draws the page's images and its letters at their places with System.Drawing on a
' white bitmap of the page's size (no vector graphics, no embedded fonts).
' The native engine is unlocked with a key (a licence file name); the packages that this class runs
' on need none, so Initialize and the other start calls have nothing to check and answer 1.
' As the callers use them: 1, a handle, an id or a count means success and 0 failure. Documents
' opened for reading are kept by handle, and a page's id is its number. The document being written
' is measured in millimetres from its top left corner, as the callers size image pages.
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.Annotations
Imports PdfSharp.Pdf.IO
Imports Pig = UglyToad.PdfPig

Namespace TelvoTra.hk

    Public Class DocumentHandle

        Private m_LastError As String = String.Empty

        ' Documents opened for reading, by handle.
        Private ReadOnly m_Open As New Dictionary(Of Integer, Pig.PdfDocument)
        Private m_NextHandle As Integer = 1

        ' Documents being written. m_Docs(m_Sel) is the selected one, m_Page its selected page
        ' (1-based). m_Blank: it holds nothing but the blank pages that eNewPage made.
        Private ReadOnly m_Docs As New List(Of PdfDocument)
        Private m_Sel As Integer
        Private m_Page As Integer
        Private m_Blank As Boolean

        ' Images loaded for placing on pages, and the selected one.
        Private ReadOnly m_Images As New List(Of Byte())
        Private m_Image As Drawing.Image
        Private m_ImageData As Byte()

        ' Fonts by id (position + 1), for measuring text.
        Private ReadOnly m_Fonts As New List(Of String)
        Private ReadOnly m_FontFiles As New Drawing.Text.PrivateFontCollection
        Private m_Font As Integer
        Private m_FontSize As Double = 10

        ' Highlight drawing on the selected page: brushes by id, the selected one, the open graphics.
        Private ReadOnly m_Brushes As New List(Of XColor)
        Private m_Brush As Integer
        Private m_Gfx As XGraphics

        ''' <summary>
        ''' enginePath names the native DLL, which the stand-in does not load.
        ''' </summary>
        Public Sub New(ByVal enginePath As String)
            eRemoveAll()
        End Sub

#Region "Start"

        Public Function Initialize(ByVal key As String) As Integer
            Return 1
        End Function

        Public Function eGetModuleHandle(ByVal moduleName As String) As Integer
            Return 1
        End Function

        ''' <summary>
        ''' The callers name the native renderer here (options 5 and 6); the stand-in has one.
        ''' </summary>
        Public Function SetOption(ByVal optionId As Integer, ByVal value As String) As Integer
            Return 1
        End Function

        Public Function XFRGetLastError() As String
            Return m_LastError
        End Function

#End Region

#Region "Reading documents by handle (PdfPig)"

        ''' <summary>
        ''' Opens a PDF file for reading and returns its handle, or 0. The file is read whole, so it
        ''' stays free for the caller.
        ''' </summary>
        Public Function OpenDocument(ByVal fileName As String, ByVal password As String) As Integer
            Try
                Dim options As New Pig.ParsingOptions
                If Not String.IsNullOrEmpty(password) Then options.Password = password
                Dim doc As Pig.PdfDocument = Pig.PdfDocument.Open(System.IO.File.ReadAllBytes(fileName), options)
                m_Open.Add(m_NextHandle, doc)
                m_NextHandle += 1
                Return m_NextHandle - 1
            Catch ex As Exception
                m_LastError = ex.Message
                Return 0
            End Try
        End Function

        Public Function LoadDocument(ByVal fileName As String, ByVal password As String) As Integer
            Return OpenDocument(fileName, password)
        End Function

        Public Function CloseDocument(ByVal handle As Integer) As Integer
            Dim doc As Pig.PdfDocument = Nothing
            If Not m_Open.TryGetValue(handle, doc) Then Return 0
            m_Open.Remove(handle)
            doc.Dispose()
            Return 1
        End Function

        Public Function GetPageCount(ByVal handle As Integer) As Integer
            Dim doc As Pig.PdfDocument = Nothing
            If Not m_Open.TryGetValue(handle, doc) Then Return 0
            Return doc.NumberOfPages
        End Function

        Public Function GetPageId(ByVal handle As Integer, ByVal pageNumber As Integer) As Integer
            If pageNumber < 1 OrElse pageNumber > GetPageCount(handle) Then Return 0
            Return pageNumber
        End Function

        Private Function ReadPage(ByVal handle As Integer, ByVal pageId As Integer) As Pig.Content.Page
            If GetPageId(handle, pageId) = 0 Then Return Nothing
            Return m_Open(handle).GetPage(pageId)
        End Function

        ''' <summary>
        ''' The page's extent along its y axis, in points. The callers lay a page out dvm wide and dvl
        ''' high, and place image corners (x, y) within them, y running up from the bottom.
        ''' </summary>
        Public Function dvl(ByVal handle As Integer, ByVal pageId As Integer) As Double
            Dim page As Pig.Content.Page = ReadPage(handle, pageId)
            Return If(page Is Nothing, 0, page.CropBox.Bounds.Height)
        End Function

        ''' <summary>
        ''' The page's extent along its x axis, in points (see dvl).
        ''' </summary>
        Public Function dvm(ByVal handle As Integer, ByVal pageId As Integer) As Double
            Dim page As Pig.Content.Page = ReadPage(handle, pageId)
            Return If(page Is Nothing, 0, page.CropBox.Bounds.Width)
        End Function

        Public Function GetPageRotation(ByVal handle As Integer, ByVal pageId As Integer) As Integer
            Dim page As Pig.Content.Page = ReadPage(handle, pageId)
            Return If(page Is Nothing, 0, page.Rotation.Value)
        End Function

        ''' <summary>
        ''' Attribute 1 is the page's crop box; its value 5 is the box's bottom edge, which the callers
        ''' take off every y coordinate.
        ''' </summary>
        Public Function HasPageAttribute(ByVal handle As Integer, ByVal pageId As Integer, ByVal attribute As Integer) As Integer
            Return If(attribute = 1 AndAlso ReadPage(handle, pageId) IsNot Nothing, 1, 0)
        End Function

        Public Function GetPageAttributeValue(ByVal handle As Integer, ByVal pageId As Integer, ByVal attribute As Integer, ByVal valueId As Integer) As Double
            If HasPageAttribute(handle, pageId, attribute) = 0 OrElse valueId <> 5 Then Return 0
            Return ReadPage(handle, pageId).CropBox.Bounds.Bottom
        End Function

        ''' <summary>
        ''' The page's text (the callers ask with mode 4), empty when it has none.
        ''' </summary>
        Public Function GetPageText(ByVal handle As Integer, ByVal pageId As Integer, ByVal mode As Integer) As String
            Dim page As Pig.Content.Page = ReadPage(handle, pageId)
            Return If(page Is Nothing, String.Empty, page.Text)
        End Function

        ''' <summary>
        ''' The fonts of the page's text as ASCII lines: name, "Subset" where the name carries a
        ''' subset tag (ABCDEF+Name), and the kind of font.
        ''' </summary>
        Public Function GetPageTextBytes(ByVal handle As Integer, ByVal pageId As Integer) As Byte()
            Dim page As Pig.Content.Page = ReadPage(handle, pageId)
            Dim lines As New List(Of String)
            If page IsNot Nothing Then
                For Each letter As Pig.Content.Letter In page.Letters
                    Dim name As String = If(letter.FontName, String.Empty)
                    Dim font As Object = letter.GetFont()
                    Dim line As String = name & If(Text.RegularExpressions.Regex.IsMatch(name, "^[A-Z]{6}\+"), " Subset", String.Empty) &
                        " " & If(font Is Nothing, String.Empty, font.GetType().Name)
                    If Not lines.Contains(line) Then lines.Add(line)
                Next
            End If
            Return Text.Encoding.ASCII.GetBytes(String.Join(vbCrLf, lines))
        End Function

        ''' <summary>
        ''' The id of the page's image list (the page's id), or 0.
        ''' </summary>
        Public Function GetPageImageList(ByVal handle As Integer, ByVal pageId As Integer) As Integer
            Return GetPageId(handle, pageId)
        End Function

        Private Function PageImages(ByVal handle As Integer, ByVal listId As Integer) As List(Of Pig.Content.IPdfImage)
            Dim page As Pig.Content.Page = ReadPage(handle, listId)
            Return If(page Is Nothing, New List(Of Pig.Content.IPdfImage), page.GetImages().ToList())
        End Function

        Private Function ImageAt(ByVal handle As Integer, ByVal listId As Integer, ByVal imageNumber As Integer) As Pig.Content.IPdfImage
            Dim images As List(Of Pig.Content.IPdfImage) = PageImages(handle, listId)
            Return If(imageNumber < 1 OrElse imageNumber > images.Count, Nothing, images(imageNumber - 1))
        End Function

        Public Function GetImageCount(ByVal handle As Integer, ByVal listId As Integer) As Integer
            Return PageImages(handle, listId).Count
        End Function

        ''' <summary>
        ''' 400: 1 colour, 2 grey, 3 black and white; 401 and 402: width and height in pixels.
        ''' </summary>
        Public Function GetImageIntValue(ByVal handle As Integer, ByVal listId As Integer, ByVal imageNumber As Integer, ByVal valueId As Integer) As Integer
            Dim image As Pig.Content.IPdfImage = ImageAt(handle, listId, imageNumber)
            If image Is Nothing Then Return 0
            Select Case valueId
                Case 400
                    If image.IsImageMask OrElse image.BitsPerComponent = 1 Then Return 3
                    If image.ColorSpaceDetails IsNot Nothing AndAlso image.ColorSpaceDetails.BaseNumberOfColorComponents = 1 Then Return 2
                    Return 1
                Case 401
                    Return image.WidthInSamples
                Case 402
                    Return image.HeightInSamples
            End Select
            Return 0
        End Function

        ''' <summary>
        ''' The corners where the image lies on the page, in points, y running up: 501/502 the corner
        ''' of its first pixel (top left), 503/504 top right, 505/506 bottom right, 507/508 bottom left.
        ''' </summary>
        Public Function GetImageValue(ByVal handle As Integer, ByVal listId As Integer, ByVal imageNumber As Integer, ByVal valueId As Integer) As Double
            Dim image As Pig.Content.IPdfImage = ImageAt(handle, listId, imageNumber)
            Dim index As Integer = valueId - 501
            If image Is Nothing OrElse index < 0 OrElse index > 7 Then Return 0
            Dim b As UglyToad.PdfPig.Core.PdfRectangle = image.BoundingBox
            Dim corners() As UglyToad.PdfPig.Core.PdfPoint = {b.TopLeft, b.TopRight, b.BottomRight, b.BottomLeft}
            Return If(index Mod 2 = 0, corners(index \ 2).X, corners(index \ 2).Y)
        End Function

        ''' <summary>
        ''' The image as a file that System.Drawing reads (PNG, or the JPEG as stored), or no bytes.
        ''' </summary>
        Public Function GetImageData(ByVal handle As Integer, ByVal listId As Integer, ByVal imageNumber As Integer) As Byte()
            Dim image As Pig.Content.IPdfImage = ImageAt(handle, listId, imageNumber)
            Return If(image Is Nothing, New Byte() {}, ImageFile(image))
        End Function

        Private Shared Function ImageFile(ByVal image As Pig.Content.IPdfImage) As Byte()
            Dim png As Byte() = Nothing
            If image.TryGetPng(png) Then Return png
            Dim raw As Byte() = image.RawMemory.ToArray()
            If raw.Length > 1 AndAlso raw(0) = &HFF AndAlso raw(1) = &HD8 Then Return raw
            Return New Byte() {}
        End Function

        ''' <summary>
        ''' The page drawn as a PNG at dpi dots per inch (the plain stand-in named at the top of this
        ''' file; format is not looked at, the callers read the bytes with Image.FromStream).
        ''' </summary>
        Public Function RenderPage(ByVal handle As Integer, ByVal pageId As Integer, ByVal format As Integer, ByVal dpi As Integer) As Byte()
            Dim page As Pig.Content.Page = ReadPage(handle, pageId)
            If page Is Nothing Then Return New Byte() {}
            Dim box As UglyToad.PdfPig.Core.PdfRectangle = page.CropBox.Bounds
            Dim scale As Double = dpi / 72.0
            Dim place = Function(p As UglyToad.PdfPig.Core.PdfPoint) New Drawing.PointF(CSng((p.X - box.Left) * scale), CSng((box.Top - p.Y) * scale))
            Using bmp As New Drawing.Bitmap(Math.Max(1, CInt(box.Width * scale)), Math.Max(1, CInt(box.Height * scale)))
                Using g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
                    g.Clear(Drawing.Color.White)
                    For Each image As Pig.Content.IPdfImage In page.GetImages()
                        Dim data As Byte() = ImageFile(image)
                        If data.Length = 0 Then Continue For
                        Using part As New Drawing.Bitmap(New System.IO.MemoryStream(data))
                            g.DrawImage(part, New Drawing.PointF() {place(image.BoundingBox.TopLeft), place(image.BoundingBox.TopRight), place(image.BoundingBox.BottomLeft)})
                        End Using
                    Next
                    Dim family As Drawing.FontFamily = Drawing.FontFamily.GenericSansSerif
                    Dim ascent As Double = family.GetCellAscent(Drawing.FontStyle.Regular) / family.GetEmHeight(Drawing.FontStyle.Regular)
                    For Each letter As Pig.Content.Letter In page.Letters
                        Dim size As Double = Math.Max(1, letter.PointSize * scale)
                        Using f As New Drawing.Font(family, CSng(size), Drawing.GraphicsUnit.Pixel)
                            Dim baseline As Drawing.PointF = place(letter.StartBaseLine)
                            g.DrawString(letter.Value, f, Drawing.Brushes.Black, baseline.X, CSng(baseline.Y - size * ascent), Drawing.StringFormat.GenericTypographic)
                        End Using
                    Next
                End Using
                Using ms As New System.IO.MemoryStream
                    bmp.Save(ms, Drawing.Imaging.ImageFormat.Png)
                    Return ms.ToArray()
                End Using
            End Using
        End Function

#End Region

#Region "Writing documents (PDFsharp)"

        Private Function Doc() As PdfDocument
            Return m_Docs(m_Sel)
        End Function

        Private Function SelectedPage() As PdfPage
            If m_Page < 1 OrElse m_Page > Doc().PageCount Then Return Nothing
            Return Doc().Pages(m_Page - 1)
        End Function

        ''' <summary>
        ''' Starts over with one new, empty document.
        ''' </summary>
        Public Function eRemoveAll() As Integer
            EndDrawing()
            m_Docs.Clear()
            m_Docs.Add(New PdfDocument)
            m_Sel = 0
            m_Page = 0
            m_Blank = True
            Return 1
        End Function

        Public Function eDocumentCount() As Integer
            Return m_Docs.Count
        End Function

        ''' <summary>
        ''' A document's id is its place in the list.
        ''' </summary>
        Public Function eGetDocumentID(ByVal index As Integer) As Integer
            Return If(index < 1 OrElse index > m_Docs.Count, 0, index)
        End Function

        Public Function eSelectDocument(ByVal id As Integer) As Integer
            If eGetDocumentID(id) = 0 Then Return 0
            EndDrawing()
            If id - 1 <> m_Sel Then m_Blank = False
            m_Sel = id - 1
            m_Page = Doc().PageCount
            Return 1
        End Function

        Public Function eRemoveDocument(ByVal id As Integer) As Integer
            If eGetDocumentID(id) = 0 Then Return 0
            EndDrawing()
            m_Docs.RemoveAt(id - 1)
            If m_Docs.Count = 0 Then Return eRemoveAll()
            If id - 1 <= m_Sel Then m_Blank = False
            m_Sel = Math.Max(0, Math.Min(If(id - 1 < m_Sel, m_Sel - 1, m_Sel), m_Docs.Count - 1))
            m_Page = Doc().PageCount
            Return 1
        End Function

        ''' <summary>
        ''' Opens a PDF file for writing. While the selected document holds nothing but blank pages,
        ''' the file takes its place and its id is returned; otherwise the file is kept as a further
        ''' document, whose id eInsertPDF takes. 0 when the file can't be read.
        ''' </summary>
        Public Function eimport(ByVal fileName As String, ByVal password As String) As Integer
            Dim loaded As PdfDocument = OpenForWriting(fileName, password)
            If loaded Is Nothing Then Return 0
            EndDrawing()
            If m_Blank Then
                m_Docs(m_Sel) = loaded
                m_Blank = False
                m_Page = loaded.PageCount
                Return m_Sel + 1
            End If
            m_Docs.Add(loaded)
            Return m_Docs.Count
        End Function

        Private Function OpenForWriting(ByVal fileName As String, ByVal password As String) As PdfDocument
            Try
                Dim data As New System.IO.MemoryStream(System.IO.File.ReadAllBytes(fileName))
                If String.IsNullOrEmpty(password) Then Return PdfReader.Open(data, PdfDocumentOpenMode.Modify)
                Return PdfReader.Open(data, password, PdfDocumentOpenMode.Modify)
            Catch ex As Exception
                m_LastError = ex.Message
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Appends the pages of document id to the selected document and drops it from the list.
        ''' </summary>
        Public Function eInsertPDF(ByVal id As Integer) As Integer
            If eGetDocumentID(id) = 0 OrElse id - 1 = m_Sel Then Return 0
            EndDrawing()
            Dim source As PdfDocument = PdfReader.Open(New System.IO.MemoryStream(SaveDocument(m_Docs(id - 1))), PdfDocumentOpenMode.Import)
            For Each page As PdfPage In source.Pages
                Doc().AddPage(page)
            Next
            m_Docs.RemoveAt(id - 1)
            If id - 1 < m_Sel Then m_Sel -= 1
            m_Blank = False
            m_Page = Doc().PageCount
            Return 1
        End Function

        ''' <summary>
        ''' Inserts a blank page at position (1-based) and selects it; returns the page count.
        ''' </summary>
        Public Function eNewPage(ByVal position As Integer) As Integer
            EndDrawing()
            m_Page = Math.Max(1, Math.Min(position, Doc().PageCount + 1))
            Doc().InsertPage(m_Page - 1)
            Return Doc().PageCount
        End Function

        ''' <summary>
        ''' Adds a blank page after the selected one and selects it (the callers call it before
        ''' each image page after the first).
        ''' </summary>
        Public Function eRemovePage() As Integer
            Return eNewPage(m_Page + 1)
        End Function

        Public Function eSelectPage(ByVal pageNumber As Integer) As Integer
            If pageNumber < 1 OrElse pageNumber > Doc().PageCount Then Return 0
            EndDrawing()
            m_Page = pageNumber
            Return 1
        End Function

        Public Function ePageCount() As Integer
            Return Doc().PageCount
        End Function

        Public Function eSetPageSize(ByVal width As Double, ByVal height As Double) As Integer
            Dim page As PdfPage = SelectedPage()
            If page Is Nothing Then Return 0
            EndDrawing()
            page.Width = XUnit.FromMillimeter(width)
            page.Height = XUnit.FromMillimeter(height)
            Return 1
        End Function

        ''' <summary>
        ''' Loads an image (any file System.Drawing reads) and returns its id, or 0.
        ''' </summary>
        Public Function eLoadFromMemory(ByVal data As Byte(), ByVal options As Integer) As Integer
            Try
                Drawing.Image.FromStream(New System.IO.MemoryStream(data)).Dispose()
            Catch ex As Exception
                m_LastError = ex.Message
                Return 0
            End Try
            m_Images.Add(data)
            Return m_Images.Count
        End Function

        Public Function eLoadFromFile(ByVal fileName As String, ByVal options As Integer) As Integer
            Try
                Return eLoadFromMemory(System.IO.File.ReadAllBytes(fileName), options)
            Catch ex As Exception
                m_LastError = ex.Message
                Return 0
            End Try
        End Function

        Public Function eSelectImage(ByVal id As Integer) As Integer
            If id < 1 OrElse id > m_Images.Count Then Return 0
            If m_Image IsNot Nothing Then m_Image.Dispose()
            m_ImageData = m_Images(id - 1)
            m_Image = Drawing.Image.FromStream(New System.IO.MemoryStream(m_ImageData))
            Return 1
        End Function

        Public Function eImageWidth() As Integer
            Return If(m_Image Is Nothing, 0, m_Image.Width)
        End Function

        Public Function eImageHeight() As Integer
            Return If(m_Image Is Nothing, 0, m_Image.Height)
        End Function

        Public Function eImageResolutionX() As Integer
            Return If(m_Image Is Nothing, 0, CInt(m_Image.HorizontalResolution))
        End Function

        Public Function eImageResolutionY() As Integer
            Return If(m_Image Is Nothing, 0, CInt(m_Image.VerticalResolution))
        End Function

        ''' <summary>
        ''' Draws the selected image on the selected page, in millimetres from its top left corner.
        ''' JPEG goes in as it is, any other image as PNG.
        ''' </summary>
        Public Function eAddImageToPage(ByVal x As Double, ByVal y As Double, ByVal width As Double, ByVal height As Double) As Integer
            Dim page As PdfPage = SelectedPage()
            If page Is Nothing OrElse m_Image Is Nothing Then Return 0
            EndDrawing()
            Dim data As Byte() = m_ImageData
            If Not m_Image.RawFormat.Equals(Drawing.Imaging.ImageFormat.Jpeg) Then
                Using ms As New System.IO.MemoryStream
                    m_Image.Save(ms, Drawing.Imaging.ImageFormat.Png)
                    data = ms.ToArray()
                End Using
            End If
            Using gfx As XGraphics = XGraphics.FromPdfPage(page, XGraphicsPdfPageOptions.Append, XGraphicsUnit.Millimeter), image As XImage = XImage.FromStream(New System.IO.MemoryStream(data))
                gfx.DrawImage(image, x, y, width, height)
            End Using
            m_Blank = False
            Return 1
        End Function

        ''' <summary>
        ''' Adds a note to the selected page: its top left corner at the fractions left and top of the
        ''' page, width and height in millimetres, title, contents and an RGB colour (0-255). The
        ''' callers' third to fifth and last arguments carry nothing that a note shows. Returns the
        ''' page's annotation count, or 0.
        ''' </summary>
        Public Function eAddTextToPage(ByVal left As Double, ByVal top As Double, ByVal angle As Double, ByVal lineTop As Double, ByVal lineBottom As Double,
                                       ByVal width As Double, ByVal height As Double, ByVal title As String, ByVal contents As String,
                                       ByVal red As Double, ByVal green As Double, ByVal blue As Double, ByVal options As Integer) As Integer
            Dim page As PdfPage = SelectedPage()
            If page Is Nothing Then Return 0
            Dim x As Double = left * page.Width.Point
            Dim y As Double = page.Height.Point - top * page.Height.Point
            Dim w As Double = XUnit.FromMillimeter(width).Point
            Dim h As Double = XUnit.FromMillimeter(height).Point
            Dim note As New PdfTextAnnotation With {.Title = title, .Contents = contents, .Color = XColor.FromArgb(CInt(red), CInt(green), CInt(blue)),
                .Rectangle = New PdfRectangle(New XRect(x, y - h, w, h))}
            page.Annotations.Add(note)
            m_Blank = False
            Return page.Annotations.Count
        End Function

        ''' <summary>
        ''' Document information: 5 author, 6 keywords.
        ''' </summary>
        Public Function eSetInfo(ByVal field As Integer, ByVal value As String) As Integer
            Select Case field
                Case 5
                    Doc().Info.Author = value
                Case 6
                    Doc().Info.Keywords = value
                Case Else
                    Return 0
            End Select
            Return 1
        End Function

        ''' <summary>
        ''' 2: the number of the selected document's pages that carry text (0 when none does).
        ''' </summary>
        Public Function ePreferences(ByVal what As Integer) As Integer
            If what <> 2 OrElse Doc().PageCount = 0 Then Return 0
            Dim total As Integer
            Dim withoutText As Integer = PagesWithoutText(Snapshot(), String.Empty, total)
            Return total - withoutText
        End Function

        ''' <summary>
        ''' Reads a PDF file and returns the number of its pages without text: 0 when every page
        ''' carries text, -1 when it can't be read.
        ''' </summary>
        Public Function eLoad(ByVal fileName As String, ByVal password As String, ByVal mode As Integer, ByVal options As Integer) As Integer
            Try
                Return PagesWithoutText(System.IO.File.ReadAllBytes(fileName), password, 0)
            Catch ex As Exception
                m_LastError = ex.Message
                Return -1
            End Try
        End Function

        Private Shared Function PagesWithoutText(ByVal data As Byte(), ByVal password As String, ByRef total As Integer) As Integer
            Dim options As New Pig.ParsingOptions
            If Not String.IsNullOrEmpty(password) Then options.Password = password
            Using doc As Pig.PdfDocument = Pig.PdfDocument.Open(data, options)
                total = doc.NumberOfPages
                Return doc.GetPages().Count(Function(p) p.Letters.Count = 0)
            End Using
        End Function

        Public Function eSaveToMemory() As Byte()
            Return Snapshot()
        End Function

        Public Function eSavePDF(ByVal fileName As String) As Integer
            Try
                System.IO.File.WriteAllBytes(fileName, Snapshot())
                Return 1
            Catch ex As Exception
                m_LastError = ex.Message
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' The selected document as PDF bytes. PDFsharp saves a document only once, so the work goes
        ''' on in the copy read back from those bytes.
        ''' </summary>
        Private Function Snapshot() As Byte()
            EndDrawing()
            Dim data As Byte() = SaveDocument(Doc())
            m_Docs(m_Sel) = PdfReader.Open(New System.IO.MemoryStream(data), PdfDocumentOpenMode.Modify)
            Return data
        End Function

        Private Shared Function SaveDocument(ByVal document As PdfDocument) As Byte()
            Using ms As New System.IO.MemoryStream
                document.Save(ms, False)
                Return ms.ToArray()
            End Using
        End Function

#End Region

#Region "Fonts"

        ''' <summary>
        ''' Adds a font by name (the callers pass style 0) and returns its id.
        ''' </summary>
        Public Function dut(ByVal fontName As String, ByVal style As Integer) As Integer
            m_Fonts.Add(fontName)
            Return m_Fonts.Count
        End Function

        ''' <summary>
        ''' Loads a TrueType font file and returns its font id, or 0.
        ''' </summary>
        Public Function eLoadFontData(ByVal fileName As String, ByVal style As Integer, ByVal options As Integer) As Integer
            Try
                m_FontFiles.AddFontFile(fileName)
                Return dut(m_FontFiles.Families(m_FontFiles.Families.Length - 1).Name, style)
            Catch ex As Exception
                m_LastError = ex.Message
                Return 0
            End Try
        End Function

        Public Function dvv() As Integer
            Return m_Fonts.Count
        End Function

        ''' <summary>
        ''' The id of the font at index (1-based); a font's id is its place.
        ''' </summary>
        Public Function dwp(ByVal index As Integer) As Integer
            Return If(index < 1 OrElse index > m_Fonts.Count, 0, index)
        End Function

        Public Function dzz(ByVal fontId As Integer) As Integer
            If dwp(fontId) = 0 Then Return 0
            m_Font = fontId
            Return 1
        End Function

        Public Function dwa() As String
            Return If(m_Font = 0, String.Empty, m_Fonts(m_Font - 1))
        End Function

        Public Function duz(ByVal size As Double) As Integer
            If size <= 0 Then Return 0
            m_FontSize = size
            Return 1
        End Function

        ''' <summary>
        ''' The width in points of text in the selected font and size (0 without a font).
        ''' </summary>
        Public Function dxy(ByVal text As String) As Double
            If m_Font = 0 Then Return 0
            Dim family As Drawing.FontFamily = m_FontFiles.Families.FirstOrDefault(Function(f) f.Name = dwa())
            Using bmp As New Drawing.Bitmap(1, 1), g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp),
                  font As Drawing.Font = If(family Is Nothing, New Drawing.Font(dwa(), CSng(m_FontSize), Drawing.GraphicsUnit.Point), New Drawing.Font(family, CSng(m_FontSize), Drawing.GraphicsUnit.Point)),
                  format As New Drawing.StringFormat(Drawing.StringFormat.GenericTypographic)
                g.PageUnit = Drawing.GraphicsUnit.Point
                format.FormatFlags = format.FormatFlags Or Drawing.StringFormatFlags.MeasureTrailingSpaces
                Return g.MeasureString(text, font, New Drawing.PointF(0, 0), format).Width
            End Using
        End Function

#End Region

#Region "Highlighting (PDFsharp)"

        Public Function XFRInit(ByVal fileName As String, ByVal password As String) As Integer
            Dim loaded As PdfDocument = OpenForWriting(fileName, password)
            If loaded Is Nothing Then Return 0
            eRemoveAll()
            m_Docs(0) = loaded
            m_Blank = False
            Return 1
        End Function

        ''' <summary>
        ''' Starts drawing on the selected page.
        ''' </summary>
        Public Function XFRNewPDFPage() As Integer
            Dim page As PdfPage = SelectedPage()
            If page Is Nothing Then Return 0
            EndDrawing()
            m_Gfx = XGraphics.FromPdfPage(page, XGraphicsPdfPageOptions.Append, XGraphicsUnit.Millimeter)
            Return 1
        End Function

        ''' <summary>
        ''' Ends the drawing that XFRNewPDFPage started; 0 when none was open.
        ''' </summary>
        Public Function XFRPDFPutTextOnFontBrush(ByVal fontId As Integer, ByVal options As Integer) As Integer
            If m_Gfx Is Nothing Then Return 0
            EndDrawing()
            Return 1
        End Function

        Private Sub EndDrawing()
            If m_Gfx Is Nothing Then Return
            m_Gfx.Dispose()
            m_Gfx = Nothing
        End Sub

        Public Function XFRNewBrush() As Integer
            m_Brushes.Add(XColors.Black)
            Return m_Brushes.Count
        End Function

        Public Function XFRSelectBrush(ByVal brushId As Integer) As Integer
            If brushId < 1 OrElse brushId > m_Brushes.Count Then Return 0
            m_Brush = brushId
            Return 1
        End Function

        ''' <summary>
        ''' Sets the selected brush's colour, each part from 0 to 1.
        ''' </summary>
        Public Function XFRSetBrush(ByVal red As Double, ByVal green As Double, ByVal blue As Double) As Integer
            If m_Brush = 0 Then Return 0
            Dim c As XColor = m_Brushes(m_Brush - 1)
            m_Brushes(m_Brush - 1) = XColor.FromArgb(CInt(c.A * 255), CInt(red * 255), CInt(green * 255), CInt(blue * 255))
            Return 1
        End Function

        ''' <summary>
        ''' Sets the selected brush's opacity, from 0 to 255.
        ''' </summary>
        Public Function XFRSetBrushFillAlpha(ByVal alpha As Integer) As Integer
            If m_Brush = 0 Then Return 0
            Dim c As XColor = m_Brushes(m_Brush - 1)
            m_Brushes(m_Brush - 1) = XColor.FromArgb(alpha, c.R, c.G, c.B)
            Return 1
        End Function

        ''' <summary>
        ''' Draws a rectangle with the selected brush, in millimetres from the page's top left corner:
        ''' filled when fill is 1, else outlined.
        ''' </summary>
        Public Function XFRDrawRectangle(ByVal left As Double, ByVal top As Double, ByVal width As Double, ByVal height As Double, ByVal fill As Integer) As Integer
            If m_Gfx Is Nothing OrElse m_Brush = 0 Then Return 0
            Dim c As XColor = m_Brushes(m_Brush - 1)
            If fill = 1 Then
                m_Gfx.DrawRectangle(New XSolidBrush(c), left, top, width, height)
            Else
                m_Gfx.DrawRectangle(New XPen(c), left, top, width, height)
            End If
            m_Blank = False
            Return 1
        End Function

#End Region

#Region "The same members under the names that other callers use"

        ' 005 PdfImageExporter.
        Public Function GetPageWidth(ByVal handle As Integer, ByVal pageId As Integer) As Double
            Return dvl(handle, pageId)
        End Function

        Public Function GetPageHeight(ByVal handle As Integer, ByVal pageId As Integer) As Double
            Return dvm(handle, pageId)
        End Function

        ' 002 PdfHighlighter.
        Public Function XFRInit(ByVal key As String) As Integer
            Return Initialize(key)
        End Function

        Public Function XFRSetExtOCRReg(ByVal optionId As Integer, ByVal value As String) As Integer
            Return SetOption(optionId, value)
        End Function

        Public Function XFRGetPageCount() As Integer
            Return ePageCount()
        End Function

        Public Function XFRGetSearchIterator(ByVal pageNumber As Integer) As Integer
            Return eSelectPage(pageNumber)
        End Function

        Public Function XFRSetCurrentPage(ByVal pageNumber As Integer) As Integer
            Return eSelectPage(pageNumber)
        End Function

        Public Function XFRNewFont(ByVal fontName As String) As Integer
            Return dut(fontName, 0)
        End Function

        Public Function XFRSelectFont(ByVal fontId As Integer) As Integer
            Return dzz(fontId)
        End Function

        Public Function XFRSavePDF(ByVal fileName As String) As Integer
            Return eSavePDF(fileName)
        End Function

        ' 005 PdfOcrProcessor.
        Public Function LogFile(ByVal key As String) As Integer
            Return Initialize(key)
        End Function

        Public Function TextCase(ByVal optionId As Integer, ByVal value As String) As Integer
            Return SetOption(optionId, value)
        End Function

        Public Function PDFOpen(ByVal fileName As String, ByVal password As String) As Integer
            Return XFRInit(fileName, password)
        End Function

        Public Function PDFGetThumbCount() As String
            Return XFRGetLastError()
        End Function

        Public Function PDFGetPageCount() As Integer
            Return ePageCount()
        End Function

        Public Function PDFForward(ByVal pageNumber As Integer) As Integer
            Return eSelectPage(pageNumber)
        End Function

        Public Function PDFSetPage(ByVal pageNumber As Integer) As Integer
            Return eSelectPage(pageNumber)
        End Function

        Public Function GfxStart() As Integer
            Return XFRNewPDFPage()
        End Function

        Public Function PDFOutlineFindItem(ByVal fontName As String) As Integer
            Return dut(fontName, 0)
        End Function

        Public Function GetFormColor() As Integer
            Return XFRNewBrush()
        End Function

        Public Function GetFormImageType(ByVal brushId As Integer) As Integer
            Return XFRSelectBrush(brushId)
        End Function

        Public Function GfxSetSize(ByVal red As Double, ByVal green As Double, ByVal blue As Double) As Integer
            Return XFRSetBrush(red, green, blue)
        End Function

        Public Function GfxSetRGBColor(ByVal alpha As Integer) As Integer
            Return XFRSetBrushFillAlpha(alpha)
        End Function

        Public Function PDFGetCoords(ByVal left As Double, ByVal top As Double, ByVal width As Double, ByVal height As Double, ByVal fill As Integer) As Integer
            Return XFRDrawRectangle(left, top, width, height, fill)
        End Function

        Public Function GfxFinish(ByVal fontId As Integer) As Integer
            Return dzz(fontId)
        End Function

        Public Function PDFClose(ByVal fontId As Integer, ByVal options As Integer) As Integer
            Return XFRPDFPutTextOnFontBrush(fontId, options)
        End Function

        Public Function PDFSave(ByVal fileName As String) As Integer
            Return eSavePDF(fileName)
        End Function

        ' 005 MergeFormats.
        Public Function fkn() As Integer
            Return dvv()
        End Function

        Public Function flc(ByVal index As Integer) As Integer
            Return dwp(index)
        End Function

        Public Function fnn(ByVal fontId As Integer) As Integer
            Return dzz(fontId)
        End Function

        Public Function kbs() As String
            Return dwa()
        End Function

        Public Function fjs(ByVal fontName As String, ByVal style As Integer) As Integer
            Return dut(fontName, style)
        End Function

        Public Function fjy(ByVal size As Double) As Integer
            Return duz(size)
        End Function

        Public Function kbn(ByVal text As String) As Double
            Return dxy(text)
        End Function

#End Region

    End Class

End Namespace
