' Runs a Windows named-pipe request/reply server and provides a matching one-shot client call.
' SendMessage creates the pipe handle, StartReading runs ReadLoop on a thread-pool thread, and
' Stop ends it; they must be called in that order and share _pipeHandle, _running and _loopDone.
' Each loop pass waits for one client, reads the whole request, lets the registered MessageHandler
' delegates fill in a reply, writes it back and disconnects. Stop wakes the blocked loop by
' sending a reserved request through ExchangeMessage, which the loop answers itself without
' calling handlers.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Friend NotInheritable Class PipeServer2

    Private _buffer As Byte() = New Byte(10000) {}
    Private _pipeHandle As IntPtr
    Private _running As Boolean = False
    Private _pipeName As String = String.Empty
    Private _messageHandler As MessageHandler
    ''' <summary>
    ''' Signalled while no ReadLoop is active; StartReading resets it and ReadLoop sets it on exit,
    ''' so Stop can wait for the loop to finish.
    ''' </summary>
    Private ReadOnly _loopDone As New ManualResetEvent(True)
    ''' <summary>
    ''' Win32 reports 535 when a client connected between CreateNamedPipe and ConnectNamedPipe,
    ''' which still counts as a connection.
    ''' </summary>
    Private Const ERROR_PIPE_CONNECTED As Integer = 535

    ''' <summary>
    ''' Synchronized locks the instance so concurrent add and remove calls cannot lose a handler;
    ''' ReadLoop reads the field without this lock.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub AddMessageHandler(ByVal handler As MessageHandler)
        _messageHandler = CType([Delegate].Combine(_messageHandler, handler), MessageHandler)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub RemoveMessageHandler(ByVal handler As MessageHandler)
        _messageHandler = CType([Delegate].Remove(_messageHandler, handler), MessageHandler)
    End Sub

    Public Function GetLastMessage() As String
        Return _pipeName
    End Function

    Friend Sub SendMessage(ByVal pipeName As String)
        AppContext.Logger.LogMessage(2, StringTable.GetString(1423697011), pipeName, Thread.CurrentThread.Priority.ToString())
        _pipeName = pipeName
        ' &H80000003 is PIPE_ACCESS_DUPLEX with FILE_FLAG_WRITE_THROUGH, and 6 is
        ' PIPE_TYPE_MESSAGE with PIPE_READMODE_MESSAGE, so the pipe carries whole messages; the
        ' call allows up to 10 instances, 10000-byte buffers and a 2000 ms default timeout.
        Dim openMode As Integer = &H80000003
        Dim pipeMode As Integer = 6
        _pipeHandle = CreateNamedPipe(StringTable.GetString(1423696967) & pipeName, openMode, pipeMode, 10, 10000, 2000, 10000, IntPtr.Zero)
    End Sub

    Friend Sub StartReading()
        Dim callback As New WaitCallback(AddressOf ReadLoop)
        _loopDone.Reset()
        _running = True
        ThreadPool.QueueUserWorkItem(callback)
    End Sub

    Private Sub ReadLoop(ByVal state As Object)
        ' New Byte(256) holds 257 bytes; a longer request is read in more pieces.
        Dim buffer As Byte() = New Byte(256) {}
        Dim connected As Boolean
        Dim bytesRead As Integer
        Dim result As Long
        Dim request As String
        Dim reply As String
        Try
            Do
                connected = ConnectNamedPipe(_pipeHandle, IntPtr.Zero)
                If Not connected AndAlso Marshal.GetLastWin32Error() <> ERROR_PIPE_CONNECTED Then
                    Exit Do
                End If
                bytesRead = buffer.Length
                result = ReadFile(_pipeHandle, buffer, buffer.Length, bytesRead, IntPtr.Zero)
                request = Encoding.ASCII.GetString(buffer, 0, bytesRead)
                ' 234 is ERROR_MORE_DATA, meaning the message is longer than the buffer, so
                ' reading goes on and the pieces are appended; a 600-byte request arrives as 257,
                ' 257 and 86 bytes.
                While result = 0 AndAlso Marshal.GetLastWin32Error() = 234
                    result = ReadFile(_pipeHandle, buffer, buffer.Length, bytesRead, IntPtr.Zero)
                    request &= Encoding.ASCII.GetString(buffer, 0, bytesRead)
                End While
                reply = StringTable.GetString(1423696951)
                AppContext.Logger.LogMessage(3, StringTable.GetString(1423696931), request)
                Try
                    ' The reserved request sent by Stop gets a fixed reply and bypasses the
                    ' handlers; the match ignores case.
                    If request.ToLower().Equals(StringTable.GetString(1423696888)) Then
                        reply = StringTable.GetString(1423696887)
                        Exit Try
                    End If
                    ' Copied to a local so a concurrent RemoveMessageHandler cannot clear the
                    ' field between the check and the call; handlers may replace reply through its
                    ' ByRef parameter.
                    Dim handler As MessageHandler = _messageHandler
                    If handler IsNot Nothing Then
                        handler.Invoke(request, reply)
                    End If
                Catch ex As Exception
                    ' A failing handler is only logged; whatever reply holds is still sent and the
                    ' loop goes on.
                    AppContext.Logger.LogMessage(1, StringTable.GetString(1423696866), ex.ToString())
                End Try
                If reply.Length > 0 Then
                    Dim replyBytes As Byte() = Encoding.ASCII.GetBytes(reply)
                    result = WriteFile(_pipeHandle, replyBytes, replyBytes.Length, bytesRead, IntPtr.Zero)
                End If
                ' Flushing waits until the client has read the reply, because DisconnectNamedPipe
                ' discards unread data; the disconnected handle is then ready for the next
                ' ConnectNamedPipe.
                result = FlushFileBuffers(_pipeHandle)
                result = DisconnectNamedPipe(_pipeHandle)
            Loop While _running
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423696837), ex.ToString())
        Finally
            _loopDone.Set()
        End Try
    End Sub

    Friend Sub [Stop]()
        If _running Then
            _running = False
            ' _running is cleared first so the loop stops after answering this wake-up request; an
            ' empty answer means the call failed, and Stop then closes the handle without waiting.
            If ExchangeMessage(_pipeName, StringTable.GetString(1423696888)).Length > 0 Then
                ' Lets the server thread finish its flush and disconnect before the handle is closed.
                _loopDone.WaitOne()
            End If
            CloseHandle(_pipeHandle)
        End If
    End Sub

    ''' <summary>
    ''' CallNamedPipeA connects, writes, reads one reply and closes in a single call, waiting up to
    ''' 30000 ms for a free pipe instance; replies are limited to 257 bytes and trimmed.
    ''' </summary>
    Friend Shared Function ExchangeMessage(ByVal pipeName As String, ByVal message As String) As String
        Dim sendBuffer As Byte() = New Byte(256) {}
        Dim receiveBuffer As Byte() = New Byte(256) {}
        If message.Length = 0 Then
            message = StringTable.GetString(1423652405)
        End If
        AppContext.Logger.LogMessage(3, StringTable.GetString(1423696801), pipeName, message)
        sendBuffer = Encoding.ASCII.GetBytes(message)
        Dim bytesRead As Integer
        Dim result As Integer = CallNamedPipeA(StringTable.GetString(1423696967) & pipeName, sendBuffer, sendBuffer.Length, receiveBuffer, receiveBuffer.Length, bytesRead, 30000)
        ' A failure is only logged; the text decoded from bytesRead bytes is still returned, and
        ' Stop treats an empty result as no reply.
        If result = 0 Then
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423696752), message)
        End If
        Dim response As String = Encoding.ASCII.GetString(receiveBuffer, 0, bytesRead)
        AppContext.Logger.LogMessage(3, StringTable.GetString(1423696720), response.Trim())
        Return response.Trim()
    End Function

    Public Delegate Sub MessageHandler(ByVal message As String, ByRef reply As String)

End Class
