Imports System.IO
Imports CW1

''' <summary>Morse Chat jobs, through the backend stand-in of stubs/backend.</summary>
Public Class ChatTests

    ''' <summary>Two chat sessions join one room; a message sent in one arrives in the other.</summary>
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

            Await receiver.ConnectAsync()
            Await receiver.JoinRoomAsync("Meeting Point", "BB2BB")
            Await sender.ConnectAsync()
            Await sender.JoinRoomAsync("meeting point", "AA1AA")
            Assert.True(Await Task.WhenAny(seen.Task, Task.Delay(10000)) Is seen.Task, "the receiver never saw the sender in the room")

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

End Class
