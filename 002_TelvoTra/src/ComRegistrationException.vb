''' <summary>
''' Serializable exception that carries a message and an inner exception, and can be rebuilt from
''' serialized data through its protected constructor.
''' </summary>
<Serializable> _
Public Class ComRegistrationException
    Inherits Exception
    Public Sub New()
    End Sub
    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
