''' <summary>
''' Names for the copies FileCopier makes.
''' </summary>
Friend NotInheritable Class UniqueNameHelper

    ''' <summary>
    ''' The path itself while no file holds it, else the first free "name 1.ext", "name 2.ext", ...
    ''' beside it (FilePackager.GetUniqueFileName), so a copy never lands on a file that is there.
    ''' keepCopy tells which kind of file asks; both kinds get a free name.
    ''' </summary>
    Friend Shared Function GetUniqueName(ByVal filePath As String, ByVal keepCopy As Boolean) As String
        Return FilePackager.GetUniqueFileName(filePath)
    End Function

End Class
