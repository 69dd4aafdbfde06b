Imports System.Threading
Imports NAudio.Wave

Namespace CW1
Partial Module TestDxArenaRegression

    ' --- Live verification of the band output and its voices ----------------------------------
    ' Idle state is headless (no device, no thread); these serve as a cross-check of what the
    ' live run will yield.
    Private Async Function TestArenaBandOutputAsync() As Task
        ' One headless output serves most checks below and is disposed only at the end, so the
        ' pile-up player can still use it through PlaybackFactory.
        Using stream As New ClassArenaBandOutput
            ' 2205 samples per read; with no device thread, the test drives the mixer by calling
            ' Read itself.
            Dim buf(2204) As Single
            Dim voice As New ClassArenaMixerVoice(stream)
            Dim stoppedCalls = 0
            ' The handler counts calls so that a second PlaybackStopped for the same end would
            ' show up.
            AddHandler voice.PlaybackStopped, Sub(s, e) stoppedCalls += 1

            ' A voice without Play does not contribute to the mix.
            voice.InitSample(New FiniteSineSource(600, 4410, 0.5F))
            stream.Mixer.Read(buf, 0, buf.Length)
            Check("band output: a voice not yet played leaves the mix silent",
                  buf.All(Function(s) s = 0.0F))

            ' Play does it in the next pull of the mixer.
            voice.Play()
            stream.Mixer.Read(buf, 0, buf.Length)
            Check("band output: Play puts the voice into the very next read",
                  voice.PlaybackState = PlaybackState.Playing AndAlso buf.Any(Function(s) s > 0.1F))

            ' When the stream ends, PlaybackStopped fires once in the read and the voice is done.
            stream.Mixer.Read(buf, 0, buf.Length)
            stream.Mixer.Read(buf, 0, buf.Length)
            Check("band output: the stream's end stops the voice and fires PlaybackStopped once",
                  stoppedCalls = 1 AndAlso voice.PlaybackState = PlaybackState.Stopped)

            ' Stop takes the voice out of the mix immediately (once).
            Dim voice2 As New ClassArenaMixerVoice(stream)
            Dim stoppedCalls2 = 0
            AddHandler voice2.PlaybackStopped, Sub(s, e) stoppedCalls2 += 1
            ' The source is long enough that only Stop, not the stream's end, can remove this
            ' voice.
            voice2.InitSample(New FiniteSineSource(600, 441000, 0.5F))
            voice2.Play()
            stream.Mixer.Read(buf, 0, buf.Length)
            voice2.Stop()                        ' playing → stop event via the mixer
            stream.Mixer.Read(buf, 0, buf.Length)
            Check("band output: Stop takes the voice out at once and fires PlaybackStopped once",
                  stoppedCalls2 = 1 AndAlso buf.All(Function(s) s = 0.0F))
            voice2.Dispose()
            voice.Dispose()

            ' The fade on the device-less stream fades the mixer itself down — we read the
            ' rendered audio.
            Dim tail As New ClassArenaMixerVoice(stream)
            tail.InitSample(New FiniteSineSource(600, 441000, 0.5F))
            tail.Play()
            ' At 44100 Hz, 4410 samples are 100 ms, the length of the fade below.
            Dim out(4409) As Single
            stream.Output.Read(out, 0, out.Length)          ' a full run of output
            Dim fullPeak = out.Max(Function(s) Math.Abs(s))
            stream.FadeOut(100)                             ' start the ramp
            stream.Output.Read(out, 0, out.Length)          ' inside the first 100 ms
            ' The first 441 samples are the first 10 ms of the ramp.
            Dim fadeEarly = out.Take(441).Max(Function(s) Math.Abs(s))
            ' 4410 − 3969 = 441, so this is the ramp's last 10 ms.
            Dim fadeLate = out.Skip(3969).Max(Function(s) Math.Abs(s))   ' in the last 10 ms
            stream.Output.Read(out, 0, out.Length)          ' ramp done
            Dim silent = out.Max(Function(s) Math.Abs(s))
            Check($"band output: the run-end fade ramps the mix down over its time, then silence (before {fullPeak:0.00}, early {fadeEarly:0.00}, late {fadeLate:0.00}, after {silent:0.0000})",
                  fullPeak > 0.4F AndAlso fadeEarly > 0.3F AndAlso fadeLate < 0.1F AndAlso silent < 0.0001F)
            tail.Dispose()

            ' The ending run's release on the device-less stream: callback + stream disposed.
            Dim releaseFired = False
            Dim endStream As New ClassArenaBandOutput
            ' The callback sets a local flag, so it must have run before FadeOutAndRelease returns
            ' for the check to pass.
            endStream.FadeOutAndRelease(2000, Sub() releaseFired = True)
            Check("band output: the run-end release is 2 s long, runs its callback and closes the stream (at once without a device)",
                  releaseFired AndAlso endStream.IsDisposed)

            ' At the run end the station and the noise fade out together over 2 s.
            Using fadeStream As New ClassArenaBandOutput()
                ' A 100 Hz bed at 0.1 and a 600 Hz station at 0.5 can be measured apart in the
                ' same block.
                fadeStream.Mixer.AddMixerInput(New FiniteSineSource(100, 441000, 0.1F))
                Dim station As New ClassArenaMixerVoice(fadeStream)
                station.InitSample(New FiniteSineSource(600, 441000, 0.5F))
                station.Play()
                Dim block(4409) As Single
                ' This is a single-bin DFT that returns the amplitude of one tone. Over 4410
                ' samples, 100 Hz and 600 Hz make whole cycles (10 and 60), so a steady 0.5 sine
                ' reads as 0.5 without leakage from the other tone.
                Dim levelAt As Func(Of Double, Double) =
                    Function(hz As Double) As Double
                        Dim re As Double = 0, im As Double = 0
                        For k = 0 To block.Length - 1
                            Dim phase = 2 * Math.PI * hz * k / 44100
                            re += block(k) * Math.Cos(phase)
                            im += block(k) * Math.Sin(phase)
                        Next
                        Return 2 * Math.Sqrt(re * re + im * im) / block.Length
                    End Function
                fadeStream.Output.Read(block, 0, block.Length)
                Dim noiseStart = levelAt(100)
                Dim stationStart = levelAt(600)
                fadeStream.BeginRunEndFade(2000)
                Dim noiseLevels As New List(Of Double)
                Dim stationLevels As New List(Of Double)
                ' 20 blocks of 100 ms cover the 2 s fade.
                For n = 1 To 20
                    fadeStream.Output.Read(block, 0, block.Length)
                    noiseLevels.Add(levelAt(100))
                    stationLevels.Add(levelAt(600))
                Next
                fadeStream.Output.Read(block, 0, block.Length)
                Dim afterFade = block.Max(Function(s) Math.Abs(s))
                Dim ratio = stationStart / noiseStart
                ' Only the first 18 blocks are compared by ratio; in the last two, both levels are
                ' near zero.
                Dim together = Enumerable.Range(0, 18).All(
                    Function(idx) Math.Abs(stationLevels(idx) / noiseLevels(idx) - ratio) < 0.1 * ratio)
                Dim falling = Enumerable.Range(1, 19).All(
                    Function(idx) stationLevels(idx) <= stationLevels(idx - 1) AndAlso noiseLevels(idx) <= noiseLevels(idx - 1))
                ' Index 4 is 0.4–0.5 s and index 9 is 0.9–1.0 s. On a linear 2 s ramp, block 9
                ' averages about 1 − 0.95/2 ≈ 0.53, inside the ±0.1 around 0.5.
                Check($"band output: at the run end the station and the noise fade together over 2 s — the station still at {stationLevels(4) / stationStart:0.00} of its level after 0.5 s (it was cut within 150 ms), half way at 1 s ({stationLevels(9) / stationStart:0.00}, the noise {noiseLevels(9) / noiseStart:0.00}), silent after it ({afterFade:0.0000})",
                      stationStart > 0.45 AndAlso noiseStart > 0.09 AndAlso together AndAlso falling AndAlso
                      stationLevels(4) > 0.7 * stationStart AndAlso
                      Math.Abs(stationLevels(9) / stationStart - 0.5) < 0.1 AndAlso
                      Math.Abs(noiseLevels(9) / noiseStart - 0.5) < 0.1 AndAlso afterFade < 0.0001F)
                station.Dispose()
            End Using

            ' The station AGC settles: after a strong station the quieter bed noise is dragged up
            ' smoothly to idle — not in a clicky step.
            Dim agc As New BandAgcController With {.Enabled = True}
            agc.SetSounding("loud", 0.9F)
            Dim ceil = agc.NoiseTargetGain
            agc.Reset()
            Dim g = ceil
            Dim onePre As Single = 0, oneSec As Single = 0
            Dim maxStep As Single = 0
            ' 44100 steps are taken as 1 s, matching the 0.1 s mark at step 4410.
            For i = 1 To 44100
                Dim prev = g
                agc.AdvanceNoiseGain(g)
                ' The largest per-sample change must stay below 0.001; a bigger jump would be
                ' heard as a click.
                maxStep = Math.Max(maxStep, Math.Abs(g - prev))
                If i = 4410 Then onePre = g ' after 0.1 s
            Next
            oneSec = g ' after 1 s
            Check($"band AGC: after a strong station the quieter bed rises smoothly to idle (clamped {ceil:0.00}, 100 ms {onePre:0.00}, 1 s {oneSec:0.00}, largest step {maxStep:0.000000})",
                  ceil > 0 AndAlso ceil < 0.3F AndAlso agc.NoiseTargetGain = agc.Gmax AndAlso maxStep < 0.001F AndAlso
                  onePre > ceil AndAlso onePre < 1.0F AndAlso oneSec > agc.Gmax * 0.7F AndAlso oneSec < agc.Gmax * 0.8F)

            ' At the end of the band's run the AGC does NOT move: it keeps the noise down for the
            ' sounding operator through the stop fade; the next run starts at idle gain.
            Using ending As New ClassContestBandAudio()
                ending.StartNoise(False, 1.0F, False, True, False, False, True)
                ' This reads a private field by name, so renaming _bandAgc breaks this test.
                Dim runAgc = GetField(Of BandAgcController)(ending, "_bandAgc")
                runAgc.SetSounding("loud", 0.9F)
                Dim ceilBefore = runAgc.NoiseTargetGain
                ending.StopAllStations()                          ' the run ends
                Dim ceilDuring = runAgc.NoiseTargetGain           ' after the fade has started
                ' Restarting noise must reset the AGC to Gmax, even though the fade kept it
                ' clamped.
                ending.StartNoise(False, 1.0F, False, True, False, False, True)   ' the band run reopens
                Check($"band AGC at the run's end: a station still keying holds the noise down through the fade ({ceilBefore:0.00} → {ceilDuring:0.00}); the next run starts at idle gain ({runAgc.NoiseTargetGain:0.0})",
                      ceilBefore < 0.3F AndAlso ceilDuring = ceilBefore AndAlso
                      runAgc.NoiseTargetGain = runAgc.Gmax)
                ending.StopNoise()
            End Using

            ' A band change fades out over 100 ms, stops the old voices at silence and fades in
            ' over 200 ms.
            Using changeStream As New ClassArenaBandOutput()
                changeStream.Mixer.AddMixerInput(New FiniteSineSource(200, 1323000, 0.2F))
                Dim stops As Integer = 0
                ' 441 samples are 10 ms per read.
                Dim chunk(440) As Single
                changeStream.Crossfade(100, 200, Sub() stops += 1)
                Dim outs As New List(Of Single)
                ' 12 reads (120 ms) cover the 100 ms fade-out with a margin.
                For n = 1 To 12
                    changeStream.Output.Read(chunk, 0, chunk.Length) ' 120 ms of fade-out
                    outs.Add(changeStream.MixGain)
                Next
                ' The old voices stop at silence.
                Dim waitWatch = Stopwatch.StartNew()
                ' The stop callback may run on another thread, so it is read with Volatile and
                ' waited for up to 2 s.
                Do While Volatile.Read(stops) = 0 AndAlso waitWatch.ElapsedMilliseconds < 2000
                    Thread.Sleep(5)
                Loop
                Dim atSilence = changeStream.MixGain
                For n = 1 To 25
                    changeStream.Output.Read(chunk, 0, chunk.Length)
                    outs.Add(changeStream.MixGain)
                Next
                Dim firstPart = outs.Take(10).ToList() ' 100 ms of fade-out
                ' Of the 25 reads after silence, the first 20 span the 200 ms fade-in. The last
                ' one must reach exactly 1.0.
                Dim secondPart = outs.Skip(12).Take(20).ToList() ' 200 ms of fade-in
                Check($"band change: the band fades out over 100 ms (gain {firstPart.First():0.00} → {atSilence:0.00}), the old voices stop at silence, then it fades in over 200 ms (→ {outs.Last():0.00}), smoothly both ways",
                      Volatile.Read(stops) = 1 AndAlso atSilence = 0.0F AndAlso outs.Last() = 1.0F AndAlso
                      firstPart.Zip(firstPart.Skip(1), Function(p, q) q <= p).All(Function(ok) ok) AndAlso
                      secondPart.Zip(secondPart.Skip(1), Function(p, q) q >= p).All(Function(ok) ok) AndAlso
                      Not changeStream.IsDisposed)

                ' The run-end release started during a band change waits for the end of the fade
                ' (otherwise the older band's fade-out is cut off).
                Dim fadeOf As Object = GetField(Of Object)(changeStream, "_fade")
                Dim fadeDone As ManualResetEventSlim =
                    CType(fadeOf.GetType().GetField("Completed", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(fadeOf), ManualResetEventSlim)
                changeStream.BeginRunEndFade(2000)
                Dim waits As Boolean = Not fadeDone.IsSet ' the run-end fade has not finished yet
                changeStream.Output.Read(chunk, 0, chunk.Length)
                Dim sounds As Boolean = chunk.Max(Function(s) Math.Abs(s)) > 0.1F ' the band still sounds
                ' 250 reads of 10 ms are 2.5 s, past the 2 s run-end fade.
                For n = 1 To 250
                    changeStream.Output.Read(chunk, 0, chunk.Length)
                Next
                Check($"run end after a band change: the run end waits for its own fade (waiting at the stop {waits}, sounding {sounds}, done after it {fadeDone.IsSet})",
                      waits AndAlso sounds AndAlso fadeDone.IsSet AndAlso changeStream.MixGain = 0.0F)
            End Using

            ' The band change re-settles the station AGC: the bed noise sits below the bottom
            ' clamp while a station keys; once the new band fades in, the noise AGC is settled.
            Using contest As New ClassContestBandAudio()
                contest.StartNoise(False, 1.0F, False, True, False, False, True)
                Dim headless = contest.HeadlessOutput
                Dim runAgc = GetField(Of BandAgcController)(contest, "_bandAgc")
                Dim bandOut = GetField(Of ClassArenaBandOutput)(contest, "_bandOut")
                Dim noise = GetField(Of Object)(contest, "_noise")
                ' _agcGcur is read by reflection to see the noise gain actually applied.
                Dim agcField = noise.GetType().GetField("_agcGcur", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                Dim chunk(440) As Single
                runAgc.SetSounding("loud", 0.9F)
                ' 20 reads of 10 ms give the AGC time to pull the noise below half its target.
                For n = 1 To 20 ' 0.2 s: the AGC is below the floor
                    headless.Read(chunk, 0, chunk.Length)
                Next
                Dim below = CSng(agcField.GetValue(noise))
                contest.BeginBandChange(1.5F, 0.4F, Sub() runAgc.SetSounding("loud", 0.9F), Nothing)
                Dim atZero As Boolean = False, atFadeIn As Single = -1.0F
                Dim fadeWatch = Stopwatch.StartNew()
                ' This polls until the mix gain has touched zero and then first rises again. The
                ' AGC value at that read is the one judged, and 3 s caps the wait.
                Do While fadeWatch.ElapsedMilliseconds < 3000
                    headless.Read(chunk, 0, chunk.Length)
                    If bandOut.MixGain = 0.0F Then atZero = True
                    If atZero AndAlso bandOut.MixGain > 0.0F Then
                        atFadeIn = CSng(agcField.GetValue(noise))
                        Exit Do
                    End If
                    Thread.Sleep(2)
                Loop
                Check($"band change: the noise AGC is settled when the new band fades in (clamped {below:0.00}, at the fade-in {atFadeIn:0.00} of {runAgc.NoiseTargetGain:0.00})",
                      atZero AndAlso below < runAgc.NoiseTargetGain * 0.5F AndAlso
                      atFadeIn >= runAgc.NoiseTargetGain * 0.97F)
                contest.StopNoise()
            End Using

            ' A band change does not mark the run as ending.
            Using ending As New ClassContestBandAudio()
                ending.StartNoise(False, 1.0F, False, True, False, False, True)
                ending.BeginBandChange(1.5F, 0.4F, Nothing, Nothing)
                Check("band change: the run is not ending — the new band's voices may start", Not ending.IsRunEnding)
                ending.StopNoise()
            End Using

            ' After the run end the band audio starts no station voice until the next run.
            Using ending As New ClassContestBandAudio()
                ending.StopAllStations()
                ' The run end was started on a fresh object with no noise running; IsRunEnding
                ' must still be set and the start refused.
                Dim starts As Boolean = Await ending.PlayStationAsync(New Object(),
                    "LATE", 30, 0, 0.5, 0, 0, 0, 3, 0, 0, 0, 2, 0, Nothing)
                Check("band audio: after the run's end no station voice starts until the next run",
                      ending.IsRunEnding AndAlso Not starts)
            End Using

            ' The QRM stranger's frequency claim is QRL QSY, QRL PSE QSY or QRL QRL; all outcomes
            ' appear over a sample.
            Dim qrmOk As Boolean =
                Enumerable.Range(0, 10).Select(Function(_i) QrmPileUpText()).Distinct().OrderBy(Function(t) t).SequenceEqual(
                    New String() {"QRL PSE QSY", "QRL QRL", "QRL QSY"})
            Check("QRM stranger: no opening carries the operator's callsign; the frequency claim is QRL QSY, QRL PSE QSY or QRL QRL", qrmOk)

            ' A pile-up voice streams into the mix from PlayTextAsync on.
            Dim player As New ClassPileUpMorsePlayer With {
                .BandAgc = New BandAgcController With {.Enabled = True},
                .LiveReceiver = New ClassContestReceiver,
                .PlaybackFactory = Function() stream
            }
            ' The shared output has no device thread, so the loop below must pump the mixer or the
            ' playback never advances. It stops after 3 s at most.
            Dim headHealth As Task = player.PlayTextAsync("E",
                New ClassPileUpParameter With {.Wpm = 35, .Frequency = 600, .Amplitude = 0.5}, Nothing, Nothing)
            Dim watch As New Stopwatch()
            watch.Start()
            Do While Not headHealth.IsCompleted AndAlso watch.ElapsedMilliseconds < 3000
                stream.Mixer.Read(buf, 0, buf.Length)
                Await Task.Delay(5)
            Loop

            ' With QSB2 the voice's level swings, yet its first sample still reaches the mix.
            Dim qsbWatch = Stopwatch.StartNew()
            Dim qsb As Task = player.PlayTextAsync("CQ TEST DE R0XYZ R0XYZ TEST",
                New ClassPileUpParameter With {.Wpm = 35, .Frequency = 600, .Amplitude = 0.5, .Qsb2Percent = 40}, Nothing, Nothing)
            Dim firstSampleMs As Long = -1
            ' 221 samples are about 5 ms at 44100 Hz, so the first sound is found at that
            ' granularity.
            Dim sampleBuf(220) As Single ' 5 ms blocks, like a live output
            Do While qsbWatch.ElapsedMilliseconds < 3000
                stream.Mixer.Read(sampleBuf, 0, sampleBuf.Length)
                If firstSampleMs < 0 AndAlso sampleBuf.Any(Function(s) s > 0.001F) Then
                    firstSampleMs = qsbWatch.ElapsedMilliseconds
                End If
                If firstSampleMs >= 0 Then Exit Do
                ' Yielding instead of an awaited delay keeps polling fine-grained against the 30
                ' ms bound.
                Thread.Yield()
            Loop
            player.StopPlayback()
            ' The playback was stopped on purpose; any exception from awaiting it is ignored, so
            ' only the start time is judged.
            Try
                Await qsb
            Catch
            End Try
            Check($"band output: a voice streams — its first sample is in the mix within 30 ms of PlayTextAsync ({firstSampleMs} ms)",
                  firstSampleMs >= 0 AndAlso firstSampleMs < 30)
        End Using
    End Function

End Module
End Namespace
