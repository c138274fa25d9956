''' <summary>
''' Serializable so the exception can cross application domain boundaries.
''' </summary>
<Serializable()> _
 Public Class ComRegistrationException
    Inherits Exception

    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As System.Exception)
        MyBase.New(message, inner)
    End Sub

End Class
