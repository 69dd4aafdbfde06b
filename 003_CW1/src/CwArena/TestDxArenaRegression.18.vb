Namespace CW1
Partial Module TestDxArenaRegression

    Private Async Function TestArenaBandLateJoinAsync() As Task
        Using band As New ClassContestBandAudio()
            band.VfoHz = 14025000L

            '' A station outside the receiver waits silently until the VFO
            '' comes near enough to hear it.
            Dim earlyWait = band.WaitForReceiverAsync(14030000L, 3000)
            Await Task.Delay(400)
            Check("late join: a station outside the receiver and the pre-render " &
                  "margin waits silently", Not earlyWait.IsCompleted)
            band.VfoHz = 14028000L                      '2 kHz short of it
            Dim startMs = Await earlyWait
            ' The 380 ms lower bound leaves 20 ms of timer slack under the 400 ms delay before the
            ' VFO moved.
            Check($"late join: the VFO coming within the margin joins the over " &
                  $"from the elapsed point ({startMs} ms)",
                  startMs >= 380 AndAlso startMs < 1200)

            '' Listening where someone is already talking joins at once.
            Dim insideMs = Await band.WaitForReceiverAsync(14028100L, 3000)
            Check("late join: already inside the receiver — joins at once",
                  insideMs < 50)

            '' A station brought in by RIT is picked up too.
            Dim ritWait = band.WaitForReceiverAsync(14031500L, 3000)
            Await Task.Delay(150)
            band.RitHz = -1000
            Dim ritStartMs = Await ritWait
            ' This allows the same 20 ms of slack under the 150 ms delay.
            Check($"late join: RIT bringing a station in joins it too ({ritStartMs} ms)",
                  ritStartMs >= 130 AndAlso ritStartMs < 900)
            ' RIT is cleared so the passband checks below depend on VfoHz alone.
            band.RitHz = 0

            ''================================================================
            '' Entering the rendered passband.
            ''
            '' A voice that is already streaming is reported once when the
            '' knob reaches it, and not again while the knob stays on it.
            ''================================================================
            Dim heardInto As New List(Of Object)()
            ' The handler is subscribed before the voice is injected and the knob moves, so every
            ' raise is counted.
            AddHandler band.VoiceEnteredPassband, Sub(d) heardInto.Add(d)
            ' Reflection on a non-public field fails only at run time. If the field is renamed or
            ' its type has no indexer setter, this test throws here and the build still succeeds.
            Dim sounding = GetType(ClassContestBandAudio).GetField("_sounding",
                System.Reflection.BindingFlags.Instance Or
                System.Reflection.BindingFlags.NonPublic).GetValue(band)
            ' A bare object is used as the key so the Is check below proves the event carried this
            ' exact voice.
            Dim voice = New Object()
            sounding.GetType().GetMethod("set_Item").Invoke(sounding,
                {voice, (2000, 0.5F, 14030000L)})
            band.VfoHz = 14029000L                      '1 kHz short of it
            Check("entering the passband: a streaming voice 1 kHz away is not yet reported",
                  heardInto.Count = 0)
            band.VfoHz = 14030000L                      'the knob reaches it
            Check("entering the passband: the knob reaching a streaming voice reports it once",
                  heardInto.Count = 1 AndAlso heardInto(0) Is voice)
            band.VfoHz = 14030050L
            Check("entering the passband: staying on it reports nothing more",
                  heardInto.Count = 1)

            '' A short wait with nothing tuned there joins nobody...
            Dim noOverMs = Await band.WaitForReceiverAsync(14040000L, 250)
            Check("late join: with under 300 ms of the over left nobody joins",
                  noOverMs = -1)

            '' ...and a longer one, never tuned onto, runs its full time.
            Dim passSw = Stopwatch.StartNew()
            Dim passMs = Await band.WaitForReceiverAsync(14040000L, 900)
            ' A result of -1 means nobody joined before the timeout.
            Dim passRanFull As Boolean = (passMs = -1)
            ' The 850 ms bound allows 50 ms of slack under the 900 ms timeout.
            Check("late join: never tuned onto, the over passes silently in its " &
                  "own time", passRanFull AndAlso passSw.ElapsedMilliseconds >= 850)
        End Using
    End Function

End Module
End Namespace
