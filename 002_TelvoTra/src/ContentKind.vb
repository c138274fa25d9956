''' <summary>
''' What a page's annotation group makes of it (ArchiveRepository.TryGetFile): an image, an
''' annotated one, a blank page, a link to a client file, or a cover page that links to a page.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Enum ContentKind
    Bitmap
    Annotated
    Blank
    ClientLink
    CoverPage
End Enum
