Imports System.IO

''' <summary>
''' The program's settings file and log, and the texts of its windows: the settings are "key=value"
''' lines of an INI file, under [Settings] or a section of their own; a text is looked up by its
''' number in the [Language] section, and its default stands where there is none.
''' </summary>
Friend NotInheritable Class DatabasePaths

    Private Const SettingsSection As String = "Settings"
    Private Const LanguageSection As String = "Language"

    ''' <summary>
    ''' The settings file; by default Shadowarchive.ini in the user's application data folder.
    ''' </summary>
    Friend Shared SettingsFile As String = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Shadowarchive"), "Shadowarchive.ini")

    ''' <summary>
    ''' The folder of the settings file, which also takes the logs.
    ''' </summary>
    Friend Shared Function LogDirectory() As String
        Return Path.GetDirectoryName(SettingsFile)
    End Function

    Friend Shared Function LogPath() As String
        Return Path.Combine(LogDirectory(), "Shadowarchive.log")
    End Function

    ''' <summary>
    ''' The connection string of a database file in folder: the format fills the folder in.
    ''' </summary>
    Friend Shared Function BuildPath(ByVal folder As String, ByVal format As String) As String
        Return String.Format(format, folder)
    End Function

    Friend Shared Function GetText(ByVal id As Integer, ByVal defaultText As String) As String
        Return ReadKeyedValue(LanguageSection, id.ToString, defaultText)
    End Function

    Friend Shared Function GetHelpMsg(ByVal id As Integer, ByVal defaultText As String) As String
        Return GetText(id, defaultText)
    End Function

    Friend Shared Function ReadValue(ByVal key As String, ByVal defaultValue As String) As String
        Return ReadKeyedValue(SettingsSection, key, defaultValue)
    End Function

    ''' <summary>
    ''' The default also stands for a value that is not a whole number.
    ''' </summary>
    Friend Shared Function ReadValue(ByVal key As String, ByVal defaultValue As Integer) As Integer
        Dim value As Integer
        If Integer.TryParse(ReadKeyedValue(SettingsSection, key, String.Empty), value) Then Return value
        Return defaultValue
    End Function

    Friend Shared Sub WriteString(ByVal key As String, ByVal value As String)
        WriteKeyedString(SettingsSection, key, value)
    End Sub

    Friend Shared Sub WriteInteger(ByVal key As String, ByVal value As Integer)
        WriteKeyedString(SettingsSection, key, value.ToString)
    End Sub

    ''' <summary>
    ''' The value of key in section; the default where the file, the section, the key or a value is
    ''' missing. Names are compared without regard to case, as in Windows INI files.
    ''' </summary>
    Friend Shared Function ReadKeyedValue(ByVal section As String, ByVal key As String, ByVal defaultValue As String) As String
        Dim lines As List(Of String) = ReadLines()
        Dim index As Integer = FindKey(lines, section, key)
        If index < 0 Then Return defaultValue
        Dim value As String = lines(index).Substring(lines(index).IndexOf("="c) + 1).Trim
        If value.Length = 0 Then Return defaultValue
        Return value
    End Function

    ''' <summary>
    ''' Replaces the key's line, or adds it at the end of its section, adding the section at the
    ''' end of the file where it is missing; the folder of the file is made where it is missing.
    ''' </summary>
    Friend Shared Sub WriteKeyedString(ByVal section As String, ByVal key As String, ByVal value As String)
        Dim lines As List(Of String) = ReadLines()
        Dim line As String = key & "=" & value
        Dim index As Integer = FindKey(lines, section, key)
        If index >= 0 Then
            lines(index) = line
        Else
            Dim sectionIndex As Integer = lines.FindIndex(Function(l) IsSection(l, section))
            If sectionIndex < 0 Then
                lines.Add("[" & section & "]")
                lines.Add(line)
            Else
                Dim insertAt As Integer = sectionIndex + 1
                While insertAt < lines.Count AndAlso Not lines(insertAt).Trim.StartsWith("[")
                    insertAt += 1
                End While
                lines.Insert(insertAt, line)
            End If
        End If
        Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile))
        File.WriteAllLines(SettingsFile, lines.ToArray)
    End Sub

    Private Shared Function ReadLines() As List(Of String)
        If Not File.Exists(SettingsFile) Then Return New List(Of String)
        Return New List(Of String)(File.ReadAllLines(SettingsFile))
    End Function

    Private Shared Function IsSection(ByVal line As String, ByVal section As String) As Boolean
        Return line.Trim.Equals("[" & section & "]", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The index of the key's line in section, or -1.
    ''' </summary>
    Private Shared Function FindKey(ByVal lines As List(Of String), ByVal section As String, ByVal key As String) As Integer
        Dim inSection As Boolean = False
        For i As Integer = 0 To lines.Count - 1
            Dim line As String = lines(i).Trim
            If line.StartsWith("[") Then
                inSection = IsSection(line, section)
            ElseIf inSection AndAlso line.StartsWith(key & "=", StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

End Class
