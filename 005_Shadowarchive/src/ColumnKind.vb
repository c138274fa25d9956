''' <summary>
''' What the filter column of an archive row makes of it (IImageService.TryGetImageInfo): a
''' changeable entry, one with an empty filter, a locked one, a selection, or a link to another
''' record, which the searchers call a folder or record reference.
''' </summary>
Public Enum ColumnKind
    Mutable
    Immutable
    Locked
    Selective
    Uneditable
    RecordReference = Uneditable
    Folder = Uneditable
End Enum
