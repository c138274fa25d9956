' Serves requests over a Windows named pipe on a thread-pool thread and also sends requests to
' such pipes. SendMessage creates the pipe instance, and StartListening queues ListenLoop.
' ListenLoop repeatedly accepts one client, reads one ASCII message, lets the registered handlers
' build a reply, writes the reply and disconnects. StopListening clears the flag and sends the
' stop message through ExchangeMessage, so the blocked accept returns before the handle is closed.
Imports System.Runtime.CompilerServices

Friend NotInheritable Class PipeServer
    Private _buffer(10000) As Byte
    Private _pipeHandle As IntPtr
    Private _listening As Boolean = False
    Private _pipeName As String = String.Empty
    ''' <summary>
    ''' Multicast delegate. Handlers run in registration order and share one ByRef reply, so a later
    ''' handler sees an earlier handler's reply and may overwrite it.
    ''' </summary>
    Private _messageHandlers As MessageReceivedHandler

    Private Declare Auto Function CreateNamedPipe Lib "kernel32" (ByVal lpName As String, ByVal dwOpenMode As Integer, ByVal dwPipeMode As Integer, ByVal nMaxInstances As Integer, ByVal nOutBufferSize As Integer, ByVal nInBufferSize As Integer, ByVal nDefaultTimeOut As Integer, ByVal lpSecurityAttributes As IntPtr) As IntPtr
    Private Declare Function ConnectNamedPipe Lib "kernel32" (ByVal hNamedPipe As IntPtr, ByVal lpOverlapped As IntPtr) As Boolean
    Private Declare Function DisconnectNamedPipe Lib "kernel32" (ByVal hNamedPipe As IntPtr) As Integer
    Public Declare Function CallNamedPipeA Lib "kernel32" (ByVal lpNamedPipeName As String, ByRef lpInBuffer As Byte, ByVal nInBufferSize As Integer, ByRef lpOutBuffer As Byte, ByVal nOutBufferSize As Integer, ByRef lpBytesRead As Integer, ByVal nTimeOut As Integer) As Integer
    Public Declare Function WriteFile Lib "kernel32" (ByVal hFile As IntPtr, ByRef lpBuffer As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As IntPtr) As Integer
    Private Declare Function ReadFile Lib "kernel32" (ByVal hFile As IntPtr, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As IntPtr) As Integer
    Private Declare Function FlushFileBuffers Lib "kernel32" (ByVal hFile As IntPtr) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Integer

    Private Shared _log As TelvoTra.Utils.AppLog = New TelvoTra.Utils.AppLog(StringTable.dvx(1770398646), StringTable.dvx(1770398648))
    Public Sub New()
    End Sub
    'callback functions, delegates
    Public Delegate Sub MessageReceivedHandler(ByVal message As String, ByRef reply As String)
    ''' <summary>
    ''' Synchronized locks on the instance, so concurrent Add and Remove calls cannot lose a handler
    ''' while the immutable delegate chain is rebuilt.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub AddMessageHandler(ByVal handler As MessageReceivedHandler)
        _messageHandlers = CType([Delegate].Combine(_messageHandlers, handler), MessageReceivedHandler)
    End Sub
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub RemoveMessageHandler(ByVal handler As MessageReceivedHandler)
        _messageHandlers = CType([Delegate].Remove(_messageHandlers, handler), MessageReceivedHandler)
    End Sub
    ''' <summary>
    ''' Returns the pipe name stored by SendMessage, not any message text.
    ''' </summary>
    Public Function GetLastMessage() As String
        Return _pipeName
    End Function
    Friend Sub SendMessage(ByVal pipeName As String)
        If _log.LogLevel > 1 Then _log.LogMessage(2, StringTable.dvx(1770398612), pipeName, System.Threading.Thread.CurrentThread.Priority)
        _pipeName = pipeName
        ' Open mode &H80000003 is write-through plus duplex access. Pipe mode 6 is message type
        ' with message read mode, in blocking mode. The remaining arguments allow up to 10
        ' instances, a 10000-byte output buffer, a 2000-byte input buffer and a 10000 ms default
        ' timeout.
        _pipeHandle = CreateNamedPipe(StringTable.dvx(1770398528) & pipeName, &H80000003, 6, 10, 10000, 2000, 10000, IntPtr.Zero)
    End Sub
    Friend Sub StartListening()
        _listening = True
        Dim callback As New System.Threading.WaitCallback(AddressOf ListenLoop)
        System.Threading.ThreadPool.QueueUserWorkItem(callback)
    End Sub
    Private Sub ListenLoop(ByVal state As Object)
        ' Holds 257 bytes because VB array bounds are inclusive; only the first 257 bytes of a
        ' longer message are read.
        Dim buffer(256) As Byte
        Dim connected As Boolean, bytesRead As Integer, result As Long, received As String, reply As String
        Try
            Do
                connected = ConnectNamedPipe(_pipeHandle, IntPtr.Zero) ' Accept a client connect (blocking call)
                bytesRead = buffer.Length
                result = ReadFile(_pipeHandle, buffer, buffer.Length, bytesRead, IntPtr.Zero)
                received = System.Text.Encoding.ASCII.GetString(buffer, 0, bytesRead)
                reply = StringTable.dvx(1770426950)
                _log.LogMessage(3, StringTable.dvx(1770398544), received)
                Try
                    ' Matches the same table entry that StopListening sends. A stop request skips
                    ' the handlers and gets a fixed reply, and then the loop re-checks _listening.
                    If received.ToLower.Equals(StringTable.dvx(1770428683)) Then
                        reply = StringTable.dvx(1770427207)
                        Exit Try
                    End If
                    ' Copied to a local so a concurrent RemoveMessageHandler cannot set the field
                    ' to Nothing between the check and the Invoke.
                    Dim handlers As MessageReceivedHandler = _messageHandlers
                    If handlers IsNot Nothing Then
                        handlers.Invoke(received, reply)
                    End If
                Catch ex As Exception
                    _log.LogMessage(1, StringTable.dvx(1770398523), ex.ToString)
                End Try
                ' Empty replies are not written. Passing replyBytes(0) ByRef also needs at least
                ' one element, or the indexing would throw.
                If reply.Length > 0 Then
                    Dim replyBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(reply)
                    result = WriteFile(_pipeHandle, replyBytes(0), replyBytes.Length, bytesRead, IntPtr.Zero)
                End If
                ' Flushing waits until the client has read the reply, and disconnecting frees the
                ' instance for the next ConnectNamedPipe.
                result = FlushFileBuffers(_pipeHandle)
                result = DisconnectNamedPipe(_pipeHandle)
            Loop While _listening
        Catch ex As Exception
            _log.LogMessage(1, StringTable.dvx(1770398944), ex)
        End Try
    End Sub
    Friend Sub StopListening()
        If _listening Then
            _listening = False
            ExchangeMessage(_pipeName, StringTable.dvx(1770428683))
            CloseHandle(_pipeHandle)
        End If
    End Sub

    Friend Shared Function ExchangeMessage(ByVal pipeName As String, ByVal message As String) As String
        ' request is replaced by GetBytes below. response holds 257 bytes, which caps the size of
        ' reply that can be received.
        Dim request(256) As Byte, response(256) As Byte
        Dim result As Integer, bytesRead As Integer
        If message.Length = 0 Then
            message = StringTable.dvx(1770453057)
        End If
        _log.LogMessage(3, StringTable.dvx(1770398916), pipeName, message)
        request = System.Text.Encoding.ASCII.GetBytes(message)
        ' CallNamedPipe connects, writes, reads one reply and closes in a single call. It waits up
        ' to 30000 ms for a free pipe instance.
        result = CallNamedPipeA(StringTable.dvx(1770398528) & pipeName, request(0), request.Length, response(0), response.Length, bytesRead, 30000)
        ' A failure is logged, but the reply is still decoded from whatever count bytesRead holds.
        If result = 0 Then
            _log.LogMessage(1, StringTable.dvx(1770398901), message)
        End If
        Dim reply As String = System.Text.Encoding.ASCII.GetString(response, 0, bytesRead)
        _log.LogMessage(3, StringTable.dvx(1770398869), reply.Trim)
        Return reply.Trim
    End Function
End Class
