Imports System.Text

Namespace CW1
Public Module TestTimingAudioRenderer

    Private Const Rate As Integer = 44100

    ' The shared microcut envelope: 2 ms = 88 samples at 44.1 kHz.
    Private Const FadeSamples As Integer = 88

    ''' <summary>
    ''' Expected uses this as its amplitude. It has to match the renderer's peak, or the tolerance
    ''' of 1 in the MaxDiff checks cannot hold.
    ''' </summary>
    Private Const Peak As Double = 27851.95


    ''' <summary>
    ''' Self test of the fade scheduling: it renders timing chunks
    ''' without playing sound and compares the produced PCM
    ''' against an independently computed reference. Returns a report
    ''' with the number of passed and failed checks.
    ''' </summary>
    Public Function RunTests() As String
        Dim Log As New StringBuilder
        Dim passed As Integer = 0

        ' The first failing check throws, so later checks never run and the report counts exactly
        ' one failure.
        Dim Check As Action(Of Boolean, String) =
            Sub(ok As Boolean, title As String)
                If Not ok Then
                    Throw New InvalidOperationException(title)
                End If
                passed += 1
                Log.AppendLine("PASS " & title)
            End Sub

        Try
            ' ----------------------------------------------------------
            ' A tone edge does not come and go abruptly. Every sample of
            ' a tone follows the common 2 ms raised-cosine envelope, yet
            ' every tone keeps its own rectangular duration on the
            ' timeline.
            ' ----------------------------------------------------------
            Dim pcm = Render(Make({New Integer() {0, 60000},
                                   New Integer() {1, 60000},
                                   New Integer() {0, 180000}}), 600)
            ' The input lasts 60000 + 60000 + 180000 µs = 0.3 s, and 0.3 × 44100 = 13230 samples.
            Check(pcm.Length = 13230, "Output lasts exactly the received 300 ms")
            Check(MaxDiff(pcm, Expected(600, {(True, 2646), (False, 2646),
                          (True, 7938)})) <= 1, "Every sample follows the 2 ms (88-sample) raised-cosine envelope inside each tone")
            ' The envelope is 0 at both ends of a tone. Sample 2645 (last of the first tone) and
            ' sample 5292 (first of the next tone) are therefore zero along with the 2646-sample
            ' pause.
            Check(AllZero(pcm, 2645, 5293), "Tone ends on its received end; the pause keeps its full length")
            Check(Not AllZero(pcm, 2600, 2645) AndAlso
                  Not AllZero(pcm, 5293, 5340), "Tones sound right up to their edges")

            ' Two tones each received as its own element sound as one
            ' continuous tone; no envelope valley between them.
            pcm = Render(Make({New Integer() {0, 30000},
                               New Integer() {0, 30000}}), 600)
            ' Each 30000 µs element is 1323 samples, and together they must equal a single
            ' 2646-sample run. Expected takes its phase from the absolute position, so this only
            ' matches if the renderer keeps the phase running across elements.
            Check(MaxDiff(pcm, Expected(600, {(True, 2646)})) <= 1,
                  "Adjacent tones sound as one continuous tone without a dip")

            ' Pauses of no length have no effect; they do not break a tone.
            pcm = Render(Make({New Integer() {0, 60000},
                               New Integer() {1, 0},
                               New Integer() {1, -5},
                               New Integer() {0, 60000}}), 700)
            Check(MaxDiff(pcm, Expected(700, {(True, 5292)})) <= 1,
                  "Zero and negative pauses neither sound nor split a tone")

            ' 100 elements of 22.675 ms: the running position lands
            ' on sample boundaries and shows no drift.
            Dim items As New List(Of Integer())
            For i As Integer = 0 To 99
                items.Add(New Integer() {i Mod 2, 22675})
            Next
            pcm = Render(Make(items.ToArray()), 600)
            ' 100 × 22675 µs is 99996.75 samples, which comes out as 99997. Rounding each
            ' 999.9675-sample element on its own would give 100000.
            Check(pcm.Length = 99997, "Sample boundaries do not drift over many elements")

            ' A tone too short to fit the envelope is cut down so that
            ' it keeps its duration: a 3 ms tone consists of two 66-
            ' sample half edges and no full 88-sample envelope.
            pcm = Render(Make({New Integer() {0, 3000}}), 600)
            ' 3000 µs is 132.3, so 132 samples. Two 88-sample edges do not fit, so each edge is
            ' 132 / 2 = 66 samples.
            Check(pcm.Length = 132 AndAlso
                  MaxDiff(pcm, Expected(600, {(True, 132)}, 66)) <= 1,
                  "A 3 ms tone uses two 66-sample half edges")

            ' A one-sample blip of a microsecond tone stays a blip and
            ' sounds at no sample; the pause after it keeps its length.
            pcm = Render(Make({New Integer() {0, 23},
                               New Integer() {1, 10000}}), 600)
            ' 23 µs rounds to 1 sample and 10000 µs to 441 samples, 442 in all. A one-sample tone
            ' has envelope 0 at its only sample.
            Check(pcm.Length = 442 AndAlso AllZero(pcm, 0, 442),
                  "A one-sample blip stays silent")

            ' A chunk without any tone only rests.
            pcm = Render(Make({New Integer() {1, 50000}}), 600)
            Check(pcm.Length = 2205 AndAlso AllZero(pcm, 0, 2205),
                  "A pause-only chunk renders silence of its length")

            ' An empty input renders nothing.
            Check(TimingAudioRenderer.GenerateWavFromTimings(
                  New List(Of ClassTiming), 600).Length = 0,
                  "Empty input renders nothing")

            Log.AppendLine($"{passed} passed, 0 failed.")

        Catch ex As Exception
            Log.AppendLine(ex.ToString())
            Log.AppendLine($"{passed} passed, 1 failed.")
        End Try

        Return Log.ToString()
    End Function


    ''' <summary>Builds timing objects from {TimingType, TimingMicroSeconds} pairs.</summary>
    Private Function Make(ParamArray items As Integer()()) As List(Of ClassTiming)
        Dim result As New List(Of ClassTiming)
        For Each item In items
            result.Add(New ClassTiming With {.TimingType = item(0),
                                             .TimingMicroSeconds = item(1)})
        Next
        Return result
    End Function


    ''' <summary>Renders the timings without playing them and returns the PCM samples.</summary>
    Private Function Render(timings As List(Of ClassTiming),
                            frequency As Double) As Short()
        Dim wav = TimingAudioRenderer.GenerateWavFromTimings(timings, frequency)
        ' This assumes the 44-byte PCM header, with the data size at byte 40 and the samples from
        ' byte 44. Any other layout fails the size check.
        Dim dataLength As Integer = BitConverter.ToInt32(wav, 40)
        If dataLength <> wav.Length - 44 Then
            Throw New IO.InvalidDataException("WAV data length mismatch")
        End If
        Dim pcm(dataLength \ 2 - 1) As Short
        Buffer.BlockCopy(wav, 44, pcm, 0, dataLength)
        Return pcm
    End Function


    ''' <summary>
    ''' Reconstructs the expected PCM samples from the run lengths by
    ''' an independently implemented first-principles model: a rectangle
    ''' cut into its first and last fade-length samples by the common
    ''' envelope, sine synthesis at absolute sample position; silence
    ''' elsewhere.
    ''' </summary>
    Private Function Expected(frequency As Double, runs() As (Tone As Boolean, Samples As Integer),
                              Optional fade As Integer = FadeSamples) As Short()
        Dim total As Integer = 0
        For Each run In runs
            total += run.Samples
        Next

        Dim pcm(total - 1) As Short
        Dim pos As Integer = 0
        For Each run In runs
            If run.Tone Then
                For i As Integer = 0 To run.Samples - 1
                    Dim envelope As Double = 1.0
                    ' If a run is shorter than two fades, this branch wins in the overlap. For 132
                    ' samples and fade 66, samples 0–65 rise and 66–131 fall.
                    If i < fade Then
                        envelope = 0.5 * (1.0 - Math.Cos(Math.PI * i / fade))
                    ElseIf i >= run.Samples - fade Then
                        envelope = 0.5 * (1.0 - Math.Cos(Math.PI * (run.Samples - 1 - i) / fade))
                    End If
                    ' CShort rounds to the nearest value. The MaxDiff checks allow a difference of
                    ' 1 for the renderer's own rounding.
                    pcm(pos + i) = CShort(
                        Math.Sin(2 * Math.PI * frequency * (pos + i) / Rate) * envelope * Peak)
                Next
            End If
            pos += run.Samples
        Next
        Return pcm
    End Function


    Private Function MaxDiff(actual() As Short,
                             expected() As Short) As Integer
        ' A length mismatch returns Integer.MaxValue so every "<= 1" check fails.
        If actual.Length <> expected.Length Then
            Return Integer.MaxValue
        End If
        Dim result As Integer = 0
        For i As Integer = 0 To actual.Length - 1
            result = Math.Max(result, Math.Abs(CInt(actual(i)) - CInt(expected(i))))
        Next
        Return result
    End Function


    Private Function AllZero(pcm() As Short,
                             fromIndex As Integer, toIndex As Integer) As Boolean
        ' The range excludes toIndex.
        For i As Integer = fromIndex To toIndex - 1
            If pcm(i) <> 0 Then
                Return False
            End If
        Next
        Return True
    End Function

End Module
End Namespace
