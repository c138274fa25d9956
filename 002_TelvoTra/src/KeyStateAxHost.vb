Imports System.Runtime.InteropServices

''' <summary>
''' Hidden from COM so this helper type is not exported to COM clients.
''' </summary>
<ComVisible(False)> _
Friend Class KeyStateAxHost
    Inherits AxHost

#Region "Dll-Región"
    ''' <summary>
    ''' Returns the current state of the given virtual key.
    ''' </summary>
    ''' <param name="vk">The key being interogated</param>
    Private Declare Function GetKeyState Lib "user32" (ByVal vk As Integer) As Short
#End Region

    Friend Sub New()
        MyBase.New(Guid.Empty.ToString())
    End Sub

End Class
