' Replays one or more 16-bit PCM WAV captures through a FormAudioDecoder in real time and saves
' what it produced. ReplayCapture parses ten arguments, joins the files, cuts the requested time
' window and upsamples it to 48000 Hz. It then configures the form and feeds 20 ms blocks, held to
' the wall clock by Pace, followed by 2.5 s of silence. A DetectorProbe callback collects one CSV
' row per probe while feeding. After ReplayEnd, the decoded text, the CSV and a copy of the form's
' session log go to outDir, and a one-line report is returned.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading

Namespace CW1
Module TestAudioDecoderReplay

    ' One block is 20 ms.
    Private Const BlockMs As Integer = 20
    ' Silence fed after the capture, in seconds.
    Private Const TailSilenceSeconds As Double = 2.5
    ' The decoder's expected input rate; waveform files are upsampled to it.
    Private Const ReplaySampleRate As Integer = 48000

    ' replay wav[,wav...] fromSec toSec afcMode frequency bandwidth gain minWpm maxWpm outDir
    ' ============================================================
    ' Replays captured audio through the real FormAudioDecoder at wall-clock
    ' pace and writes its decoded text, the detector probe CSV and its session
    ' log to outDir.
    ' ============================================================
    Public Function ReplayCapture(args() As String) As String
        ' Fewer than ten arguments throws with the expected order; extra arguments are ignored.
        If args Is Nothing OrElse args.Length < 10 Then
            Throw New ArgumentException("replay: wav[,wav...] from to afc frequency bandwidth gain minWpm maxWpm outDir")
        End If
        ' Invariant culture makes numbers parse and print with a dot as the decimal separator,
        ' whatever the machine locale.
        Dim ci As CultureInfo = CultureInfo.InvariantCulture

        ' Empty names from stray commas or spaces are dropped, and the files are read in the
        ' listed order.
        Dim waveFiles As String() = args(0).Split(","c).Select(Function(p) p.Trim()).Where(Function(p) p.Length > 0).ToArray()
        Dim fromSec As Double = Double.Parse(args(1), ci)
        Dim toSec As Double = Double.Parse(args(2), ci)
        ' Boolean.Parse accepts True or False in any letter case. Gain stays text and is passed to
        ' ReplayConfigure unparsed.
        Dim afcOn As Boolean = Boolean.Parse(args(3))
        Dim freq As Double = Double.Parse(args(4), ci)
        Dim bandwidth As Double = Double.Parse(args(5), ci)
        Dim gain As String = args(6)
        Dim minWpm As Integer = Integer.Parse(args(7), ci)
        Dim maxWpm As Integer = Integer.Parse(args(8), ci)
        Dim outDir As String = args(9)
        Directory.CreateDirectory(outDir)

        ' Concatenate the chunks in the given order.
        Dim rate As Integer = 0
        Dim samples As New List(Of Short)
        For Each wavePath As String In waveFiles
            Dim chunkRate As Integer = 0
            Dim chunk As Short() = ReadPcm16Mono(wavePath, chunkRate)
            ' The first chunk fixes the rate, and a later chunk at any other rate throws, because
            ' samples are joined without per-file resampling.
            If rate = 0 Then
                rate = chunkRate
            ElseIf chunkRate <> rate Then
                Throw New InvalidDataException($"{wavePath}: {chunkRate} Hz, the first chunk has {rate} Hz")
            End If
            samples.AddRange(chunk)
        Next
        ' This also catches an empty file list, which leaves rate at 0.
        If rate <= 0 OrElse samples.Count = 0 Then Throw New InvalidDataException("no samples")

        ' fromSec is clamped into the sample range, and CInt rounds to the nearest sample. At
        ' 16000 Hz, fromSec 1.5 starts at sample 24000.
        Dim startSample As Integer = Math.Max(0, Math.Min(samples.Count, CInt(fromSec * rate)))
        ' A toSec not greater than fromSec, such as 0, means the end of the audio. Otherwise the
        ' end is clamped to the sample count.
        Dim endSample As Integer = If(toSec > fromSec, Math.Min(samples.Count, CInt(toSec * rate)), samples.Count)
        If endSample <= startSample Then
            Throw New ArgumentException($"empty window {fromSec}-{toSec} s in {samples.Count / CDbl(rate):0.00} s of audio")
        End If

        Dim window As Short() = samples.GetRange(startSample, endSample - startSample).ToArray()
        ' An 8000 or 16000 Hz capture is multiplied up by 6 or 3. A rate that does not divide
        ' 48000 makes Upsample throw.
        Dim uSamples As Short() = Upsample(window, rate, ReplaySampleRate)

        Dim probeCsv As New StringBuilder()
        ' Thirteen columns, in the same order as the values the probe callback appends.
        probeCsv.AppendLine(
            "audio_utc,center_hz,band_power,off_raw,noise_ema,off_effective,ratio,metric,on_thr,off_thr,signal_on,gain,inband_floor")

        Dim report As String
        Using form As New FormAudioDecoder()
            ' The form calls this with each detector probe during feeding. Values are written with
            ' invariant culture, and the timestamp as a time of day only.
            form.DetectorProbe = Sub(p As FormAudioDecoder.DetectorWindowProbe)
                                     probeCsv.Append(p.AudioUtc.ToString("HH:mm:ss.fff", ci)).Append(","c)
                                     probeCsv.Append(p.CenterHz.ToString("0.0", ci)).Append(","c)
                                     probeCsv.Append(p.BandPower.ToString("0.000000", ci)).Append(","c)
                                     probeCsv.Append(p.OffPowerRaw.ToString("0.000000", ci)).Append(","c)
                                     probeCsv.Append(p.NoiseEma.ToString("0.000000", ci)).Append(","c)
                                     probeCsv.Append(p.OffPowerEffective.ToString("0.000000", ci)).Append(","c)
                                     probeCsv.Append(p.Ratio.ToString("0.00", ci)).Append(","c)
                                     probeCsv.Append(p.Metric.ToString("0.00", ci)).Append(","c)
                                     probeCsv.Append(p.OnThreshold.ToString("0.00", ci)).Append(","c)
                                     probeCsv.Append(p.OffThreshold.ToString("0.00", ci)).Append(","c)
                                     probeCsv.Append(If(p.SignalOn, "1", "0")).Append(","c)
                                     probeCsv.Append(p.InputGain.ToString("0.00", ci)).Append(","c)
                                     probeCsv.AppendLine(p.InBandFloor.ToString("0.000000", ci))
                                 End Sub
            ' The form is told to expect 48000 Hz, the rate every fed block has after Upsample.
            form.ReplayConfigure(afcOn, freq, bandwidth, gain, minWpm, maxWpm, ReplaySampleRate)

            ' 48000 \ (1000 \ 20) = 48000 \ 50 = 960 samples per block, or 1920 bytes at two bytes
            ' per sample.
            Dim blockSamples As Integer = ReplaySampleRate \ (1000 \ BlockMs)
            Dim blockBytes(blockSamples * 2 - 1) As Byte
            Dim timer As Stopwatch = Stopwatch.StartNew()
            Dim blockIndex As Integer = 0

            ' Live-paced; Pace keeps the block position on the wall clock.
            Dim pos As Integer = 0
            While pos < uSamples.Length
                Dim n As Integer = Math.Min(blockSamples, uSamples.Length - pos)
                ' BlockCopy counts bytes, so sample positions and counts are doubled. A short last
                ' block is zero-padded so that every feed is a full 20 ms.
                Buffer.BlockCopy(uSamples, pos * 2, blockBytes, 0, n * 2)
                If n < blockSamples Then Array.Clear(blockBytes, n * 2, (blockSamples - n) * 2)
                form.ReplayFeed(blockBytes, ReplaySampleRate)
                pos += n
                blockIndex += 1
                ' Calling Pace after each block holds block k to about k×20 ms of wall time.
                Pace(timer, blockIndex)
            End While

            ' Trailing silence after the capture.
            Array.Clear(blockBytes, 0, blockBytes.Length)
            ' 2.5 × 1000 / 20 = 125 silent blocks, still paced.
            For i As Integer = 1 To CInt(TailSilenceSeconds * 1000 / BlockMs)
                form.ReplayFeed(blockBytes, ReplaySampleRate)
                blockIndex += 1
                Pace(timer, blockIndex)
            Next

            ' Ends the session before the decoded text and log path are read.
            form.ReplayEnd()

            Dim decoded As String = form.ReplayDecodedText()
            File.WriteAllText(Path.Combine(outDir, "decoded.txt"), decoded)
            File.WriteAllText(Path.Combine(outDir, "probe.csv"), probeCsv.ToString())
            Dim sessionPath As String = form.ReplayLogPath()
            ' The session log is copied as session.txt, overwriting any earlier copy, and is then
            ' deleted from its original place.
            If sessionPath IsNot Nothing AndAlso File.Exists(sessionPath) Then
                File.Copy(sessionPath, Path.Combine(outDir, "session.txt"), True)
                File.Delete(sessionPath)
            End If
            ' The end time shown is where the window really ended, (startSample + window length) /
            ' rate, so a clamped toSec reports the audio's end.
            report = $"replay {String.Join("+", waveFiles.Select(Function(w) Path.GetFileName(w)))} {fromSec.ToString("0.00", ci)}-{(startSample + window.Length) / CDbl(rate):0.00} s, " _
                   & $"afc {afcOn}, {freq:0} Hz, bw {bandwidth:0} Hz, gain {gain}, {minWpm}-{maxWpm} WPM: " _
                   & $"decoded ""{decoded.Trim()}"" -> {outDir}"
        End Using
        Return report
    End Function

    ' Holds the block position on the wall clock - live pace.
    Private Sub Pace(clock As Stopwatch, blockIndex As Integer)
        ' Measures how far the wall clock trails the schedule: block 10 is due at 200 ms, so at
        ' 195 ms elapsed the sleep is 5 ms. When the loop is late the value is negative and there
        ' is no sleep, so feeding continues without pauses until it catches up.
        Dim behindMs As Long = CLng(blockIndex) * BlockMs - clock.ElapsedMilliseconds
        If behindMs > 1 Then Thread.Sleep(CInt(behindMs))
    End Sub

    Friend Function Upsample(samples As Short(), fromRate As Integer, toRate As Integer) As Short()
        ' Equal rates return the input array itself, not a copy.
        If fromRate = toRate Then Return samples
        ' Only whole factors are supported: 16000 to 48000 is a factor of 3, while 44100 to 48000
        ' throws.
        If toRate Mod fromRate <> 0 Then Throw New ArgumentException($"{fromRate} -> {toRate} Hz is not an integer factor")
        Dim factor As Integer = toRate \ fromRate
        Dim result As Short() = New Short(samples.Length * factor - 1) {}
        For i As Integer = 0 To samples.Length - 1
            Dim a As Integer = samples(i)
            Dim b As Integer = If(i + 1 < samples.Length, samples(i + 1), samples(i))
            For step_ As Integer = 0 To factor - 1
                ' Linear interpolation toward the next sample, with the product taken before the
                ' integer division. With a = 100, b = 400 and factor 3, the outputs are 100, 200
                ' and 300. For the last input, b equals a, so its factor samples all repeat it.
                result(i * factor + step_) = CShort(a + (b - a) * step_ \ factor)
            Next
        Next
        Return result
    End Function

    Friend Function ReadPcm16Mono(path As String, ByRef sampleRate As Integer) As Short()
        Dim bytes As Byte() = File.ReadAllBytes(path)
        ' Requires the RIFF tag at byte 0 and WAVE at byte 8. The chunk list starts at byte 12.
        If bytes.Length < 12 OrElse Encoding.ASCII.GetString(bytes, 0, 4) <> "RIFF" OrElse Encoding.ASCII.GetString(bytes, 8, 4) <> "WAVE" Then
            Throw New InvalidDataException($"{path}: not a RIFF/WAVE file")
        End If
        ' Without a fmt chunk, the data is read as mono 16-bit and sampleRate keeps the caller's
        ' value.
        Dim channels As Integer = 1
        Dim bits As Integer = 16
        Dim dataOffset As Integer = -1
        Dim dataLen As Integer = 0
        Dim p As Integer = 12
        ' Walks chunks laid out as a 4-byte id, a 4-byte length and the body. An odd-length body
        ' is followed by one pad byte, hence (chunkLen And 1).
        While p + 8 <= bytes.Length
            Dim chunkId As String = Encoding.ASCII.GetString(bytes, p, 4)
            Dim chunkLen As Integer = BitConverter.ToInt32(bytes, p + 4)
            Dim body As Integer = p + 8
            If chunkId = "fmt " Then
                ' In the fmt body, the channel count is at offset 2, the sample rate at 4 and the
                ' bits per sample at 14.
                channels = BitConverter.ToInt16(bytes, body + 2)
                sampleRate = BitConverter.ToInt32(bytes, body + 4)
                bits = BitConverter.ToInt16(bytes, body + 14)
            ElseIf chunkId = "data" Then
                dataOffset = body
                ' The data length is clamped to the bytes actually present, and the walk stops at
                ' the first data chunk.
                dataLen = Math.Min(chunkLen, bytes.Length - body)
                Exit While
            End If
            p = body + chunkLen + (chunkLen And 1)
        End While
        If dataOffset < 0 Then Throw New InvalidDataException($"{path}: no data chunk")
        If bits <> 16 Then Throw New InvalidDataException($"{path}: {bits}-bit, only 16-bit PCM is read")
        ' A frame is 2 bytes per channel, and only the first channel's sample of each frame is
        ' kept. A stereo data chunk of 4000 bytes therefore gives 1000 samples.
        Dim frames As Integer = dataLen \ (2 * channels)
        Dim result As Short() = New Short(frames - 1) {}
        For i As Integer = 0 To frames - 1
            result(i) = BitConverter.ToInt16(bytes, dataOffset + i * 2 * channels)
        Next
        Return result
    End Function

End Module
End Namespace
