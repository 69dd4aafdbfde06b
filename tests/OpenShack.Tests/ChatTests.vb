Imports System.IO
Imports CW1

''' <summary>Morse Chat jobs, through the backend stand-in of stubs/backend.</summary>
Public Class ChatTests

    ''' <summary>Two chat sessions see each other in the lobby and join one room; a message sent in
    ''' one arrives in the other, and an empty one is not sent.</summary>
    <Fact>
    Public Async Function MessageReachesTheOtherOperatorInTheRoom() As Task
        Dim server As New OpenShackBackend.BackendServer(0)
        server.Start()
        Dim savedSafety = ClassChatSafety.Current
        Dim folder = Path.Combine(Path.GetTempPath(), "chat-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ClassChatSafety.Current = New ClassChatSafety(Path.Combine(folder, "safety.json"))
        ClassChatSafety.Current.AcceptRules()
        Dim url = $"http://127.0.0.1:{server.Port}"
        Dim sender As New ChatService(url, "anon", "room:lobby")
        Dim receiver As New ChatService(url, "anon", "room:lobby")
        Try
            Dim received As New TaskCompletionSource(Of String)(TaskCreationOptions.RunContinuationsAsynchronously)
            Dim seen As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            AddHandler receiver.OnMessageReceived, Sub(user, text, time) If text = "CQ CQ DE AA1AA" Then received.TrySetResult(user & ": " & text)
            AddHandler receiver.OnPresenceChange, Sub(users) If users.Contains("AA1AA") Then seen.TrySetResult(True)

            ' As the lobby window and the chat window do: log in to the lobby, then join the room.
            For Each session In {(receiver, "BB2BB", "Meeting Point"), (sender, "AA1AA", "meeting point")}
                Await session.Item1.ConnectLobbyAsync(Nothing)
                Await session.Item1.UpdateLobbyUserAsync(session.Item2)
                Await session.Item1.ConnectAsync()
                Await session.Item1.JoinRoomAsync(session.Item3, session.Item2)
            Next
            Assert.True(Await Task.WhenAny(seen.Task, Task.Delay(10000)) Is seen.Task, "the receiver never saw the sender in the room")
            ' In the lobby the sender shows in the room under the spelling the room already had.
            Dim location As String = Nothing
            For i = 1 To 100
                If receiver.GetLobbyLocationsSnapshot().TryGetValue("AA1AA", location) AndAlso location = "Meeting Point" Then Exit For
                Await Task.Delay(50)
            Next
            Assert.Equal("Meeting Point", location)

            Assert.False(Await sender.TrySendMessageAsync("   "), "an empty message was sent")
            Assert.True(Await sender.TrySendMessageAsync("CQ CQ DE AA1AA"), "the server did not confirm the message")
            Assert.True(Await Task.WhenAny(received.Task, Task.Delay(10000)) Is received.Task, "the message did not arrive")
            Assert.Equal("AA1AA: CQ CQ DE AA1AA", received.Task.Result)
        Finally
            sender.LeaveAsync().Wait(5000)
            receiver.LeaveAsync().Wait(5000)
            ClassChatSafety.Current = savedSafety
            server.Stop()
            Directory.Delete(folder, True)
        End Try
    End Function

    <Fact>
    Public Sub ChatPresenceSelfTest()
        SelfTestReport.AssertPassed(TestChatPresence.RunTests())
    End Sub

    <Fact>
    Public Sub ChatRoomAccessSelfTest()
        SelfTestReport.AssertPassed(TestChatRoomAccess.RunTests())
    End Sub

    <Fact>
    Public Sub ChatShareSelfTest()
        SelfTestReport.AssertPassed(TestChatShare.RunTests())
    End Sub

    ''' <summary>AI Chat sends the message to the chat-completions stand-in and takes its reply; an
    ''' empty message is not sent, and past the demo key's limit nothing is sent either.</summary>
    <Fact>
    Public Sub AiChatRepliesWithinTheDemoLimit()
        Dim server As New OpenShackBackend.BackendServer(0)
        server.Start()
        Dim saved = (ClassGeneralSettingsStore.ChatApiUrl, ClassGeneralSettingsStore.ChatApiKey, ClassGeneralSettingsStore.ChatTotalChats, ClassGeneralSettingsStore.SuspendDiskWritesForTests)
        ClassGeneralSettingsStore.SuspendDiskWritesForTests = True
        ClassGeneralSettingsStore.ChatApiUrl = $"http://127.0.0.1:{server.Port}/v1/chat/completions"
        ClassGeneralSettingsStore.ChatApiKey = ""
        ClassGeneralSettingsStore.ChatTotalChats = 100
        Try
            ' The form's awaits run off the window's thread, which has no message loop here.
            Using form As New FormMorseChat()
                Dim send = Function(text As String) Task.Run(Function() form.SendAsync(text)).Result
                Assert.Null(send("  "))
                Assert.Equal("R R GM OM ?", send("gm om"))
                Assert.Equal(101, ClassGeneralSettingsStore.ChatTotalChats)
                Assert.Equal("Error: Demo chats expired - get your own key!", send("gm om"))
            End Using
        Finally
            ClassGeneralSettingsStore.ChatApiUrl = saved.Item1
            ClassGeneralSettingsStore.ChatApiKey = saved.Item2
            ClassGeneralSettingsStore.ChatTotalChats = saved.Item3
            ClassGeneralSettingsStore.SuspendDiskWritesForTests = saved.Item4
            server.Stop()
        End Try
    End Sub

End Class
