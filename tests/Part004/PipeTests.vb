Imports System.Threading
Imports TelvoTra.DrasaRel

Namespace Part004
    ''' <summary>
    ''' PipeClient, the tray's client, against a pipe server that stands for the tray program; and the
    ''' pipe itself. The tray's keywords are hidden strings, so they go over the pipe as their tokens.
    ''' </summary>
    Public Class PipeTests

        Private Const ClientPipe As String = "CallerProcessId"

        Private Shared Function Token(ByVal id As Integer) As String
            Return StringResources.GetString(id)
        End Function

        ''' <summary>A pipe server that records what it receives and answers with answer(message).</summary>
        Private NotInheritable Class TestServer
            Public ReadOnly Received As New List(Of String)
            Private ReadOnly m_answer As Func(Of String, String)
            Private ReadOnly m_server As New PipeServer()

            Public Sub New(ByVal pipeName As String, ByVal answer As Func(Of String, String))
                m_answer = answer
                AddHandler m_server.MessageReceived, AddressOf OnMessage
                m_server.SaveByPipe(pipeName)
                m_server.startNamedPipeServer()
            End Sub

            Private Sub OnMessage(ByVal message As String, ByRef response As String)
                Received.Add(message)
                response = m_answer(message)
            End Sub

            Public Sub [Stop]()
                m_server.Dispose()
            End Sub
        End Class

        Private Shared Function Tray(ByVal answer As Func(Of String, String)) As TestServer
            Return New TestServer(Token(264843559), answer)
        End Function

        <Fact>
        Public Sub ClientSendsCommandsToTheTrayAndReadsItsReplies()
            Dim server As TestServer = Tray(Function(m) If(m.StartsWith(Token(264845146)), " 42 ", "CallerSubmited"))
            Dim client As New PipeClient()
            Try
                Assert.True(client.SendCommand("train", "7"))
                Assert.Equal(42, client.getNextScheduleEvent)
                Assert.Equal(Token(264844005) & "train" & Token(264848054) & "7", server.Received(0))
                ' The client answers the tray's ping on a pipe of its own.
                Assert.Equal(Token(264845930), PipeServer.ReadMessage(ClientPipe, Token(264843710)))
                ' Service mode without its in-process server still cleans up over the pipe.
                client.IsServer = True
                client.CleanUp()
                Assert.Equal(Token(264843913), server.Received.Last())
            Finally
                client.CleanHighPriToken()
                server.Stop()
            End Try
        End Sub

        <Fact>
        Public Sub ScheduleRequestWaitsForTheTraysAnswerOnTheClientsPipe()
            Dim server As TestServer = Tray(
                Function(m)
                    ' The tray takes the request, then sends its answer back to the client's pipe.
                    ThreadPool.QueueUserWorkItem(Sub(s) PipeServer.ReadMessage(ClientPipe, Token(264845606) & ";Next Run; 5"))
                    Return "CallerSubmited"
                End Function)
            Dim client As New PipeClient()
            Try
                Assert.Equal("next run; 5" & Token(264851297), client.RequestScheduleNewEvent(3, "daily"))
                Assert.Equal({Token(264844967) & "3" & Token(264848054) & "daily"}, server.Received.ToArray())
            Finally
                client.CleanHighPriToken()
                server.Stop()
            End Try
        End Sub

        <Fact>
        Public Sub ClientClosesItsPipeAfterElevenUnknownMessagesInARow()
            Dim client As New PipeClient()
            Try
                Dim ping As String = Token(264843710)
                For i As Integer = 1 To 10
                    PipeServer.ReadMessage(ClientPipe, "unknown")
                Next
                ' A known message starts the count again.
                Assert.Equal(Token(264845930), PipeServer.ReadMessage(ClientPipe, ping))
                For i As Integer = 1 To 10
                    PipeServer.ReadMessage(ClientPipe, "unknown")
                Next
                Assert.Equal(Token(264845930), PipeServer.ReadMessage(ClientPipe, ping))
                For i As Integer = 1 To 11
                    PipeServer.ReadMessage(ClientPipe, "unknown")
                Next
                Assert.Equal(String.Empty, PipeServer.ReadMessage(ClientPipe, ping))
            Finally
                client.CleanHighPriToken()
            End Try
        End Sub

        <Fact>
        Public Sub LaunchStartsTheTrayProgramBesideTheLibrary()
            Dim program As String = Path.Combine(AppEnvironment.getComCommonAppDataFilePath(), Token(264843823))
            Dim argsFile As String = Path.GetTempFileName()
            IO.File.WriteAllText(program, "#!/bin/sh" & vbLf & "echo ""$@"" > """ & argsFile & """" & vbLf)
            Process.Start("chmod", "+x """ & program & """").WaitForExit()
            Dim client As New PipeClient()
            Try
                client.LaunchProcess(True, 5)
                Dim deadline As Date = Date.Now.AddSeconds(10)
                Do While New FileInfo(argsFile).Length = 0 AndAlso Date.Now < deadline
                    Thread.Sleep(100)
                Loop
                Assert.Equal("True" & Token(264851297) & "5", IO.File.ReadAllText(argsFile).Trim())
            Finally
                client.CleanHighPriToken()
                IO.File.Delete(program)
                IO.File.Delete(argsFile)
            End Try
        End Sub

        <Fact>
        Public Sub PipeCarriesWholeMessagesAndTrimmedReplies()
            Dim server As New TestServer("suite-test-pipe",
                Function(m)
                    If m = "fail" Then Throw New InvalidOperationException()
                    Return "  echo:" & m & vbCrLf
                End Function)
            Try
                Assert.Equal("echo:classify;12;Één regel" & vbLf & "twee", PipeServer.ReadMessage("suite-test-pipe", "classify;12;Één regel" & vbLf & "twee"))
                ' A handler that throws leaves the reply empty, and the server goes on.
                Assert.Equal(String.Empty, PipeServer.ReadMessage("suite-test-pipe", "fail"))
                Assert.Equal("echo:", PipeServer.ReadMessage("suite-test-pipe", String.Empty))
            Finally
                server.Stop()
            End Try
            Assert.Equal(String.Empty, PipeServer.ReadMessage("suite-test-pipe", "ping"))
        End Sub

    End Class
End Namespace
