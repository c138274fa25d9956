''' <summary>
''' Values are implicit from zero; append new commands to keep existing numbers.
''' </summary>
Public Enum SessionCommand
    RemoveLock01
    RemoveLock02
    AddLock01
    AddLock02
    SetSessionDetails01
    UpdateUserEmail01
    UpdateWidthHeight
    InsertLicenseData
    InsertLicenseData02
    UpdateSystemExpirationDate
    ' The callers' names of commands that the gateways run under another name.
    DocumentSetResolution = UpdateWidthHeight
    RemoveLockLicTable = RemoveLock02
End Enum
