''' <summary>
''' Exposes one Log instance, g_oLog, created with the module.
''' </summary>
Module LogModule

    Public g_oLog As Log = New Log()

End Module
