' Runs self-tests against FormChat's Morse receive queue and its Box audio path, reaching private
' members through reflection and returning a text report. It first checks how DequeueMorseItem
' merges queued live timing packets. It then checks that a local-input hold stops both live and
' typed playback. Last, it drives a sender change against an offline ClassChatBoxAudio, using a
' scripted command transport and a simulated clock. Each check throws on failure, so a report that
' is returned always ends with zero failures. The license context is swapped while the form exists
' and is restored in the Finally block.
Option Strict On
Option Explicit On
Imports System.Threading

Namespace CW1
Public Module TestChatBoxQueue
    ''' <summary>
    ''' Binding flags for FormChat's private instance fields and methods, shared by every reflection
    ''' lookup below.
    ''' </summary>
    Private Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic

    ''' <summary>
    ''' The first failed check throws an InvalidOperationException carrying that check's name, so
    ''' later checks do not run.
    ''' </summary>
    Public Function RunTests() As String
        Dim Report As New Text.StringBuilder
        Dim PassCount = 0
        ' Saved so the Finally block can put it back even when a check throws.
        Dim Context = ComponentModel.LicenseManager.CurrentContext
        ' Counts passes and logs each one. The counter is captured by the lambda, so it reflects
        ' every check made so far.
        Dim Check As Action(Of Boolean, String) = Sub(Ok, Name)
                                                      If Not Ok Then Throw New InvalidOperationException(Name)
                                                      PassCount += 1
                                                      Report.AppendLine("PASS " & Name)
                                                  End Sub

        Try
            ComponentModel.LicenseManager.CurrentContext = New ComponentModel.Design.DesigntimeLicenseContext()
            Using Chat As New FormChat
                ' Fills the WPM list with 5 to 99, which covers the 45 passed to SetPlayback next.
                For Wpm = 5 To 99
                    Chat.ComboBoxWPM.Items.Add(Wpm)
                Next
                Invoke(Chat, "SetPlayback", New ClassChatPlayback(45, 0))
                Chat.CBPlayMessagesAsCW.Checked = True
                ' The running flag is set by hand, and the test itself drives the queue through
                ' DequeueMorseItem and ProcessMorseQueueAsync.
                Field(Chat, "_morseQueueRunning", True)

                Dim MorseQueue = GetType(FormChat).GetField("_morseQueue", Flags).GetValue(Chat)
                Dim MorseQueueItemType = GetType(FormChat).GetNestedType("MorseQueueItem", Reflection.BindingFlags.NonPublic)
                ' Builds a MorseQueueItem by reflection. A typed item gets Text "V" and no
                ' Timings. A live item gets one timing whose duration is Us and whose type
                ' alternates with Us Mod 2, so every edge can be identified.
                Dim AddLive As Action(Of String, Integer, Boolean) = Sub(User, Us, Typed)
                                                                         Dim Packet = Activator.CreateInstance(MorseQueueItemType)
                                                                         MorseQueueItemType.GetProperty("User").SetValue(Packet, User)
                                                                         If Typed Then
                                                                             MorseQueueItemType.GetProperty("Text").SetValue(Packet, "V")
                                                                         Else
                                                                             MorseQueueItemType.GetProperty("Timings").SetValue(Packet, New List(Of ClassTiming) From {New ClassTiming With {.TimingType = Us Mod 2, .TimingMicroSeconds = Us}})
                                                                         End If
                                                                         MorseQueue.GetType().GetMethod("Enqueue").Invoke(MorseQueue, {Packet})
                                                                     End Sub

                ' Queues 140 live SENDER1 edges (37000 to 37139 µs), then a SENDER2 edge, a typed
                ' SENDER1 message and one more live SENDER1 edge.
                For Us = 37000 To 37139 : AddLive.Invoke("SENDER1", Us, False) : Next
                AddLive.Invoke("SENDER2", 123456, False)
                AddLive.Invoke("SENDER1", 0, True)
                AddLive.Invoke("SENDER1", 654321, False)

                Dim Packets As New List(Of Object)
                ' Five dequeues are expected: the first 128 edges, the remaining 12, SENDER2, the
                ' typed item, and the final live packet.
                For N = 0 To 4 : Packets.Add(Invoke(Chat, "DequeueMorseItem")) : Next
                Dim Timings = DirectCast(MorseQueueItemType.GetProperty("Timings").GetValue(Packets(0)), List(Of ClassTiming))
                Dim Separate = DirectCast(MorseQueueItemType.GetProperty("Timings").GetValue(Packets(1)), List(Of ClassTiming))
                Check(Timings.Count = 128 AndAlso Separate.Count = 12, "140 queued live packets coalesce into 128 plus 12 edges")
                ' The 128 and 12 durations joined back together must equal 37000 through 37139 in
                ' order. CLng matches the Long values held in TimingMicroSeconds.
                Check(Timings.Concat(Separate).Select(Function(T) T.TimingMicroSeconds).SequenceEqual(Enumerable.Range(37000, 140).Select(Function(Value) CLng(Value))), "Coalescing preserves every irregular edge in order")
                Check(CStr(MorseQueueItemType.GetProperty("User").GetValue(Packets(2))) = "SENDER2", "Coalescing stops at a sender change")
                Check(MorseQueueItemType.GetProperty("Timings").GetValue(Packets(3)) Is Nothing AndAlso Packets(4) IsNot Nothing, "Coalescing stops at a typed message")
                ' A sixth dequeue must find nothing.
                Check(Invoke(Chat, "DequeueMorseItem") Is Nothing, "No queue tail lost or duplicated")

                ' Box audio is enabled with a local-input hold that runs one minute past now.
                Field(Chat, "_useBoxAudio", True)
                Field(Chat, "_boxInputUntil", Date.UtcNow.AddMinutes(1))
                Dim HeldAudio = False
                Dim Player = DirectCast(GetType(FormChat).GetField("_morsePlayer", Flags).GetValue(Chat), ClassMorsePlayer)
                ' Any attempt to open PC audio output sets HeldAudio and throws, so the check
                ' after processing can see it.
                Player.PlaybackFactory = Function() As NAudio.Wave.IWavePlayer
                                             HeldAudio = True
                                             Throw New InvalidOperationException("Held audio must not open an output.")
                                         End Function
                AddLive.Invoke("SENDER1", 42000, False)
                AddLive.Invoke("SENDER1", 0, True)
                ' Processes the live edge and the typed message queued just above, while the hold
                ' is in force.
                Pump(CType(Invoke(Chat, "ProcessMorseQueueAsync", CancellationToken.None), Task))
                Check(GetType(FormChat).GetField("_boxTimingAudio", Flags).GetValue(Chat) Is Nothing, "Live and typed receive branches respect the local-input hold")
                Check(Not HeldAudio AndAlso DirectCast(GetType(FormChat).GetField("_lastMorseEndUtc", Flags).GetValue(Chat), Date) = Nothing, "Held typed playback never reaches PC or Box output")

                Dim Commands As New List(Of String)
                ' Simulated clock state in milliseconds, shared by the fake transport and the fake
                ' delay.
                Dim EdgeTime = 0.0#, FlushDeadlineMs = 0.0#, ClearedAtMs = 0.0#, LocalInputHeld = False
                ' Fake Box transport that records every command and returns canned replies.
                ' TX:FLUSH sets a deadline 500 ms after the current clock, and TX:CLEAR records
                ' when it happened.
                Dim Send = New Func(Of String, String, Task(Of String))(Function(Command, Pattern)
                                                                            Commands.Add(Command)
                                                                            Select Case Command
                                                                                Case "KEYOUT:OFF" : Return Task.FromResult("<KEYOUT disabled>")
                                                                                Case "PTT:OFF" : Return Task.FromResult("<PTT enabled=OFF>")
                                                                                Case "AUTOSAVE:OFF" : Return Task.FromResult("<AUTOSAVE OFF>")
                                                                                Case "SIDETONE:SHOW" : Return Task.FromResult("<SIDETONE enabled=OFF freq=680Hz>")
                                                                                Case "TX:SHOW" : Return Task.FromResult("<TX state=idle JB=300ms diluted=0ms slip=0ms>")
                                                                                Case "TX:FLUSH" : FlushDeadlineMs = EdgeTime + 500 : Return Task.FromResult("<TX flush>")
                                                                                Case "TX:CLEAR" : ClearedAtMs = EdgeTime : Return Task.FromResult("<TX cleared>")
                                                                                Case "SIDETONE:ON" : Return Task.FromResult("<SIDETONE enabled=ON>")
                                                                                Case "SIDETONE:OFF" : Return Task.FromResult("<SIDETONE enabled=OFF>")
                                                                                Case Else : Return Task.FromResult("<TX cache set to 300ms>")
                                                                            End Select
                                                                        End Function)
                ' Advances the simulated clock instead of sleeping. Once LocalInputHeld is set,
                ' every delay extends the hold again, as if local keying arrived during playback.
                Dim Delay = New Func(Of Double, CancellationToken, Task)(Function(Ms, Token)
                                                                             Token.ThrowIfCancellationRequested()
                                                                             EdgeTime += Ms
                                                                             If LocalInputHeld Then Field(Chat, "_boxInputUntil", Date.UtcNow.AddMinutes(1))
                                                                             Return Task.CompletedTask
                                                                         End Function)
                ' The clip gets the recording transport, a predicate that always returns True, the
                ' simulated clock and the fake delay.
                Dim Clip = New ClassChatBoxAudio(Function(Command As String) As Task
                                                     Commands.Add(Command)
                                                     Return Task.CompletedTask
                                                 End Function, Send, Function() True, Function() EdgeTime, Delay)
                ' Plays one 500000 µs edge at 680 so the clip already holds SENDER1 audio before
                ' the sender change.
                Clip.PlayAsync(New List(Of ClassTiming) From {New ClassTiming With {.TimingType = 0, .TimingMicroSeconds = 500000}}, 680, CancellationToken.None).GetAwaiter().GetResult()
                Field(Chat, "_boxTimingAudio", Clip)
                Field(Chat, "_boxTimingSender", "SENDER1")
                ' No hold is in force when processing starts; only the delays inside the clip
                ' bring it back.
                Field(Chat, "_boxInputUntil", Date.MinValue)
                LocalInputHeld = True
                ' A SENDER2 edge forces a sender change away from the clip's SENDER1.
                AddLive.Invoke("SENDER2", 150000, False)

                ' The stub decoder reports connected hardware while the queue is processed, and is
                ' detached again afterwards.
                Using Decoder As New ConnectedDecoder
                    Field(Chat, "_decodingForm", Decoder)
                    Pump(CType(Invoke(Chat, "ProcessMorseQueueAsync", CancellationToken.None), Task))
                    Field(Chat, "_decodingForm", Nothing)
                End Using

                ' Exactly one clear is allowed, and it must not come early. For example, a flush
                ' at 100 ms sets the deadline to 600 ms, so the clear must land at 600 ms or
                ' later.
                Check(Commands.Where(Function(c) c = "TX:CLEAR").Count() = 1 AndAlso ClearedAtMs >= FlushDeadlineMs, "Sender transition drains the complete previous tail")
                ' Only one TX:0 command may have been sent in total, and the clip must end
                ' inactive. This means the hold renewed during cleanup has to stop SENDER2's edge
                ' from being sent.
                Check(Commands.Where(Function(c) c.StartsWith("TX:0 ")).Count() = 1 AndAlso Not Clip.Active, "Permission is rechecked after sender cleanup before another edge")
                Field(Chat, "_boxTimingAudio", Nothing)
            End Using
            ' Reached only when every check passed.
            Report.AppendLine($"{PassCount} passed, 0 failed.")
            Return Report.ToString()
        Finally
            ComponentModel.LicenseManager.CurrentContext = Context
        End Try
    End Function
    ''' <summary>
    ''' Decoder stub whose IsHardwareConnected always returns True, so FormChat sees connected
    ''' hardware.
    ''' </summary>
    Private Class ConnectedDecoder : Inherits FormDecoding
        Public Overrides ReadOnly Property IsHardwareConnected As Boolean
            Get
                Return True
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Calls a private FormChat method by name. A misspelled name gives Nothing from GetMethod, and
    ''' the call then fails with NullReferenceException.
    ''' </summary>
    Private Function Invoke(Chat As FormChat, name As String, ParamArray args As Object()) As Object
        Return GetType(FormChat).GetMethod(name, Flags).Invoke(Chat, args)
    End Function
    ''' <summary>
    ''' Sets a private FormChat field by name, with no type check before SetValue.
    ''' </summary>
    Private Sub Field(Chat As FormChat, name As String, value As Object)
        GetType(FormChat).GetField(name, Flags).SetValue(Chat, value)
    End Sub
    ''' <summary>
    ''' Waits up to ten seconds for the task. It pumps Windows messages in between, so continuations
    ''' posted to the UI thread can run.
    ''' </summary>
    Private Sub Pump(operation As Task)
        Dim Limit = Date.UtcNow.AddSeconds(10)
        Do Until operation.IsCompleted OrElse Date.UtcNow >= Limit
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        Loop
        If Not operation.IsCompleted Then Throw New TimeoutException("Offline Box queue did not settle.")
        ' Throws the task's own exception if it faulted.
        operation.GetAwaiter().GetResult()
    End Sub
End Module
End Namespace
