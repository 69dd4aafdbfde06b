Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Reflection
Imports System.Text

Namespace CW1
    ''' <summary>
    ''' Self-checks for the live results window and its sibling windows. A text is
    ''' keyed and the windows are then asked how they look: the running result, the
    ''' reference text without the colours, free windows with a keep-on-top toggle,
    ''' a run stopped and restarted, and an imported attempt replayed.
    ''' </summary>
    Public Module TestTxLiveResultsWindow

        Private ReadOnly Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

        Public Function RunTests() As String
            Dim passed As Integer
            Dim failed As Integer
            Dim log As New StringBuilder()
            ' The lambda captures passed, failed and log, so the Catch below keeps counting into
            ' the same totals.
            Dim Check As Action(Of Boolean, String) =
                Sub(ok As Boolean, label As String)
                    If ok Then
                        passed += 1
                        log.AppendLine("PASS " & label)
                    Else
                        failed += 1
                        log.AppendLine("FAIL " & label)
                    End If
                End Sub

            ' Keep the designtime-licensed ActiveX controls on the forms out of it.
            Dim savedLicenseContext = LicenseManager.CurrentContext
            LicenseManager.CurrentContext = New DesigntimeLicenseContext()

            ' _values is static, so it needs its own binding flags; Flags covers instance members
            ' only. The saved reference is put back in the Finally, so any settings the windows
            ' write during the run go into the throw-away dictionary below.
            Dim valuesField = GetType(ClassGeneralSettingsStore).GetField("_values", BindingFlags.Static Or BindingFlags.NonPublic)
            Dim savedValues = valuesField.GetValue(Nothing)
            ClassGeneralSettingsStore.SuspendDiskWritesForTests = True
            Try
                ' A fresh dictionary with only these two keys. The letters text yields 3 groups
                ' for the live window; the training text yields the 2 groups that Stop & Clear
                ' must fall back to.
                valuesField.SetValue(Nothing, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                    {"TextLetters", "ABCDE FGHIJ KLMNO"},
                    {"TrainingTextLetters", "ZZZZZ YYYYY"}
                })

                Using decodingForm As New FormDecoding()
                    Using txForm As New FormTX()
                        Using referenceForm As New FormReference()
                            ' Keep the reference window off the screen.
                            referenceForm.StartPosition = FormStartPosition.Manual
                            referenceForm.Location = New Point(-20000, -20000)
                            referenceForm.ShowInTaskbar = False
                            referenceForm.Show()
                            referenceForm.ReferenceText = "ABCDE FGHIJ KLMNO"
                            ' Fields are written directly, so no setter logic or event runs; each
                            ' step that needs a refresh invokes it explicitly below.
                            SetField(txForm, "referenceForm", referenceForm)
                            ' _decodingForm is reached as a property, not a field, so SetField
                            ' would not find it.
                            txForm.GetType().GetProperty("_decodingForm", Flags).SetValue(txForm, decodingForm)
                            ' A prepared watch cycle of letters, the reference set with the attempt.
                            SetField(txForm, "JustShowTrainingText", False)
                            SetField(txForm, "_attemptReferenceText", "ABCDE FGHIJ KLMNO")

                            txForm.ChkShowLiveResults.Checked = True
                            Dim liveResults = CType(GetField(txForm, "_liveResults"), FormTxLiveResults)
                            Check(liveResults IsNot Nothing AndAlso liveResults.Visible,
                                "Show Live Results opens the window")
                            ' Keep the live results window off the screen too.
                            liveResults.Location = New Point(-20000, -20000)
                            Check(liveResults.CurrentResults IsNot Nothing AndAlso liveResults.CurrentResults.Groups.Count = 3 AndAlso liveResults.CurrentResults.Groups.All(Function(group) group.States.All(Function(state) state = TxLiveCharState.Pending)),
                                "before keying the window shows the reference as pending")

                            ' Keying the decoder windows the running result live: the
                            ' wrong X surfaces the error E1, the event log and the
                            ' cursor in the next group.
                            decodingForm.ShowMessageInDecoder("ABCDE FGXIJ")
                            ' The arguments are the whole decoded text so far and the newest
                            ' character. "FGXIJ" has X where the reference has H at index 2 of
                            ' group 1, and the cursor moves on to group 2, "KLMNO".
                            InvokeMember(txForm, "OnDecodedTextReceived", "ABCDE FGXIJ", "J")
                            Dim result = liveResults.CurrentResults
                            Check(result IsNot Nothing AndAlso result.Groups(1).States(2) = TxLiveCharState.Wrong AndAlso result.Groups(1).ErrorLabels.SequenceEqual({"E1"}) AndAlso result.Groups(2).HasCursor,
                                "keying updates the window live: error E1 and the cursor in the next group")
                            Check(liveResults.CurrentResults.Events.Count = 1 AndAlso
                                  liveResults.CurrentResults.Events(0).ToString().Contains("sent X for H"),
                                "the event log lists the error")

                            ' A character without a new event leaves the event list
                            ' untouched.
                            Dim firstEvent = liveResults.LstEvents.Items(0)
                            InvokeMember(txForm, "OnDecodedTextReceived", "ABCDE FGXIJ ", " ")
                            ' Is compares references, so this passes only if the existing list
                            ' item was kept rather than rebuilt.
                            Check(liveResults.LstEvents.Items.Count = 1 AndAlso liveResults.LstEvents.Items(0) Is firstEvent,
                                "a character without a new event leaves the event list untouched")

                            ' The reference window shows the text plainly: the live
                            ' marking, the errors in red, is no longer in it.
                            Dim referenceText = CType(referenceForm.GetType().GetProperty("RichTextBoxReference", Flags).GetValue(referenceForm), RichTextBox)
                            Dim hasRedBackColor As Boolean = False
                            For idx As Integer = 0 To referenceText.TextLength - 1
                                referenceText.Select(idx, 1)
                                ' Colours are compared by ARGB, since Color equality also compares
                                ' the colour name and a named and an unnamed red would differ.
                                If referenceText.SelectionColor.ToArgb() = ClassRemoteControlV2Theme.LedRedOn.ToArgb() Then
                                    hasRedBackColor = True
                                End If
                            Next
                            Check(Not hasRedBackColor,
                                "the reference window shows no error colours any more")

                            ' In competition mode the window stays empty until the
                            ' run is over, as the hidden watch cycle must not be given
                            ' away by an early marking.
                            SetField(txForm, "_competitionMode", True)
                            ' Writing the field runs no handler, so the window is refreshed by
                            ' hand before it is checked.
                            InvokeMember(txForm, "RefreshLiveResults")
                            Check(liveResults.CurrentResults Is Nothing AndAlso liveResults.WaitingMessage.Length > 0,
                                "competition mode shows nothing live")
                            InvokeMember(txForm, "OnDecodedTextReceived", "ABCDE FGXIJ K", "K")
                            Check(liveResults.CurrentResults Is Nothing,
                                "competition mode keeps waiting while keying")

                            ' The run is over: FinishBasicRun parks the attempt, the
                            ' assessment reveals the result.
                            Dim finishedAttemptType = txForm.GetType().GetNestedType("TxFinishedAttempt", Flags)
                            ' The nested type is private and can only be built through reflection;
                            ' its fields are public, which is why GetField needs no flags.
                            Dim finishedAttempt = Activator.CreateInstance(finishedAttemptType)
                            finishedAttemptType.GetField("Reference").SetValue(finishedAttempt, "ABCDE FGHIJ KLMNO")
                            finishedAttemptType.GetField("Decoded").SetValue(finishedAttempt, "ABCDE FGXIJ K")
                            finishedAttemptType.GetField("Category").SetValue(finishedAttempt, "Letters")
                            ' 60 seconds matches the duration passed to Assess below.
                            finishedAttemptType.GetField("DurationSeconds").SetValue(finishedAttempt, 60)
                            SetField(txForm, "_finishedAttempt", finishedAttempt)
                            SetField(txForm, "TimeHasPassed", True)
                            InvokeMember(txForm, "ShowAssessment", ClassTxScoring.Assess("ABCDE FGHIJ KLMNO", "ABCDE FGXIJ K", TxRuleset.GermanDtm, 60, Nothing))
                            Check(liveResults.CurrentResults IsNot Nothing AndAlso liveResults.CurrentResults.IsFinal AndAlso liveResults.WaitingMessage.Length = 0 AndAlso
                                  liveResults.CurrentResults.Groups(1).States(2) = TxLiveCharState.Wrong,
                                "competition mode shows the result after the run")
                            ' Competition mode is switched off again so the remaining steps see
                            ' live results.
                            SetField(txForm, "_competitionMode", False)

                            ' Text training is left again: Stop & Clear resets the
                            ' window to the pending training text.
                            InvokeMember(txForm, "ButtonStop_Click", Nothing, EventArgs.Empty)
                            Check(Not CBool(GetField(txForm, "TimeHasPassed")) AndAlso
                                  liveResults.CurrentResults IsNot Nothing AndAlso
                                  liveResults.CurrentResults.Groups.Count = 2 AndAlso
                                  liveResults.CurrentResults.Groups(0).Reference = "ZZZZZ" AndAlso
                                  liveResults.CurrentResults.Events.Count = 0,
                                "Stop & Clear resets the window to the pending training text")
                            ' A second Stop & Clear without a timed run (an accidental
                            ' click on the warm-up text) clears but does not score:
                            ' TimeHasPassed stays false, so no penalty for an attempt
                            ' that never started.
                            InvokeMember(txForm, "ButtonStop_Click", Nothing, EventArgs.Empty)
                            Check(Not CBool(GetField(txForm, "TimeHasPassed")),
                                "Stop & Clear without a timed run clears instead of scoring the warm-up")

                            ' A long result is shown in the window; normal size, the
                            ' sent piece lines on their own line and the window grows
                            ' down only, every row at least one line tall.
                            Dim longResult As New TxLiveResults() With {.IsFinal = True}
                            For number As Integer = 1 To 6
                                Dim group As New TxLiveGroup() With {.Number = number, .Reference = "B8=LQ"}
                                group.States.AddRange(Enumerable.Repeat(TxLiveCharState.Correct, 5))
                                group.Sent.Add(New TxLiveSentPiece() With {.Text = "B8=LQ", .Kind = TxLiveSentKind.Correct})
                                longResult.Groups.Add(group)
                            Next
                            liveResults.ShowResults(longResult)
                            ' This one-line height is the baseline that the grown grid must
                            ' exceed.
                            Dim oneLineHeight As Integer = liveResults.LiveGrid.AutoScrollMinSize.Height
                            ' Two entries of 1 mean the six groups fall into two rows at the
                            ' window's current width, each row a single line.
                            Check(liveResults.LiveGrid.RowLineCounts().SequenceEqual({1, 1}),
                                "one sent line per row without repeats")
                            ' A corrected and repeated word wraps across the lines and
                            ' grows the window down instead of a horizontal scroll bar.
                            Dim repeatedGroup = longResult.Groups(1)
                            ' Group 1 lies in the first row, so only row 0 may grow; the withdrawn
                            ' pieces are put before the correct one, in sent order.
                            repeatedGroup.Corrections = 2
                            repeatedGroup.Sent.InsertRange(0, {New TxLiveSentPiece() With {.Text = "5 S 4 M * S B8=R B", .Kind = TxLiveSentKind.Withdrawn}, New TxLiveSentPiece() With {.Text = "B8=R B", .Kind = TxLiveSentKind.Withdrawn}})
                            ' The same result object is shown again after it is changed, so the
                            ' grid must lay it out anew.
                            liveResults.ShowResults(longResult)
                            Dim repeatLineHeights As List(Of Integer) = liveResults.LiveGrid.RowLineCounts()
                            Check(repeatLineHeights.Count = 2 AndAlso repeatLineHeights(0) >= 2 AndAlso repeatLineHeights(1) = 1 AndAlso liveResults.LiveGrid.AutoScrollMinSize.Height > oneLineHeight,
                                "two repeats in one group wrap the sent text and grow only that row")

                            ' Live Results is a free window: no parent, no menu item,
                            ' and it can be pinned on top with its own toggle. The
                            ' reference window has the same toggle, remembered under
                            ' its own setting.
                            Check(liveResults.Owner Is Nothing AndAlso Not liveResults.TopMost,
                                "Live Results is a free window, not kept on top by default")
                            liveResults.ToggleKeepOnTop()
                            Dim liveOnTop As Boolean = liveResults.TopMost
                            ' Toggled twice so the window ends up as it was found.
                            liveResults.ToggleKeepOnTop()
                            Check(liveOnTop AndAlso Not liveResults.TopMost,
                                "the title-bar toggle keeps Live Results on top and back")
                            Dim referenceOnTopBefore As Boolean = referenceForm.TopMost
                            referenceForm.ToggleKeepOnTop()
                            ' The toggle must change both the window and the stored setting.
                            Dim referenceOnTopAfter As Boolean = referenceForm.TopMost AndAlso ClassGeneralSettingsStore.TxReferenceOnTop
                            referenceForm.ToggleKeepOnTop()
                            Check(Not referenceOnTopBefore AndAlso referenceOnTopAfter AndAlso
                                  Not referenceForm.TopMost AndAlso Not ClassGeneralSettingsStore.TxReferenceOnTop,
                                "the reference window has the same keep-on-top toggle, remembered")
                            ' The metrics window has the same keep-on-top toggle.
                            Using metricsForm As New FormMetrics()
                                Dim metricsOnTopBefore As Boolean = metricsForm.TopMost
                                metricsForm.ToggleKeepOnTop()
                                Dim metricsOnTopAfter As Boolean = metricsForm.TopMost AndAlso ClassGeneralSettingsStore.MetricsOnTop
                                metricsForm.ToggleKeepOnTop()
                                Check(Not metricsOnTopBefore AndAlso metricsOnTopAfter AndAlso
                                      Not metricsForm.TopMost AndAlso Not ClassGeneralSettingsStore.MetricsOnTop,
                                    "the metrics window has the same keep-on-top toggle, remembered")
                            End Using

                            ' A free window stays resizable: Live Results can be made
                            ' wider, not only maximised.
                            Dim widthBefore As Integer = liveResults.Width
                            liveResults.Width = widthBefore + 200
                            ' A MaximumSize width of 0 means no width limit.
                            Check(liveResults.Width = widthBefore + 200 AndAlso liveResults.MaximumSize.Width = 0,
                                "Live Results can be made wider")

                            ' A saved timed attempt comes back into the two windows:
                            ' the letter groups in the live results window with the
                            ' event times of its timing, and the decoder window with
                            ' its timing and decoded text.
                            Dim attemptPath As String = IO.Path.Combine(IO.Path.GetTempPath(),
                                                                        $"OpenShackImportTest_{Guid.NewGuid():N}.txt")
                            Try
                                Dim savedDecoded As String = "ABCDE FGXIJ KLM"
                                Dim savedTimings As List(Of ClassTiming) = StampedTimings(savedDecoded)
                                Dim savedAssessment As TxAssessment =
                                    ClassTxScoring.Assess("ABCDE FGHIJ KLMNO", savedDecoded,
                                                          TxRuleset.IaruHst, 60, savedTimings)
                                IO.File.WriteAllText(attemptPath,
                                    ClassResultExporter.BuildTxResultText(
                                        New Date(2026, 10, 10, 17, 30, 0), "RENREDEX", "2",
                                        "Letters", "ABCDE FGHIJ KLMNO", savedDecoded,
                                        savedAssessment.Comparison, 0.0, 60.0, savedTimings,
                                        False, savedAssessment, "saved note", Nothing,
                                        Nothing),
                                    Text.Encoding.UTF8)
                                ' The exact saved text is kept to prove later that re-assessment
                                ' leaves the file unchanged.
                                Dim savedFileContent As String = IO.File.ReadAllText(attemptPath)
                                txForm.ImportAttempt(attemptPath)
                                Dim importedAssessment = CType(GetField(txForm, "_shownAssessment"), TxAssessment)
                                ' The imported attempt is shown as a finished run: the
                                ' assessment carries the ruleset it was saved in, the
                                ' score, the analysis button and the decoded text.
                                Check(CBool(GetField(txForm, "TimeHasPassed")) AndAlso
                                      importedAssessment IsNot Nothing AndAlso
                                      importedAssessment.Ruleset = TxRuleset.IaruHst AndAlso
                                      importedAssessment.ScoredErrors = 1 AndAlso
                                      importedAssessment.CreditedMarks = 13 AndAlso
                                      txForm.BtnResultAnalysis.Enabled AndAlso
                                      CStr(GetField(txForm, "LastDecodedText")) = savedDecoded,
                                    $"an imported attempt is shown as finished, assessed under its saved rules (credited {importedAssessment?.CreditedMarks})")
                                ' Its timing reaches the decoder window too: its
                                ' decoded text, its timing table and its metrics.
                                Check(decodingForm.GetLocalTimingSnapshot().Count = savedTimings.Count AndAlso
                                      decodingForm.CurrentDecodedText = savedDecoded,
                                    "the decoder window gets the attempt's timing (Timings Table, Graph, metrics) and decoded text")
                                Check(liveResults.CurrentResults IsNot Nothing AndAlso
                                      liveResults.CurrentResults.IsFinal AndAlso
                                      liveResults.CurrentResults.Events.Any(
                                          Function(line) line.Time.HasValue AndAlso line.ToString().Contains("sent X for H")),
                                    "Live Results shows the imported attempt with event times from its timing")
                                ' The comment rides in the file and comes into the box.
                                Check(txForm.TxtRunComment.Text = "saved note" AndAlso
                                      txForm.TxtHstQualityDetails.Text.StartsWith("HST RESULT"),
                                    "the comment and the measurements of the imported attempt are shown")
                                ' And so do the marks for the letter groups: the X keyed
                                ' for H is the third character of group 2.
                                Dim keyedXIndex As Integer = savedTimings.FindIndex(
                                    Function(item) item.DecodedSign = "X")
                                ' Element 0 is the first element of A, at group 0, character 0.
                                Check(liveResults.CurrentResults.MarkPlaces.Count = 13 AndAlso
                                      liveResults.PlaceOfEntry(keyedXIndex).Equals(New ValueTuple(Of Integer, Integer)(1, 2)) AndAlso
                                      liveResults.PlaceOfEntry(keyedXIndex - 1).Equals(New ValueTuple(Of Integer, Integer)(1, 2)) AndAlso
                                      liveResults.PlaceOfEntry(0).Equals(New ValueTuple(Of Integer, Integer)(0, 0)),
                                    "the replay follows the keying: the X keyed for H is the third character of group 2")

                                ' The replay position is traced in the grid: the cursor
                                ' on the character replayed, the group found under the
                                ' mouse cursor. A character keyed unreadable replays
                                ' with the next character, it carries no marks itself.
                                liveResults.LiveGrid.PlaybackCursor = New ValueTuple(Of Integer, Integer)(1, 2)
                                Check(liveResults.LiveGrid.PlaybackCursor.Equals(New ValueTuple(Of Integer, Integer)(1, 2)) AndAlso
                                      liveResults.LiveGrid.GroupIndexAt(New Point(20, 20)) = 0 AndAlso
                                      liveResults.LiveGrid.GroupIndexAt(New Point(5, 5)) = -1,
                                    "the grid shows the replay position and finds the group under the mouse")
                                ' (-1, -1) clears the replay cursor again.
                                liveResults.LiveGrid.PlaybackCursor = New ValueTuple(Of Integer, Integer)(-1, -1)
                                Dim unreadableTiming As List(Of ClassTiming) = StampedTimings("AB")
                                Dim unreadableIndex As Integer = unreadableTiming.FindIndex(
                                    Function(item) item.DecodedSign = "A")
                                ' Relabelling A's closing element as "#" makes A unreadable. With
                                ' only "B" expected, all 12 elements (4 for A, 8 for B) must be
                                ' credited to entry 0, the B.
                                unreadableTiming(unreadableIndex).DecodedSign = "#"
                                Dim unreadableMarks = FormTxLiveResults.EntryMarks(unreadableTiming, {"B"}.ToList())
                                Check(unreadableMarks IsNot Nothing AndAlso
                                      unreadableMarks.All(Function(mark) mark = 0),
                                    "an unreadable character's elements replay with the next character")

                                ' After Stop, Resume continues with the character that
                                ' was being heard when Stop was pressed; a new range
                                ' set from outside starts over instead.
                                Using player As New FormTxReplayPlayer()
                                    Dim replayTiming As List(Of ClassTiming) = StampedTimings("AB C")
                                    player.SetRange(replayTiming, 0, replayTiming.Count - 1, "Whole attempt")
                                    Dim characterIndex As Integer =
                                        replayTiming.FindIndex(Function(item) item.DecodedSign = "A") + 1
                                    Dim pausedAt As Integer = characterIndex + 2
                                    ' characterIndex is the first element of B (the element after
                                    ' the one carrying A). B starts with a dash, so pausedAt =
                                    ' characterIndex + 2 is its first dot, inside B; the resume
                                    ' point must fall back to characterIndex, not to pausedAt.
                                    player.PauseAt(player.CharacterStart(pausedAt))
                                    Dim resumeStart As Integer = player.ResumeIndex
                                    ' Setting the same range again from outside must drop the
                                    ' remembered point, which the check reads back as ResumeIndex
                                    ' = -1.
                                    player.SetRange(replayTiming, 0, replayTiming.Count - 1, "Whole attempt")
                                    Check(resumeStart = characterIndex AndAlso
                                          player.ResumeIndex = -1 AndAlso
                                          player.Covers(characterIndex) AndAlso Not player.Covers(replayTiming.Count),
                                        "Stop remembers the start of the character being heard; a new range starts over")
                                End Using

                                ' Switching the rules of an imported attempt re-assesses
                                ' it live, as for an own result, but the file stays as it
                                ' was saved: it is not rewritten.
                                SetField(txForm, "_ruleset", TxRuleset.GermanDtm)
                                ' The ruleset is written as a field, so re-assessment is started
                                ' directly.
                                InvokeMember(txForm, "ReassessFinishedAttempt")
                                importedAssessment = CType(GetField(txForm, "_shownAssessment"), TxAssessment)
                                Check(importedAssessment.Ruleset = TxRuleset.GermanDtm AndAlso
                                      IO.File.ReadAllText(attemptPath) = savedFileContent AndAlso
                                      txForm.LblScore.Text.Contains("imported, file unchanged"),
                                    "a rules switch re-assesses the imported attempt and leaves its file unchanged")
                                ' IaruHst is restored, the ruleset the attempt was saved under.
                                SetField(txForm, "_ruleset", TxRuleset.IaruHst)
                                InvokeMember(txForm, "ButtonStop_Click", Nothing, EventArgs.Empty)
                                Check(Not CBool(GetField(txForm, "TimeHasPassed")) AndAlso
                                      decodingForm.GetLocalTimingSnapshot().Count = 0,
                                    "Stop & Clear leaves the imported attempt")
                            Finally
                                ' The temp file is deleted even when a check or an import step
                                ' throws.
                                If IO.File.Exists(attemptPath) Then
                                    IO.File.Delete(attemptPath)
                                End If
                            End Try

                            ' Closing the window goes back to Show Live Results: the
                            ' next display is open again.
                            liveResults.Close()
                            Check(Not txForm.ChkShowLiveResults.Checked AndAlso GetField(txForm, "_liveResults") Is Nothing,
                                "closing the window unticks Show Live Results")
                            ' The decoder link is cleared before the Using blocks dispose txForm,
                            ' which happens before decodingForm.
                            txForm.GetType().GetProperty("_decodingForm", Flags).SetValue(txForm, Nothing)
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ' An exception counts as one failure; the checks after it do not run and are not
                ' counted.
                failed += 1
                log.AppendLine("FAIL unexpected " & ex.ToString())
            Finally
                ' Restored in the reverse order of setup, whether the run passed or threw.
                valuesField.SetValue(Nothing, savedValues)
                ClassGeneralSettingsStore.SuspendDiskWritesForTests = False
                LicenseManager.CurrentContext = savedLicenseContext
            End Try

            ' The first line carries the totals, followed by one PASS or FAIL line per check.
            Return $"{passed} passed, {failed} failed." & Environment.NewLine & log.ToString()
        End Function

        ''' <summary>
        ''' The timings of a keyed text, each element stamped with the elapsed time
        ''' at its end.
        ''' </summary>
        Private Function StampedTimings(text As String) As List(Of ClassTiming)
            Dim timings As New List(Of ClassTiming)()
            Dim elapsed As TimeSpan = TimeSpan.Zero
            Dim add = Sub(element As ClassTiming)
                          ' TicksPerMicrosecond is 10, so 20000 µs adds 200000 ticks, 20 ms;
                          ' TimeStamp holds the elapsed time at the end of the element, not its
                          ' start.
                          elapsed += TimeSpan.FromTicks(element.TimingMicroSeconds * (TimeSpan.TicksPerMillisecond \ 1000))
                          element.TimeStamp = elapsed
                          element.Checked = True
                          timings.Add(element)
                      End Sub
            For i As Integer = 0 To text.Length - 1
                ' Spaces are skipped here and only read back through isWordEnd below, so a leading
                ' space or a double space produces no timing.
                If text(i) = " "c Then Continue For
                Dim morsePattern As String = ClassCwMorseCode.PatternForChar(text(i).ToString())
                For j As Integer = 0 To morsePattern.Length - 1
                    If j > 0 Then
                        ' A 20 ms gap between elements of one character; the first element of a
                        ' character gets none, as the previous character's closing element already
                        ' holds the gap.
                        add(New ClassTiming With {.TimingType = 1, .PauseType = 1, .TimingMicroSeconds = 20000})
                    End If
                    Dim isDot As Boolean = morsePattern(j) = "."c
                    ' Dot 20 ms, dash 60 ms: the 1:3 ratio of standard Morse timing at one fixed
                    ' speed.
                    add(New ClassTiming With {.TimingType = 0, .DotDash = If(isDot, 1, 2), .TimingMicroSeconds = If(isDot, 20000, 60000)})
                Next
                ' A space makes no element of its own; it only lengthens the preceding character's
                ' closing gap to 140 ms instead of 60 ms (7 and 3 dot lengths). The last character
                ' of the text always gets the short gap.
                Dim isWordEnd As Boolean = i + 1 < text.Length AndAlso text(i + 1) = " "c
                add(New ClassTiming With {.TimingType = 1, .PauseType = If(isWordEnd, 3, 2), .TimingMicroSeconds = If(isWordEnd, 140000, 60000), .DecodedSign = text(i).ToString()})
            Next
            Return timings
        End Function

        ''' <summary>
        ''' GetField returns Nothing for an unknown name, and the resulting exception ends the run
        ''' as one failure. Private members of base types are not found with these flags.
        ''' </summary>
        Private Sub SetField(target As Object, name As String, value As Object)
            target.GetType().GetField(name, Flags).SetValue(target, value)
        End Sub

        Private Function GetField(target As Object, name As String) As Object
            Return target.GetType().GetField(name, Flags).GetValue(target)
        End Function

        Private Sub InvokeMember(target As Object, name As String, ParamArray args() As Object)
            ' GetMethod by name alone throws if the method is overloaded; args is the argument
            ' array as given, empty when none are passed.
            target.GetType().GetMethod(name, Flags).Invoke(target, args)
        End Sub

    End Module
End Namespace
