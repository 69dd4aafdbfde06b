' Feeds recorded mark levels and lengths for single field characters into a FormAudioDecoder, runs
' its noise-lead step and checks three things: the decoded character, how many marks remain and
' how long the leading pause became. ReadFieldCharacter builds the timing list through reflection
' and records each mark's measurements with RecordMarkInfo. It then invokes DropNoiseLeadRuns and
' decodes through the form's MorseDecoder. RunTests compares results with and without word-gap
' evidence, and with and without per-mark body levels. A failed check throws, so the report is
' returned only when all checks pass.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Reflection
Imports System.Text

Namespace CW1
Module TestAudioDecoderNoiseLead

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Public Function RunTests() As String
        Dim passed = 0
        Dim sb As New StringBuilder()
        Dim previous As LicenseContext = LicenseManager.CurrentContext
        ' Counts and logs a passing check. A failing one throws, which stops the run before the
        ' summary.
        Dim record As Action(Of Boolean, String) =
            Sub(ok, message)
                If Not ok Then Throw New InvalidOperationException(message)
                passed += 1
                sb.AppendLine("PASS " & message)
            End Sub

        Try
            ' Every form created in ReadFieldCharacter is built under this context. Finally
            ' restores the previous one.
            LicenseManager.CurrentContext = New DesigntimeLicenseContext()

            ' A field capture: two weak marks of noise just before the 5 add two
            ' dots to the letter. The weak prefix rejoins the preceding 470 ms
            ' off-band pause.
            Dim yLevels As Double() = {0.141234, 0.118375, 19.4689, 3.70206, 1.63811, 2.55637, 3.31654}
            ' The first two levels are far below the other five. Every mark is under 100000 µs, so
            ' all seven become dots.
            Dim yOffs As Double() = {0.0208898, 0.0031537, 4.78569e-05, 0.000183052, 6.66009e-05, 8.98376e-05, 0.000190576}
            Dim yMarks As Long() = {50000L, 40000L, 50000L, 40000L, 50000L, 50000L, 40000L}
            Dim yPauses As Long() = {30000L, 50000L, 20000L, 20000L, 20000L, 20000L}

            Dim y = ReadFieldCharacter(yLevels, yOffs, yMarks, yPauses, True)
            ' Seven dots minus the two noise marks leave five, which read as 5.
            record(y.Item1 = "5" AndAlso y.Item2 = 5,
                   $"Q1AAA: seven detected dots become the five real dots, decoded as 5 (got '{y.Item1}', {y.Item2} marks)")
            ' 170 ms is the two noise marks and their pauses (50+30+40+50 ms), added to the 470000
            ' µs lead for 640000.
            record(y.Item3 = 640000L,
                   "Q1AAA: the 170 ms noise prefix rejoins the preceding 470 ms pause")

            ' The same weak-prefix shape inside a word keeps every mark.
            Dim yNoGap = ReadFieldCharacter(yLevels, yOffs, yMarks, yPauses, False)
            record(yNoGap.Item2 = 7,
                   "The same weak-prefix shape inside a word keeps every mark")

            ' A weak .- prefix is noise; the real E follows.
            Dim hLevels As Double() = {0.150512, 0.168579, 21.5896}
            Dim hOffs As Double() = {0.0416973, 0.00161294, 4.20427e-05}
            ' The 250000 µs mark is at least 100000, so it becomes a dash and the run reads .-.
            Dim hMarks As Long() = {50000L, 250000L, 50000L}
            Dim hPauses As Long() = {30000L, 50000L}

            Dim h = ReadFieldCharacter(hLevels, hOffs, hMarks, hPauses, True)
            record(h.Item1 = "E" AndAlso h.Item2 = 1,
                   "Q2BBB: the weak .- prefix is removed and the real E is decoded")
            ' 380 ms is 50+30+250+50, so the lead becomes 470000+380000 = 850000 µs.
            record(h.Item3 = 850000L,
                   "Q2BBB: the 380 ms noise prefix rejoins the preceding 470 ms pause")

            Dim hNoGap = ReadFieldCharacter(hLevels, hOffs, hMarks, hPauses, False)
            ' Without word-gap evidence nothing is dropped, and .-. decodes as R with three marks.
            record(hNoGap.Item1 = "R" AndAlso hNoGap.Item2 = 3,
                   "Without the word-gap evidence, .-. remains R")

            ' The letter is -.. and its dash is weak at switch-on. Judged by the
            ' switch-on window alone the dash passes for noise; judged by its whole
            ' body it is as loud as the dots and the D stays.
            Dim dLevels As Double() = {2.771, 6.321, 5.194}
            Dim dOffs As Double() = {1.201, 0.0232, 0.0298}
            ' 160000 µs makes the first mark a dash and the two 60000 µs marks dots, so the run is
            ' -..
            Dim dMarks As Long() = {160000L, 60000L, 60000L}
            Dim dPauses As Long() = {40000L, 30000L}
            ' One row of level samples per mark. Each row is loaded into _onStateBands just before
            ' that mark's RecordMarkInfo call.
            Dim dBodies As Double()() = {
                New Double() {15.558, 9.332, 12.529, 12.361, 13.618, 15.006, 12.613, 14.306,
                              14.103, 11.159, 11.578, 10.64, 10.82, 10.253, 0.079, 0.998},
                New Double() {5.821, 6.004, 7.589, 1.53, 0.011, 0.033},
                New Double() {11.831, 10.477, 10.309, 6.938, 0.027, 0.026}}

            ' Without bodies, _onStateBands is empty for every mark. The check expects the dash
            ' dropped, leaving .. as I.
            Dim d = ReadFieldCharacter(dLevels, dOffs, dMarks, dPauses, True)
            record(d.Item1 = "I" AndAlso d.Item2 = 2,
                   $"Q3CCC: judged by the switch-on window alone the D's dash passes for noise, as live (got '{d.Item1}')")

            ' With bodies, all three marks stay and the run reads D.
            Dim dByBody = ReadFieldCharacter(dLevels, dOffs, dMarks, dPauses, True, dBodies)
            record(dByBody.Item1 = "D" AndAlso dByBody.Item2 = 3,
                   $"Q3CCC: judged by its whole body the dash is as loud as the dots and the D stays (got '{dByBody.Item1}', {dByBody.Item2} marks)")
        Finally
            LicenseManager.CurrentContext = previous
        End Try

        sb.Insert(0, $"Audio Decoder noise-prefix tests: {passed} passed, 0 failed.{vbCrLf}")
        Return sb.ToString()
    End Function

    ' Builds a 470 ms pause (a word gap or not), then each mark with its measured
    ' levels and the pause after it, drops the noise-lead runs and decodes the
    ' list with the shared decoder. Returns the text, the number of marks and the
    ' length of the leading pause.
    Private Function ReadFieldCharacter(levels As Double(), offs As Double(), marks As Long(), gaps As Long(),
                                        afterWordGap As Boolean, Optional bodies As Double()() = Nothing) As (String, Integer, Long)
        ' The form type is fetched by name from ClassTiming's assembly, and the True argument
        ' makes a missing type throw. The instance is used only through reflection and is disposed
        ' as IDisposable.
        Dim t = GetType(ClassTiming).Assembly.GetType("CW1.FormAudioDecoder", True)
        Using form As IDisposable = CType(Activator.CreateInstance(t), IDisposable)
            Dim ft = t.GetField("LocalTimingList", Flags)
            Dim timings = CType(ft.GetValue(form), List(Of ClassTiming))
            Dim ft2 = t.GetField("_onStateBands", Flags)
            Dim onBands = CType(ft2.GetValue(form), List(Of Double))
            ' The 470 ms lead pause is PauseType 3 after a word gap and 2 otherwise. Its reference
            ' is kept so its length can be read after DropNoiseLeadRuns has run.
            Dim leadPause As New ClassTiming With {.TimingType = 1, .TimingMicroSeconds = 470000,
                                                   .PauseType = If(afterWordGap, 3, 2), .DecodedSign = "# "}
            timings.Add(leadPause)
            For i = 0 To marks.Length - 1
                ' A mark of 100000 µs or more is a dash (DotDash 2), and shorter ones are dots.
                ' For example, 160000 is a dash and 60000 a dot.
                Dim m As New ClassTiming With {.TimingType = 0, .TimingMicroSeconds = marks(i),
                                               .DotDash = If(marks(i) >= 100000, 2, 1)}
                timings.Add(m)
                ' The level and body list are set before RecordMarkInfo, which receives the mark,
                ' its length, 600.0 and the off value. Clearing the list stops one mark's body
                ' from carrying into the next.
                t.GetField("_markOnBand", Flags).SetValue(form, levels(i))
                onBands.Clear()
                If bodies IsNot Nothing Then onBands.AddRange(bodies(i))
                t.GetMethod("RecordMarkInfo", Flags).Invoke(form, {m, marks(i), 600.0, offs(i)})
                ' Pauses from gaps use PauseType 1. The mark after the last gap gets a 120000 µs
                ' PauseType 2 pause, which closes the character. With 7 marks and 6 gaps, only the
                ' final pause is the 120000 one.
                timings.Add(New ClassTiming With {.TimingType = 1, .TimingMicroSeconds = If(i < gaps.Length, gaps(i), 120000),
                                                  .PauseType = If(i < gaps.Length, 1, 2)})
            Next
            ' Invoked with False once the whole list is built, so the step sees every mark at
            ' once.
            t.GetMethod("DropNoiseLeadRuns", Flags).Invoke(form, {False})
            Dim decoder = CType(t.GetField("decoder", Flags).GetValue(form), MorseDecoder)
            ' The form's private sequence method is bound as a Func, so the shared MorseDecoder
            ' calls back into this form instance.
            Dim dSeq = CType(t.GetMethod("DecodeSequenceUsingMtShared", Flags).CreateDelegate(
                                 GetType(Func(Of List(Of Integer), String)), form), Func(Of List(Of Integer), String))
            ' Decoding uses the form's timing lock object. The returned pieces are joined into the
            ' decoded text.
            Dim res = decoder.DecodePauseCharacters(timings, t.GetField("LocalTimingLock", Flags).GetValue(form), dSeq)
            ' Marks are counted after the drop, so the count shows how many survived. The lead
            ' pause length shows how much was folded back into it.
            Return (String.Concat(res), Enumerable.Count(timings, Function(x) x.TimingType = 0), leadPause.TimingMicroSeconds)
        End Using
    End Function

End Module
End Namespace
