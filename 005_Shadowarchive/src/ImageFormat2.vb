''' <summary>
''' The format of a page image, or how a rendered one is sized: Fastest keeps the quickest
''' scaling, LargestByPercentMultiplied fits the image into the size asked for at full quality.
''' </summary>
Public Enum ImageFormat2
    None
    Bmp
    Jpeg
    Fastest
    LargestByPercentMultiplied
End Enum

''' <summary>
''' The three thumbnail sizes, indexes 0 to 2 of ImageUtilities' size table.
''' </summary>
Public Enum IconSizeKind
    Small
    Medium
    Large
End Enum

''' <summary>
''' Where a thumbnail comes from: the document's own file, an icon for its file type, or the
''' document's stored page images.
''' </summary>
Public Enum ImageSourceKind
    File
    Icon
    Page
End Enum

''' <summary>
''' How AdapterSource.GetIcon reads the text it is given: as a file extension.
''' </summary>
Public Enum ImageLoadMode
    Extension
End Enum

''' <summary>
''' Whether an image session works on the caller's thread or on a worker thread of its own.
''' </summary>
Public Enum ProcessingMode
    Direct
    Threaded
End Enum
