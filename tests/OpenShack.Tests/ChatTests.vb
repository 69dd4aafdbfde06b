Imports System.IO
Imports CW1

''' <summary>Morse Chat jobs, through the backend stand-in of stubs/backend.</summary>
Public Class ChatTests

    ''' <summary>Two chat sessions see each other in the lobby and join one room; a message sent in
    ''' one arrives in the other and once in the sender's own room, and an empty one is not sent.</summary>
    <Fact>
    Public Function MessageReachesTheOtherOperatorInTheRoom() As Task
        Return WithTwoChatSessions(
            Async Function(sender, receiver)
                Dim received As New TaskCompletionSource(Of String)(TaskCreationOptions.RunContinuationsAsynchronously)
                Dim seen As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
                AddHandler receiver.OnMessageReceived, Sub(user, text, time) If text = "CQ CQ DE AA1AA" Then received.TrySetResult(user & ": " & text)
                AddHandler receiver.OnPresenceChange, Sub(users) If users.Contains("AA1AA") Then seen.TrySetResult(True)
                Dim own As New List(Of String)
                AddHandler sender.OnMessageWithPlayback, Sub(user, text, time, classroom) own.Add(user & ": " & text)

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
                Await Task.Delay(300)
                Assert.Equal({"AA1AA: CQ CQ DE AA1AA"}, own.ToArray())
            End Function)
    End Function

    ''' <summary>The keyed edges one operator sends reach the other in the room with their
    ''' sequence numbers, types and lengths.</summary>
    <Fact>
    Public Function KeyedTimingsReachTheOtherOperatorInTheRoom() As Task
        Return WithTwoChatSessions(
            Async Function(sender, receiver)
                Dim received As New TaskCompletionSource(Of List(Of ClassTiming))(TaskCreationOptions.RunContinuationsAsynchronously)
                AddHandler receiver.OnTimingReceived, Sub(user, timings, seqStart) If user = "AA1AA" AndAlso seqStart = 7 Then received.TrySetResult(timings)
                For Each session In {(receiver, "BB2BB"), (sender, "AA1AA")}
                    Await session.Item1.ConnectAsync()
                    Await session.Item1.JoinRoomAsync("Meeting Point", session.Item2)
                Next
                Dim keyed As New List(Of ClassTiming) From {
                    New ClassTiming With {.SequenceNumber = 7, .TimingType = 0, .TimingMicroSeconds = 180000},
                    New ClassTiming With {.SequenceNumber = 8, .TimingType = 1, .TimingMicroSeconds = 60000}}
                Await sender.SendTimingsAsync(keyed)
                Assert.True(Await Task.WhenAny(received.Task, Task.Delay(10000)) Is received.Task, "the keying did not arrive")
                Assert.Equal({(7L, 0, 180000L), (8L, 1, 60000L)},
                             received.Task.Result.Select(Function(t) (t.SequenceNumber, t.TimingType, t.TimingMicroSeconds)).ToArray())
            End Function)
    End Function

    ''' <summary>The lobby's own name is no room: a join to it is refused, so room text cannot go
    ''' out on the lobby's channel.</summary>
    <Fact>
    Public Function RoomNamedLobbyIsRefused() As Task
        Return WithTwoChatSessions(
            Async Function(sender, receiver)
                Await sender.ConnectAsync()
                Await Assert.ThrowsAsync(Of ArgumentException)(Function() sender.JoinRoomAsync("Lobby", "AA1AA"))
            End Function)
    End Function

    ''' <summary>Runs the body with two chat sessions (sender, receiver) on the backend stand-in,
    ''' the chat rules accepted; both leave and the stand-in stops after it.</summary>
    Private Shared Async Function WithTwoChatSessions(body As Func(Of ChatService, ChatService, Task)) As Task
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
            Await body(sender, receiver)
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


    <Fact>
    Public Sub ChatSafetySelfTest()
        SelfTestReport.AssertPassed(TestChatSafety.RunTests())
    End Sub

    <Fact>
    Public Sub ChatClassroomSelfTest()
        SelfTestReport.AssertPassed(TestChatClassroom.RunTests())
    End Sub

    <Fact>
    Public Sub ChatReceiveSpeedSelfTest()
        SelfTestReport.AssertPassed(TestChatReceiveSpeed.RunTests())
    End Sub

    <Fact>
    Public Sub ChatRoomDirectorySelfTest()
        SelfTestReport.AssertPassed(TestChatRoomDirectory.RunTests())
    End Sub

    <Fact>
    Public Sub ChatLobbyMenuSelfTest()
        SelfTestReport.AssertPassed(TestChatLobbyMenu.RunTests())
    End Sub

    <Fact>
    Public Sub ChatBoxQueueSelfTest()
        SelfTestReport.AssertPassed(TestChatBoxQueue.RunTests())
    End Sub

    ''' <summary>Two operators through the backend stand-in: a message typed by one shows in the
    ''' other's chat window and plays there as CW.</summary>
    <Fact>
    Public Sub TypedMessageShowsAndPlaysInTheOtherChatWindow()
        SelfTestReport.OnOwnUiThread(AddressOf TypedMessageShowsAndPlaysInTheOtherChatWindowOnUiThread)
    End Sub

    Private Sub TypedMessageShowsAndPlaysInTheOtherChatWindowOnUiThread()
        Dim server As New OpenShackBackend.BackendServer(0)
        server.Start()
        Dim savedSafety = ClassChatSafety.Current
        Dim savedWrites = ClassGeneralSettingsStore.SuspendDiskWritesForTests
        Dim folder = Path.Combine(Path.GetTempPath(), "chat-window-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ClassChatSafety.Current = New ClassChatSafety(Path.Combine(folder, "safety.json"))
        ClassChatSafety.Current.AcceptRules()
        ClassGeneralSettingsStore.SuspendDiskWritesForTests = True
        Dim url = $"http://127.0.0.1:{server.Port}"
        Dim sender As New ChatService(url, "anon", "room:lobby")
        Dim receiver As New ChatService(url, "anon", "room:lobby")
        ' The window's awaits come back on this thread, which runs no message loop of its own: they
        ' are posted to its queue (a context of its own, whatever an earlier test left) and pumped below.
        Dim savedContext = Threading.SynchronizationContext.Current
        Threading.SynchronizationContext.SetSynchronizationContext(New Windows.Forms.WindowsFormsSynchronizationContext())
        Dim run = Sub(work As Task)
                      Dim deadline = Date.UtcNow.AddSeconds(10)
                      While Not work.IsCompleted AndAlso Date.UtcNow < deadline
                          Windows.Forms.Application.DoEvents()
                          Threading.Thread.Sleep(10)
                      End While
                      If Not work.IsCompleted Then Throw New TimeoutException("a chat step did not finish within 10 s")
                      work.GetAwaiter().GetResult()
                  End Sub
        Try
            Using window As New FormChat("BB2BB", "Meeting Point", receiver)
                Dim played As New CountingOutput()
                DirectCast(GetType(FormChat).GetField("_morsePlayer", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(window), ClassMorsePlayer).PlaybackFactory = Function() played
                run(sender.ConnectLobbyAsync(Nothing))
                run(sender.UpdateLobbyUserAsync("AA1AA"))
                run(sender.ConnectAsync())
                run(sender.JoinRoomAsync("Meeting Point", "AA1AA"))
                run(receiver.ConnectLobbyAsync(Nothing))
                run(receiver.UpdateLobbyUserAsync("BB2BB"))
                window.Show()
                window.CBPlayMessagesAsCW.Checked = True
                run(window.JoinFromSelectionAsync("BB2BB", "Meeting Point"))

                run(sender.TrySendMessageAsync("CQ DE AA1AA"))
                run(Task.Run(Sub()
                                 Dim deadline = Date.UtcNow.AddSeconds(8)
                                 While played.Samples = 0 AndAlso Date.UtcNow < deadline
                                     Threading.Thread.Sleep(20)
                                 End While
                             End Sub))
                Dim rows = window.DataGridViewChat.Rows.Cast(Of Windows.Forms.DataGridViewRow)()
                Assert.True(rows.Any(Function(row) CStr(row.Cells(1).Value) = "AA1AA" AndAlso CStr(row.Cells(2).Value) = "CQ DE AA1AA"),
                            "the message does not show in the other operator's window")
                Assert.True(played.Samples > 0, "the message did not play as CW")
                run(window.CloseChatAsync())
            End Using
        Finally
            sender.LeaveAsync().Wait(5000)
            Threading.SynchronizationContext.SetSynchronizationContext(savedContext)
            ClassChatSafety.Current = savedSafety
            ClassGeneralSettingsStore.SuspendDiskWritesForTests = savedWrites
            server.Stop()
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>A sound card that counts the samples it is given.</summary>
    Private NotInheritable Class CountingOutput
        Inherits SoundCardStandIn
        Public Samples As Long
        Protected Overrides Sub Take(source As NAudio.Wave.IWaveProvider)
            Dim buffer(8191) As Byte
            Dim count = source.Read(buffer, 0, buffer.Length)
            While count > 0
                Samples += count \ 2
                count = source.Read(buffer, 0, buffer.Length)
            End While
        End Sub
    End Class

End Class
