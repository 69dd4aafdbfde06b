Imports System.Collections.Concurrent
Imports System.Threading
Imports CW1.ClassSimEchoTest

Namespace CW1
''' <summary>Self-tests for the host simulator: the echo, the scope renderer, the virtual rig and the PTT authority.</summary>
Module TestSimEchoTest

    ' 48 kHz, 960 samples per round, 50 rounds a second, like the simulator.
    Private Const Rate As Integer = 48000
    ''' <summary>
    ''' 960 samples is 20 ms at 48 kHz.
    ''' </summary>
    Private Const FrameSamples As Integer = 960

    ''' <summary>
    ''' Runs all tests. Every check is logged and the result comes back
    ''' as one text.
    ''' </summary>
    Public Function RunTests() As String
        Dim passed As Integer = 0
        Dim failed As Integer = 0
        Dim log As New System.Text.StringBuilder()

        ' The lambda keeps the counts and the log for all tests, so each test only reports through
        ' Check.
        Dim Check As Action(Of Boolean, String) =
            Sub(ok As Boolean, name As String)
                If ok Then
                    passed += 1
                Else
                    failed += 1
                End If
                log.AppendLine((If(ok, "PASS ", "FAIL ")) & name)
            End Sub

        RunVoiceOver(Check)
        RunCwOver(Check)
        RunShortTap(Check)
        RunRekeyStopsEcho(Check)
        RunEchoStrongAndInStep(Check)
        RunStereo441(Check)
        RunRendererOverlay(Check)
        RunRigDataMode(Check)
        RunScopeFollowsDial(Check)
        RunImmediateRelease(Check)
        RunRitIntoEngine(Check)

        ' The summary goes on top only after every test has run, so its counts are final.
        log.Insert(0, $"Host simulator echo test: {passed} passed, {failed} failed.{vbCrLf}")
        Return log.ToString()
    End Function

    ''' <summary>
    ''' A string of 20 ms audio frames (16-bit PCM) with a half-scale
    ''' sine tone.
    ''' </summary>
    Private Function ToneFrames(hz As Double, seconds As Double,
                                sampleRate As Integer, channels As Integer) As List(Of Byte())
        Dim frames As New List(Of Byte())()
        ' One block is 20 ms: 960 samples at 48 kHz, 882 at 44.1 kHz. The last block is shorter
        ' when the length is not a whole number of blocks.
        Dim perBlock As Integer = sampleRate \ 50
        Dim total As Integer = CInt(seconds * sampleRate)
        Dim pos As Integer = 0
        Do While pos < total
            Dim n As Integer = Math.Min(perBlock, total - pos)
            ' Each block holds two bytes per sample per channel, e.g. 882 * 2 * 2 = 3528 bytes for
            ' stereo at 44.1 kHz.
            Dim frame As Byte() = New Byte(n * channels * 2 - 1) {}
            For i As Integer = 0 To n - 1
                ' The amplitude is 0.5 * 32767, or 16383. The phase uses the absolute sample
                ' index, so the tone runs on unbroken across blocks.
                Dim s As Short = CShort(Math.Sin(2.0 * Math.PI * hz * (pos + i) / sampleRate) * 0.5 * 32767)
                ' Every channel gets the same sample.
                For ch As Integer = 0 To channels - 1
                    Dim o As Integer = (i * channels + ch) * 2
                    ' 16-bit PCM little-endian: low byte first, then the high byte.
                    frame(o) = CByte(s And &HFF)
                    frame(o + 1) = CByte((s >> 8) And &HFF)
                Next
            Next
            frames.Add(frame)
            pos += n
        Loop
        Return frames
    End Function

    ''' <summary>
    ''' Pulls mixer rounds until the echo is over and measures how long
    ''' the echo was sounding and how strong it was.
    ''' </summary>
    Private Function DrainEcho(echo As ClassSimEchoTest, waitMs As Integer) As (Length As Integer, PeakLevel As Single)
        ' This waits out the tail and the pause before the echo starts, so the first rounds pulled
        ' already carry sound.
        Thread.Sleep(waitMs)
        Dim mix As Single() = New Single(FrameSamples - 1) {}
        Dim firstSound As Integer = -1
        Dim lastSound As Integer = -1
        Dim peak As Single = 0.0F
        Dim i As Integer = 0
        Do
            Array.Clear(mix, 0, mix.Length)
            echo.Mix(mix, 0, FrameSamples)
            Dim sounded As Boolean = False
            For s As Integer = 0 To FrameSamples - 1
                If mix(s) <> 0.0F Then
                    sounded = True
                    If firstSound < 0 Then firstSound = i * FrameSamples + s
                    lastSound = i * FrameSamples + s
                End If
                peak = Math.Max(peak, Math.Abs(mix(s)))
            Next
            ' The drain stops at the first silent round after round 0. The echo must therefore
            ' start within two rounds after the wait, and it must not fall silent for a whole
            ' round, or the measured length is cut short.
            If Not sounded AndAlso i > 0 Then Exit Do
            i += 1
        Loop While i <= 2000
        Dim length As Integer = 0
        ' The length runs from the first non-zero sample to the last one, so silent samples in
        ' between still count.
        If firstSound >= 0 Then length = lastSound - firstSound + 1
        Return (length, peak)
    End Function

    ''' <summary>
    ''' PTT with voice, then off: first nothing, then the echo plays the
    ''' same second back once, at the level of a strong station.
    ''' </summary>
    Private Sub RunVoiceOver(Check As Action(Of Boolean, String))
        Dim echo As New ClassSimEchoTest(Nothing)
        echo.SetPtt(True, True)
        For Each frame In ToneFrames(1000, 1.0, Rate, 1)
            echo.PushTxAudio(frame, frame.Length, Rate, 1)
        Next

        ' While we talk, the rig's own spectrum takes over.
        Dim binHz As Double = Nothing
        Dim src As SignalKind = Nothing
        Dim spec = echo.Spectrum(3000, binHz, src)
        Check(src = SignalKind.Transmit, $"voice over: the spectrum shows the own transmission while PTT is on")
        Dim tonBin As Integer = 0
        If spec IsNot Nothing Then
            For b As Integer = 1 To spec.Length - 1
                If spec(b) > spec(tonBin) Then tonBin = b
            Next
        End If
        ' The loop starts at bin 1 against bin 0. The peak may be off by one bin width from 1000
        ' Hz.
        Check(spec IsNot Nothing AndAlso Math.Abs(tonBin * binHz - 1000) <= binHz,
            $"voice over: a 1 kHz tone peaks at {tonBin * binHz:F0} Hz")
        ' A half-scale sine is 20 * log10(0.5), or about -6.02 dB, so the window is -10 to -3.
        Check(spec IsNot Nothing AndAlso spec(tonBin) > -10 AndAlso spec(tonBin) < -3,
            $"voice over: a half-scale tone reads about -6 dB ({If(spec Is Nothing, 0.0F, spec(tonBin)):F1} dB)")

        echo.SetPtt(False, True)
        Dim mix As Single() = New Single(FrameSamples - 1) {}
        echo.Mix(mix, 0, FrameSamples)
        Check(mix.All(Function(s) s = 0.0F),
            "voice over: no echo right after PTT off (tail and pause first)")

        Dim drain = DrainEcho(echo, 900)
        ' One second at 48 kHz is 48000 samples, with a tolerance of one round (960).
        Check(Math.Abs(drain.Length - Rate) <= FrameSamples,
            $"voice over: the echo plays the whole second ({drain.Length} samples)")
        Check(Math.Abs(drain.PeakLevel - 0.55F) < 0.02,
            $"voice over: the echo comes back at the strong-station level (peak {drain.PeakLevel:F3})")

        ' Once the echo has ended, the spectrum is free again.
        Thread.Sleep(230)
        echo.Spectrum(3000, binHz, src)
        Check(src = SignalKind.None, "voice over: no spectrum once the echo has ended")
    End Sub

    ''' <summary>
    ''' A CW over (keyed without voice): nothing is recorded, nothing is
    ''' echoed.
    ''' </summary>
    Private Sub RunCwOver(Check As Action(Of Boolean, String))
        Dim echo As New ClassSimEchoTest(Nothing)
        echo.SetPtt(True, False)
        For Each frame In ToneFrames(700, 0.5, Rate, 1)
            echo.PushTxAudio(frame, frame.Length, Rate, 1)
        Next
        echo.SetPtt(False, False)
        Check(DrainEcho(echo, 900).Length = 0, "CW over: nothing is recorded or echoed")
    End Sub

    ''' <summary>
    ''' A short PTT tap (100 ms) is no voice over: nothing is recorded,
    ''' no echo.
    ''' </summary>
    Private Sub RunShortTap(Check As Action(Of Boolean, String))
        Dim echo As New ClassSimEchoTest(Nothing)
        echo.SetPtt(True, True)
        ' 0.1 s at 48 kHz is five blocks of 960 samples.
        For Each frame In ToneFrames(1000, 0.1, Rate, 1)
            echo.PushTxAudio(frame, frame.Length, Rate, 1)
        Next
        echo.SetPtt(False, True)
        Dim drain = DrainEcho(echo, 900)
        Check(drain.Length = 0, "a 100 ms tap on the PTT is not echoed")
    End Sub

    ''' <summary>
    ''' While the echo is playing, a new key-down stops it at once.
    ''' </summary>
    Private Sub RunRekeyStopsEcho(Check As Action(Of Boolean, String))
        Dim echo As New ClassSimEchoTest(Nothing)
        echo.SetPtt(True, True)
        For Each frame In ToneFrames(1000, 1.0, Rate, 1)
            echo.PushTxAudio(frame, frame.Length, Rate, 1)
        Next
        echo.SetPtt(False, True)
        ' This is the same wait as in DrainEcho, so the echo should be sounding in the next round.
        Thread.Sleep(900)
        Dim mix As Single() = New Single(FrameSamples - 1) {}
        echo.Mix(mix, 0, FrameSamples)
        Dim echoIsPlaying As Boolean = mix.Any(Function(s) s <> 0.0F)
        echo.SetPtt(True, True)
        Array.Clear(mix, 0, mix.Length)
        echo.Mix(mix, 0, FrameSamples)
        Check(echoIsPlaying AndAlso mix.All(Function(s) s = 0.0F),
            "keying again stops the echo that is playing")
        ' Clears whatever the interrupted echo left behind.
        echo.Reset()
    End Sub

    ''' <summary>
    ''' The strong-station feel: a quiet microphone comes back at the big
    ''' level, the band ducks under it, the S-meter reads S9+10 and the
    ''' waterfall shows the echo; afterwards the band is back.
    ''' </summary>
    Private Sub RunEchoStrongAndInStep(Check As Action(Of Boolean, String))
        Dim echo As New ClassSimEchoTest(Nothing)

        Dim frameAtRound As Long = 0
        Dim frameClock As Stopwatch = Stopwatch.StartNew()
        Dim mix As Single() = New Single(FrameSamples - 1) {}

        ' One mixer round over a steady band at 0.2; returns the band's
        ' average and the peak.
        Dim round As Func(Of (band As Double, peak As Single)) =
            Function() As (band As Double, peak As Single)
                frameAtRound += 1
                ' Keep real time (50 rounds a second), as in the host.
                Dim wait As Integer = CInt(frameAtRound * 20 - frameClock.ElapsedMilliseconds)
                If wait > 0 Then Thread.Sleep(wait)
                ' The band is written fresh before every Mix, so the average after Mix shows how
                ' far the echo ducked it.
                For i As Integer = 0 To FrameSamples - 1
                    mix(i) = 0.2F
                Next
                echo.Mix(mix, 0, FrameSamples)
                Return (mix.Average(Function(v As Single) CDbl(v)), mix.Max(Function(v As Single) Math.Abs(v)))
            End Function
        For i As Integer = 1 To 5 : round() : Next

        ' A quiet voice over, at about -26 dBFS (samples divided by 10).
        echo.SetPtt(True, True)
        For Each frame In ToneFrames(1000, 1.0, Rate, 1)
            For i As Integer = 0 To frame.Length - 2 Step 2
                ' Dividing by 10 turns the half-scale tone (0.5) into 0.05 of full scale. 20 *
                ' log10(0.05) is about -26 dBFS.
                Dim s As Short = CShort(BitConverter.ToInt16(frame, i) \ 10)
                frame(i) = CByte(s And &HFF)
                frame(i + 1) = CByte((s >> 8) And &HFF)
            Next
            echo.PushTxAudio(frame, frame.Length, Rate, 1)
        Next
        echo.SetPtt(False, True)

        ' Wait for the echo's first sound.
        Dim firstSoundRound As Integer = -1
        For i As Integer = 0 To 100
            ' The band alone peaks at 0.2, so a peak over 0.3 can only come from the echo. The
            ' search allows up to 101 rounds, about 2 s.
            If round().peak > 0.3F Then firstSoundRound = i : Exit For
        Next
        Dim spectrumBinHz As Double = Nothing
        Dim sourceBefore As SignalKind = Nothing
        ' Taken in the round the echo starts, so the waterfall should not show it yet.
        echo.Spectrum(3000, spectrumBinHz, sourceBefore)
        ' Ride the echo's first 400 ms; keep the peak, the lowest band
        ' level, and the spectrum source and S-meter at 200 ms.
        Dim riding As SignalKind = Nothing
        Dim sourceWhileRiding As SignalKind = SignalKind.None
        Dim sMeterWhileRiding As Double = 0.0
        Dim bandDuringEcho As Double = 1.0
        Dim peakDuringEcho As Single = 0.0F
        ' 20 rounds is 400 ms. Round 10 is the 200 ms point.
        For i As Integer = 1 To 20
            Dim r = round()
            peakDuringEcho = Math.Max(peakDuringEcho, r.peak)
            bandDuringEcho = Math.Min(bandDuringEcho, r.band)
            If i = 10 Then
                echo.Spectrum(3000, spectrumBinHz, riding)
                sourceWhileRiding = riding
                sMeterWhileRiding = echo.MeterSUnits
            End If
        Next

        Check(firstSoundRound >= 0 AndAlso peakDuringEcho > 0.52F AndAlso peakDuringEcho <= 0.7F,
            $"echo: a quiet microphone (-26 dBFS) comes back at the strong-station level (peak {peakDuringEcho:F3})")
        ' 0.0416 is 0.208 of the 0.2 band, so the band must duck to about a fifth of its level.
        Check(bandDuringEcho < 0.0416F,
            $"echo: the band ducks under it ({bandDuringEcho / 0.2:F2} of its level)")
        ' S9+10 is 19 S-units.
        Check(Math.Abs(sMeterWhileRiding - 19.0) < 1.5,
            $"echo: the S-meter reads S9+10 ({sMeterWhileRiding:F1} S-units)")
        ' At the start the echo is not in the waterfall yet, a little later it is.
        Check(sourceBefore <> SignalKind.Echo AndAlso sourceWhileRiding = SignalKind.Echo,
            $"echo: the waterfall shows it {150} ms after it starts sounding (at the start: {sourceBefore}, after: {sourceWhileRiding})")

        Dim bandAfter As Double = 0.0
        ' 130 rounds is 2.6 s of real time after the ride, long enough for the echo and the
        ' ducking to end.
        For i As Integer = 1 To 130
            bandAfter = round().band
        Next
        ' 0.19 is 95 % of the band's level.
        Check(bandAfter > 0.19, $"echo: after it the band is back at its level ({bandAfter / 0.2:F2})")
    End Sub

    ''' <summary>
    ''' The sound card's stereo at 44.1 kHz also checks out: a whole
    ''' second is recorded and echoed as one second at 48 kHz.
    ''' </summary>
    Private Sub RunStereo441(Check As Action(Of Boolean, String))
        Dim echo As New ClassSimEchoTest(Nothing)
        echo.SetPtt(True, True)
        For Each frame In ToneFrames(1000, 1.0, 44100, 2)
            echo.PushTxAudio(frame, frame.Length, 44100, 2)
        Next
        echo.SetPtt(False, True)
        Dim drain = DrainEcho(echo, 900)
        Check(Math.Abs(drain.Length - Rate) <= FrameSamples,
            $"stereo 44.1 kHz input: one second is echoed as one second at 48 kHz ({drain.Length} samples)")
    End Sub

    ''' <summary>
    ''' The renderer draws the overlay where it lands inside the current
    ''' view and nowhere else.
    ''' </summary>
    Private Sub RunRendererOverlay(Check As Action(Of Boolean, String))
        Dim renderer As New ClassSimScopeRenderer()
        Dim f0 As Long = 14200000
        Dim f1 As Long = 14225000
        ' Only the own overlay is delivered, around 14.2015 MHz.
        Dim overlay As Func(Of Double, Double, Single) =
            Function(vf0 As Double, vf1 As Double) As Single
                ' The overlay only answers for view slices that overlap 14200300-14202700. Every
                ' other slice gets -1.
                Return If(vf1 >= 14200300 AndAlso vf0 <= 14202700, CSng(20), -1.0F)
            End Function
        Dim row = renderer.Render(Nothing, Nothing, True, DateTime.UtcNow, 1, f0, f1, 0, 0, 0, overlay)
        Dim sxOf As Func(Of Long, Integer) =
            Function(frq As Long) As Integer
                ' 688 columns across the 25 kHz view gives about 36.3 Hz per column. For example,
                ' 14201500 lands at 21 + CInt(1500 / 36.34) = 62, and 14212000 lands at 351.
                Dim binHz As Double = CDbl(f1 - f0) / 688.0
                Return 21 + CInt((frq - f0) / binHz)
            End Function
        Dim atCenter As Byte = row(sxOf(14201500))
        Dim atOtherFrequency As Byte = row(sxOf(14212000))
        Check(atCenter > 100 AndAlso atOtherFrequency < 30,
            $"renderer: the voice overlay is drawn where it lands ({atCenter}) and not elsewhere ({atOtherFrequency})")
    End Sub

    ''' <summary>
    ''' The virtual rig keeps the ICOM data mode over CAT: the data flag set
    ''' via 1A 06 reads back, switching to CW clears it, and a mode with
    ''' data set via 26 00 reads back the same through 26 00 and 1A 06.
    ''' </summary>
    Private Sub RunRigDataMode(Check As Action(Of Boolean, String))
        Dim rig As New ClassSimIcomRig()
        Dim radioPort As Integer = FreeTcpPort()
        rig.Start(radioPort, FreeTcpPort())
        Try
            Using client As New Net.Sockets.TcpClient()
                client.Connect(Net.IPAddress.Loopback, radioPort)
                Dim stream As Net.Sockets.NetworkStream = client.GetStream()
                stream.ReadTimeout = 2000
                Dim Exchange As Func(Of Byte(), Byte()) =
                    Function(payload As Byte()) As Byte()
                        Dim frame As New List(Of Byte) From {&HFE, &HFE, &HB2, &HE0}
                        frame.AddRange(payload)
                        frame.Add(&HFD)
                        stream.Write(frame.ToArray(), 0, frame.Count)
                        Dim reply As New List(Of Byte)()
                        Do
                            Dim b As Integer = stream.ReadByte()
                            If b < 0 Then Exit Do
                            reply.Add(CByte(b))
                        Loop While reply(reply.Count - 1) <> &HFD
                        ' The reply is read up to the FD byte. Skip(4) drops the FE FE start and
                        ' the two address bytes, and Take(Count - 5) also drops the closing FD, so
                        ' a bare FB acknowledgement comes back as one byte.
                        Return reply.Skip(4).Take(Math.Max(0, reply.Count - 5)).ToArray()
                    End Function
                ' USB, then the data flag on via 1A 06.
                Exchange(New Byte() {&H6, &H1, &H1})
                ' FB alone is the rig's acknowledgement of a set command.
                Dim ok As Byte() = Exchange(New Byte() {&H1A, &H6, &H1, &H1})
                Dim status As Byte() = Exchange(New Byte() {&H1A, &H6})
                Check(ok.Length = 1 AndAlso ok(0) = &HFB AndAlso
                        status.SequenceEqual(New Byte() {&H1A, &H6, &H1, &H1}),
                    $"virtual rig: USB-D is kept and read back (reply {BitConverter.ToString(status)})")
                ' Plain CW without the flag.
                Exchange(New Byte() {&H6, &H3, &H1})
                status = Exchange(New Byte() {&H1A, &H6})
                ' In the 1A 06 reply, index 2 is the data flag.
                Check(status.Length >= 3 AndAlso status(2) = &H0,
                    $"virtual rig: switching to CW clears the data flag (reply {BitConverter.ToString(status)})")
                ' Mode, filter and data flag in one via 26 00.
                ok = Exchange(New Byte() {&H26, &H0, &H1, &H1, &H1})
                status = Exchange(New Byte() {&H26, &H0})
                Check(ok.Length = 1 AndAlso ok(0) = &HFB AndAlso
                        status.SequenceEqual(New Byte() {&H26, &H0, &H1, &H1, &H1}),
                    $"virtual rig: DIGI set through 26 00 reads back as USB + data (reply {BitConverter.ToString(status)})")
                Dim legacy As Byte() = Exchange(New Byte() {&H1A, &H6})
                Check(legacy.Length >= 3 AndAlso legacy(2) = &H1,
                    $"virtual rig: the 26 00 data flag is the same as 1A 06 (reply {BitConverter.ToString(legacy)})")
                ' CW through 26 00 reads back without the flag.
                Exchange(New Byte() {&H26, &H0, &H3, &H1, &H1})
                status = Exchange(New Byte() {&H26, &H0})
                Check(status.Length >= 4 AndAlso status(3) = &H0,
                    $"virtual rig: CW through 26 00 has no data flag (reply {BitConverter.ToString(status)})")
            End Using
        Catch ex As Exception
            Check(False, $"virtual rig data mode: {ex.Message}")
        Finally
            rig.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' RIT end to end: the laptop sets the rig's receiver shift over CAT
    ''' (21 01 on/off, 21 00 with the offset in BCD, low byte first, sign
    ''' 00 plus / 01 minus). The running session follows it, off clears
    ''' it, on restores it, and a session that starts later takes the
    ''' rig's current RIT.
    ''' </summary>
    Private Sub RunRitIntoEngine(Check As Action(Of Boolean, String))
        Dim settings As New SimHostSettings() With {
            .Activity = 2, .MaxVoices = 2,
            .NoiseEnabled = False, .QrnEnabled = False, .QrmEnabled = False,
            .QsbEnabled = False, .LidsEnabled = False}
        Dim controller As New ClassSimHostController(settings) With {
            .SunSetting = ClassArenaSolarService.SunSetting.Mid}
        Dim flags As System.Reflection.BindingFlags =
            System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic
        ' These read the controller's private fields by name. The strings must match the field
        ' names in ClassSimHostController, or GetField returns Nothing.
        Dim rig = CType(GetType(ClassSimHostController).GetField(
            "_rig", flags).GetValue(controller), ClassSimIcomRig)
        Dim engine = CType(GetType(ClassSimHostController).GetField(
            "_engine", flags).GetValue(controller), ClassContestArenaEngine)
        Dim radioPort As Integer = FreeTcpPort()
        Dim scopePort As Integer = FreeTcpPort()
        Try
            rig.Start(radioPort, scopePort)
            Using client As New Net.Sockets.TcpClient()
                client.Connect(Net.IPAddress.Loopback, radioPort)
                Dim stream As Net.Sockets.NetworkStream = client.GetStream()
                stream.ReadTimeout = 10000
                Dim Exchange As Func(Of Byte(), Byte()) =
                    Function(payload As Byte()) As Byte()
                        Dim frame As New List(Of Byte) From {&HFE, &HFE, &HB2, &HE0}
                        frame.AddRange(payload)
                        frame.Add(&HFD)
                        stream.Write(frame.ToArray(), 0, frame.Count)
                        Dim reply As New List(Of Byte)()
                        Dim b As Integer
                        Do
                            b = stream.ReadByte()
                            If b < 0 Then Exit Do
                            ' Skip anything before the frame's start.
                            If reply.Count <> 0 OrElse b = &HFE Then reply.Add(CByte(b))
                        Loop While b <> &HFD
                        Return reply.Skip(4).Take(Math.Max(0, reply.Count - 5)).ToArray()
                    End Function
                ' A peer connects and identifies; the session starts.
                controller.OnPeerConnected()
                controller.OnPeerIdentity("RENREDEX")
                Dim wasRunning As Boolean = engine.IsRunning
                ' RIT on, then +340 Hz.
                Exchange(New Byte() {&H21, &H1, &H1})
                ' The offset is BCD with the low byte first: 40 03 reads as 0340, which is +340
                ' Hz. The last byte is the sign.
                Exchange(New Byte() {&H21, &H0, &H40, &H3, &H0})
                Check(wasRunning AndAlso engine.RitHz = 340,
                    $"RIT: +340 Hz through 21 00 reaches the running session ({engine.RitHz} Hz)")
                ' Read-back in the rig's own notation, sign byte included.
                Dim reading As Byte() = Exchange(New Byte() {&H21, &H0})
                Check(reading.SequenceEqual(New Byte() {&H21, &H0, &H40, &H3, &H0}),
                    $"RIT: 21 00 reads back low byte first, as sent (reply {BitConverter.ToString(reading)})")
                ' -120 comes through the sign byte (01 = minus).
                Exchange(New Byte() {&H21, &H0, &H20, &H1, &H1})
                Check(engine.RitHz = -120, $"RIT: -120 Hz (sign byte 01) reaches the session ({engine.RitHz} Hz)")
                ' RIT off clears the receiver shift.
                Exchange(New Byte() {&H21, &H1, &H0})
                Check(engine.RitHz = 0, $"RIT: off clears the receiver shift ({engine.RitHz} Hz)")
                ' RIT on again restores the stored offset.
                Exchange(New Byte() {&H21, &H1, &H1})
                Check(engine.RitHz = -120, $"RIT: on again restores the stored offset ({engine.RitHz} Hz)")
                ' The peer leaves and the session ends...
                controller.OnPeerGone("peer left (test)")
                ' ...the rig's RIT changes to +250 meanwhile...
                Exchange(New Byte() {&H21, &H0, &H50, &H2, &H0})
                ' ...and a session that starts later takes it over.
                controller.OnPeerConnected()
                controller.OnPeerIdentity("RENREDEX")
                Check(engine.IsRunning AndAlso engine.RitHz = 250,
                    $"RIT: a session that starts later takes the rig's RIT ({engine.RitHz} Hz)")
                controller.OnPeerGone("peer left (test)")
            End Using
        Catch ex As Exception
            Check(False, "RIT into the engine: " & ex.Message)
        Finally
            If engine.IsRunning Then engine.StopSession()
            controller.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The scope follows the dial in fixed 25 kHz windows: 14.200 MHz
    ''' shows 14.200-14.225, 14.030 MHz shows 14.025-14.050 and
    ''' 14.345 MHz shows 14.325-14.350.
    ''' </summary>
    Private Sub RunScopeFollowsDial(Check As Action(Of Boolean, String))
        Dim rig As New ClassSimIcomRig()
        ' Windows start on 25 kHz multiples: 14030000 rounds down to 14025000, and 14345000 rounds
        ' down to 14325000.
        rig.SetFrequencyFromEngine(14200000)
        Dim view = rig.GetScopeView()
        Check(view.Item2 = 14200000 AndAlso view.Item3 = 14225000,
            $"scope: dial 14.200 shows 14.200-14.225 ({view.Item2}-{view.Item3})")
        rig.SetFrequencyFromEngine(14030000)
        view = rig.GetScopeView()
        Check(view.Item2 = 14025000 AndAlso view.Item3 = 14050000,
            $"scope: dial 14.030 still shows 14.025-14.050 ({view.Item2}-{view.Item3})")
        rig.SetFrequencyFromEngine(14345000)
        view = rig.GetScopeView()
        Check(view.Item2 = 14325000 AndAlso view.Item3 = 14350000,
            $"scope: dial 14.345 shows the top window 14.325-14.350 ({view.Item2}-{view.Item3})")
    End Sub

    ''' <summary>
    ''' The remote PTT authority with and without ImmediateRelease: with
    ''' it, the rig unkeys the moment the release arrives; without it,
    ''' the release drains first and the rig unkeys later.
    ''' </summary>
    Private Sub RunImmediateRelease(Check As Action(Of Boolean, String))
        ' Both modes run on a fresh authority, so a state left over from one cannot affect the
        ' other.
        For Each immediate As Boolean In {True, False}
            ' The delayed unkey arrives without any call from this thread, so the record of
            ' switches must be thread-safe.
            Dim rigSwitched As New ConcurrentQueue(Of Boolean)()
            Dim authority As New ClassRemotePttAuthority(
                Function() True, Nothing, Function() "USB", Function() 60,
                Function() MicPolicy.Auto,
                Sub(active As Boolean) rigSwitched.Enqueue(active),
                Sub(active As Boolean)
                End Sub,
                Function() CType(True, Boolean?),
                Sub(cmd As String)
                End Sub,
                Sub(cat As String, msg As String)
                End Sub) With {
                    .ImmediateRelease = immediate
            }
            ' Key on for USB, then release.
            authority.HandleIntentOn("USB")
            authority.HandleIntentOff(False)
            ' Look right after the release, and again 400 ms later.
            Dim unkeyedInstantly As Boolean = rigSwitched.Contains(False)
            Thread.Sleep(400)
            Dim unkeyedLater As Boolean = rigSwitched.Contains(False)
            If immediate Then
                Check(rigSwitched.Contains(True) AndAlso unkeyedInstantly,
                    "PTT authority: with ImmediateRelease the rig unkeys the moment the release arrives")
            Else
                Check(rigSwitched.Contains(True) AndAlso Not unkeyedInstantly AndAlso unkeyedLater,
                    "PTT authority: without it the release still drains first, then unkeys")
            End If
            ' Releases any key left on, so no later run starts with the rig keyed.
            authority.ForceReleaseAll("test end")
        Next
    End Sub

    ''' <summary>
    ''' A free local TCP port for the virtual rig.
    ''' </summary>
    Private Function FreeTcpPort() As Integer
        ' Port 0 lets the system pick a free port. The listener is stopped again so the rig can
        ' bind that port.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

End Module
End Namespace
