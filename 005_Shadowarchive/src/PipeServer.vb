Imports System.Threading
Imports System.Text

''' <summary>
''' Named pipe server and client for exchanging text commands between processes.
''' </summary>
Friend NotInheritable Class PipeServer

    ''' <summary>
    ''' Handlers may overwrite Response; whatever text it holds afterward is written back to the
    ''' client.
    ''' </summary>
    Public Delegate Sub DataReceivedHandler(ByVal DataIn As String, ByRef Response As String)

    Private _ReadBuf(10000) As Byte
    Private _OpenHandle As IntPtr
    ''' <summary>
    ''' Checked after each client is served. StopListening clears it to end the loop.
    ''' </summary>
    Private _bContinue As Boolean = False
    Private _pipe_name As String = String.Empty
    ''' <summary>
    ''' Starts signalled, so nothing blocks before listening begins. StartListening resets it, and
    ''' Receive sets it when its loop ends.
    ''' </summary>
    Private ReadOnly _loopDone As New ManualResetEvent(True)
    Public Event OnDataCome As DataReceivedHandler

    Private Shared _log As DiagnosticLogger = New DiagnosticLogger(StringTable.GetString(1423697041), StringTable.GetString(1423697039))

    Public Sub New()
    End Sub

    Public Function GetPipeName() As String
        Return _pipe_name
    End Function

    ''' <summary>
    ''' Creates the named pipe that the server listens on.
    ''' </summary>
    Friend Sub CreateServer(ByVal path As String)
        If _log.LogLevel > 1 Then
            _log.LogMessage(2, StringTable.GetString(1423697011), path, Thread.CurrentThread.Priority)
        End If
        _pipe_name = path
        ' Uses the same name prefix as CallPipe, so CallPipe with the same path reaches this pipe.
        ' Receive uses the handle, and StopListening closes it.
        _OpenHandle = CreateNamedPipe(StringTable.GetString(1423696967) & path, &H80000003, 6, 10, 10000, 2000, 10000, IntPtr.Zero)
    End Sub

    ''' <summary>
    ''' Starts polling the pipe on a thread pool thread.
    ''' </summary>
    Friend Sub StartListening()
        Dim cb As WaitCallback = New WaitCallback(AddressOf Receive)
        ' Reset before the work item is queued, so a StopListening that follows at once still
        ' waits for this run of Receive.
        _loopDone.Reset()
        _bContinue = True
        ThreadPool.QueueUserWorkItem(cb)
    End Sub

    Private Sub Receive(ByVal ss As Object)
        Dim readBuf(256) As Byte
        Try
            Do
                ' Blocks until a client connects. A failure ends the loop unless the last Win32
                ' error is 535, in which case the client is served anyway.
                Dim _Connected As Boolean = ConnectNamedPipe(_OpenHandle, IntPtr.Zero)
                If Not _Connected AndAlso System.Runtime.InteropServices.Marshal.GetLastWin32Error() <> 535 Then Exit Do
                Dim cnt As Integer = readBuf.Length
                Dim i As Long = ReadFile(_OpenHandle, readBuf, readBuf.Length, cnt, IntPtr.Zero)
                Dim StrData As String = System.Text.ASCIIEncoding.ASCII.GetString(readBuf, 0, cnt)
                ' While ReadFile fails with error 234, each further read is appended to StrData,
                ' so a message spread over several reads is rebuilt in order.
                While i = 0 AndAlso System.Runtime.InteropServices.Marshal.GetLastWin32Error() = 234
                    i = ReadFile(_OpenHandle, readBuf, readBuf.Length, cnt, IntPtr.Zero)
                    StrData &= System.Text.ASCIIEncoding.ASCII.GetString(readBuf, 0, cnt)
                End While
                Dim res As String = StringTable.GetString(1423696951)
                _log.LogMessage(3, StringTable.GetString(1423696931), StrData)
                Try
                    ' Matches the stop command sent by StopListening (same string ID), ignoring
                    ' case. It gets a fixed reply and is never passed to OnDataCome.
                    If StrData.ToLower.Equals(StringTable.GetString(1423696888)) Then
                        res = StringTable.GetString(1423696887)
                        Exit Try
                    End If
                    ' A handler exception is logged and the default reply still goes out, so one
                    ' bad message does not stop the loop.
                    RaiseEvent OnDataCome(StrData, res)
                Catch ex As Exception
                    _log.LogMessage(1, StringTable.GetString(1423696866), ex.ToString())
                End Try

                ' An empty response sends nothing back to the client.
                If (res.Length > 0) Then
                    Dim Write() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(res)
                    i = WriteFile(_OpenHandle, Write, Write.Length, cnt, IntPtr.Zero)
                End If
                ' Flushing before disconnecting lets the client read the reply. Disconnecting
                ' frees the pipe for the next ConnectNamedPipe.
                i = FlushFileBuffers(_OpenHandle)
                i = DisconnectNamedPipe(_OpenHandle)
            Loop While _bContinue
        Catch ex As Exception
            _log.LogMessage(1, StringTable.GetString(1423696837), ex)
        Finally
            _loopDone.Set()
        End Try
    End Sub

    Friend Sub StopListening()
        If _bContinue Then
            ' Cleared before the wake-up call, so the loop serves that one call and then exits.
            _bContinue = False
            ' Send to server to unblock the listening thread
            If CallPipe(_pipe_name, StringTable.GetString(1423696888)).Length > 0 Then _loopDone.WaitOne()

            ' The handle is closed after the loop has signalled, unless the stop call got an empty
            ' reply and no wait happened.
            Dim b As Integer = CloseHandle(_OpenHandle)
        End If
    End Sub

    ''' <summary>
    ''' Sends one command and returns the trimmed reply, at most 257 bytes. An empty command is
    ''' replaced by a default from the string table.
    ''' </summary>
    Friend Shared Function CallPipe(ByVal server As String, ByVal command As String) As String
        Dim ReadBuf(256) As Byte
        Dim Write(256) As Byte
        Dim Connected As Integer
        If command.Length = 0 Then
            command = StringTable.GetString(1423652405)
        End If
        ' Send to server and get response
        _log.LogMessage(3, StringTable.GetString(1423696801), server, command)
        Write = System.Text.ASCIIEncoding.ASCII.GetBytes(command)
        ' Connects, writes, reads and closes in one call, waiting up to 30000 ms for a free pipe
        ' instance. Connected receives the number of reply bytes.
        Dim result As Integer = CallNamedPipeA( _
            StringTable.GetString(1423696967) & server, _
            Write, Write.Length, _
            ReadBuf, ReadBuf.Length, _
            Connected, 30000)
        ' A failure is only logged; the reply is still decoded and returned.
        If (result = 0) Then
            _log.LogMessage(1, StringTable.GetString(1423696752), command)
        End If
        Dim strResult As String = System.Text.ASCIIEncoding.ASCII.GetString(ReadBuf, 0, Connected)
        _log.LogMessage(3, StringTable.GetString(1423696720), strResult.Trim)
        Return strResult.Trim
    End Function

End Class
