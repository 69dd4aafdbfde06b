' Turns a range of recorded timings into a slowed replay with audio. Prepare trims type 1 and
' debounced entries from both ends of the range and skips debounced or non-positive entries inside
' it. It stretches each kept entry by the slow factor and records its source index and start time
' in the ReplayPlan. The same slowed list yields sample-based marks for type 0 entries and is
' passed to GenerateWav, which renders type 0 as a faded sine tone and everything else as silence.
' SourceIndexAt later maps a playback time back to a source index.
Option Strict On
Imports System.Collections.Generic
Imports System.IO
Imports System.Text

Namespace CW1
''' <summary>
''' Prepares a saved class timing as a replayable transmission. Debounced edges are
''' dropped and every element is lengthened by the chosen slow factor.
''' </summary>
Public NotInheritable Class ClassTimingReplay

    Public Const ToneFrequency As Double = 650.0
    ''' <summary>
    ''' Prepare's mark offsets and GenerateWav's PCM both use this rate, so they stay in the same
    ''' sample units.
    ''' </summary>
    Private Const SampleRate As Integer = 44100

    ''' <summary>
    ''' SourceIndexes and Starts get one entry per kept element in the same loop, so they stay
    ''' parallel and Starts ascends; Marks are sample offsets for type 0 elements only.
    ''' </summary>
    Public NotInheritable Class ReplayPlan
        Public Property Wav As Byte() = Array.Empty(Of Byte)()
        Friend Property Marks As New List(Of CwToneSpan)()
        Public Property SourceIndexes As New List(Of Integer)()
        ''' <summary>Start time of each replayed element (parallel to SourceIndexes).</summary>
        Public Property Starts As New List(Of TimeSpan)()
        Public Property Duration As TimeSpan

        ''' <summary>Returns the source index of the element sounding at
        ''' <paramref name="time"/>, or -1 outside the replay.</summary>
        Public Function SourceIndexAt(ByVal time As TimeSpan) As Integer
            ' An empty plan or a time outside [0, Duration) gives -1.
            If Starts.Count = 0 OrElse time < TimeSpan.Zero OrElse time >= Duration Then Return -1
            ' Largest start <= time (Starts is sorted ascending).
            Dim lo As Integer = 0, hi As Integer = Starts.Count - 1
            While lo < hi
                ' Rounding mid upward makes lo = mid always progress; a lower mid would loop
                ' forever when hi = lo + 1. Example: Starts 0, 60 ms, 180 ms and time 100 ms give
                ' mid 1 (lo becomes 1), then mid 2 (hi becomes 1), returning SourceIndexes(1).
                Dim mid As Integer = (lo + hi + 1) \ 2
                If Starts(mid) <= time Then
                    lo = mid
                Else
                    hi = mid - 1
                End If
            End While
            Return SourceIndexes(lo)
        End Function
    End Class

    ''' <summary>
    ''' Only shared members are used, so instances are not created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a replay plan for the timing range [
    ''' <paramref name="firstIndex"/> .. <paramref name="lastIndex"/>], slowed by
    ''' <paramref name="slowFactor"/> (1.0 = original speed). Leading/trailing pauses
    ''' and debounced edges are removed so the marks line up exactly with the audio.
    ''' </summary>
    Public Shared Function Prepare(ByVal timings As IList(Of ClassTiming),
                                   ByVal firstIndex As Integer, ByVal lastIndex As Integer,
                                   ByVal slowFactor As Double) As ReplayPlan
        Dim plan As New ReplayPlan()
        ' The returned plan has an empty Wav and zero Duration.
        If timings Is Nothing OrElse timings.Count = 0 Then Return plan

        firstIndex = Math.Max(0, firstIndex)
        lastIndex = Math.Min(timings.Count - 1, lastIndex)
        ' Type 1 and debounced entries are removed from the front, then from the back, so the
        ' audio starts and ends on a kept element.
        While firstIndex <= lastIndex AndAlso (timings(firstIndex).TimingType = 1 OrElse timings(firstIndex).IsDebounced)
            firstIndex += 1
        End While
        While lastIndex >= firstIndex AndAlso (timings(lastIndex).TimingType = 1 OrElse timings(lastIndex).IsDebounced)
            lastIndex -= 1
        End While
        ' If trimming consumed the whole range, the plan stays empty.
        If firstIndex > lastIndex Then Return plan

        ' Factors below 1 are raised to 1, so the replay is never faster. Example: 1.5 turns 60000
        ' µs into 90000 µs.
        Dim factor As Double = Math.Max(1.0, slowFactor)
        Dim toneOnly As New List(Of ClassTiming)()
        Dim cursor As New TimeSpan(0)

        For i As Integer = firstIndex To lastIndex
            Dim src As ClassTiming = timings(i)
            ' Skipped entries do not advance the cursor, so the gaps they leave close up.
            If src.IsDebounced OrElse src.TimingMicroSeconds <= 0L Then Continue For

            Dim slowed As New ClassTiming() With {
                .TimingType = src.TimingType,
                .DotDash = src.DotDash,
                .PauseType = src.PauseType,
                .TimingMicroSeconds = CLng(Math.Round(src.TimingMicroSeconds * factor))
            }
            toneOnly.Add(slowed)
            plan.SourceIndexes.Add(i)
            plan.Starts.Add(cursor)
            ' TicksPerMillisecond \ 1000 is 10 ticks per microsecond. For example, 90000 µs adds
            ' 900000 ticks, which is 90 ms.
            cursor += TimeSpan.FromTicks(slowed.TimingMicroSeconds * (TimeSpan.TicksPerMillisecond \ 1000))
        Next

        plan.Duration = cursor

        Dim sampleCursor As Long = 0
        For Each t As ClassTiming In toneOnly
            ' This uses the same rounding as GenerateWav, so each mark lands on its audio samples.
            ' For example, 90000 µs at 44100 Hz gives 3969 samples.
            Dim samples As Integer = CInt(Math.Round(t.TimingMicroSeconds / 1000000.0 * SampleRate))
            ' Elements that round to zero samples are also skipped by GenerateWav, which keeps the
            ' offsets aligned.
            If samples <= 0 Then Continue For
            If t.TimingType = 0 Then plan.Marks.Add(New CwToneSpan(sampleCursor, samples))
            sampleCursor += samples
        Next

        plan.Wav = GenerateWav(toneOnly, ToneFrequency)
        Return plan
    End Function

    ''' <summary>
    ''' Generates a 16-bit PCM mono WAV byte array for a tone/pause sequence.
    ''' </summary>
    Public Shared Function GenerateWav(ByVal timings As List(Of ClassTiming),
                                       ByVal frequency As Double) As Byte()
        Const twoPi As Double = 2.0 * Math.PI
        Const amplitude As Double = 32767.0 * 0.85
        Const fadeMs As Double = 6.0

        ' 6 ms at 44100 Hz is 264.6, floored to 264 samples.
        Dim fadeSamples As Integer = Math.Max(1, CInt(Math.Floor(SampleRate * (fadeMs / 1000.0))))
        ' 8820 samples is 0.2 s of trailing silence at this rate.
        Dim guardSamples As Integer = 8820

        Dim totalSamples As Long = 0
        For Each swing As ClassTiming In timings
            Dim samples As Integer = CInt(Math.Round(swing.TimingMicroSeconds / 1000000.0 * SampleRate))
            totalSamples += samples
        Next
        totalSamples += guardSamples
        If totalSamples = 0 Then Return Array.Empty(Of Byte)()
        ' The PCM array is indexed by Integer, so longer totals cannot be held.
        If totalSamples > Integer.MaxValue Then Throw New InvalidOperationException("The replay is too long.")

        Dim pcm As Short() = New Short(CInt(totalSamples) - 1) {}
        Dim write As Integer = 0
        Dim phase As Double = 0.0
        Dim phaseStep As Double = twoPi * frequency / SampleRate

        For Each swing As ClassTiming In timings
            Dim count As Integer = CInt(Math.Round(swing.TimingMicroSeconds / 1000000.0 * SampleRate))
            If count <= 0 Then Continue For

            If swing.TimingType = 0 Then
                For n As Integer = 0 To count - 1
                    Dim env As Double = 1.0
                    ' Raised-cosine ramps fade the first and last fadeSamples of each tone. For
                    ' tones shorter than two fades, the fade-in branch takes precedence for the
                    ' early samples.
                    If n < fadeSamples Then
                        Dim t As Double = CDbl(n) / CDbl(fadeSamples)
                        env = 0.5 * (1.0 - Math.Cos(Math.PI * t))
                    ElseIf n >= count - fadeSamples Then
                        Dim t As Double = CDbl(count - 1 - n) / CDbl(fadeSamples)
                        env = 0.5 * (1.0 - Math.Cos(Math.PI * t))
                    End If
                    Dim sample As Double = Math.Sin(phase) * env * amplitude
                    If sample > 32767.0 Then sample = 32767.0
                    If sample < -32768.0 Then sample = -32768.0
                    pcm(write) = CShort(Math.Round(sample))
                    write += 1
                    phase += phaseStep
                    ' Wrapping the phase to below 2π keeps Math.Sin precise over long replays.
                    If phase > twoPi Then phase -= twoPi * Math.Floor(phase / twoPi)
                Next
            Else
                For n As Integer = 0 To count - 1
                    pcm(write) = 0
                    write += 1
                Next
                ' The phase advances through silence as if the tone continued, so the next tone
                ' resumes on the same continuous sine.
                Dim advance As Double = phaseStep * CDbl(count)
                phase += advance
                If phase > twoPi Then phase -= twoPi * Math.Floor(phase / twoPi)
            End If
        Next

        ' This fills the guard silence that was counted into totalSamples.
        For n As Integer = 0 To guardSamples - 1
            If write < pcm.Length Then
                pcm(write) = 0
                write += 1
            End If
        Next

        Using stream As New MemoryStream()
            ' The writer leaves the stream open when it is disposed, so ToArray still works on the
            ' stream.
            Using bw As New BinaryWriter(stream, Encoding.UTF8, True)
                Const channels As Integer = 1
                Const bitsPerSample As Integer = 16
                Dim byteRate As Integer = SampleRate * channels * (bitsPerSample \ 8)
                Dim blockAlign As Short = CShort(channels * (bitsPerSample \ 8))
                Dim dataBytes As Integer = CInt(totalSamples * channels * (bitsPerSample \ 8))
                Dim fmtChunkSize As Integer = 16
                ' RIFF size covers "WAVE" plus both chunks with their headers. For example, 10000
                ' samples give 20000 data bytes and a size of 20036.
                Dim riffSize As Integer = 4 + (8 + fmtChunkSize) + (8 + dataBytes)

                bw.Write(Encoding.ASCII.GetBytes("RIFF"))
                bw.Write(riffSize)
                bw.Write(Encoding.ASCII.GetBytes("WAVE"))

                bw.Write(Encoding.ASCII.GetBytes("fmt "))
                bw.Write(fmtChunkSize)
                ' Format code 1 marks uncompressed PCM.
                bw.Write(CShort(1))
                bw.Write(CShort(channels))
                bw.Write(SampleRate)
                bw.Write(byteRate)
                bw.Write(blockAlign)
                bw.Write(CShort(bitsPerSample))

                bw.Write(Encoding.ASCII.GetBytes("data"))
                bw.Write(dataBytes)
                For i As Integer = 0 To CInt(totalSamples) - 1
                    bw.Write(pcm(i))
                Next

                ' Flushing pushes any buffered bytes into the stream before it is copied out.
                bw.Flush()
                Return stream.ToArray()
            End Using
        End Using
    End Function
End Class
End Namespace
