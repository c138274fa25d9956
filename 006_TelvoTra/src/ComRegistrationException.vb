''' <summary>
''' Exception type with the standard constructors, including the serialization constructor that lets
''' it be serialized.
''' </summary>
<Serializable()> _
 Public Class ComRegistrationException
    Inherits Exception

    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As System.Exception)
        MyBase.New(message, inner)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

End Class
