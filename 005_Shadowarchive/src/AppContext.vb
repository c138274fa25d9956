''' <summary>
''' The log of the archive classes: it writes nothing until a session client gives it the log file,
''' level and prefix of the archive's settings. Logger is another name of the same log.
''' </summary>
Friend NotInheritable Class AppContext

    Friend Shared ReadOnly Log As New TelvoTra.Utils.Log()

    Friend Shared ReadOnly Property Logger() As TelvoTra.Utils.Log
        Get
            Return Log
        End Get
    End Property

End Class
