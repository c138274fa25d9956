Imports System.IO

''' <summary>
''' The trial's record (Trial.dat beside the settings file): the user who last signed in, when that
''' was, and how many sends there have been. Whether the trial is valid is the licence server's to
''' say; its terms are not in the repository and its stand-in (stubs/LicenseStore.vb) refuses, so
''' IsValid refuses too, whatever the record holds.
''' </summary>
Friend NotInheritable Class TrialTracker

    Private Shared ReadOnly RecordFile As String = Path.Combine(AppDirectory.LogFolder, "Trial.dat")

    Private _user As String = String.Empty
    Private _lastCheck As DateTime = DateTime.MinValue
    Private _uses As Integer = 0

    Public Sub Load()
        If Not File.Exists(RecordFile) Then Return
        Dim lines() As String = File.ReadAllLines(RecordFile)
        If lines.Length < 3 Then Return
        _user = lines(0)
        DateTime.TryParse(lines(1), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, _lastCheck)
        Integer.TryParse(lines(2), _uses)
    End Sub

    Public Function GetLastCheck() As DateTime
        Return _lastCheck
    End Function

    Public Function GetUser() As String
        Return _user
    End Function

    Public Function IsValid() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Records the user who has just signed in, at this time.
    ''' </summary>
    Public Sub SetUser(ByVal userName As String)
        Load()
        _user = userName
        _lastCheck = DateTime.Now
        Save()
    End Sub

    Public Sub RegisterUse()
        _uses += 1
        Save()
    End Sub

    Private Sub Save()
        Directory.CreateDirectory(AppDirectory.LogFolder)
        File.WriteAllLines(RecordFile, New String() {_user, _lastCheck.ToString("o"), _uses.ToString})
    End Sub

End Class
