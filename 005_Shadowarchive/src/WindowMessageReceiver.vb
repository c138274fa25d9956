''' <summary>
''' Tool window with no control box or taskbar button; debugListBox holds the messages.
''' </summary>
Public Class WindowMessageReceiver


End Class
