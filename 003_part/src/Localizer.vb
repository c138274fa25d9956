Imports System.IO

''' <summary>
''' Reads the settings file (AppDirectory.SettingsFile) and the texts of the user interface: a text
''' is looked up by its number in the [Language] section, and its default stands where there is none.
''' </summary>
Friend NotInheritable Class Localizer

    Public Shared Function GetString(ByVal id As Integer, ByVal defaultText As String) As String
        Dim text As String = GetString("Language", id.ToString)
        If text.Length = 0 Then Return defaultText
        Return text
    End Function

    Public Shared Function jw(ByVal id As Integer, ByVal defaultText As String) As String
        Return GetString(id, defaultText)
    End Function

    ''' <summary>
    ''' The value of key in section, or an empty string where the file, the section or the key is
    ''' missing. Names are compared without regard to case, as in Windows INI files.
    ''' </summary>
    Public Shared Function GetString(ByVal section As String, ByVal key As String) As String
        If Not File.Exists(AppDirectory.SettingsFile) Then Return String.Empty
        Dim inSection As Boolean = False
        For Each line As String In File.ReadAllLines(AppDirectory.SettingsFile)
            line = line.Trim
            If line.StartsWith("[") Then
                inSection = line.Equals("[" & section & "]", StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso line.StartsWith(key & "=", StringComparison.OrdinalIgnoreCase) Then
                Return line.Substring(key.Length + 1).Trim
            End If
        Next
        Return String.Empty
    End Function

End Class
