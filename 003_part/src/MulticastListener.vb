Imports System.Net.Sockets
Imports System.Net

''' <summary>
''' Simple multicast client
''' </summary>
Friend NotInheritable Class MulticastListener

#Region " Class variables "

    Private SocketBroadcast As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

    'Multicast address to listenTo
    Private pstrMCastAddress As String
    'Port number to listen to
    Private pintPort As Integer
    Private pintSendToPort As Integer

    'Default logging
    Private loggerMulticast As New Logger("Multicast Client", "TelvoTraArchive.log")

#End Region

#Region " Delegates and events "

    Friend Delegate Sub MessageReceivedHandler(ByVal p0 As String)
    Friend Event BroadcastReceivedAsString As MessageReceivedHandler

#End Region


#Region " Constructors "

    ''' <summary>
    ''' Creates a new class instance
    ''' </summary>
    ''' <param name="AddressIP">the multicast address</param>
    ''' <param name="source">the port number to listen to</param>
    ''' <param name="destination">the port number to send to</param>
    Public Sub New(AddressIP As String, source As Integer, destination As Integer)
        Try
            pstrMCastAddress = AddressIP
            pintPort = source
            pintSendToPort = destination

            'bind to local endpoint
            Dim loc As New IPEndPoint(IPAddress.Any, pintPort)
            SocketBroadcast.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Debug, 1)
            SocketBroadcast.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
            SocketBroadcast.Bind(loc)

            'Join Multi-cast group
            SocketBroadcast.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastTimeToLive, 2)
            Dim ip As IPAddress = IPAddress.Parse(pstrMCastAddress)
            SocketBroadcast.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, New MulticastOption(ip))

            'Wait for data
            WaitForDataReceiving()

        Catch ex As Exception
            loggerMulticast.WriteLog(1, "Creating socket: [{0}]", ex)
        End Try
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Close the socket
    ''' </summary>
    ''' <remarks>Should be called before program closes to avoid expections</remarks>
    Friend Sub CloseSocket()
        Try
            If Not (SocketBroadcast Is Nothing) Then
                SocketBroadcast.Close()
                SocketBroadcast = Nothing
            End If

        Catch ex As Exception
            loggerMulticast.WriteLog(1, "Closing socket: [{0}]", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the text to the multicast group
    ''' </summary>
    ''' <param name="text">the string to send</param>
    Friend Sub Send(text As String)
        Dim payload() As Byte = System.Text.Encoding.ASCII.GetBytes(text)

        Dim ip As IPAddress = IPAddress.Parse(pstrMCastAddress)
        Dim endPt As New IPEndPoint(ip, pintSendToPort)
        Dim loc As EndPoint = endPt
        SocketBroadcast.BeginSendTo(payload, 0, payload.Length, SocketFlags.None, loc, New AsyncCallback(AddressOf SendCallback), SocketBroadcast)

    End Sub

#End Region

#Region " Private Methods "

    Private Sub SendCallback(ByVal AsyncResult As IAsyncResult)
        Try

            Dim s As Socket = CType(AsyncResult.AsyncState, Socket)
            Dim bytesWritten As Integer = s.EndSendTo(AsyncResult)

        Catch ex As Exception
            loggerMulticast.WriteLog(1, "Sending data: [{0}]", ex)
        End Try
    End Sub


    Private Sub WaitForDataReceiving()
        Try

            'Set the EndPoint
            Dim endPt As New IPEndPoint(IPAddress.Any, pintSendToPort)
            Dim loc As EndPoint = endPt

            'Create an Async State class and store our socket
            Dim st As New ClientState
            st.Socket = Me.SocketBroadcast

            SocketBroadcast.BeginReceiveFrom(st.ReadBuffer, 0, 256, SocketFlags.None, loc, New AsyncCallback(AddressOf WaitForDataCallback), st)

        Catch ex As Exception
            loggerMulticast.WriteLog(1, "WaitingForData: [{0}]", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Receive data
    ''' </summary>
    ''' <param name="ar">asynchronous callback</param>
    Private Sub WaitForDataCallback(ByVal ar As IAsyncResult)
        Try

            'Create receiver endpoint
            Dim rcvEndPt As New IPEndPoint(IPAddress.Any, pintSendToPort)
            Dim rcvLoc As EndPoint = rcvEndPt

            Dim st As ClientState = CType(ar.AsyncState, ClientState)
            Dim s As Socket = st.Socket
            Dim bytesRead As Integer = s.EndReceiveFrom(ar, rcvLoc)

            Dim text As String = System.Text.Encoding.ASCII.GetString(st.ReadBuffer, 0, bytesRead)
            loggerMulticast.WriteLog(2, "UDP multicast received : [{0}]", text)

            'Raise an event giving the recieved data
            Try
                RaiseEvent BroadcastReceivedAsString(text)
            Catch handlerEx As Exception
                loggerMulticast.WriteLog(1, "WaitFor_Data Callback: [{0}]", handlerEx)
            End Try

            'Re-call
            s.BeginReceiveFrom(st.ReadBuffer, 0, 256, SocketFlags.None, rcvLoc, New AsyncCallback(AddressOf WaitForDataCallback), st)

        Catch ex As Exception
            loggerMulticast.WriteLog(1, "WaitFor_Data Callback: [{0}]", ex)
        End Try
    End Sub

#End Region
End Class
