' Stand-in for the Interop Forms Toolkit's toolbox (Microsoft.InteropFormTools), which exists only
' on Windows with the toolkit installed. The library only creates one and keeps it referenced.
Namespace Global.Microsoft.InteropFormTools
    Friend Class InteropToolbox
    End Class
End Namespace
