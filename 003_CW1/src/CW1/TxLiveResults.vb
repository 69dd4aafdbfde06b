Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' Live result of a transcription, for display while the keyer works.
''' </summary>
Public Class TxLiveResults
    Public Property Ruleset As TxRuleset
    Public Property IsFinal As Boolean
    Public Property Groups As New List(Of TxLiveGroup)
    Public Property Events As New List(Of TxLiveEvent)
    Public Property Tiles As New List(Of TxLiveTile)
    Public Property FocusGroup As Integer = -1
    ''' <summary>
    ''' Two numbers per mark: Item1 is the group the mark belongs to,
    ''' Item2 is the char of it, -1 if the mark is not linked to a reference char.
    ''' </summary>
    Public Property MarkPlaces As New List(Of (Integer, Integer))

    Public Shared Function Build(reference As String, decoded As String, assessment As TxAssessment, charTimes As IReadOnlyList(Of TimeSpan?), isFinal As Boolean) As TxLiveResults
        reference = If(reference, "")
        decoded = If(decoded, "")

        Dim results As New TxLiveResults
        results.IsFinal = isFinal
        results.Ruleset = If(assessment?.Ruleset, TxRuleset.GermanDtm)

        ' build reference checklist
        Dim refMap = AddReferenceGroups(results, reference)
        If assessment Is Nothing Then
            results.Tiles = EmptyTiles(results.Ruleset)
            Return results
        End If

        Dim comparison = assessment.Comparison
        Dim hst = assessment.Ruleset = TxRuleset.IaruHst
        ' compared characters without white space
        Dim comparedChars As Char() = comparison.ComparedText.Where(Function(ch) Not Char.IsWhiteSpace(ch)).ToArray()
        Dim errorCharSource = TextComparer.SourceMarkSpans(decoded, hst)
        Dim sentMap As List(Of Integer) = comparison.ComparedSourcePositions
        Dim sourceTextAt As Func(Of Integer, TimeSpan?) =
            Function(idx) As TimeSpan?
                If idx < 0 OrElse idx >= sentMap.Count Then Return Nothing
                Dim src = sentMap(idx)
                If src < 0 OrElse src >= errorCharSource.Count Then Return Nothing
                Return TimeAt(charTimes, errorCharSource(src).Item1)
            End Function

        Dim sentLiteral = Function(idx As Integer) As String
                              If idx < 0 OrElse idx >= comparedChars.Length Then Return ""
                              If idx < sentMap.Count Then
                                  Dim src = sentMap(idx)
                                  If src >= 0 AndAlso src < errorCharSource.Count Then
                                      Return decoded.Substring(errorCharSource(src).Item1, errorCharSource(src).Item2).ToUpperInvariant()
                                  End If
                              End If
                              Return comparedChars(idx).ToString()
                          End Function

        Dim markComparison As StringComparison = If(hst, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)

        Dim sentErrorSignals As Func(Of Integer, Integer) =
            Function(idx) As Integer
                Dim detected As Integer
                Return If(comparison.ErrorSignalsReadAsCharacters IsNot Nothing AndAlso idx >= 0 AndAlso idx < sentMap.Count AndAlso
                              comparison.ErrorSignalsReadAsCharacters.TryGetValue(sentMap(idx), detected),
                          detected, 0)
            End Function

        ' error marks in decoded text
        Dim markSourcePositions As List(Of Integer) = (From span In errorCharSource Where String.Equals(decoded.Substring(span.Item1, span.Item2), "<ERR>", markComparison) Select span.Item1).ToList()

        Dim steps = comparison.Alignment
        Dim cutSentIndex = assessment.CutoffStepIndex
        Dim creditedCountAt(steps.Count - 1) As Integer
        Dim creditedCount As Integer = 0
        For i = 0 To steps.Count - 1
            creditedCountAt(i) = creditedCount
            If steps(i).SentIndex >= 0 AndAlso steps(i).Operation <> "J"c Then creditedCount += 1
        Next
        Dim withdrawn = comparison.WithdrawnSpans
        Dim withdrawnConsumed = 0

        ' error marks are consumed one per correction signal
        Dim signalsConsumed As Integer = 0

        ' flush withdrawn spans up to 'beforeSentIdx', all of them if it is negative
        Dim flushWithdrawnUpTo As Action(Of Integer, Integer) =
            Sub(beforeSentIdx, groupIdx)
                While withdrawnConsumed < withdrawn.Count AndAlso
                      (beforeSentIdx < 0 OrElse withdrawn(withdrawnConsumed).ComparedIndex <= beforeSentIdx)
                    Dim span = withdrawn(withdrawnConsumed)
                    withdrawnConsumed += 1
                    AddWithdrawn(results, span, groupIdx, isFinal,
                                 If(span.IsSignal AndAlso signalsConsumed < markSourcePositions.Count,
                                    TimeAt(charTimes, markSourcePositions(signalsConsumed)), Nothing))
                    If span.IsSignal Then signalsConsumed += 1
                End While
            End Sub
        Dim mistakes As Integer = 0
        Dim returnWhenExtra As Integer = 0
        Dim previousPiece As String = Nothing

        For i = 0 To steps.Count - 1
            Dim step1 = steps(i)
            Dim groupIdx = If(step1.ReferenceIndex >= 0 AndAlso step1.ReferenceIndex < refMap.Count, refMap(step1.ReferenceIndex).Item1, returnWhenExtra)
            If groupIdx >= results.Groups.Count Then Continue For
            If step1.SentIndex >= 0 Then flushWithdrawnUpTo(step1.SentIndex, groupIdx)
            If step1.Operation = "J"c Then Continue For
            Dim group = results.Groups(groupIdx)
            Dim charIdx = If(step1.ReferenceIndex >= 0 AndAlso step1.ReferenceIndex < refMap.Count, refMap(step1.ReferenceIndex).Item2, -1)
            If charIdx < 0 AndAlso step1.Operation <> "I"c Then Continue For
            Dim afterCutoff = cutSentIndex >= 0 AndAlso i > cutSentIndex
            Dim piece = sentLiteral(step1.SentIndex)
            Dim refLetter = If(charIdx < 0, "", group.Reference(charIdx).ToString())
            Dim label = $"Group {group.Number}" & If(charIdx >= 0, $", char {charIdx + 1}", "")
            Dim details As New List(Of TxLiveText)
            Dim evTime = sourceTextAt(step1.SentIndex)

            Select Case step1.Operation
                Case "M"c
                    group.States(charIdx) = If(afterCutoff, TxLiveCharState.Uncredited, TxLiveCharState.Matched)
                    group.Sent.Add(New TxLiveSentPiece With {.Text = piece, .Kind = If(afterCutoff, TxLiveSentKind.Uncredited, TxLiveSentKind.Matched)})
                Case "S"c
                    group.States(charIdx) = TxLiveCharState.Wrong
                    group.Sent.Add(New TxLiveSentPiece With {.Text = piece, .Kind = TxLiveSentKind.Wrong})
                    Dim mangledDots = sentErrorSignals(step1.SentIndex)
                    If mangledDots > 0 Then
                        details.AddRange({Plain(label & " - "), Red(DotsText(mangledDots)), Plain(" read as a badly formed " & refLetter)})
                    Else
                        details.AddRange({Plain(label & " - sent "), Red(piece), Plain(" for " & refLetter)})
                    End If
                Case "F"c
                    If i + 1 < steps.Count AndAlso steps(i + 1).Operation = "J"c Then
                        piece &= sentLiteral(steps(i + 1).SentIndex)
                    End If
                    group.States(charIdx) = If(afterCutoff, TxLiveCharState.Uncredited, TxLiveCharState.Matched)
                    group.Sent.Add(New TxLiveSentPiece With {.Text = piece, .Kind = If(afterCutoff, TxLiveSentKind.Uncredited, TxLiveSentKind.Matched)})
                    results.Events.Add(New TxLiveEvent With {.Time = evTime,
                        .Pieces = New List(Of TxLiveText) From {Plain(label & " - " & refLetter & " keyed with a pause inside: " & piece),
                                                                New TxLiveText With {.Text = "   counted as correct", .Tone = TxLiveTone.Muted}}})
                Case "D"c
                    group.States(charIdx) = TxLiveCharState.Skipped
                    group.Sent.Add(New TxLiveSentPiece With {.Text = "_", .Kind = TxLiveSentKind.Missing})
                    details.AddRange({Plain(label & " - " & refLetter & " skipped")})
                    evTime = sourceTextAt(NextSentIndex(steps, i))
                Case Else
                    ' extra characters sent
                    group.Sent.Add(New TxLiveSentPiece With {.Text = piece, .Kind = TxLiveSentKind.Wrong})
                    Dim mangledDots = sentErrorSignals(step1.SentIndex)
                    details.AddRange({Plain($"Group {group.Number} - extra "), Red(If(mangledDots > 0, DotsText(mangledDots), piece)),
                                         Plain(If(previousPiece Is Nothing, " at the start", " after " & previousPiece))})
            End Select
            If piece.Length > 0 Then previousPiece = piece
            If step1.Operation <> "M"c AndAlso step1.Operation <> "F"c Then
                ' error events
                mistakes += 1
                group.ErrorLabels.Add("E" & mistakes)
                Dim evt As New TxLiveEvent With {.Time = evTime}
                evt.Pieces.AddRange(details)
                If i = cutSentIndex Then
                    group.CutBefore = If(charIdx >= 0, charIdx, CutAfterLastReached(group))
                    evt.Pieces.AddRange({Plain("   "), Red("4th error"), Plain($"   credit ends at mark {assessment.CreditedMarks}")})
                    results.Events.Add(evt)
                    results.Events.Add(New TxLiveEvent With {.Time = evTime,
                                            .Pieces = New List(Of TxLiveText) From {New TxLiveText With {.Text = "Text after the cutoff is shown but not credited", .Tone = TxLiveTone.Uncredited}}})
                Else
                    evt.Pieces.AddRange({Plain("   "), Red("error " & mistakes)})
                    If hst AndAlso mistakes = 3 Then evt.Pieces.Add(New TxLiveText With {.Text = "   next error ends credit", .Tone = TxLiveTone.Warning})
                    If afterCutoff Then evt.Pieces.Add(New TxLiveText With {.Text = $"   as 4th error, credit would end at mark {creditedCountAt(i)}", .Tone = TxLiveTone.Muted})
                    results.Events.Add(evt)
                End If
            End If
            If step1.ReferenceIndex >= 0 Then returnWhenExtra = groupIdx
        Next

        ' flush the remaining withdrawn spans
        If refMap.Count > 0 Then
            Dim sentPos = Math.Min(Math.Max(assessment.LastSentReferencePosition, 0), refMap.Count - 1)
            flushWithdrawnUpTo(-1, refMap(sentPos).Item1)
        End If

        If refMap.Count > 0 Then
            ' cursor position; live HST results use the correction position
            Dim cursorRefPos = assessment.LastSentReferencePosition
            If hst AndAlso Not isFinal Then
                Dim corrPosition = New TextComparer().HstLiveCorrectionPosition(reference, decoded)
                If corrPosition.HasValue Then cursorRefPos = corrPosition.Value
            End If
            Dim cursorGroup = refMap(Math.Min(Math.Max(cursorRefPos, 0), refMap.Count - 1)).Item1
            If Not isFinal AndAlso cursorRefPos < refMap.Count Then results.Groups(cursorGroup).HasCursor = True
            results.FocusGroup = cursorGroup
        End If

        results.Tiles = SummaryTiles(assessment, mistakes)
        results.MarkPlaces = PlaceMarks(steps, comparison.ComparedSourcePositions, errorCharSource.Count, refMap)
        Return results
    End Function

    Private Shared Function PlaceMarks(steps As List(Of TxAlignmentStep), sources As List(Of Integer), markCount As Integer, refMap As List(Of (Integer, Integer))) As List(Of (Integer, Integer))
        Dim mark As New List(Of (Integer, Integer))
        For i = 0 To markCount - 1
            mark.Add((-1, -1))
        Next
        Dim group As Integer = 0
        Dim lastChar As Integer = -1
        For Each step1 In steps
            Dim charIdx As Integer = -1
            If step1.ReferenceIndex >= 0 AndAlso step1.ReferenceIndex < refMap.Count Then
                group = refMap(step1.ReferenceIndex).Item1
                charIdx = refMap(step1.ReferenceIndex).Item2
            ElseIf step1.Operation = "J"c Then
                charIdx = lastChar
            End If
            lastChar = charIdx
            If step1.SentIndex >= 0 AndAlso step1.SentIndex < sources.Count Then
                Dim src = sources(step1.SentIndex)
                If src >= 0 AndAlso src < markCount Then mark(src) = (group, charIdx)
            End If
        Next
        ' marks that were not placed take the group of the next placed mark
        Dim lastPlaced = group
        For i = markCount - 1 To 0 Step -1
            If mark(i).Item1 >= 0 Then
                lastPlaced = mark(i).Item1
            Else
                mark(i) = (lastPlaced, -1)
            End If
        Next
        Return mark
    End Function

    ''' <summary>
    ''' Build group structure from text reference
    ''' </summary>
    Private Shared Function AddReferenceGroups(results As TxLiveResults, reference As String) As List(Of (Integer, Integer))
        Dim refMap As New List(Of (Integer, Integer))
        For Each match As Match In Regex.Matches(reference.ToUpperInvariant(), "\S+")
            Dim group As New TxLiveGroup With {.Number = results.Groups.Count + 1, .Reference = match.Value}
            For i = 0 To match.Value.Length - 1
                group.States.Add(TxLiveCharState.Pending)
                refMap.Add((results.Groups.Count, i))
            Next
            results.Groups.Add(group)
        Next
        Return refMap
    End Function

    ''' <summary>
    ''' Adds a withdrawn span to its group: text taken back with a correction
    ''' signal, or an unfinished replay that is not credited.
    ''' </summary>
    Private Shared Sub AddWithdrawn(results As TxLiveResults, span As TxWithdrawnSpan, groupIndex As Integer, isFinal As Boolean, signalTime As TimeSpan?)
        Dim group = results.Groups(groupIndex)
        If span.IsSignal Then
            group.Corrections += 1
            If span.Text.Length > 0 Then group.Sent.Add(New TxLiveSentPiece With {.Text = span.Text, .Kind = TxLiveSentKind.Withdrawn})
            Dim evt As New TxLiveEvent With {.Time = signalTime}
            If span.Text.Length > 0 Then
                evt.Pieces.AddRange({Plain($"Group {group.Number} - correction: withdrew "),
                                        New TxLiveText With {.Text = span.Text, .Tone = TxLiveTone.Withdrawn}})
            Else
                evt.Pieces.Add(Plain($"Group {group.Number} - correction signal repeated"))
            End If
            results.Events.Add(evt)
            Return
        End If
        If span.Text.Length > 0 Then
            ' unfinished replay, reported as an event only when final
            group.Sent.Add(New TxLiveSentPiece With {.Text = span.Text, .Kind = If(isFinal, TxLiveSentKind.Unfinished, TxLiveSentKind.Pending)})
            If isFinal Then
                results.Events.Add(New TxLiveEvent With {.Pieces =
                                    New List(Of TxLiveText) From {Plain($"Group {group.Number} - unfinished replay "),
                                                                  New TxLiveText With {.Text = span.Text, .Tone = TxLiveTone.Withdrawn}, Plain(" not credited")}})
            End If
        End If
    End Sub

    Private Shared Function CutAfterLastReached(group As TxLiveGroup) As Integer
        Return group.States.FindLastIndex(Function(state) state <> TxLiveCharState.Pending) + 1
    End Function

    Private Shared Function NextSentIndex(steps As List(Of TxAlignmentStep), fromIndex As Integer) As Integer
        For i = fromIndex + 1 To steps.Count - 1
            If steps(i).SentIndex >= 0 Then Return steps(i).SentIndex
        Next
        Return -1
    End Function

    Private Shared Function TimeAt(charTimes As IReadOnlyList(Of TimeSpan?), textIndex As Integer) As TimeSpan?
        Return If(charTimes IsNot Nothing AndAlso textIndex >= 0 AndAlso textIndex < charTimes.Count,
                  charTimes(textIndex), Nothing)
    End Function

    Private Shared Function DotsText(dits As Integer) As String
        Dim words = {"zero", "one", "two", "three", "four", "five", "six", "seven", "eight", "nine"}
        Return If(dits >= 0 AndAlso dits < words.Length, words(dits), dits.ToString(Globalization.CultureInfo.InvariantCulture)) & " dots"
    End Function

    Private Shared Function Plain(text As String) As TxLiveText
        Return New TxLiveText With {.Text = text, .Tone = TxLiveTone.Normal}
    End Function

    Private Shared Function Red(text As String) As TxLiveText
        Return New TxLiveText With {.Text = text, .Tone = TxLiveTone.Error}
    End Function

    Private Shared Function EmptyTiles(ruleset As TxRuleset) As List(Of TxLiveTile)
        Dim score = If(ruleset = TxRuleset.IaruHst, "Credited marks", "Score")
        Dim captions = {score, "Errors", "Corrections", "Spaces", "Sent"}
        Return captions.Select(Function(caption) New TxLiveTile With {.Caption = caption, .Value = "-"}).ToList()
    End Function

    Private Shared Function SummaryTiles(assessment As TxAssessment, loggedErrors As Integer) As List(Of TxLiveTile)
        Dim result = assessment.Comparison
        Dim tiles As New List(Of TxLiveTile)
        If assessment.Ruleset = TxRuleset.IaruHst Then
            Dim cutoff = assessment.FourthErrorCutoff
            tiles.Add(New TxLiveTile With {.Caption = "Credited marks", .Value = assessment.CreditedMarks.ToString(),
                        .Detail = $"position {assessment.ReferencePosition} of {result.ReferenceNonSpaceCount}"})
            tiles.Add(New TxLiveTile With {.Caption = "Errors", .Value = loggedErrors.ToString(), .Alert = loggedErrors > 0,
                        .Detail = If(cutoff, $"4th ended credit at mark {assessment.CreditedMarks}", "of 3 permitted")})
            tiles.Add(New TxLiveTile With {.Caption = "Corrections", .Value = result.Corrections.ToString(), .Detail = $"{result.Repeats} repeated marks"})
            tiles.Add(SpacesTile(assessment.Spaces.Expected, assessment.Spaces.Detected,
                             assessment.Spaces.Extra.Count, assessment.Spaces.Missing.Count))
            tiles.Add(New TxLiveTile With {.Caption = "Sent", .Value = result.SentNonSpaceCount.ToString(),
                        .Detail = If(cutoff, $"incl. {result.SentNonSpaceCount - assessment.CreditedMarks} after cutoff", "marks")})
            Return tiles
        End If
        tiles.Add(New TxLiveTile With {.Caption = "Score", .Value = Math.Round(assessment.DtmScore, 0).ToString(), .Detail = $"60/{assessment.DurationSeconds} s x position {result.LastCorrectPosition}"})
        tiles.Add(New TxLiveTile With {.Caption = "Errors", .Value = result.Errors.ToString(), .Alert = result.Errors > 0, .Detail = $"-{result.Errors * 5} points"})
        tiles.Add(New TxLiveTile With {.Caption = "Corrections", .Value = result.Corrections.ToString(), .Detail = $"{result.Repeats} repeated marks"})
        tiles.Add(New TxLiveTile With {.Caption = "Spaces", .Value = $"{result.FirstLength} / {result.SecondLength}", .Detail = $"expected / sent, -{Math.Abs(result.FirstLength - result.SecondLength)} points"})
        tiles.Add(New TxLiveTile With {.Caption = "Sent", .Value = result.SentNonSpaceCount.ToString(), .Detail = $"of {result.ReferenceNonSpaceCount} reference marks"})
        Return tiles
    End Function

    Private Shared Function SpacesTile(expected As Integer, detected As Integer, extra As Integer, missing As Integer) As TxLiveTile
        Return New TxLiveTile With {.Caption = "Spaces", .Value = $"{expected} / {detected}", .Alert = extra + missing > 0,
                .Detail = If(extra + missing > 0, $"extra {extra}, missing {missing}", "expected / detected")}
    End Function

End Class
End Namespace
