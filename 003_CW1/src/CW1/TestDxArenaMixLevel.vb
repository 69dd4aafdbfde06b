' Measures how loud the DX Arena engine's headless band mix gets at two speaker volumes and turns
' the results into a text report. MeasureText runs MeasureAsync once per volume. MeasureAsync
' starts a busy CQ WW pile-up session with a router that skips the operator's own audio. A
' background thread then reads the mixed output at real-time pace, adding to a shared report and
' optionally writing a WAV file. Meanwhile the calling code sends a CQ every four seconds until
' the time is up, then signals the reader to stop, joins it and derives the RMS level.
Option Strict On

Namespace CW1
Module TestDxArenaMixLevel

    ' Diagnostic for the DX Arena audio path: a CQ WW pile-up with several
    ' simultaneous callers, played headless at different "Speaker volume" levels,
    ' measuring the mixed line's actual level (peak, average, headroom breaches).
    Private Function BusyConfig() As ContestArenaSessionConfig
        ' Single throws unless exactly one built-in contest has the id "cqww".
        Dim c = ClassContestDefinition.BuiltIns().Single(Function(d) d.Id = "cqww")
        Return New ContestArenaSessionConfig With {
            .Contest = c, .Style = QsoStyleDefinition.FromContest(c),
            .MyCall = "N0CALL", .MyLocator = "JN48", .MyLocatorTyped = True,
            .Wpm = 28, .ToneHz = 600.0, .Mode = ContestArenaMode.PileUp,
            .DurationMinutes = 0, .HeadlessAudio = True,
            .BandEnabled = True, .BandsEnabled = True, .BandMeters = 20,
            .Crowd = 6, .Activity = 6, .MaxVoices = 6,
            .NoiseEnabled = True, .QrnEnabled = True, .QrmEnabled = True,
            .QsbEnabled = True, .LidsEnabled = True,
            .SunSetting = ClassArenaSolarService.SunSetting.Mid,
            .TimeOverrideHour = 14, .TimeOverrideMonth = 10}
    End Function

    ' The operator's own transmissions are not played in the harness.
    Private NotInheritable Class QuietRouter
        Inherits ClassQsoAudioRouter
        ''' <summary>
        ''' Returns an already completed True, so the engine treats its own transmission as finished
        ''' without waiting on any audio.
        ''' </summary>
        Public Overrides Function PlayOwnAsync(text As String, Optional turnaroundGate As Func(Of Boolean) = Nothing, Optional callToken As String = "") As Task(Of Boolean)
            Return Task.FromResult(True)
        End Function
    End Class

    Friend NotInheritable Class MixLevelReport
        Public Samples As Long
        Public Peak As Single
        Public OverKnee As Long      ' |x| over 0.8 (the -1.9 dBFS headroom knee)
        Public NearFull As Long      ' |x| over 0.95
        Public SecondsOverKnee As Integer
        Public Seconds As Integer
        Public RmsDb As Double
        Public MixAgcText As String
    End Class

    Friend Function MeasureText(seconds As Integer, wavDir As String) As String
        Dim sb As New System.Text.StringBuilder
        ' Each volume runs a full timed session, so the total wall-clock time is twice `seconds`.
        For Each v In New Single() {0.8F, 1.0F}
            ' The file name uses the volume in percent, so 0.8 gives "dx-arena-mix-vol80.wav"; an
            ' empty or missing directory means no WAV file.
            Dim wavPath As String = If(String.IsNullOrEmpty(wavDir), Nothing,
                IO.Path.Combine(wavDir, $"dx-arena-mix-vol{CInt(v * 100)}.wav"))
            ' Blocks the calling thread until the asynchronous measurement finishes.
            Dim r = MeasureAsync(seconds, v, wavPath).GetAwaiter().GetResult()
            ' The over-knee percentage divides by at least 1, so a run with no samples prints 0
            ' instead of failing.
            sb.AppendLine($"volume {v:0.0}: {r.Seconds} s, peak {r.Peak:0.000}, rms {r.RmsDb:0.0} dBFS, " &
                $"over knee 0.8: {r.OverKnee} samples ({100.0 * r.OverKnee / Math.Max(1L, r.Samples):0.000} %) in {r.SecondsOverKnee} of {r.Seconds} s, " &
                $"over 0.95: {r.NearFull}")
            If Not String.IsNullOrEmpty(r.MixAgcText) Then sb.AppendLine("  " & r.MixAgcText)
            If wavPath IsNot Nothing Then sb.AppendLine("  wav: " & wavPath)
        Next
        Return sb.ToString()
    End Function

    ' Runs the pile-up in headless mode at a given "Speaker volume" gain,
    ' measuring the mixed level for `seconds` of wall-clock time.
    Friend Async Function MeasureAsync(seconds As Integer, volume As Single, wavPath As String) As Task(Of MixLevelReport)
        Dim cfg = BusyConfig()
        cfg.Volume = volume
        Dim eng As New ClassContestArenaEngine(New QuietRouter())
        Dim report As New MixLevelReport
        Dim stopFlag = 0
        Dim sumSquares As Double = 0
        Dim wav As NAudio.Wave.WaveFileWriter = Nothing
        eng.StartSession(cfg)
        Try
            Dim source = eng.HeadlessBandOutput
            ' The file is 44.1 kHz mono 16-bit, matching the rate the reader uses for pacing.
            If wavPath IsNot Nothing Then wav = New NAudio.Wave.WaveFileWriter(wavPath, New NAudio.Wave.WaveFormat(44100, 16, 1))
            Dim reader As New Threading.Thread(Sub()
                                                   ' The buffer holds 441 samples, which is 10 ms at
                                                   ' 44100 Hz.
                                                   Dim buf(440) As Single
                                                   Dim sw = Stopwatch.StartNew()
                                                   Dim consumed As Long = 0
                                                   Dim secHit = False
                                                   Dim secFrames = 0
                                                   While Threading.Volatile.Read(stopFlag) = 0
                                                       ' This is the number of frames real time calls for
                                                       ' by now. For example, at 500 ms it is 22050, so the
                                                       ' reader sleeps whenever it is ahead of the clock.
                                                       Dim due = sw.ElapsedMilliseconds * 44100L \ 1000L
                                                       If consumed >= due Then
                                                           Threading.Thread.Sleep(1)
                                                           Continue While
                                                       End If
                                                       Dim n = source.Read(buf, 0, buf.Length)
                                                       ' The counter moves by the full buffer length even
                                                       ' when Read returns fewer samples.
                                                       consumed += buf.Length
                                                       For i = 0 To n - 1
                                                           Dim s = buf(i)
                                                           Dim a = Math.Abs(s)
                                                           If a > report.Peak Then report.Peak = a
                                                           If a > 0.8F Then
                                                               report.OverKnee += 1
                                                               secHit = True
                                                           End If
                                                           If a > 0.95F Then report.NearFull += 1
                                                           sumSquares += CDbl(s) * s
                                                       Next
                                                       report.Samples += n
                                                       wav?.WriteSamples(buf, 0, n)
                                                       secFrames += n
                                                       ' Subtracting, rather than resetting, keeps leftover
                                                       ' frames: a second is counted after every 44100
                                                       ' frames read, which is 100 full buffers.
                                                       If secFrames >= 44100 Then
                                                           secFrames = secFrames - 44100
                                                           report.Seconds += 1
                                                           If secHit Then report.SecondsOverKnee += 1
                                                           secHit = False
                                                       End If
                                                   End While
                                               End Sub) With {.IsBackground = True, .Name = "MixLevelReader", .Priority = Threading.ThreadPriority.Highest}
            reader.Start()
            Dim endAt = DateTime.UtcNow.AddSeconds(seconds)
            While DateTime.UtcNow < endAt
                Dim pool = eng.Pool
                ' The pool can be null until the session has one ready; each pass sends a CQ as if
                ' the operator had pressed it.
                If pool IsNot Nothing Then Await pool.HandleUserOverAsync(QsoUserActionKind.Cq, "", False, False, Nothing, False, False, Nothing, False)
                Await Task.Delay(4000)
            End While
            Threading.Volatile.Write(stopFlag, 1)
            ' Waits at most 2 s for the reader, so a stalled Read cannot hang the measurement.
            reader.Join(2000)
            ' The level is 10·log10 of the mean square, so a mean square of 0.01 gives -20 dBFS.
            ' The 1e-12 floor keeps silence at -120 instead of negative infinity.
            report.RmsDb = If(report.Samples > 0, 10.0 * Math.Log10(Math.Max(1.0E-12, sumSquares / report.Samples)), -120.0)
            report.MixAgcText = eng.MixLevelDiagnostics()
            Return report
        Finally
            ' The flag is set again here so the reader also exits when an exception skips the
            ' normal stop. Disposing the writer completes the WAV file.
            Threading.Volatile.Write(stopFlag, 1)
            eng.StopSession()
            wav?.Dispose()
        End Try
    End Function

End Module
End Namespace
