''' <summary>
''' A job of the classifier tray's queue: the item it is about, its type (train, rebuild, import or
''' batch), its parameters, its status and the instance that claimed it.
''' </summary>
Friend NotInheritable Class ClassifyJob

    Friend Enum JobStatus
        Pending
        Running
        Completed
        Failed
        TimedOut
    End Enum

    Friend JobId As Integer
    Friend ItemId As Integer
    Friend JobType As String = String.Empty
    Friend Parameters As String = String.Empty
    Friend Status As JobStatus = JobStatus.Pending
    Friend InstanceId As Integer

End Class
