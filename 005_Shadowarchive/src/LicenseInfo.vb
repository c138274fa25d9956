Friend NotInheritable Class LicenseInfo
    Private serialNumber As String
    Private expiry As Long

    Public Sub New()
        Me.SetSerial(String.Empty)
        Me.SetExpiry(0L)
    End Sub

    Public Sub New(ByVal serial As String, ByVal expiryValue As Long)
        Me.SetSerial(serial)
        Me.SetExpiry(expiryValue)
    End Sub

    Public Function GetSerial() As String
        Return Me.serialNumber
    End Function

    Public Sub SetSerial(ByVal serial As String)
        Me.serialNumber = serial
    End Sub

    Public Function GetExpiry() As Long
        Return Me.expiry
    End Function

    Public Sub SetExpiry(ByVal expiryValue As Long)
        Me.expiry = expiryValue
    End Sub
End Class
