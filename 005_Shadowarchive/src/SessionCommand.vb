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
    DocumentSetResolution
    InsertLicenseData
    InsertLicenseData02
    RemoveLockLicTable
    UpdateSystemExpirationDate
End Enum
