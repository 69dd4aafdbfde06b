' Drives the chat form's receive path through reflection, with no window shown, and builds a text
' report of PASS and FAIL lines plus a final tally. RunTests builds a FormChat and a FormDecoding,
' puts a jitter buffer, a playback service and a symbol renderer into the form's fields, and then
' feeds it Morse timing lists built by Timings through Receive. Renderer events record the latest
' decoded text and glyph row for each sender, and the checks compare those with the expected
' values. SetField, Invoke and Sequences find non-public members by name, so renaming those
' members in FormChat makes the tests fail at run time.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Reflection
Imports System.Text
Imports NAudio.Wave

Namespace CW1

''' <summary>
''' Verifies independent chat receive-speed detection without requiring a GUI window.
''' </summary>
Friend Module TestChatReceiveSpeed

    Public Function RunTests() As String
        Dim passCount = 0
        Dim failCount = 0
        Dim report As New StringBuilder
        ' The forms are created under a design-time license context, and the outer Finally puts
        ' the saved context back even if a check throws.
        Dim designLicense = LicenseManager.CurrentContext
        LicenseManager.CurrentContext = New DesigntimeLicenseContext

        ' A failed check is only counted and reported, so the remaining checks still run.
        Dim Check = Sub(ok As Boolean, label As String)
                        If ok Then passCount += 1 Else failCount += 1
                        report.AppendLine(If(ok, "PASS ", "FAIL ") & label)
                    End Sub

        Try
            Using chat As New FormChat, decoding As New FormDecoding
                ' Keys are case-insensitive, so events for "REPEAT" and "repeat" update the same
                ' entry.
                Dim latestText As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Dim latestGlyphs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

                SetField(chat, "_currentCallsign", "LOCAL")
                SetField(chat, "_decodingForm", decoding)
                ' The buffer is kept in a local so the ordering test can pop audio chunks from it
                ' directly.
                Dim playbackBuffer As New TimingJitterBuffer(0)
                Dim playback As New TimingPlaybackService(playbackBuffer, False, Function() Nothing)
                SetField(chat, "_timingPlayback", playback)

                Dim renderer As New ClassMorseSymbolRenderer(False, Nothing)
                SetField(chat, "_symbolRenderer", renderer)
                ' Each event overwrites the earlier value, so a check made after CloseRow sees the
                ' row's final state.
                AddHandler renderer.RowDecodedUpdated, Sub(sender, value) latestText(sender) = value.Trim()
                AddHandler renderer.RowUpdated, Sub(sender, value) latestGlyphs(sender) = value
                Try
                    ' Mix senders at different speeds with local speed changes.
                    For Each localWpm In {20, 40, 60}
                        ' There are 3 × 7 × 2 = 42 combinations, and each one first clears the
                        ' renderer, the form's sequence table and the captured rows so that no
                        ' state carries over.
                        For Each remoteWpm In {5, 8, 10, 12, 15, 20, 41}
                            For Each hinted In {False, True}
                                renderer.StopAll()
                                Sequences(chat).Clear()
                                latestText.Clear()
                                latestGlyphs.Clear()

                                ' The local keyer speed is set and a local "DE" is rendered before
                                ' the remote traffic arrives, so the remote rows must not pick up
                                ' the local speed.
                                decoding.InjectRawData($"<KEYER WPM={localWpm} PADDLE=2>" & vbLf)
                                Invoke(chat, "RenderLocalTimingSymbols", Timings("DE", localWpm, True))

                                Dim variable = Timings("CQ CQ DE N0CALL", remoteWpm, hinted)
                                Dim fixedRate = Timings("DE FAST", 50, True)

                                ' One element from each sender is delivered in turn until the
                                ' longer list runs out. At index 8 the local speed changes to 35
                                ' WPM mid-stream.
                                For i = 0 To Math.Max(variable.Count, fixedRate.Count) - 1
                                    If i < variable.Count Then Receive(chat, "N0CALL", {variable(i)}.ToList())
                                    If i < fixedRate.Count Then Receive(chat, "FAST", {fixedRate(i)}.ToList())
                                    If i = 8 Then decoding.InjectRawData("<KEYER WPM=35 PADDLE=2>" & vbLf)
                                Next

                                renderer.CloseRow("N0CALL")
                                renderer.CloseRow("FAST")
                                Check(latestText("N0CALL") = "CQ CQ DE N0CALL" AndAlso
                                      latestText("FAST") = "DE FAST",
                                      $"Local {localWpm}, remote {remoteWpm}, hint {hinted}: independent receive speeds")
                            Next
                        Next
                    Next

                    ' Duplicated or shuffled arrivals must not change the original timing.
                    For Each arrivalMode In {"ordered", "duplicate", "shuffled"}
                        renderer.StopAll()
                        Sequences(chat).Clear()
                        latestText.Clear()
                        latestGlyphs.Clear()
                        playbackBuffer.Reset("PROBE")
                        Dim original = Timings("R", 8, True)
                        ' "duplicate" resends the first two elements before the rest, and
                        ' "shuffled" swaps the second and third arrivals.
                        Dim received As List(Of ClassTiming) =
                            If(arrivalMode = "duplicate",
                               (New List(Of ClassTiming) From {original(0), original(1), original(0), original(1)}).Concat(original.Skip(2)).ToList(),
                               If(arrivalMode = "shuffled",
                                  New List(Of ClassTiming) From {original(0), original(2), original(1), original(3), original(4), original(5)},
                                  original))
                        Receive(chat, "PROBE", received)
                        renderer.CloseRow("PROBE")
                        ' Long.MaxValue pops everything buffered for PROBE, so the comparison
                        ' covers the whole audio stream by sequence number, type and duration.
                        Dim audioChunk = playbackBuffer.PopChunk("PROBE", Long.MaxValue)

                        Check(audioChunk.Select(Function(t) (t.SequenceNumber, t.TimingType, t.TimingMicroSeconds)).SequenceEqual(original.Select(Function(t) (t.SequenceNumber, t.TimingType, t.TimingMicroSeconds))),
                              $"{arrivalMode}: audio retains correct original R timing")
                        ' The glyph row "●▬●" is dot-dash-dot, so the visual row must agree with
                        ' the audio.
                        Check(latestText("PROBE") = "R" AndAlso latestGlyphs("PROBE") = "●▬●",
                              $"{arrivalMode}: visual R matches audio [glyphs={latestGlyphs("PROBE")}; text={latestText("PROBE")}]")
                    Next


                    renderer.StopAll()
                    Sequences(chat).Clear()

                    ' Each timing arrives twice, once as a clone under a lowercase callsign, and
                    ' the row must still hold a single R.
                    Dim repeatedCase = Timings("R", 8, True)
                    For Each original In repeatedCase
                        Receive(chat, "REPEAT", {original}.ToList())
                        Receive(chat, "repeat", {original.Clone()}.ToList())
                    Next
                    renderer.CloseRow("REPEAT")

                    Check(latestText("REPEAT") = "R" AndAlso latestGlyphs("REPEAT") = "●▬●",
                          "Repeated packets/callsign case do not add symbols")

                    ' The whole list is resent after CloseRow, and the glyph row must stay as it
                    ' was.
                    Receive(chat, "REPEAT", repeatedCase)
                    Check(latestGlyphs("REPEAT") = "●▬●",
                          "Late packets do not reopen an already rendered row")

                    ' Setting the last sequence to a time 4 seconds in the past makes the sender
                    ' look idle. The following DE at 12 WPM, with no hint, starts again from
                    ' sequence 0 and must still decode.
                    Sequences(chat)("REPEAT") = (repeatedCase.Last().SequenceNumber, DateTime.UtcNow.AddSeconds(-4))
                    Receive(chat, "REPEAT", Timings("DE", 12, False))
                    renderer.CloseRow("REPEAT")
                    Check(latestText("REPEAT") = "DE",
                          "An idle sender may restart sequence numbers and change speed")

                    ' A sequence number of -1 marks a timing as unnumbered, and such timings are
                    ' expected to be decoded in arrival order.
                    Dim legacyCase = Timings("DE", 8, False)
                    For Each legacy In legacyCase
                        legacy.SequenceNumber = -1L
                    Next

                    Receive(chat, "LEGACY", legacyCase)
                    renderer.CloseRow("LEGACY")
                    Check(latestText("LEGACY") = "DE",
                          "Unnumbered legacy timings retain arrival order and adaptive speed")


                    ' The list holds a null entry, a TimingType of 2 and a negative duration. None
                    ' of them may be accepted or create a sequence entry.
                    Dim invalid = New List(Of ClassTiming) From {
                        Nothing,
                        New ClassTiming With {.SequenceNumber = 1000, .TimingType = 2, .TimingMicroSeconds = 50000},
                        New ClassTiming With {.SequenceNumber = 1001, .TimingType = 0, .TimingMicroSeconds = -1}
                    }
                    ' This calls the method through reflection directly, because the Invoke helper
                    ' throws away return values.
                    Dim validInvalid = DirectCast(GetType(FormChat).GetMethod("AcceptSymbolTimings", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(chat, {"INVALID", invalid}), List(Of ClassTiming))
                    Check(validInvalid.Count = 0 AndAlso Not Sequences(chat).ContainsKey("INVALID"),
                          "Invalid edges do not advance receive sequence state")
                Finally
                    ' Both services are stopped even when a check throws, before Using disposes
                    ' the forms.
                    renderer.StopAll()
                    playback.StopAll()
                End Try
            End Using
        Finally
            LicenseManager.CurrentContext = designLicense
        End Try

        report.AppendLine($"{passCount} passed, {failCount} failed.")
        Return report.ToString()
    End Function

    ''' <summary>
    ''' Uses the renderer's own text schedule, so the expected text always matches its Morse table.
    ''' Clones are edited so the schedule's own timings stay untouched.
    ''' </summary>
    Private Function Timings(text As String, wpm As Integer, hinted As Boolean) As List(Of ClassTiming)
        Dim timingList = ClassMorseSymbolRenderer.BuildTextMorseSchedule(text, wpm).Elements.
                      Select(Function(e) e.Timing.Clone()).ToList()
        ' Sequence numbers run 0 to n-1. A hinted dit is 1200000/wpm microseconds, so 20 WPM gives
        ' 60000 and 41 WPM gives 29268.29, which CLng rounds to 29268. An unhinted list gets 0.
        For i = 0 To timingList.Count - 1
            timingList(i).SequenceNumber = i
            timingList(i).DitMicroseconds = If(hinted, CLng(1200000 / wpm), 0)
        Next
        Return timingList
    End Function

    Private Sub Receive(chat As FormChat, sender As String, timings As List(Of ClassTiming))
        ' The first element's sequence number is passed as the batch start, so an empty list
        ' throws here.
        Invoke(chat, "TimingTransport_TimingsReceived", sender, timings, timings(0).SequenceNumber)
    End Sub

    Private Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(target, value)
    End Sub

    ''' <summary>
    ''' Returns the form's live dictionary, which maps a sender to its last sequence and time, so
    ''' Clear and assignments through it change the form's state.
    ''' </summary>
    Private Function Sequences(chat As FormChat) As Dictionary(Of String, (Long, Date))
        Return DirectCast(GetType(FormChat).GetField("_symbolReceiveSequences", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(chat), Dictionary(Of String, (Long, Date)))
    End Function

    ''' <summary>
    ''' Any return value is discarded, and an exception from the target arrives wrapped in a
    ''' TargetInvocationException.
    ''' </summary>
    Private Sub Invoke(target As Object, name As String, ParamArray args() As Object)
        target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args)
    End Sub

End Module

End Namespace
