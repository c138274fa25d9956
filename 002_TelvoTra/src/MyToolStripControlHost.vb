Imports System.Windows.Forms

Public Class MyToolStripControlHost
    Inherits ToolStripControlHost

    Sub New()
        ' Hosts a fresh empty Control so this item can be created without arguments.
        MyBase.New(New Control)
    End Sub

    Sub New(ByVal c As Control)
        MyBase.New(c)
    End Sub
End Class
