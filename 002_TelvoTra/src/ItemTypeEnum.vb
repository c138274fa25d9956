' Classifies an item as a folder, a graphical item or other.
Imports System.Runtime.InteropServices

<ComVisible(False)> _
Public Enum ItemTypeEnum
    ItemTypeFolder
    ItemTypeGraphical
    ItemTypeOther
End Enum
