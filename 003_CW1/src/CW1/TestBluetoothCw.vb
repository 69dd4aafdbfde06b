' Exercises the CW mixing and preview code end to end: gap-noise mixers, mixer voices, marked
' streaming buffers, finite gap providers and the Morse players, comparing rendered floats sample
' by sample with hand-built PCM. Each test builds audio with Pcm or a CaptureOutput, drains it
' with ReadFrames or ReadAll, and asserts through Check, which throws on the first failure so
' later tests never run. RunTestsAsync resets the shared counter and report, runs the synchronous
' tests, then awaits the asynchronous ones in a fixed order. Frame counts assume 44100 Hz, so 6615
' frames is 150 ms and 2646 frames is 60 ms, the element unit at 20 WPM.
Imports NAudio.Wave

Imports System.IO
Imports System.Text

Namespace CW1

Module TestBluetoothCw
    ''' <summary>
    ''' Passed-check count and report text are module-wide, reset only by RunTestsAsync, so
    ''' overlapping runs would mix their results.
    ''' </summary>
    Private _count As Integer
    Private _report As StringBuilder

    ''' <summary>
    ''' A passing check bumps the counter and adds a report line. A failing one throws with the
    ''' check name, so the summary in RunTestsAsync is reached only when every check passed.
    ''' </summary>
    Private Sub Check(name As String, condition As Boolean)
        If Not condition Then Throw New InvalidOperationException("Bluetooth CW check failed: " & name)
        _count += 1
        _report.AppendLine("[PASS] " & name)
    End Sub

    Private Sub TestLevels()
        Dim mixer As New ClassCwGapMixer()
        Dim idle As New Object()

        ' A mixer with no session must output exact zeros, not merely quiet noise.
        Check("idle mixer is exact silence",
              ReadFrames(mixer, 200).All(Function(x) x = 0F))

        ' For each level, the loudest absolute sample over 4410 frames (100 ms) must lie in
        ' (0.95×Peak×level, Peak×level]. At 0.1 that is above 0.095×Peak and at most 0.1×Peak.
        ' Level 0 must give exact silence. The same mixer and session object are reused with a new
        ' level on each pass.
        For Each level In {1.0F, 0.1F, 0.01F, 0F}
            mixer.SetSession(idle, level)
            Dim values = ReadFrames(mixer, 4410)
            Dim maxValue = values.Max(Function(x) Math.Abs(x))
            Check("gap level and mute at " & level.ToString(),
                  If(level = 0F, maxValue = 0F,
                     maxValue > ClassCwGapMixer.Peak * level * 0.95 AndAlso maxValue <= ClassCwGapMixer.Peak * level))
        Next

        ' Both mixers get the same 0.4 session, and the second also gets a 0.2 session. Identical
        ' output is required, so the extra session must not add its noise on top of the first.
        Dim oneSession As New ClassCwGapMixer()
        Dim twoSessions As New ClassCwGapMixer()
        oneSession.SetSession(idle, 0.4F)
        twoSessions.SetSession(idle, 0.4F)
        Dim otherSession As New Object()
        twoSessions.SetSession(otherSession, 0.2F)
        Check("concurrent sessions do not sum noise",
              ReadFrames(oneSession, 1000).SequenceEqual(ReadFrames(twoSessions, 1000)))
        ' Removing the 0.4 session must leave one session still producing noise. Removing the last
        ' must return to exact silence.
        twoSessions.RemoveSession(idle)
        Check("stopping one session preserves the other",
              twoSessions.SessionCount = 1 AndAlso ReadFrames(twoSessions, 300).Any(Function(x) x <> 0F))
        twoSessions.RemoveSession(otherSession)
        Check("last session cleanup is silent",
              twoSessions.SessionCount = 0 AndAlso ReadFrames(twoSessions, 300).All(Function(x) x = 0F))
    End Sub

    ''' <summary>
    ''' Plays the same CW on a silent mixer and on one with a 0.1 noise session, then requires marks
    ''' to match exactly while gaps differ.
    ''' </summary>
    Private Sub TestMixedMarks()
        Dim soloNoise As New ClassCwGapMixer()
        Dim mixedNoise As New ClassCwGapMixer()
        mixedNoise.SetSession(New Object(), 0.1F)
        ' The second CwToneSpan argument is used as a length: (300, 500) covers frames 300–799,
        ' and (1300, 600) ends at frame 1900.
        Dim cwA As New List(Of CwToneSpan) From {New CwToneSpan(300, 500), New CwToneSpan(1300, 600)}
        Dim cwB As New List(Of CwToneSpan) From {New CwToneSpan(650, 450)}
        ' samplesA holds 2500 mono frames. samplesB holds 2500 stereo frames interleaved left then
        ' right, so its frame index is doubled.
        Dim samplesA(2499) As Short
        Dim samplesB(4999) As Short
        For Each span In cwA
            For i = CInt(span.FirstFrame) To CInt(span.EndFrame) - 1
                samplesA(i) = CShort(8000 * Math.Sin(i * 2 * Math.PI * 600 / 44100))
            Next
        Next
        For Each span In cwB
            For i = CInt(span.FirstFrame) To CInt(span.EndFrame) - 1
                samplesB(i * 2) = CShort(2000 * Math.Sin(i * 2 * Math.PI * 650 / 44100))
                ' The right channel is a third of the left, giving the stereo voice two distinct
                ' channels.
                samplesB(i * 2 + 1) = CShort(samplesB(i * 2) \ 3)
            Next
        Next

        ' Each mixer receives both voices. soloNoise has no session, so its gaps stay silent.
        Using soloA As New ClassCwMixerVoice(soloNoise, cwA, False, 0, Nothing, False, Nothing),
              soloB As New ClassCwMixerVoice(soloNoise, cwB, False, 0, Nothing, False, Nothing),
              mixedA As New ClassCwMixerVoice(mixedNoise, cwA, False, 0, Nothing, False, Nothing),
              mixedB As New ClassCwMixerVoice(mixedNoise, cwB, False, 0, Nothing, False, Nothing)
            soloA.Init(Pcm(samplesA))
            mixedA.Init(Pcm(samplesA))
            soloB.Init(Pcm(samplesB, 2, 44100))
            mixedB.Init(Pcm(samplesB, 2, 44100))
            soloA.Play()
            soloB.Play()
            mixedA.Play()
            mixedB.Play()
            ' Reading 2500 frames in blocks of 17 places block boundaries inside the marks.
            Dim solo = ReadFrames(soloNoise, 2500, 17)
            Dim mixed = ReadFrames(mixedNoise, 2500, 17)
            Dim cwUnchanged = True
            For Each span In cwA.Concat(cwB)
                ' Output is interleaved stereo, so frame f occupies floats 2f and 2f+1. The loop
                ' covers both channels of every mark frame of either voice.
                For i = CInt(span.FirstFrame) * 2 To CInt(span.EndFrame) * 2 - 1
                    cwUnchanged = cwUnchanged AndAlso mixed(i) = solo(i)
                Next
            Next
            Check("every overlapping CW mark and stereo sample is unchanged", cwUnchanged)
            ' Floats 4400–4499 are frames 2200–2249, after every mark (the last ends at frame
            ' 1900), so only the noise session can make them differ.
            Check("between-caller gaps retain a nonzero signal",
                  Enumerable.Range(4400, 100).Any(Function(i) mixed(i) <> solo(i)))
            ' After the voices, the silent mixer must still read as zero, so mixedNoise's session
            ' must not leak into it.
            Check("noise stays on its own endpoint",
                  ReadFrames(soloNoise, 300).All(Function(x) x = 0F))
        End Using
    End Sub

    ''' <summary>
    ''' IWavePlayer that keeps the provider passed to Init instead of playing it. A test pulls every
    ''' sample with ReadAll, then ends playback with Finish as a device would at end of stream.
    ''' </summary>
    Private Class CaptureOutput
        Implements IWavePlayer
        ''' <summary>
        ''' Completed by Play. Continuations run asynchronously, so an awaiting test does not resume
        ''' inside the player's Play call.
        ''' </summary>
        Friend ReadOnly Started As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        Private _source As IWaveProvider
        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs) Implements IWavePlayer.PlaybackStopped
        Friend Disposed As Boolean
        Private _PlaybackState As PlaybackState

        Public Property Volume As Single Implements IWavePlayer.Volume
        Public ReadOnly Property OutputWaveFormat As WaveFormat Implements IWavePlayer.OutputWaveFormat
            Get
                Return _source.WaveFormat
            End Get
        End Property
        Public ReadOnly Property PlaybackState As PlaybackState Implements IWavePlayer.PlaybackState
            Get
                Return _PlaybackState
            End Get
        End Property

        Public Sub Init(provider As IWaveProvider) Implements IWavePlayer.Init
            _source = provider
        End Sub

        Public Sub Play() Implements IWavePlayer.Play
            _PlaybackState = PlaybackState.Playing
            Started.TrySetResult(True)
        End Sub

        Public Sub Pause() Implements IWavePlayer.Pause
            _PlaybackState = PlaybackState.Paused
        End Sub

        Public Sub [Stop]() Implements IWavePlayer.Stop
            Finish()
        End Sub

        ''' <summary>
        ''' Tests call this after ReadAll so the player sees PlaybackStopped, with no exception, and
        ''' its pending task can complete.
        ''' </summary>
        Friend Sub Finish()
            _PlaybackState = PlaybackState.Stopped
            RaiseEvent PlaybackStopped(Me, New StoppedEventArgs(Nothing))
        End Sub

        ''' <summary>
        ''' Converts the stored provider to floats and reads until a read returns 0, collecting
        ''' everything produced.
        ''' </summary>
        Friend Function ReadAll() As Single()
            Dim provider = _source.ToSampleProvider()
            Dim samples As New List(Of Single)
            ' Declaring temp(256) allocates 257 floats. The chunk size only changes how reads are
            ' split.
            Dim temp(256) As Single
            Dim read = provider.Read(temp, 0, temp.Length)
            Do While read > 0
                samples.AddRange(temp.Take(read))
                read = provider.Read(temp, 0, temp.Length)
            Loop
            Return samples.ToArray()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            Disposed = True
        End Sub
    End Class

    ''' <summary>
    ''' Each loop runs a baseline pass first and keeps its samples in replayed. It then runs a
    ''' second pass with the flag set and compares against the baseline. Checks run only on the
    ''' second pass.
    ''' </summary>
    Private Async Function TestButtonPlayersAsync() As Task
        Dim replayed As Single() = Nothing
        For Each textResult In {False, True}
            Dim output As New CaptureOutput()
            Dim player As New ClassMorsePlayer() With {
                .Frequency = 650,
                .PlaybackFactory = Function() output
            }
            Dim done = player.PlayTextAsync("ET", 20, 10, textResult)
            Await output.Started.Task.WaitAsync(TimeSpan.FromSeconds(5))
            Dim original = output.ReadAll()
            output.Finish()
            Await done.WaitAsync(TimeSpan.FromSeconds(5))
            If Not textResult Then
                replayed = original
                Continue For
            End If
            ' The flagged pass must be exactly 6615 frames (150 ms at 44100 Hz) longer than the
            ' baseline.
            Check("button text replay prepends 150 ms outside the complete Farnsworth sequence",
                  original.Length = replayed.Length + 6615)
            ' Baseline spans are one unit (2646 frames) from 2205 and three units (7938) from
            ' 20727. In the flagged output the same frames sit 6615 later.
            Dim spans As New List(Of CwToneSpan) From {New CwToneSpan(2205, 2646), New CwToneSpan(20727, 7938)}
            Check("button text replay preserves original CW at both speeds",
                  spans.All(Function(span) Enumerable.Range(CInt(span.FirstFrame), CInt(span.EndFrame - span.FirstFrame)).
                      All(Function(i) replayed(i) = original(6615 + i))))
            Check("text button playback releases its output", output.Disposed)
        Next

        ' Same baseline-then-flag pattern for the pile-up player. The preview output minus its
        ' first 6615 samples must equal the baseline sample for sample, filter tail included.
        For Each preview In {False, True}
            Dim output As New CaptureOutput()
            Dim player As New ClassPileUpMorsePlayer() With {
                .BluetoothPreview = preview,
                .PlaybackFactory = Function() output
            }
            Dim done = player.PlayTextAsync(
                "TEST",
                New ClassPileUpParameter() With {.RxFilterBandwidthHz = 500, .HumPercent = 5},
                Nothing,
                Nothing)
            Await output.Started.Task.WaitAsync(TimeSpan.FromSeconds(5))
            Dim original = output.ReadAll()
            output.Finish()
            Await done.WaitAsync(TimeSpan.FromSeconds(5))
            If Not preview Then
                replayed = original
                Continue For
            End If
            Check("sound preview retains every original effect/filter-tail sample after 150 ms",
                  original.Skip(6615).SequenceEqual(replayed))
            Check("sound preview releases its output", output.Disposed)
        Next
    End Function

    ''' <summary>
    ''' Checks that a voice's completion follows the mixer's PlayedFrames clock rather than how far
    ''' the mixer has rendered.
    ''' </summary>
    Private Async Function TestClockCompletionAsync() As Task
        Dim trace As Long
        Dim stopped As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        ' PlayedFrames reads trace atomically, so the test can move the reported hardware position
        ' with Interlocked.Exchange.
        Dim traceMixer As New ClassCwGapMixer With {.PlayedFrames = Function() Threading.Interlocked.Read(trace)}
        Using voice As New ClassCwMixerVoice(traceMixer, New List(Of CwToneSpan) From {New CwToneSpan(0, 100)}, False, 0, Nothing, False, Nothing)
            AddHandler voice.PlaybackStopped, Sub(s, e) stopped.TrySetResult(True)
            voice.Init(Pcm(New Short(99) {}))
            voice.Play()
            ' Renders 300 frames, well past the 100-frame source, while the clock still reports 0
            ' played frames.
            ReadFrames(traceMixer, 300)
            Await Task.Delay(25)
            ' The 25 ms delay gives the voice time to complete if it were going by rendered data.
            Check("rendered EOF does not complete before the hardware clock", Not stopped.Task.IsCompleted)
            ' Reporting 100 played frames, the end of the only span, must now lead to
            ' PlaybackStopped within 2 s.
            Threading.Interlocked.Exchange(trace, 100)
            Await stopped.Task.WaitAsync(TimeSpan.FromSeconds(2))

            Check("natural completion follows the last played frame", voice.PlaybackState = PlaybackState.Stopped)
        End Using

        Dim physicalStopped As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        ' This voice has no spans and a fourth argument of 100. Stop right after Play must still
        ' raise PlaybackStopped and leave the voice Stopped.
        Using voice As New ClassCwMixerVoice(traceMixer, Nothing, False, 100, Nothing, False, Nothing)
            voice.Init(Pcm(New Short(999) {}))
            AddHandler voice.PlaybackStopped, Sub(s, e) physicalStopped.TrySetResult(True)
            voice.Play()
            voice.Stop()
            Await physicalStopped.Task.WaitAsync(TimeSpan.FromSeconds(2))
            Check("Stop cancels pre-noise without reading the character", voice.PlaybackState = PlaybackState.Stopped)
        End Using
    End Function

    ''' <summary>
    ''' The first pass plays the prosign normally. The second uses BluetoothPreview with 150 ms
    ''' preparation. The test then walks both outputs symbol by symbol.
    ''' </summary>
    Private Async Function TestAlphabetAsync() As Task
        Dim firstOutput As New CaptureOutput()
        Dim secondOutput As New CaptureOutput()
        Dim player As New ClassMorsePlayer() With {
            .Frequency = 650,
            .Volume = 1F,
            .PlaybackFactory = Function() firstOutput
        }
        Dim pattern = player.PlayPatternAsync(".-.-.", 20)
        Await firstOutput.Started.Task.WaitAsync(TimeSpan.FromSeconds(3))
        Dim normal = firstOutput.ReadAll()
        firstOutput.Finish()
        Await pattern.WaitAsync(TimeSpan.FromSeconds(3))

        player.BluetoothPreview = True
        player.BluetoothPreparationMs = 150
        player.PlaybackFactory = Function() secondOutput
        pattern = player.PlayPatternAsync(".-.-.", 20)
        Await secondOutput.Started.Task.WaitAsync(TimeSpan.FromSeconds(3))
        Dim preview = secondOutput.ReadAll()
        secondOutput.Finish()
        Await pattern.WaitAsync(TimeSpan.FromSeconds(3))
        ' unit is 60 ms (2646 frames). The normal output's first mark starts at 2205 frames (50
        ' ms) and the preview's at 6615 (150 ms).
        Dim unit = 2646
        Dim source = 2205
        Dim destination = 6615
        Dim actualCwMatches = True
        ' For ".-.-." the walk covers marks of 2646, 7938, 2646, 7938 and 2646 frames, each
        ' followed by a one-unit gap, so destination ends at 6615 + 23814 + 13230 = 43659.
        For Each symbol In ".-.-."
            Dim length = If(symbol = "."c, unit, unit * 3)
            For i = 0 To length - 1
                actualCwMatches = actualCwMatches AndAlso normal(source + i) = preview(destination + i)
            Next
            source += length + unit
            destination += length + unit
        Next
        Check("actual alphabet/prosign CW samples are unchanged after replacing the old pad", actualCwMatches)
        ' Removing the trailing gap the loop added, the preview must be exactly 43659 − 2646 =
        ' 41013 samples, ending on the last mark's final frame.
        Check("actual alphabet stops immediately after its last mark", preview.Length = destination - unit)
        Check("actual alphabet has 150 ms of level-1 preparation",
              preview.Take(6615).Any(Function(x) x <> 0F) AndAlso
                  preview.Take(6615).All(Function(x) Math.Abs(x) <= ClassCwGapMixer.Peak))
        ' Examines the gap right after the first dot, preview frames 9261–11906.
        Check("actual alphabet gaps use level 1 instead of legacy decoder dither",
              preview.Skip(6615 + unit).Take(unit).All(Function(x) Math.Abs(x) <= ClassCwGapMixer.Peak))
        Check("actual alphabet player releases its output", secondOutput.Disposed)

        ' The second call starts while "---" is still playing. firstPattern is awaited without
        ' Finish on its output, so the new call must end the old one. StopPlayback must then end
        ' the second.
        Dim firstRapidClick As New CaptureOutput()
        Dim secondRapidClick As New CaptureOutput()
        player.PlaybackFactory = Function() firstRapidClick
        Dim firstPattern = player.PlayPatternAsync("---", 20)
        Await firstRapidClick.Started.Task.WaitAsync(TimeSpan.FromSeconds(3))
        player.PlaybackFactory = Function() secondRapidClick
        Dim secondPattern = player.PlayPatternAsync(".", 20)
        Await secondRapidClick.Started.Task.WaitAsync(TimeSpan.FromSeconds(3))
        Await firstPattern.WaitAsync(TimeSpan.FromSeconds(3))
        player.StopPlayback()
        Await secondPattern.WaitAsync(TimeSpan.FromSeconds(3))
        Check("rapid alphabet clicks replace the old output and Stop targets the new one",
              firstRapidClick.Disposed AndAlso secondRapidClick.Disposed)
    End Function

    ''' <summary>
    ''' Fills 2 floats per frame in chunks of at most block frames. For example, 300 frames with the
    ''' default 127 reads 127, 127, then 46. Read's return value is ignored, so any unfilled part
    ''' stays zero.
    ''' </summary>
    Private Function ReadFrames(mixer As ClassCwGapMixer, frames As Integer, Optional block As Integer = 127) As Single()
        Dim result(frames * 2 - 1) As Single
        Dim read = 0
        Do While read < frames
            Dim n = Math.Min(block, frames - read)
            mixer.Read(result, read * 2, n * 2)
            read += n
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Wraps 16-bit samples in a raw stream. With channels = 2 the array must already be
    ''' interleaved.
    ''' </summary>
    Private Function Pcm(samples As Short(), Optional channels As Integer = 1,
                         Optional sampleRate As Integer = 44100) As IWaveProvider
        Dim bytes(samples.Length * 2 - 1) As Byte
        ' BlockCopy moves raw bytes, two per Short, so bytes.Length counts bytes, not samples.
        Buffer.BlockCopy(samples, 0, bytes, 0, bytes.Length)
        Return New RawSourceWaveStream(New MemoryStream(bytes), New WaveFormat(sampleRate, 16, channels))
    End Function

    ''' <summary>
    ''' Streams a marked buffer through a voice in 31-frame reads, so marks cross read boundaries,
    ''' then checks underrun and clearing.
    ''' </summary>
    Private Sub TestStreaming()
        Dim timedRecorder As New ClassCwMarkedBuffer(New WaveFormat(44100, 16, 1))
        Dim marks As New List(Of CwToneSpan) From {New CwToneSpan(200, 300)}
        Dim samples(799) As Short
        For i = 200 To 499
            samples(i) = CShort(10000 * Math.Sin(i * 0.07))
        Next
        Dim bytes(samples.Length * 2 - 1) As Byte
        Buffer.BlockCopy(samples, 0, bytes, 0, bytes.Length)
        ' The mark list is queued along with the audio and covers frames 200–499.
        timedRecorder.AddSamples(bytes, 0, bytes.Length, marks)

        Dim streamMixer As New ClassCwGapMixer()
        streamMixer.SetSession(New Object(), 1)
        Using voice As New ClassCwMixerVoice(streamMixer, Nothing, False, 0, Nothing, False, Nothing)
            voice.Init(timedRecorder)
            voice.Play()
            ' Reads 1600 frames, twice the 800 queued. Marks are compared on the left channel
            ' (even floats) as sample/32768.
            Dim values = ReadFrames(streamMixer, 1600, 31)
            Check("received timing marks are unchanged across read boundaries",
                  Enumerable.Range(200, 300).All(Function(i) values(i * 2) = samples(i) / 32768.0F))
            ' Floats from 2400 on are frames from 1200, past the queued audio. Noise from the
            ' level-1 session must still appear there.
            Check("Chat underrun resumes gap audio without ending the over",
                  values.Skip(2400).Any(Function(x) x <> 0F))
            ' After ClearBuffer, 200 bytes read from the recorder and 100 activity flags must all
            ' be empty.
            timedRecorder.ClearBuffer()
            Dim activity(99) As Boolean
            Dim queuedBytes(199) As Byte
            timedRecorder.Read(queuedBytes, 0, queuedBytes.Length)
            timedRecorder.CopyActivity(activity, 100)
            Check("Chat clear removes queued marks and audio together",
                  queuedBytes.All(Function(x) x = 0) AndAlso activity.All(Function(x) Not x))
        End Using
    End Sub

    ''' <summary>
    ''' For each speed factor the source has marks at 0 and 400×factor, each 200×factor frames long,
    ''' with silence between. The output here is mono, so collected holds one float per frame.
    ''' </summary>
    Private Sub TestFinitePreview()
        For Each factor In {1, 3}
            Dim samples(600 * factor - 1) As Short
            Dim spans = New List(Of CwToneSpan) From {
                New CwToneSpan(0, 200 * factor),
                New CwToneSpan(400 * factor, 200 * factor)
            }
            For Each span In spans
                For i = CInt(span.FirstFrame) To CInt(span.EndFrame) - 1
                    samples(i) = CShort(20000 * Math.Sin(i * 0.15))
                Next
            Next
            Dim source = Pcm(samples)
            ' Uses a level callback of 0.1 and 150, matching the 6615-frame lead the checks below
            ' expect.
            Dim provider As New ClassCwFiniteGapProvider(source, spans, Function() 0.1F, 150, True)
            Dim collected As New List(Of Single)
            ' 37-float reads, an odd size, so read boundaries land inside marks.
            Dim temp(36) As Single
            Dim total = provider.Read(temp, 0, temp.Length)
            Do While total > 0
                collected.AddRange(temp.Take(total))
                total = provider.Read(temp, 0, temp.Length)
            Loop
            ' The count must be exactly 6615 preparation frames plus the source, for example 6615
            ' + 1800 = 8415 at factor 3.
            Check("preview has exactly 150 ms preparation and no extra tail, speed factor " & factor.ToString(),
                  collected.Count = 6615 + samples.Length)
            ' At least one sample in the first 6000 must be nonzero, and all 6615 preparation
            ' samples must stay within Peak×0.1.
            Check("preview preparation works below the old PCM16 cutoff, factor " & factor.ToString(),
                  collected.Take(6000).Any(Function(x) x <> 0F) AndAlso
                  collected.Take(6615).All(Function(x) Math.Abs(x) <= ClassCwGapMixer.Peak * 0.1F))
            Check("recording timing and marks remain exact, factor " & factor.ToString(),
                  spans.All(Function(span) Enumerable.Range(CInt(span.FirstFrame), CInt(span.EndFrame - span.FirstFrame)).
                      All(Function(i) collected(6615 + i) = samples(i) / 32768.0F)))
            ' One more Read after the end must still return 0.
            Check("preview EOF remains EOF while the window stays open, factor " & factor.ToString(),
                  provider.Read(temp, 0, temp.Length) = 0)
        Next

        ' The source is muted by VolumeWaveProvider16 and the level callback returns 0, so all
        ' 5000 floats read, preparation included, must be exactly zero.
        Dim mutedSource As New VolumeWaveProvider16(Pcm({3000S, 4000S, 5000S})) With {.Volume = 0F}
        Dim finiteMutedSpan = New List(Of CwToneSpan) From {New CwToneSpan(0, 3)}
        Dim silentFinitePreview As New ClassCwFiniteGapProvider(mutedSource, finiteMutedSpan, Function() 0F, 150, True)
        Dim silentValues(4999) As Single
        silentFinitePreview.Read(silentValues, 0, silentValues.Length)
        Check("muted preview and preparation are exact zero",
              silentValues.All(Function(x) x = 0F))
    End Sub

    ''' <summary>
    ''' Feeds a 48000 Hz source with marks in frames 900–2399 to two voices whose third argument is
    ''' True. One mixer is silent and the other has a 0.4 session.
    ''' </summary>
    Private Sub TestLiveSidetone()
        Dim samples(4799) As Short
        For i = 900 To 2399
            samples(i) = CShort(8000 * Math.Sin(i * 2 * Math.PI * 650 / 48000))
        Next
        Dim ownMixer As New ClassCwGapMixer()
        Dim otherMixer As New ClassCwGapMixer()
        otherMixer.SetSession(New Object(), 0.4F)

        Using own As New ClassCwMixerVoice(ownMixer, Nothing, True, 0, Nothing, False, Nothing),
              other As New ClassCwMixerVoice(otherMixer, Nothing, True, 0, Nothing, False, Nothing)
            own.Init(Pcm(samples, sampleRate:=48000))
            other.Init(Pcm(samples, sampleRate:=48000))
            own.Play()
            other.Play()
            Dim ownValues = ReadFrames(ownMixer, 4410)
            Dim otherValues = ReadFrames(otherMixer, 4410)
            ' Every nonzero sample from the silent mixer must equal the noisy mixer's sample at
            ' the same index, so the noise session adds nothing wherever the voice sounds.
            Check("resampled own sidetone and all nonzero tails are unchanged",
                  Enumerable.Range(0, ownValues.Length).All(Function(i) ownValues(i) = 0F OrElse
                      ownValues(i) = otherValues(i)))
            ' Frames from 3500 onward must still carry noise from the 0.4 session.
            Check("quiet sidetone output retains gap audio",
                  otherValues.Skip(7000).Any(Function(x) x <> 0F))
        End Using
    End Sub

    ''' <summary>
    ''' Covers a bounded preview voice with 150 preparation, scheduled voices on a cold and then a
    ''' warm mixer, and two voices sharing one mixer.
    ''' </summary>
    Private Sub TestPreparation()
        Dim samples(99) As Short
        For i = 0 To samples.Length - 1
            samples(i) = 4000S
        Next
        Dim diagnostic As New List(Of CwToneSpan) From {New CwToneSpan(0, samples.Length)}
        Dim preparationMixer As New ClassCwGapMixer()
        Using preview As New ClassCwMixerVoice(
                preparationMixer,
                diagnostic,
                False,
                150,
                Nothing,
                False,
                Function() 0.1F)
            preview.Init(Pcm(samples))
            preview.Play()
            ' Reads 7200 frames in blocks of 17. The first 13230 floats are 6615 stereo frames,
            ' the 150 ms lead.
            Dim previewValues = ReadFrames(preparationMixer, 7200, 17)
            Check("bounded shared preview has 150 ms of low-volume preparation",
                  previewValues.Take(13230).Any(Function(x) x <> 0F) AndAlso
                  previewValues.Take(13230).All(Function(x) Math.Abs(x) <= ClassCwGapMixer.Peak * 0.1F))
            ' The 100 mark frames (200 floats) follow, each 4000/32768, written here as
            ' 8000/65536.
            Check("bounded shared preview preserves all mark samples",
                  previewValues.Skip(13230).Take(200).All(Function(x) x = 8000 / 65536.0F))
            ' From float 13430 (frame 6715) onward the output must be exact zero, and it must stay
            ' zero for 300 more frames.
            Check("bounded shared preview is zero from the exact final mark onward",
                  previewValues.Skip(13430).All(Function(x) x = 0F) AndAlso
                      ReadFrames(preparationMixer, 300).All(Function(x) x = 0F))
            Check("bounded preview does not register a persistent listening session",
                  preparationMixer.SessionCount = 0)
        End Using

        ' This mixer has a 0.4 session that has rendered nothing yet. The sixth constructor
        ' argument is True here.
        Dim scheduledMixer As New ClassCwGapMixer()
        scheduledMixer.SetSession(New Object(), 0.4F)
        Using scheduled As New ClassCwMixerVoice(
                scheduledMixer,
                diagnostic,
                False,
                0,
                Nothing,
                True,
                Nothing)
            scheduled.Init(Pcm(samples))
            scheduled.Play()
            Dim values = ReadFrames(scheduledMixer, 7200)
            ' On the cold start, the first 6615 frames stay within the 0.4 noise bound and the
            ' marks follow immediately.
            Check("cold game/session starts wait for 150 ms of rendered preparation",
                  values.Take(13230).All(Function(x) Math.Abs(x) <= ClassCwGapMixer.Peak * 0.4F) AndAlso
                  values.Skip(13230).Take(200).All(Function(x) x = 8000 / 65536.0F))
        End Using

        ' A second voice on the same mixer, which is now warm from the 7200 frames already read.
        Using scheduled As New ClassCwMixerVoice(
                scheduledMixer,
                diagnostic,
                False,
                0,
                Nothing,
                True,
                Nothing)
            scheduled.Init(Pcm(samples))
            scheduled.Play()
            ' Floats 352–551 are frames 176–275, so the marks must appear long before the 6615
            ' frames the cold start waited.
            Dim values = ReadFrames(scheduledMixer, 400)
            Check("warm session adds no new preparation to automatic calls",
                  values.Skip(352).Take(200).All(Function(x) x = 8000 / 65536.0F))
        End Using

        ' One voice has 150 preparation at level 1 and the other none. Both play the same
        ' 100-frame mark from the first frame.
        Dim multiPreviewMixer As New ClassCwGapMixer()
        Using noisyPreview As New ClassCwMixerVoice(
                multiPreviewMixer,
                diagnostic,
                False,
                150,
                Nothing,
                False,
                Function() 1F),
              silentEstablishedNoise As New ClassCwMixerVoice(
                multiPreviewMixer,
                diagnostic,
                False,
                0,
                Nothing,
                False,
                Nothing)
            noisyPreview.Init(Pcm(samples))
            silentEstablishedNoise.Init(Pcm(samples))
            noisyPreview.Play()
            silentEstablishedNoise.Play()
            Dim values = ReadFrames(multiPreviewMixer, 100)
            ' Each of the first 100 frames must equal a single mark value, 4000/32768, so the
            ' preview's level-1 preparation adds nothing there.
            Check("preview preparation never adds noise to another voice's CW",
                  values.All(Function(x) x = 8000 / 65536.0F))
        End Using
    End Sub

    ''' <summary>
    ''' Resets the shared state, then runs the tests in order. The result can report 0 failed
    ''' because any failing Check throws out of this method instead.
    ''' </summary>
    Public Async Function RunTestsAsync() As Task(Of String)
        _count = 0
        _report = New StringBuilder()
        TestLevels()
        TestMixedMarks()
        TestStreaming()
        TestFinitePreview()
        TestPreparation()
        TestLiveSidetone()
        Await TestClockCompletionAsync()
        Await TestAlphabetAsync()
        Await TestButtonPlayersAsync()
        Return $"Bluetooth CW checks: {_count} passed, 0 failed." & vbCrLf & _report.ToString()
    End Function

End Module
End Namespace
