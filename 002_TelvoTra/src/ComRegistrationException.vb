<Serializable> _
Public Class ComRegistrationException
    Inherits Exception
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Keeps the underlying failure as inner so its stack trace survives.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub
End Class
