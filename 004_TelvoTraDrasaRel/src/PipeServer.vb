Imports System.IO
Imports System.IO.Pipes
Imports System.Threading

''' <summary>
''' A named pipe that answers one message per connection, over System.IO.Pipes in byte mode. A
''' message and its reply each go over the pipe as one length-prefixed string (BinaryWriter.Write),
''' so they may hold any text, line breaks and semicolons included. MessageReceived handlers set the
''' reply; it is empty when none does.
''' </summary>
Friend NotInheritable Class PipeServer

    ''' <summary>
    ''' How long ReadMessage waits for the pipe to accept it, in milliseconds.
    ''' </summary>
    Private Const C_CONNECT_TIMEOUT As Integer = 1000

    Private _pipe As NamedPipeServerStream
    Private _pipeName As String = String.Empty
    Private _listening As Boolean = False
    Private _listenThread As Thread

    Public Event MessageReceived(ByVal message As String, ByRef response As String)

    ''' <summary>
    ''' Creates the server end of the pipe, so clients can connect from now on; startNamedPipeServer
    ''' then answers them.
    ''' </summary>
    Public Sub SaveByPipe(ByVal pipeName As String)
        _pipeName = pipeName
        _pipe = New NamedPipeServerStream(pipeName, PipeDirection.InOut, 1, PipeTransmissionMode.Byte)
    End Sub

    Public Sub startNamedPipeServer()
        _listening = True
        _listenThread = New Thread(AddressOf ListenLoop)
        _listenThread.IsBackground = True
        _listenThread.Start()
    End Sub

    ''' <summary>
    ''' Serves one client at a time: connect, read one message, reply, wait until the client has
    ''' closed its end, disconnect.
    ''' </summary>
    Private Sub ListenLoop()
        Try
            While _listening
                _pipe.WaitForConnection()
                Try
                    Dim received As String = New BinaryReader(_pipe).ReadString()
                    Dim reply As String = String.Empty
                    ' The wake-up message of Dispose reaches no handler.
                    If _listening Then
                        RaiseEvent MessageReceived(received, reply)
                    End If
                    Dim writer As New BinaryWriter(_pipe)
                    writer.Write(reply)
                    writer.Flush()
                    ' Disconnecting before the client has read the reply would discard it.
                    _pipe.ReadByte()
                Catch ex As Exception
                    ' A client that broke off, or a handler that threw: this exchange ends unanswered.
                Finally
                    _pipe.Disconnect()
                End Try
            End While
        Catch ex As Exception
            ' The pipe broke: the server stops answering.
            _listening = False
        Finally
            _pipe.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Stops answering and closes the pipe. Called from a handler, the loop ends after that
    ''' exchange; from elsewhere, a message to the pipe wakes a loop that waits for a client, and
    ''' the call returns once the pipe is closed.
    ''' </summary>
    Public Sub Dispose()
        If _listening Then
            _listening = False
            If Thread.CurrentThread IsNot _listenThread Then
                ReadMessage(_pipeName, String.Empty)
                _listenThread.Join()
            End If
        ElseIf _pipe IsNot Nothing Then
            _pipe.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Sends one message to the server of the pipe and returns its reply, trimmed. The reply is
    ''' empty when no server answers.
    ''' </summary>
    Public Shared Function ReadMessage(ByVal pipeName As String, ByVal message As String) As String
        Dim reply As String = String.Empty
        Try
            Using client As New NamedPipeClientStream(".", pipeName, PipeDirection.InOut)
                client.Connect(C_CONNECT_TIMEOUT)
                Dim writer As New BinaryWriter(client)
                writer.Write(message)
                writer.Flush()
                reply = New BinaryReader(client).ReadString()
            End Using
        Catch ex As Exception
        End Try
        Return reply.Trim()
    End Function

End Class
