''' <summary>
''' Enumerations that classify a PDF's kind and pick an output format.
''' </summary>
Public Enum PdfDocumentType
    PDFTypeUnknown
    PDFTypeImageOnly
    PDFTypeSearchable
    PDFTypeNormal
End Enum

Public Enum OutputFormat
    PDFImageOnly
    PDFSearchable
    Graphical
    RTF
    UseDefault
End Enum
