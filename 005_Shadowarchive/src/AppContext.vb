''' <summary>
''' The log of the archive classes: it writes nothing until a session client gives it the log file,
''' level and prefix of the archive's settings. Logger and fuw are other names of the same log.
''' </summary>
Friend NotInheritable Class AppContext

    Friend Shared ReadOnly Log As New TelvoTra.Utils.Log()

    Friend Shared ReadOnly Property Logger() As TelvoTra.Utils.Log
        Get
            Return Log
        End Get
    End Property

    Friend Shared ReadOnly Property fuw() As TelvoTra.Utils.Log
        Get
            Return Log
        End Get
    End Property

End Class
