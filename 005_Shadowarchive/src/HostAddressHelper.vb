Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The IPv4 addresses of this machine, which licences are bound to.
''' </summary>
Friend NotInheritable Class HostAddressHelper

    Private Shared Function GetLocalAddresses() As IPAddress()
        Try
            Return Dns.GetHostAddresses(Dns.GetHostName())
        Catch ex As SocketException
            Return New IPAddress() {}
        End Try
    End Function

    ''' <summary>
    ''' The first IPv4 address of this machine; empty when it has none.
    ''' </summary>
    Friend Shared Function GetLocalIPv4() As String
        For Each address As IPAddress In GetLocalAddresses()
            If address.AddressFamily = AddressFamily.InterNetwork Then Return address.ToString()
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' True when address is a loopback address or one of this machine's.
    ''' </summary>
    Friend Shared Function IsLocalAddress(ByVal address As String) As Boolean
        Dim parsed As IPAddress = Nothing
        If Not IPAddress.TryParse(address, parsed) Then Return False
        If IPAddress.IsLoopback(parsed) Then Return True
        Return Array.IndexOf(GetLocalAddresses(), parsed) >= 0
    End Function

End Class
