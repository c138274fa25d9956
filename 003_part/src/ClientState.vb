Imports System.Net.Sockets
Imports System.Text

Friend NotInheritable Class ClientState

    Public Socket As Socket    'holds reference to socket
    Public ReadBuffer As Byte()    'receives data read from the socket
    Public TextBuilder As StringBuilder 'holds actual data read from buffer
    Public Sub New()
        Socket = Nothing               'socket is empty now
        ' VB array bounds are upper indexes, so this buffer holds 257 bytes.
        ReadBuffer = New Byte(256) {}
        TextBuilder = New StringBuilder

    End Sub
End Class
