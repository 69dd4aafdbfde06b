' Scores a keyed Morse attempt against a reference text under either the IARU HST or the German
' DTM ruleset, and renders the result as panel text. Assess is the core: it aligns reference and
' decoded text through TextComparer, passing the dit counts that ErrorSignalDits finds before each
' ERR keyer signal. It counts keyed marks and then either computes the DTM score directly or walks
' the alignment to credit HST marks until a fourth error. It then hands the considered part of the
' alignment to ClassTxSpacing and ClassTxQuality. MeasurementDetails and its helpers format a
' finished TxAssessment, using HstMarksPerMinute to turn measured dot timing into an HST speed.
' Every member is Shared and keeps no state between calls.
Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' Holds only Shared members. Callers pass a TxRuleset, and any ruleset other than IaruHst is
''' scored and captioned as DTM.
''' </summary>
Public NotInheritable Class ClassTxScoring
    ''' <summary>
    ''' The private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Caption(ruleset As TxRuleset) As String
        If ruleset = TxRuleset.IaruHst Then Return "TX: IARU HST rules"
        Return "TX: German DTM rules"
    End Function

    ''' <summary>
    ''' HST attempts always last 60 s. DTM uses the configured length, with 0 or negative falling
    ''' back to 60, so later divisions by this value never see zero.
    ''' </summary>
    Public Shared Function DurationSeconds(ruleset As TxRuleset, dtmDuration As Integer) As Integer
        If ruleset = TxRuleset.IaruHst Then Return 60
        Return If(dtmDuration <= 0, 60, dtmDuration)
    End Function

    ''' <summary>
    ''' A null category is treated as empty, and any name other than the three known ones (after
    ''' trimming, case-insensitive) yields Nothing, which disables HST speed figures downstream.
    ''' </summary>
    Public Shared Function HstCharacterSet(category As String) As String
        Select Case (If(category, "")).Trim().ToUpperInvariant()
            Case "LETTERS"
                Return "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
            Case "FIGURES"
                Return "0123456789"
            Case "MIXED"
                Return "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789.,?/="
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Gives the mean length of one mark of the category in dot units, or Nothing for an unknown
    ''' category.
    ''' </summary>
    Public Shared Function HstUnitsPerMark(category As String) As Double?
        Dim characterSet = HstCharacterSet(category)
        If characterSet Is Nothing Then Return Nothing
        Dim averageElementsPerCharacter As Integer = 0
        For Each character In characterSet
            Dim pattern = ClassCwMorseCode.PatternForChar(character.ToString())
            ' Each dash weighs 3 units and every other pattern element 1, plus one unit for each
            ' of the Length-1 gaps inside the character. Despite its name, the variable
            ' accumulates the total over the whole set.
            averageElementsPerCharacter += pattern.Sum(Function(element) If(element = "-"c, 3, 1)) + pattern.Length - 1
        Next
        ' VB's / divides as Double, giving the mean per character. Adding 3 accounts for the
        ' character gap, and 4 * 0.2 adds 0.8 units per mark. For example, a mean of 14 units
        ' gives 14 + 3 + 0.8 = 17.8.
        Return averageElementsPerCharacter / characterSet.Length + 3 + 4 * 0.2
    End Function

    Public Shared Function HstMarksPerMinute(category As String, dotUs As Double, elementGapUs As Double) As Double?
        Dim unitsPerMark = HstUnitsPerMark(category)
        If Not unitsPerMark.HasValue OrElse dotUs <= 0 Then Return Nothing
        ' When an element gap was measured, one unit is taken as the average of dot and gap
        ' length; otherwise the dot length alone is used.
        Dim elementUs = If(elementGapUs > 0, (dotUs + elementGapUs) / 2.0, dotUs)
        ' Divides one minute in microseconds by the microseconds per mark. For example, 17.8 units
        ' at 60 000 µs gives 60 000 000 / 1 068 000 ≈ 56.2 marks per minute.
        Return 60000000.0 / (unitsPerMark.Value * elementUs)
    End Function

    ''' <summary>
    ''' The retry start. HST uses the live correction position when there is one.
    ''' </summary>
    Public Shared Function LiveReferencePosition(reference As String, decoded As String,
                                                 ruleset As TxRuleset,
                                                 dtmDuration As Integer) As Integer
        If ruleset = TxRuleset.IaruHst Then
            Dim hstPosition = New TextComparer().HstLiveCorrectionPosition(reference, decoded)
            If hstPosition.HasValue Then Return hstPosition.Value
        End If
        ' The fallback runs a full Assess without timings, so no ERR dit counts reach the
        ' comparer. Under DTM this is LastCorrectPosition.
        Return Assess(reference, decoded, ruleset, dtmDuration).LastValidReferencePosition
    End Function

    ''' <summary>
    ''' Returns one past the highest reference index that is paired with a sent character, or 0 when
    ''' no step pairs both.
    ''' </summary>
    Private Shared Function LastSentPosition(comparison As CompareResult) As Integer
        Return comparison.Alignment.
            Where(Function(stepItem) stepItem.ReferenceIndex >= 0 AndAlso stepItem.SentIndex >= 0).
            Select(Function(stepItem) stepItem.ReferenceIndex + 1).
            DefaultIfEmpty(0).Max()
    End Function

    ''' <summary>
    ''' The number of dits keyed leading into each ERR keyer signal, or Nothing
    ''' when these don't match the <c>&lt;ERR&gt;</c> marks in the decoded text.
    ''' </summary>
    Public Shared Function ErrorSignalDits(decoded As String, timings As List(Of ClassTiming)) As List(Of Integer)
        ' Nothing tells the comparer that no ERR dit counts are known, both when there is no
        ' timing data and when the decoded text has no <ERR>.
        If timings Is Nothing OrElse String.IsNullOrEmpty(decoded) Then Return Nothing
        Dim errorCount = Regex.Matches(decoded, "<ERR>", RegexOptions.IgnoreCase).Count
        If errorCount = 0 Then Return Nothing

        Dim result As New List(Of Integer)
        For signalIndex = 0 To timings.Count - 1
            Dim timing = timings(signalIndex)
            ' Only entries with TimingType 1 whose decoded sign contains <ERR> (case-insensitive)
            ' produce a count.
            If timing Is Nothing OrElse timing.TimingType <> 1 OrElse String.IsNullOrEmpty(timing.DecodedSign) OrElse timing.DecodedSign.IndexOf("<ERR>", StringComparison.OrdinalIgnoreCase) < 0 Then Continue For

            Dim dits As Integer = 0
            ' Walks backwards from the ERR entry. It counts TimingType 0 entries with DotDash 1,
            ' skips null entries and other entries that have PauseType below 2 and no decoded
            ' sign, and stops at the first other entry.
            For previousIndex = signalIndex - 1 To 0 Step -1
                Dim previous = timings(previousIndex)
                If previous Is Nothing Then Continue For
                If previous.TimingType = 0 Then
                    If previous.DotDash = 1 Then dits += 1
                ElseIf previous.PauseType >= 2 OrElse Not String.IsNullOrEmpty(previous.DecodedSign) Then
                    Exit For
                End If
            Next
            result.Add(dits)
        Next
        ' The list is used only when there is exactly one count per <ERR> in the text, so counts
        ' are never paired with the wrong mark.
        Return If(result.Count = errorCount, result, Nothing)
    End Function

    Public Shared Function Assess(reference As String, decoded As String,
                                  ruleset As TxRuleset, dtmDuration As Integer,
                                  Optional timings As List(Of ClassTiming) = Nothing) As TxAssessment
        ' The final flag switches the comparer to HST handling exactly when the ruleset is
        ' IaruHst.
        Dim comparison = New TextComparer().Compare(reference, decoded, ruleset = TxRuleset.IaruHst, ErrorSignalDits(decoded, timings))
        ' KeyedMarks counts each <...> token or single non-whitespace character except <ERR>. For
        ' example, "AB <ERR> C" gives A, B and C, which is 3.
        Dim assessment As New TxAssessment With {
            .Ruleset = ruleset,
            .Comparison = comparison,
            .DurationSeconds = DurationSeconds(ruleset, dtmDuration),
            .LastSentReferencePosition = LastSentPosition(comparison),
            .KeyedMarks = Regex.Matches(If(decoded, ""), "<[^>]+>|\S").
                              Cast(Of Match).Count(Function(mark) Not mark.Value.Equals("<ERR>", StringComparison.OrdinalIgnoreCase))
        }

        If ruleset = TxRuleset.Dtm Then
            ' The stored DTM score is floored at 0 but not rounded. AppendDtmCalculation rounds it
            ' for display.
            assessment.DtmScore = Math.Max(0, DtmScoreBeforeFloor(assessment))
            assessment.ReferencePosition = comparison.LastCorrectPosition
            assessment.LastValidReferencePosition = comparison.LastCorrectPosition
            assessment.Spaces = ClassTxSpacing.Measure(reference, comparison.ComparedText, comparison.Alignment)
            ' Timing quality is measured only for the source positions of the first
            ' SentNonSpaceCount compared characters.
            assessment.Timings = ClassTxQuality.Measure(decoded, comparison.ComparedSourcePositions.Take(comparison.SentNonSpaceCount), timings)
            Return assessment
        End If

        ' comparedSent ends as one past the last sent index reached by a credited or J step. It
        ' limits the timing measurement to what was scored.
        Dim comparedSent = 0
        Dim creditedAlignment As New List(Of TxAlignmentStep)()
        For i = 0 To comparison.Alignment.Count - 1
            Dim stepItem = comparison.Alignment(i)
            ' J steps are kept and advance comparedSent, but they add no error, no credited mark
            ' and no reference position.
            If stepItem.Operation = "J"c Then
                creditedAlignment.Add(stepItem)
                If stepItem.SentIndex >= 0 Then comparedSent = stepItem.SentIndex + 1
                Continue For
            End If

            ' M and F steps never count as errors. Every other operation counts as one.
            Dim malformed = (stepItem.Operation = "M"c OrElse stepItem.Operation = "F"c)
            If Not malformed Then
                ' A fourth error stops the walk at that step, which is neither counted nor
                ' credited. For example, with errors at steps 2, 5, 7 and 9, the cutoff is at step
                ' 9 and later steps are ignored.
                If assessment.ScoredErrors = 3 Then
                    assessment.FourthErrorCutoff = True
                    assessment.CutoffStepIndex = i
                    Exit For
                End If
                assessment.ScoredErrors += 1
            End If
            creditedAlignment.Add(stepItem)
            ' ReferencePosition ends one past the last credited reference index, including error
            ' steps.
            If stepItem.ReferenceIndex >= 0 Then assessment.ReferencePosition = stepItem.ReferenceIndex + 1
            ' LastValidReferencePosition moves only on M or F steps, so it stays behind any
            ' trailing error.
            If malformed AndAlso stepItem.ReferenceIndex >= 0 Then assessment.LastValidReferencePosition = stepItem.ReferenceIndex + 1
            If stepItem.SentIndex >= 0 Then
                assessment.CreditedMarks += 1
                comparedSent = stepItem.SentIndex + 1
            End If
        Next

        ' Under HST, spacing is measured only on steps credited before the cutoff.
        assessment.Spaces = ClassTxSpacing.Measure(reference, comparison.ComparedText, creditedAlignment)
        assessment.Timings = ClassTxQuality.Measure(decoded, comparison.ComparedSourcePositions.Take(comparedSent), timings)
        Return assessment
    End Function

    Public Shared Function MeasurementCaption(assessment As TxAssessment) As String
        Dim spaces = assessment.Spaces
        Return $"Spaces: expected {spaces.Expected} | detected {spaces.Detected} | extra {spaces.Extra.Count} | missing {spaces.Missing.Count}"
    End Function

    ''' <summary>
    ''' The unclamped DTM score, so rounding and the zero floor can be
    ''' explained without guessing.
    ''' </summary>
    Private Shared Function DtmScoreBeforeFloor(assessment As TxAssessment) As Double
        ' Computes position points minus 5 per error minus the absolute difference of FirstLength
        ' and SecondLength. For example, 60/120 × 150 = 75, minus 2 × 5, minus |20 − 18| gives 63.
        Dim comparison = assessment.Comparison
        Return 60.0 / assessment.DurationSeconds * comparison.LastCorrectPosition -
               comparison.Errors * 5 - Math.Abs(comparison.FirstLength - comparison.SecondLength)
    End Function

    ''' <summary>
    ''' The measurement panel content: the complete calculation of HST credit
    ''' or the DTM score, and a compact keying summary; a placeholder when no
    ''' attempt has been made yet.
    ''' </summary>
    Public Shared Function MeasurementDetails(assessment As TxAssessment, Optional category As String = Nothing) As String
        ' A null assessment means no attempt has been made, so placeholder text is returned
        ' instead of a calculation.
        If assessment Is Nothing Then
            Return "TX MEASUREMENTS" & Environment.NewLine &
                   Environment.NewLine &
                   "Complete an attempt to see how its result was calculated and how it was keyed."
        End If

        Dim result As New Text.StringBuilder
        If assessment.Ruleset = TxRuleset.IaruHst Then
            AppendHstCalculation(result, assessment)
        Else
            AppendDtmCalculation(result, assessment)
        End If
        result.AppendLine()
        AppendKeyingSummary(result, assessment, category)
        ' TrimEnd removes the newline left by the last AppendLine.
        Return result.ToString().TrimEnd()
    End Function

    Private Shared Function CalculationLine(label As String, value As String, Optional note As String = "") As String
        ' Pads the label to 20 characters left-aligned and the value to 6 right-aligned, so values
        ' line up in a column. The note is appended only when non-empty.
        Return $"  {label,-20}{value,6}" & If(String.IsNullOrEmpty(note), "", "   " & note)
    End Function

    Private Shared Function Count(value As Integer) As String
        Return value.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Points(value As Double) As String
        ' Rounds to one decimal in the invariant culture and drops a zero decimal, so 12.0 shows
        ' as "12" and 12.34 as "12.3".
        Return Math.Round(value, 1).ToString("0.#", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub AppendHstCalculation(text As Text.StringBuilder, assessment As TxAssessment)
        Dim comparison = assessment.Comparison
        Dim replay = comparison.IncompleteReplay
        ' Correct marks are the sent non-space characters minus the comparer's malformed count.
        Dim correct = comparison.SentNonSpaceCount - comparison.Malformed
        ' Unfinished replay marks are replayed marks not in finished groups and not correct in the
        ' unfinished group, floored at 0, and 0 without a replay.
        Dim unfinished = If(replay Is Nothing, 0,
            Math.Max(0, replay.ReplayedMarks - replay.CompletedReplayMarks - replay.CorrectUnfinishedMarks))
        ' Withdrawn is whatever remains of the keyed marks. For example, 50 keyed, 45 sent and 2
        ' malformed give 43 correct, and with no replay 50 − 43 − 2 − 0 = 5 withdrawn.
        Dim withdrawn = Math.Max(0, assessment.KeyedMarks - correct - comparison.Malformed - unfinished)
        ' The difference between correct and credited marks is shown on the "after 4th error"
        ' line.
        Dim retained = correct - assessment.CreditedMarks
        Dim errorLabel = If(assessment.ScoredErrors = 1, "error", "errors")

        text.AppendLine($"HST RESULT   {assessment.CreditedMarks} marks credited, {assessment.ScoredErrors} {errorLabel}")

        text.AppendLine(CalculationLine("Keyed", assessment.KeyedMarks.ToString(Globalization.CultureInfo.InvariantCulture), "marks decoded, corrections included"))
        ' The withdrawn line appears when corrections were made or marks are left over.
        If comparison.Corrections > 0 OrElse withdrawn > 0 Then
            text.AppendLine(CalculationLine("- withdrawn", Count(withdrawn),
                $"in {comparison.Corrections} correction{If(comparison.Corrections = 1, "", "s")}"))
        End If
        If comparison.Malformed > 0 Then
            text.AppendLine(CalculationLine("- split characters", Count(comparison.Malformed),
                "keyed with a pause inside: each counts once, as correct"))
        End If
        If unfinished > 0 Then
            text.AppendLine(CalculationLine("- unfinished replay", Count(unfinished),
                "not correct, not credited"))
        End If
        text.AppendLine(CalculationLine("= retained", correct.ToString(Globalization.CultureInfo.InvariantCulture), ""))
        text.AppendLine(CalculationLine("- after 4th error", Count(retained),
            If(assessment.FourthErrorCutoff, "the 4th error ended the credit", "")))
        text.AppendLine(CalculationLine("= credited", assessment.CreditedMarks.ToString(Globalization.CultureInfo.InvariantCulture),
            $"position {assessment.ReferencePosition} of {comparison.ReferenceNonSpaceCount}"))
        text.AppendLine(CalculationLine("Errors", assessment.ScoredErrors.ToString(Globalization.CultureInfo.InvariantCulture),
            If(assessment.FourthErrorCutoff, "of 3 permitted; the 4th ended the credit", "of 3 permitted (a 4th ends the credit)")))
        If replay IsNot Nothing Then
            text.AppendLine($"  Restart: {replay.ReplayedMarks} of {replay.RequiredReplayMarks} replay characters sent, " &
                $"{replay.CompletedReplayMarks} in finished groups, {replay.CorrectUnfinishedMarks} correct in the unfinished group.")
        End If
    End Sub

    Private Shared Sub AppendDtmCalculation(text As Text.StringBuilder, assessment As TxAssessment)
        Dim comparison = assessment.Comparison
        Dim position = 60.0 / assessment.DurationSeconds * comparison.LastCorrectPosition
        Dim unrounded = DtmScoreBeforeFloor(assessment)
        ' Math.Round uses banker's rounding by default, so a score exactly halfway between
        ' integers goes to the even one.
        Dim score = Math.Round(Math.Max(0, unrounded), 0)
        Dim notes As New List(Of String)
        ' A rounding note appears only for a positive non-integer score, and a floor note only for
        ' a negative one. An exact 0 gets neither.
        If unrounded > 0 AndAlso unrounded <> Math.Round(unrounded, 0) Then
            notes.Add($"{Points(unrounded)} rounded")
        End If
        If unrounded < 0 Then
            notes.Add($"floored at 0 (formula gives {Points(unrounded)})")
        End If

        text.AppendLine($"DTM SCORE   {score.ToString(Globalization.CultureInfo.InvariantCulture)}")
        text.AppendLine(CalculationLine("Position", Points(position),
            $"60/{assessment.DurationSeconds} s x {comparison.LastCorrectPosition} (correct up to here)"))
        text.AppendLine(CalculationLine("- errors", Count(comparison.Errors * 5),
            $"{comparison.Errors} x 5"))
        text.AppendLine(CalculationLine("- spacing", Count(Math.Abs(comparison.FirstLength - comparison.SecondLength)),
            $"|{comparison.FirstLength} expected - {comparison.SecondLength} sent| spaces"))
        text.AppendLine(CalculationLine("= score", score.ToString(Globalization.CultureInfo.InvariantCulture),
            String.Join("; ", notes)))
        If comparison.Corrections > 0 Then
            ' Withdrawn marks are keyed marks beyond the sent non-space count, floored at 0.
            ' Corrections cost no DTM points.
            Dim extra = Math.Max(0, assessment.KeyedMarks - comparison.SentNonSpaceCount)
            text.AppendLine(CalculationLine("Corrections", comparison.Corrections.ToString(Globalization.CultureInfo.InvariantCulture),
                $"{extra} marks withdrawn, no deduction"))
        End If
    End Sub

    Private Shared Sub AppendKeyingSummary(text As Text.StringBuilder, assessment As TxAssessment, category As String)
        Dim quality = assessment.Timings
        Dim hst = assessment.Ruleset = TxRuleset.IaruHst
        ' Looks up a timing statistic by name, ignoring entries without samples, and returns
        ' Nothing when none match.
        Dim statistic As Func(Of String, TxTimingStatistics) = Function(name As String) quality.Statistics.FirstOrDefault(Function(item) item.Name = name AndAlso item.SampleCount > 0)

        text.AppendLine("KEYING")
        Dim dots = statistic.Invoke("dots")
        If quality.TimingAvailable AndAlso dots IsNot Nothing AndAlso dots.MeanMicroseconds > 0 Then
            ' 1 200 000 divided by the mean dot length in µs gives words per minute. For example,
            ' 60 000 µs is 20 WPM, shown as 100 CpM at five characters per word.
            Dim wordsPerMinute = 1200000.0 / dots.MeanMicroseconds
            Dim gaps = statistic.Invoke("element gaps")
            ' HST marks per minute appear only under HST with a known category. Otherwise the CpM
            ' figure is shown.
            Dim hstSpeed = If(hst, HstMarksPerMinute(category, dots.MeanMicroseconds, If(gaps Is Nothing, 0, gaps.MeanMicroseconds)), Nothing)
            Dim speed = $"{wordsPerMinute.ToString("F0", Globalization.CultureInfo.InvariantCulture)} WPM · " &
                If(hstSpeed.HasValue,
                    $"{hstSpeed.Value.ToString("F0", Globalization.CultureInfo.InvariantCulture)} HST marks/min",
                    $"{(wordsPerMinute * 5).ToString("F0", Globalization.CultureInfo.InvariantCulture)} CpM")
            text.AppendLine($"  {"Speed",-20}{speed}")

            Dim dash = statistic.Invoke("dashes")
            If dash IsNot Nothing Then
                text.AppendLine($"  {"Dot : dash",-20}1 : {(dash.MeanMicroseconds / dots.MeanMicroseconds).ToString("F2", Globalization.CultureInfo.InvariantCulture)}   (ideal 3)")
            End If

            Dim evenness = {"dots", "dashes", "element gaps"}.Select(statistic).Where(Function(item) item IsNot Nothing).ToList()
            ' Averages the relative deviations of dots, dashes and element gaps, weighted by
            ' sample count. Dots are known to have samples here, so the divisor is never zero.
            Dim groupDeviation = evenness.Sum(Function(item) item.RelativeDeviation * item.SampleCount) / evenness.Sum(Function(item) item.SampleCount)
            Dim parts As New List(Of String) From {$"inside characters ±{Percent(groupDeviation)}"}
            Dim characterGap = statistic.Invoke("character gaps")
            If characterGap IsNot Nothing Then parts.Add($"character gaps ±{Percent(characterGap.RelativeDeviation)}")
            Dim groupGap = statistic.Invoke("group gaps")
            If groupGap IsNot Nothing Then parts.Add($"group gaps ±{Percent(groupGap.RelativeDeviation)}")
            text.AppendLine($"  {"Evenness",-20}{String.Join(" · ", parts)}")
        Else
            text.AppendLine($"  {"Timing",-20}unavailable: {quality.TimingStatus}")
        End If

        Dim spaces = assessment.Spaces
        text.AppendLine($"  {"Spaces",-20}{spaces.Detected} keyed, {spaces.Expected} expected (extra {spaces.Extra.Count}, missing {spaces.Missing.Count})" &
                        If(hst, "; not scored under HST", ""))
    End Sub

    ''' <summary>
    ''' Formats a fraction as a percentage with one decimal, so 0.052 becomes "5.2%".
    ''' </summary>
    Private Shared Function Percent(value As Double) As String
        Return (value * 100).ToString("F1", Globalization.CultureInfo.InvariantCulture) & "%"
    End Function
End Class

''' <summary>
''' Holds the space counts and the lists behind them, as read by the captions and the keying
''' summary.
''' </summary>
Public Class TxSpaceMeasurements
    Public Property Expected As Integer
    Public Property Detected As Integer
    ''' <summary>
    ''' Both lists start empty, so their Count can be read without a null check.
    ''' </summary>
    Public Property Extra As New List(Of String)
    Public Property Missing As New List(Of String)
End Class
End Namespace
