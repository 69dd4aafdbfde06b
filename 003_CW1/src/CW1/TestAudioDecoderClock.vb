' Checks, through reflection on non-public members of FormAudioDecoder, how the timer path treats
' the audio clock and a trailing character. Each case builds a fresh form and seeds its timing
' list and clock fields with SetValue. It then invokes private methods with CallMethod and reads
' the outcome with GetValue. The record lambda throws on the first failed check, so RunTests
' returns its report only when every check passed. The license context is switched for the whole
' run and restored in Finally.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Reflection
Imports System.Text

Namespace CW1
Module TestAudioDecoderClock

    ''' <summary>
    ''' GetField and GetMethod find only non-public instance members. A misspelt name, or a public
    ''' member, gives Nothing, and the helpers then fail with NullReferenceException.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Public Function RunTests() As String
        Dim passed = 0
        Dim sb As New StringBuilder()
        Dim previous As LicenseContext = LicenseManager.CurrentContext
        ' Counts and logs a passing check. A failing one throws with its message, which ends
        ' RunTests before the summary is written.
        Dim record As Action(Of Boolean, String) =
            Sub(ok, message)
                If Not ok Then Throw New InvalidOperationException(message)
                passed += 1
                sb.AppendLine("PASS " & message)
            End Sub

        Try
            ' Every FormAudioDecoder below is constructed under this context. Finally puts the
            ' earlier context back even when a check throws.
            LicenseManager.CurrentContext = New DesigntimeLicenseContext()

            ' Each delay sets the audio clock that many milliseconds behind the wall clock, so the
            ' same mark is tested at 50, 100 and 300 ms of lag.
            For Each delayMs In New Integer() {50, 100, 300}
                Using form As New FormAudioDecoder()
                    CallMethod(form, "EnsureDetectorBuffers", 48000)
                    Dim timings = GetValue(Of List(Of ClassTiming))(form, "LocalTimingList")
                    timings.Add(New ClassTiming With {.TimingType = 1, .TimingMicroSeconds = 40000}) ' one 40 ms pause

                    ' The mark began delayMs ago and the gap before it 60 ms earlier. With delayMs
                    ' 100, the gap start is 160 ms before now.
                    Dim markUtc = DateTime.UtcNow.AddMilliseconds(-delayMs)
                    Dim gapStartUtc = markUtc.AddMilliseconds(-60)
                    SetValue(form, "_currentAudioTime", markUtc)
                    SetValue(form, "_lastStateChangeTime", gapStartUtc)
                    SetValue(form, "_signalIsOn", True) ' the mark's key-down is already in the audio timeline
                    SetValue(form, "_markOnBand", 23.7)
                    SetValue(form, "_cachedFrequency", 600.0)
                    SetValue(form, "_cachedBandwidth", 150.0)

                    ' The timer tick runs while the detector is still ON. The check asserts that
                    ' it leaves _lastStateChangeTime at the gap start.
                    CallMethod(form, "DecodePendingTimings")
                    record(GetValue(Of DateTime)(form, "_lastStateChangeTime") = gapStartUtc,
                           $"{delayMs} ms delayed audio: the timer preserves the first mark's onset")

                    Dim detector = New Single(1919) {} ' 40 ms of silence
                    ' 1920 zero samples at 48000 Hz are 0.04 s, fed to the detector as the key-up.
                    CallMethod(form, "ProcessSignalDetector", detector, 48000)

                    ' Only marks (TimingType 0) are counted. The assertion expects exactly one
                    ' mark, 80000 µs long, with the detector OFF.
                    Dim marks = timings.Where(Function(t) t.TimingType = 0).ToList()
                    record(Not GetValue(Of Boolean)(form, "_signalIsOn") AndAlso
                           marks.Count = 1 AndAlso marks(0).TimingMicroSeconds = 80000,
                           $"{delayMs} ms delayed audio: the real key-up completes the 80 ms mark")
                End Using
            Next

            ' A timer tick over a pause-only timing list must not move the gap start;
            ' the 2500 ms silence timeout needs the true audio gap.
            Using form As New FormAudioDecoder()
                ' A single 40 ms pause with no mark before it, and a gap start 400 ms back.
                GetValue(Of List(Of ClassTiming))(form, "LocalTimingList").Add(
                    New ClassTiming With {.TimingType = 1, .TimingMicroSeconds = 40000})
                Dim gapStartUtc = DateTime.UtcNow.AddMilliseconds(-400)
                SetValue(form, "_lastStateChangeTime", gapStartUtc)
                CallMethod(form, "DecodePendingTimings")
                record(GetValue(Of DateTime)(form, "_lastStateChangeTime") = gapStartUtc,
                       "A pause-only timer tick preserves the audio gap start")

                ' The flush before-sent path has the same guard.
                SetValue(form, "LastDotLength", 40000L)
                ' The flush gets a dot length of 40000, a last detector time 250 ms into the gap
                ' and three trailing thresholds in microseconds. The list holds no mark, so the
                ' flush is empty.
                SetValue(form, "_lastDetectorUtc", gapStartUtc.AddMilliseconds(250))
                SetValue(form, "_lastTrailingThresholds", New List(Of Double) From {40000, 80000, 180000})
                CallMethod(form, "FlushReceivedBeforeSent")
                record(GetValue(Of DateTime)(form, "_lastStateChangeTime") = gapStartUtc,
                       "An empty before-sent flush preserves the audio gap start")
            End Using

            Using form As New FormAudioDecoder()
                ' SeedN queues a complete N and dates the last state change 1.5 s back.
                SeedN(form)
                SetValue(form, "_signalIsOn", True)
                ' With _signalIsOn True, the tick must leave decodedBuffer empty.
                CallMethod(form, "DecodePendingTimings")
                record(GetValue(Of StringBuilder)(form, "decodedBuffer").Length = 0,
                       "Trailing text waits while the detector is ON")

                SetValue(form, "_signalIsOn", False)
                CallMethod(form, "DecodePendingTimings")
                ' The text after the first OFF tick is kept so the next tick can be compared with
                ' it exactly.
                Dim decodedText = GetValue(Of StringBuilder)(form, "decodedBuffer").ToString()
                record(decodedText.TrimEnd().EndsWith("N", StringComparison.Ordinal),
                       "A completed trailing N still prints after the normal silence")

                CallMethod(form, "DecodePendingTimings")
                record(GetValue(Of StringBuilder)(form, "decodedBuffer").ToString() = decodedText,
                       "Repeated silence ticks do not duplicate the trailing character")
            End Using

            ' The before-sent flush fires 100 ms into the audio silence;
            ' the complete N must not wait for more.
            Using form As New FormAudioDecoder()
                SeedN(form)
                ' The gap began 300 ms ago and the detector last ran 100 ms into it. The flush
                ' must still print the N and leave the gap start unchanged.
                Dim gapStartUtc = DateTime.UtcNow.AddMilliseconds(-300)
                SetValue(form, "_lastStateChangeTime", gapStartUtc)
                SetValue(form, "_lastDetectorUtc", gapStartUtc.AddMilliseconds(100))
                SetValue(form, "_lastTrailingThresholds", New List(Of Double) From {40000, 80000, 180000})
                CallMethod(form, "FlushReceivedBeforeSent")
                record(GetValue(Of StringBuilder)(form, "decodedBuffer").ToString().EndsWith("N", StringComparison.Ordinal),
                       "A complete received N still flushes before sent text after 100 ms of audio silence")
                record(GetValue(Of DateTime)(form, "_lastStateChangeTime") = gapStartUtc,
                       "A successful before-sent flush also preserves the audio gap start")
            End Using
        Finally
            LicenseManager.CurrentContext = previous
        End Try

        ' The summary goes first. The failed count is written as 0 because any failure has already
        ' thrown.
        sb.Insert(0, $"Audio Decoder clock tests: {passed} passed, 0 failed.{vbCrLf}")
        Return sb.ToString()
    End Function

    ' Queues a completed "N": a 120 ms dash, a 40 ms pause and a 40 ms dot.
    Private Sub SeedN(form As FormAudioDecoder)
        Dim timings = GetValue(Of List(Of ClassTiming))(form, "LocalTimingList")
        timings.Add(New ClassTiming With {.TimingType = 0, .TimingMicroSeconds = 120000, .DotDash = 2}) ' T
        timings.Add(New ClassTiming With {.TimingType = 1, .TimingMicroSeconds = 40000, .PauseType = 1})
        timings.Add(New ClassTiming With {.TimingType = 0, .TimingMicroSeconds = 40000, .DotDash = 1}) ' E
        ' The dot and dash lengths match the seeded marks, 40000 and 120000 µs, a ratio of 3.
        SetValue(form, "LastDotLength", 40000L)
        SetValue(form, "LastDashLength", 120000L)
        SetValue(form, "_ignoreFirstPause", False)
        ' The last state change is 1.5 s before the detector's last run, which is set to now.
        SetValue(form, "_lastStateChangeTime", DateTime.UtcNow.AddSeconds(-1.5))
        SetValue(form, "_lastDetectorUtc", DateTime.UtcNow)
    End Sub

    Private Function GetValue(Of T)(form As FormAudioDecoder, name As String) As T
        ' CType unboxes the field value, so T must match the field's runtime type. A List or
        ' StringBuilder comes back as the form's own instance, so changes made through it reach
        ' the form.
        Return CType(GetType(FormAudioDecoder).GetField(name, Flags).GetValue(form), T)
    End Function

    Private Sub SetValue(form As FormAudioDecoder, name As String, value As Object)
        GetType(FormAudioDecoder).GetField(name, Flags).SetValue(form, value)
    End Sub

    Private Sub CallMethod(form As FormAudioDecoder, name As String, ParamArray args() As Object)
        ' GetMethod looks up by name alone, so the name must match a single non-public instance
        ' method. An exception thrown inside it arrives wrapped in TargetInvocationException.
        GetType(FormAudioDecoder).GetMethod(name, Flags).Invoke(form, args)
    End Sub

End Module
End Namespace
