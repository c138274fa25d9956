''' <summary>
''' Empty COM-hidden class with no members or behaviour at all.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class Progress

End Class
