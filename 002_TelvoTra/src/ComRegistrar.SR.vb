''' <summary>
''' The messages ComRegistrar reports.
''' </summary>
Friend NotInheritable Class SR
    Friend Const RegistrationFailed As String = "The control could not be registered for COM."
    Friend Const UnregistrationFailed As String = "The control could not be unregistered from COM."
    Friend Const ArgumentNull As String = "The argument must not be Nothing."
    Friend Const MustInheritFromControl As String = "The type must inherit from System.Windows.Forms.Control."
    Friend Const TypeBeingRegistered As String = "Type being registered: {0}"
End Class
