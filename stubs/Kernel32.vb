' Stand-in for the kernel32 calls of the archive exporter (005_Shadowarchive) that have no
' Windows DLL here: the named pipes of PipeServer and PipeServer2, and the INI reading of
' ExtractionManifest. The pipes run on System.IO.Pipes: a handle stands for a pipe server of this
' process; a message goes over as one write and one read, and its reply is all that the server
' writes before it lets go of the client, so each comes whole, as a message-mode pipe passes it.
' The INI reader reads the "key=value" lines under a "[section]" line, names compared without
' regard to case. As in kernel32, a call that fails returns 0 (a handle of -1).

Imports System.IO
Imports System.IO.Pipes

Friend Module Kernel32

    Private ReadOnly m_pipes As New Dictionary(Of IntPtr, NamedPipeServerStream)
    Private m_lastHandle As Integer

    Private Function Pipe(ByVal hFile As IntPtr) As NamedPipeServerStream
        SyncLock m_pipes
            Dim server As NamedPipeServerStream = Nothing
            m_pipes.TryGetValue(hFile, server)
            Return server
        End SyncLock
    End Function

    Friend Function CreateNamedPipe(ByVal lpName As String, ByVal dwOpenMode As Integer, ByVal dwPipeMode As Integer, ByVal nMaxInstances As Integer, ByVal nOutBufferSize As Integer, ByVal nInBufferSize As Integer, ByVal nDefaultTimeOut As Integer, ByVal lpSecurityAttributes As IntPtr) As IntPtr
        Try
            Dim server As New NamedPipeServerStream(lpName, PipeDirection.InOut, nMaxInstances, PipeTransmissionMode.Byte)
            SyncLock m_pipes
                m_lastHandle += 1
                m_pipes.Add(New IntPtr(m_lastHandle), server)
                Return New IntPtr(m_lastHandle)
            End SyncLock
        Catch ex As IOException
            Return New IntPtr(-1)
        End Try
    End Function

    ''' <summary>
    ''' Waits for a client of the pipe.
    ''' </summary>
    Friend Function ConnectNamedPipe(ByVal hNamedPipe As IntPtr, ByVal lpOverlapped As IntPtr) As Boolean
        Try
            Pipe(hNamedPipe).WaitForConnection()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Friend Function ReadFile(ByVal hFile As IntPtr, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As IntPtr) As Integer
        lpNumberOfBytesRead = 0
        Try
            lpNumberOfBytesRead = Pipe(hFile).Read(lpBuffer, 0, nNumberOfBytesToRead)
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Friend Function WriteFile(ByVal hFile As IntPtr, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As IntPtr) As Integer
        lpNumberOfBytesWritten = 0
        Try
            Pipe(hFile).Write(lpBuffer, 0, nNumberOfBytesToWrite)
            lpNumberOfBytesWritten = nNumberOfBytesToWrite
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' What was written stays in the pipe for the client, also once the server lets go of it.
    ''' </summary>
    Friend Function FlushFileBuffers(ByVal hFile As IntPtr) As Integer
        Try
            Pipe(hFile).Flush()
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Friend Function DisconnectNamedPipe(ByVal hNamedPipe As IntPtr) As Integer
        Try
            Pipe(hNamedPipe).Disconnect()
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Friend Function CloseHandle(ByVal hObject As IntPtr) As Integer
        Dim server As NamedPipeServerStream = Pipe(hObject)
        If server Is Nothing Then Return 0
        SyncLock m_pipes
            m_pipes.Remove(hObject)
        End SyncLock
        server.Dispose()
        Return 1
    End Function

    ''' <summary>
    ''' Connects to the pipe, sends the message and reads the reply: all that the server writes until
    ''' it lets go of the pipe. Waiting for the server, to connect or to answer, ends after nTimeOut
    ''' milliseconds.
    ''' </summary>
    Friend Function CallNamedPipeA(ByVal lpNamedPipeName As String, ByVal lpInBuffer As Byte(), ByVal nInBufferSize As Integer, ByVal lpOutBuffer As Byte(), ByVal nOutBufferSize As Integer, ByRef lpBytesRead As Integer, ByVal nTimeOut As Integer) As Integer
        lpBytesRead = 0
        Try
            Using client As New NamedPipeClientStream(".", lpNamedPipeName, PipeDirection.InOut)
                client.Connect(nTimeOut)
                client.Write(lpInBuffer, 0, nInBufferSize)
                client.Flush()
                Dim count As Integer = -1
                While count <> 0 AndAlso lpBytesRead < nOutBufferSize
                    Dim reading As Threading.Tasks.Task(Of Integer) = client.ReadAsync(lpOutBuffer, lpBytesRead, nOutBufferSize - lpBytesRead)
                    If Not reading.Wait(nTimeOut) Then Return 0
                    count = reading.Result
                    lpBytesRead += count
                End While
            End Using
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Copies the value of the key in the section (or the default, where either is missing) into
    ''' the buffer as UTF-16 text ending in a zero character; the number of characters copied.
    ''' </summary>
    Friend Function GetPrivateProfileStringW(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As Byte(), ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim value As String = If(lpDefault, String.Empty)
        If File.Exists(lpFileName) Then
            Dim inSection As Boolean = False
            For Each line As String In File.ReadAllLines(lpFileName)
                Dim text As String = line.Trim()
                If text.StartsWith("[") AndAlso text.EndsWith("]") Then
                    inSection = text.Substring(1, text.Length - 2).Trim().Equals(lpAppName, StringComparison.OrdinalIgnoreCase)
                ElseIf inSection AndAlso text.Contains("=") AndAlso text.Substring(0, text.IndexOf("="c)).Trim().Equals(lpKeyName, StringComparison.OrdinalIgnoreCase) Then
                    value = text.Substring(text.IndexOf("="c) + 1).Trim()
                    Exit For
                End If
            Next
        End If
        Dim length As Integer = Math.Max(0, Math.Min(value.Length, Math.Min(nSize, lpReturnedString.Length \ 2) - 1))
        Array.Clear(lpReturnedString, 0, lpReturnedString.Length)
        System.Text.Encoding.Unicode.GetBytes(value, 0, length, lpReturnedString, 0)
        Return length
    End Function

End Module
