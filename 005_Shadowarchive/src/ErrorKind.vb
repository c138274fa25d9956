''' <summary>
''' The kind of a line in the export's error status file; its number is written into the line.
''' None starts a run and clears the file.
''' </summary>
Public Enum ErrorKind
    None
    ProcessFailed
    NoArchiveFile
    ExportFailed
End Enum
