' Runs an in-process self-test of classroom Morse playback and returns a text report with one PASS
' line per check. The checks cover schedule timing, snapshot parsing, PCM rendering into a capture
' sink instead of audio hardware, and how FormChat applies, locks and releases classroom speeds.
' FormChat and ChatService internals are reached by reflection, so renaming any of their private
' members breaks these tests at run time. Checks run in order and the first failure stops the run.
Imports System.Drawing
Imports System.Text
Imports System.Threading
Imports NAudio.Wave
Imports Newtonsoft.Json.Linq

Namespace CW1
Public Module TestChatClassroom

    ''' <summary>
    ''' Matches only private or friend instance members, so CallPrivate and the field lookups cannot
    ''' reach public or Shared members.
    ''' </summary>
    Private Const Flags As System.Reflection.BindingFlags =
        System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic

    ''' <summary>
    ''' Returns the accumulated report; the report never has more than one FAIL line, because verify
    ''' throws and the Catch ends the run.
    ''' </summary>
    Public Function RunTests() As String
        Dim output As New StringBuilder()
        Dim passed As Integer = 0
        ' Saved so the Finally block can restore the process-wide license context whether the
        ' tests pass or fail.
        Dim previousLicenseContext = System.ComponentModel.LicenseManager.CurrentContext
        ' On success it increments passed and logs PASS; on failure it throws, using the label as
        ' the message that ends up in the FAIL line.
        Dim verify = Sub(ok As Boolean, label As String)
                         If Not ok Then Throw New Exception(label)
                         passed += 1
                         output.AppendLine("PASS " & label)
                     End Sub

        Try
            System.ComponentModel.LicenseManager.CurrentContext =
                New System.ComponentModel.Design.DesigntimeLicenseContext()

            ' PARIS plus a trailing space is built twice: once at 20 WPM with no Farnsworth
            ' spacing and once at 20/10.
            Dim slowTimings = New ClassChatPlayback(20, 0).BuildSchedule("PARIS ")
            Dim spacedPlayback = New ClassChatPlayback(20, 10)
            Dim spacedTimings = spacedPlayback.BuildSchedule("PARIS ")
            verify(slowTimings.TotalMs = 3000, "PARIS at 20 WPM lasts three seconds")
            verify(Math.Abs(spacedTimings.TotalMs - 6000) < 0.01,
                   "20/10 Farnsworth gives 10 effective WPM")
            ' Both schedules must have the same elements in the same order. Only TimingType 1
            ' entries of at least 180000 µs are stretched: 180000 × 217.89473684210526 / 60 =
            ' 653684.21, which CLng turns into 653684. Every other entry must be unchanged.
            For rowIndex = 0 To slowTimings.Elements.Count - 1
                Dim slowTiming = slowTimings.Elements(rowIndex).Timing
                Dim spacedTiming = spacedTimings.Elements(rowIndex).Timing
                Dim expectedSpaced As Long =
                    If(slowTiming.TimingType = 1 AndAlso slowTiming.TimingMicroSeconds >= 180000,
                       CLng(slowTiming.TimingMicroSeconds * 217.89473684210526 / 60),
                       slowTiming.TimingMicroSeconds)
                verify(spacedTiming.TimingMicroSeconds = expectedSpaced,
                       "Generated edge " & rowIndex & " preserves marks/intra-character gaps")
            Next
            ' Both a null input and a snapshot whose two speeds are equal must produce Nothing.
            verify(ClassChatPlayback.TryRead(Nothing) Is Nothing _
                   AndAlso ClassChatPlayback.TryRead(
                       JObject.Parse("{'wpm':20,'farnsworth_wpm':20}")) Is Nothing,
                   "Missing and invalid snapshots ignored")

            ' PlaybackFactory hands the player the capture sink, so rendering reads samples
            ' synchronously and no sound device is opened.
            Dim capture As New CaptureOutput()
            Dim player = New ClassMorsePlayer() With {
                .Frequency = 650,
                .Volume = 1,
                .PlaybackFactory = Function() capture
            }
            player.PlayChatScheduleAsync(spacedTimings, False).
                GetAwaiter().GetResult()
            ' The 44.1 factor is samples per millisecond at 44100 Hz with one channel, so the 6000
            ' ms schedule must yield 264600 samples.
            verify(capture.SampleCount = CLng(spacedTimings.TotalMs * 44.1),
                   "PCM has exactly the generated schedule duration")
            verify(capture.Peak > 0.01, "Captured PCM contains audible CW without opening audio hardware")

            Using chat As New FormChat()
                ' Fills the WPM list with boxed integers 5 to 99 so that SelectedItem can later be
                ' compared with CInt.
                For value = 5 To 99
                    chat.ComboBoxWPM.Items.Add(value)
                Next
                ' Sets 17 WPM with Farnsworth off as the personal speed that classroom mode must
                ' later give back.
                CallPrivate(chat, "SetPlayback", New ClassChatPlayback(17, 0))

                Dim service As New ChatService()
                Dim latestClassroom As JObject = Nothing
                AddHandler service.OnMessageWithPlayback,
                    Sub(user, text, timestamp, classroom) latestClassroom = classroom
                ' Feeds a raw broadcast through the private handler; the OnMessageWithPlayback
                ' subscriber above captures the classroom object it forwards.
                CallPrivate(service, "HandleBroadcast",
                            JObject.Parse(
                                "{'event':'message','payload':{'user':'TEACHER','text':'PARIS'," &
                                "'classroom':{'wpm':20,'farnsworth_wpm':10}}}"),
                            "room:CLASSROOM-TEST")
                verify(latestClassroom IsNot Nothing AndAlso CInt(latestClassroom("farnsworth_wpm")) = 10,
                       "Room transport delivers the message speed snapshot")

                ' Describes a managed room where the user is a guest who is not in admins, with
                ' listen_only on and speeds of 27/11.
                Dim roomAccess = JObject.Parse(
                    "{'managed':true,'role':'guest','admins':['TEACHER'],'settings':{" &
                    "'listen_only':true,'play_cw':true,'hide_text':true,'wpm':27," &
                    "'farnsworth_wpm':11}}")
                ' Injects the room state, the service and the callsign directly, so no network
                ' session is needed before raising Chat_RoomAccessChanged.
                GetType(ChatService).GetField("_roomAccess", Flags).SetValue(service, roomAccess)
                GetType(FormChat).GetField("_chatService", Flags).SetValue(chat, service)
                GetType(FormChat).GetField("_currentCallsign", Flags).SetValue(chat, "STUDENT")
                CallPrivate(chat, "Chat_RoomAccessChanged", roomAccess)
                verify(CInt(chat.ComboBoxWPM.SelectedItem) = 27 AndAlso
                       CStr(chat.ComboBoxFarnsworth.SelectedItem) = "11",
                       "Participant receives both classroom speeds")
                verify(Not chat.ComboBoxWPM.Enabled AndAlso Not chat.ComboBoxFarnsworth.Enabled,
                       "Participant speed controls locked")
                ' Edits the same JObject in place and raises the change again, so the new value
                ' must come from re-reading the settings.
                roomAccess("settings")("wpm") = 31
                CallPrivate(chat, "Chat_RoomAccessChanged", roomAccess)
                verify(CInt(chat.ComboBoxWPM.SelectedItem) = 31, "Subsequent admin speed propagates")
                ' Turning listen_only off must restore 17 and Off even though two classroom
                ' updates came before it.
                roomAccess("settings")("listen_only") = False
                CallPrivate(chat, "Chat_RoomAccessChanged", roomAccess)
                verify(CInt(chat.ComboBoxWPM.SelectedItem) = 17 AndAlso
                       CStr(chat.ComboBoxFarnsworth.SelectedItem) = "Off",
                       "Personal speed survives repeated classroom updates")
                verify(chat.ComboBoxWPM.Enabled AndAlso chat.ComboBoxFarnsworth.Enabled,
                       "Controls released when classroom mode ends")

                ' The running flag is set before the message is enqueued, and the queue is then
                ' processed only through the explicit ProcessMorseQueueAsync call below.
                GetType(FormChat).GetField("_morseQueueRunning", Flags).SetValue(chat, True)
                chat.CBPlayMessagesAsCW.Checked = True
                CallPrivate(chat, "EnqueueMorseMessageProfile", "TEACHER", "PARIS ", False, spacedPlayback)
                ' The queue's element type is private, so the message is peeked and backdated by
                ' reflection.
                Dim queue = GetType(FormChat).GetField("_morseQueue", Flags).GetValue(chat)
                Dim queuedMessage = queue.GetType().GetMethod("Peek").Invoke(queue, Nothing)
                queuedMessage.GetType().GetProperty("Enqueued").SetValue(
                    queuedMessage, DateTime.UtcNow.AddMinutes(-30))
                ' Changes the personal speed to 45 after queueing; the captured length must still
                ' match the 20/10 schedule held by the message.
                CallPrivate(chat, "SetPlayback", New ClassChatPlayback(45, 0))
                Dim queueCapture = New CaptureOutput()
                CType(GetType(FormChat).GetField("_morsePlayer", Flags).GetValue(chat), ClassMorsePlayer).
                    PlaybackFactory = Function() queueCapture
                Dim queueTask = CType(GetType(FormChat).
                    GetMethod("ProcessMorseQueueAsync", Flags).
                    Invoke(chat, {CancellationToken.None}), Task)
                ' Pumps window messages while waiting, because continuations inside the form may
                ' be posted to this thread's message loop; a plain blocking wait could stall. The
                ' deadline is 15 seconds.
                Dim queueDeadline = DateTime.UtcNow.AddSeconds(15)
                While Not queueTask.IsCompleted AndAlso DateTime.UtcNow < queueDeadline
                    Application.DoEvents()
                    Threading.Thread.Sleep(10)
                End While
                If Not queueTask.IsCompleted Then Throw New TimeoutException("Classroom queue did not finish")
                ' Called after completion to rethrow any fault from the task into the Catch.
                queueTask.GetAwaiter().GetResult()
                verify(queueCapture.SampleCount = CLng(spacedTimings.TotalMs * 44.1),
                       "Queued lesson keeps its original speed and survives long prior playback")

                ' Lays the form out at its minimum size, where the two controls are most likely to
                ' overlap.
                chat.Size = chat.MinimumSize
                chat.PerformLayout()
                verify(Not chat.ComboBoxFarnsworth.Bounds.IntersectsWith(chat.BoxKeyerPanel.Bounds),
                       "Farnsworth control fits beside Box controls")
            End Using

            output.AppendLine($"{passed} passed, 0 failed.")
        Catch ex As Exception
            ' Reflection failures show up here as TargetInvocationException, with the real
            ' exception shown as the inner exception.
            output.AppendLine("FAIL " & ex.ToString())
            output.AppendLine($"{passed} passed, 1 failed.")
        Finally
            System.ComponentModel.LicenseManager.CurrentContext = previousLicenseContext
        End Try

        Return output.ToString()
    End Function

    ''' <summary>
    ''' Invokes a private instance method by name; a missing name gives Nothing from GetMethod, so
    ''' the call fails and the run is reported as failed.
    ''' </summary>
    Private Sub CallPrivate(target As Object, method As String, ParamArray args() As Object)
        target.GetType().GetMethod(method, Flags).Invoke(target, args)
    End Sub

    ''' <summary>
    ''' An IWavePlayer that drains its provider synchronously inside Play, counting samples and
    ''' tracking the peak absolute amplitude.
    ''' </summary>
    Private Class CaptureOutput
        Implements IWavePlayer

        Private _source As IWaveProvider
        Public SampleCount As Long
        Public Peak As Double
        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs) _
            Implements IWavePlayer.PlaybackStopped
        Public Property Volume As Single Implements IWavePlayer.Volume
        ''' <summary>
        ''' Always reports Stopped, since Play has already consumed all audio before it returns.
        ''' </summary>
        Public ReadOnly Property PlaybackState As PlaybackState Implements IWavePlayer.PlaybackState
            Get
                Return PlaybackState.Stopped
            End Get
        End Property
        ''' <summary>
        ''' Valid only after Init; before Init _source is Nothing.
        ''' </summary>
        Public ReadOnly Property OutputWaveFormat As WaveFormat Implements IWavePlayer.OutputWaveFormat
            Get
                Return _source.WaveFormat
            End Get
        End Property
        Public Sub Init(provider As IWaveProvider) Implements IWavePlayer.Init
            _source = provider
        End Sub
        ''' <summary>
        ''' Reads 4096 floats at a time until Read returns 0, then raises PlaybackStopped so that
        ''' waiting code sees playback end.
        ''' </summary>
        Public Sub Play() Implements IWavePlayer.Play
            Dim reader = _source.ToSampleProvider()
            Dim samples(4095) As Single
            Dim count = reader.Read(samples, 0, samples.Length)
            While count > 0
                SampleCount += count
                For index = 0 To count - 1
                    Peak = Math.Max(Peak, CDbl(Math.Abs(samples(index))))
                Next
                count = reader.Read(samples, 0, samples.Length)
            End While
            RaiseEvent PlaybackStopped(Me, New StoppedEventArgs())
        End Sub
        Public Sub Pause() Implements IWavePlayer.Pause
        End Sub
        ''' <summary>
        ''' Raises PlaybackStopped even though nothing is playing, so a cancelling caller still gets
        ''' the event.
        ''' </summary>
        Public Sub [Stop]() Implements IWavePlayer.Stop
            RaiseEvent PlaybackStopped(Me, New StoppedEventArgs())
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Module
End Namespace
