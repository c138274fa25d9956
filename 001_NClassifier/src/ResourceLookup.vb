' Looks up strings in file-based .resources files in a given directory, and returns the key itself
' when the lookup throws.
Imports System.Resources

Friend NotInheritable Class ResourceLookup
    Dim _resourceDirectory As String
    Dim _resources As ResourceManager = Nothing
    Dim _log As TelvoTra.Utils.Log = Nothing
    Friend Sub New(ByVal resourceDirectory As String, ByVal log As TelvoTra.Utils.Log)
        _log = log
        _resourceDirectory = resourceDirectory
        ' Passing Nothing as the ResourceSet type selects the default ResourceSet reader.
        _resources = ResourceManager.CreateFileBasedResourceManager(StringTable.dvx(1770399577), _resourceDirectory, Nothing)
    End Sub
    Friend Function GetResourceString(ByVal key As String) As String
        Try
            Return _resources.GetString(key)
        Catch ex As Exception
            If Not _log Is Nothing Then
                _log.LogMessage(1, StringTable.dvx(1770399679), ex)
                _log.LogMessage(1, StringTable.dvx(1770399588), key, _resourceDirectory)
            End If
            ' Returning the key keeps callers running with readable text. A key that is simply
            ' absent does not reach this path, because GetString returns Nothing for it.
            Return key
        End Try
    End Function
End Class
