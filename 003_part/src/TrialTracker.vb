Imports Microsoft.Win32

''' <summary>
''' The trial's record in the registry: the user who last signed in, when that was, and how many
''' sends there have been. The trial is valid while a signed-in user is on record.
''' </summary>
Friend NotInheritable Class TrialTracker

    Private Const TrialKey As String = RegistryHelper.KeyPath & "\Trial"

    Private _user As String = String.Empty
    Private _lastCheck As DateTime = DateTime.MinValue

    Public Sub Load()
        _user = If(Registry.GetValue(TrialKey, "User", Nothing), String.Empty).ToString
        Dim lastCheck As String = If(Registry.GetValue(TrialKey, "LastCheck", Nothing), String.Empty).ToString
        If Not DateTime.TryParse(lastCheck, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, _lastCheck) Then
            _lastCheck = DateTime.MinValue
        End If
    End Sub

    Public Function GetLastCheck() As DateTime
        Return _lastCheck
    End Function

    Public Function GetUser() As String
        Return _user
    End Function

    Public Function IsValid() As Boolean
        Return _user.Length > 0
    End Function

    ''' <summary>
    ''' Records the user who has just signed in, at this time.
    ''' </summary>
    Public Sub SetUser(ByVal userName As String)
        _user = userName
        _lastCheck = DateTime.Now
        Registry.SetValue(TrialKey, "User", _user)
        Registry.SetValue(TrialKey, "LastCheck", _lastCheck.ToString("o"))
    End Sub

    Public Sub RegisterUse()
        Dim uses As Integer = CInt(If(Registry.GetValue(TrialKey, "Uses", Nothing), 0))
        Registry.SetValue(TrialKey, "Uses", uses + 1)
    End Sub

End Class
