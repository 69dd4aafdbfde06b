Namespace CW1
''' <summary>
''' Turns a timing list (marks and the pauses after them, see ClassTiming) into characters:
''' reads marks as dots or dashes, classifies the pauses, and decodes each run of marks
''' closed by a character or word gap. An unknown run is split at a clearly longer gap,
''' and a run ending in eight or more dits is read as the error signal.
''' The list is only touched under the lock the caller hands in.
''' </summary>
Public Class MorseDecoder
    Private Const ErrorSign As String = "<ERR>"
    Private Const ErrorDits As Integer = 8
    Private ReadOnly _analyzer As MorseTimingAnalyzer

    ''' <summary>
    ''' An unknown run is split at its longest gap when that gap is at least this many
    ''' times the median of the other gaps in the run.
    ''' </summary>
    Public Property UnknownSplitGapRatio As Double = 1.25

    Public Sub New(analyzer As MorseTimingAnalyzer)
        _analyzer = analyzer
    End Sub

    ''' <summary>
    ''' Reads every mark not yet checked as a dot or a dash: a dot up to the midpoint of
    ''' the dot and dash lengths. Without lengths the analyzer's last ones are used, else
    ''' the marks of the list are clustered.
    ''' </summary>
    Public Sub AssignDotDash(list As List(Of ClassTiming), lock As Object, dotUs As Long, dashUs As Long)
        SyncLock lock
            If dotUs <= 0 OrElse dashUs <= dotUs Then
                dotUs = _analyzer.LastDotLength
                dashUs = _analyzer.LastDashLength
            End If
            If dotUs <= 0 OrElse dashUs <= dotUs Then
                Dim marks = list.Where(Function(t) t.TimingType = TimingType.Signal).Select(Function(t) t.TimingMicroSeconds).ToList()
                If marks.Count < 2 Then Return
                Dim clusters = _analyzer.KMeans1D(marks, 2)
                dotUs = CLng(clusters(0).Item1)
                dashUs = CLng(clusters(1).Item1)
                ' Marks of one length only are all dots.
                If dashUs < dotUs * 2 Then dashUs = dotUs * 3
            End If
            Dim border As Double = (dotUs + dashUs) / 2.0
            For Each t In list
                If t.TimingType <> TimingType.Signal OrElse t.Checked Then Continue For
                t.DotDash = If(t.TimingMicroSeconds < border, DotDash.Dot, DotDash.Dash)
                t.Checked = True
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Classifies every pause not yet classified: below means(1) a gap inside a character,
    ''' below means(2) a character gap, else a word gap. Needs three means.
    ''' </summary>
    Public Sub AssignPauseTypes(list As List(Of ClassTiming), lock As Object, means As List(Of Double), dotUs As Long, dashUs As Long)
        If means Is Nothing OrElse means.Count < 3 Then Return
        SyncLock lock
            For Each t In list
                If t.TimingType <> TimingType.Pause OrElse t.PauseType <> PauseType.Audio OrElse t.IsVirtual OrElse t.Checked Then Continue For
                If t.TimingMicroSeconds < means(1) Then
                    t.PauseType = 1
                ElseIf t.TimingMicroSeconds < means(2) Then
                    t.PauseType = PauseType.InterCharacter
                Else
                    t.PauseType = PauseType.InterWord
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Decodes each run of marks whose closing character or word gap carries no sign yet,
    ''' up to the first pause not classified. The sign is written to the closing pause
    ''' (with a trailing space after a word gap) and returned in order. A word gap that follows
    ''' a virtual character gap (the silence decode closed its run before the gap's end was heard)
    ''' writes the word space.
    ''' </summary>
    Public Function DecodePauseCharacters(list As List(Of ClassTiming), lock As Object, decode As Func(Of List(Of Integer), String)) As List(Of String)
        Dim signs As New List(Of String)
        SyncLock lock
            Dim runStart As Integer = 0
            For i As Integer = 0 To list.Count - 1
                Dim t = list(i)
                If t.TimingType <> TimingType.Pause Then Continue For
                If t.PauseType >= PauseType.InterCharacter Then
                    If String.IsNullOrEmpty(t.DecodedSign) Then
                        signs.AddRange(DecodeRun(list, runStart, i - 1, t, t.PauseType >= PauseType.InterWord, decode))
                        If runStart = i AndAlso i > 0 AndAlso list(i - 1).IsVirtual AndAlso list(i - 1).PauseType = PauseType.InterCharacter AndAlso
                                t.PauseType >= PauseType.InterWord Then
                            t.DecodedSign = " "
                            signs.Add(" ")
                        End If
                    End If
                    runStart = i + 1
                ElseIf t.PauseType = PauseType.Audio Then
                    ' A pause set aside (checked) only separates; any other waits for its type.
                    If Not t.Checked Then Exit For
                    runStart = i + 1
                End If
            Next
        End SyncLock
        Return signs
    End Function

    ''' <summary>
    ''' When the list ends on a mark and the silence since silenceSince reaches the character
    ''' gap (thresholds(1), else charGapDots dots) and minSilenceDots dots, decodes the last run
    ''' and closes it with a virtual pause of the silence (at most maxVirtualPauseUs) that
    ''' carries the sign. A virtual character gap whose silence grows to the word gap
    ''' (thresholds(2), else wordGapDots dots) turns into a word gap and returns " ".
    ''' With waitForClassifiedGaps, a run holding a pause not classified yet waits.
    ''' </summary>
    Public Function DecodeTrailingSignalsOnSilence(list As List(Of ClassTiming), lock As Object, silenceSince As DateTime,
                                                   trace As Action(Of String), thresholds As List(Of Double),
                                                   decode As Func(Of List(Of Integer), String),
                                                   maxVirtualPauseUs As Long, charGapDots As Double, wordGapDots As Double,
                                                   minSilenceDots As Double, waitForClassifiedGaps As Boolean) As List(Of String)
        Dim signs As New List(Of String)
        If silenceSince = Nothing Then Return signs
        SyncLock lock
            If list.Count = 0 Then Return signs
            Dim last = list(list.Count - 1)
            Dim runStart As Integer = list.Count - 1
            While runStart > 0
                Dim t = list(runStart - 1)
                If t.TimingType = TimingType.Pause AndAlso (t.PauseType >= PauseType.InterCharacter OrElse t.IsVirtual OrElse
                        (t.PauseType = PauseType.Audio AndAlso t.Checked)) Then Exit While
                runStart -= 1
            End While
            Dim dotUs As Double = If(thresholds IsNot Nothing AndAlso thresholds.Count > 0, thresholds(0), 0)
            If dotUs <= 0 Then
                dotUs = list.Skip(runStart).Where(Function(t) t.TimingType = TimingType.Signal AndAlso t.TimingMicroSeconds > 0).
                    Select(Function(t) CDbl(t.TimingMicroSeconds)).DefaultIfEmpty(0).Min()
            End If
            If dotUs <= 0 Then Return signs
            Dim haveThresholds As Boolean = thresholds IsNot Nothing AndAlso thresholds.Count >= 3
            Dim charBorder As Double = If(haveThresholds, thresholds(1), dotUs * charGapDots)
            Dim wordBorder As Double = If(haveThresholds, thresholds(2), dotUs * wordGapDots)
            Dim silenceUs As Double = (DateTime.UtcNow - silenceSince).TotalMilliseconds * 1000
            If last.TimingType = TimingType.Pause Then
                If last.IsVirtual AndAlso last.PauseType = PauseType.InterCharacter AndAlso silenceUs >= wordBorder Then
                    last.PauseType = PauseType.InterWord
                    last.DecodedSign &= " "
                    last.TimingMicroSeconds = CLng(Math.Min(silenceUs, maxVirtualPauseUs))
                    trace?.Invoke($"Trailing word gap after {silenceUs:0} µs")
                    signs.Add(" ")
                End If
                Return signs
            End If
            If silenceUs < charBorder OrElse silenceUs < minSilenceDots * dotUs Then Return signs
            If waitForClassifiedGaps AndAlso list.Skip(runStart).Any(Function(t) t.TimingType = TimingType.Pause AndAlso t.PauseType = PauseType.Audio) Then
                trace?.Invoke("Trailing run waits for its gaps to be classified")
                Return signs
            End If
            Dim wordGap As Boolean = silenceUs >= wordBorder
            Dim closing As New ClassTiming With {.TimingType = TimingType.Pause, .IsVirtual = True,
                .PauseType = If(wordGap, PauseType.InterWord, PauseType.InterCharacter),
                .TimingMicroSeconds = CLng(Math.Min(silenceUs, maxVirtualPauseUs)),
                .SequenceNumber = last.SequenceNumber, .TimeStamp = last.TimeStamp}
            signs.AddRange(DecodeRun(list, runStart, list.Count - 1, closing, wordGap, decode))
            If signs.Count > 0 Then
                list.Add(closing)
                trace?.Invoke($"Trailing silence {silenceUs:0} µs decoded '{String.Concat(signs)}'")
            End If
        End SyncLock
        Return signs
    End Function

    ' Decodes the marks of list(first..lastIndex) closed by the given pause; writes the signs
    ' to the split gaps and the closing pause and returns them.
    Private Function DecodeRun(list As List(Of ClassTiming), first As Integer, lastIndex As Integer, closing As ClassTiming,
                               wordGap As Boolean, decode As Func(Of List(Of Integer), String)) As List(Of String)
        Dim elements As New List(Of Integer)
        Dim gapsUs As New List(Of Long)
        Dim gapPauses As New List(Of ClassTiming)
        Dim pendingGapUs As Long = 0
        Dim pendingPause As ClassTiming = Nothing
        For i As Integer = first To lastIndex
            Dim t = list(i)
            If t.TimingType = TimingType.Pause Then
                pendingGapUs += t.TimingMicroSeconds
                pendingPause = t
            ElseIf t.DotDash <> DotDash.Ignored Then
                If elements.Count > 0 Then
                    gapsUs.Add(pendingGapUs)
                    gapPauses.Add(pendingPause)
                End If
                elements.Add(t.DotDash)
                pendingGapUs = 0
                pendingPause = Nothing
            End If
        Next
        Dim result As New List(Of String)
        If elements.Count = 0 Then Return result
        Dim segments = SplitRun(elements, gapsUs, 0, elements.Count - 1, decode)
        For s As Integer = 0 To segments.Count - 1
            Dim sign As String = segments(s).Item2
            If s < segments.Count - 1 Then
                Dim splitGap = gapPauses(segments(s).Item1)
                If splitGap IsNot Nothing Then
                    splitGap.PauseType = PauseType.InterCharacter
                    splitGap.DecodedSign = sign
                End If
            Else
                If wordGap Then sign &= " "
                closing.DecodedSign = sign
            End If
            result.Add(sign)
        Next
        Return result
    End Function

    ' The signs of elements(first..last) as (index of the last element, sign) segments.
    Private Function SplitRun(elements As List(Of Integer), gapsUs As List(Of Long), first As Integer, last As Integer,
                              decode As Func(Of List(Of Integer), String)) As List(Of (Integer, String))
        Dim part = elements.GetRange(first, last - first + 1)
        Dim sign As String = decode(part)
        Dim whole As New List(Of (Integer, String)) From {(last, sign)}
        If Not IsUnknown(sign) Then Return whole

        ' The error signal: eight or more dits, also run into the character before it.
        Dim dits As Integer = 0
        While dits < part.Count AndAlso part(part.Count - 1 - dits) = EnumMorseElement.Dit
            dits += 1
        End While
        If dits >= ErrorDits Then
            If dits = part.Count Then Return New List(Of (Integer, String)) From {(last, ErrorSign)}
            Dim prefix = SplitRun(elements, gapsUs, first, last - dits, decode)
            If Not prefix.Any(Function(p) IsUnknown(p.Item2)) Then
                prefix.Add((last, ErrorSign))
                Return prefix
            End If
        End If

        ' A clearly longer gap splits an unknown run in two.
        If last - first < 2 Then Return whole
        Dim longest As Integer = first
        For g As Integer = first + 1 To last - 1
            If gapsUs(g) > gapsUs(longest) Then longest = g
        Next
        Dim others As New List(Of Long)
        For g As Integer = first To last - 1
            If g <> longest Then others.Add(gapsUs(g))
        Next
        others.Sort()
        Dim medianUs As Long = others((others.Count - 1) \ 2)
        If medianUs <= 0 OrElse gapsUs(longest) <= medianUs OrElse gapsUs(longest) < UnknownSplitGapRatio * medianUs Then Return whole
        Dim left = SplitRun(elements, gapsUs, first, longest, decode)
        Dim right = SplitRun(elements, gapsUs, longest + 1, last, decode)
        If left.Any(Function(p) IsUnknown(p.Item2)) OrElse right.Any(Function(p) IsUnknown(p.Item2)) Then Return whole
        left.AddRange(right)
        Return left
    End Function

    Private Shared Function IsUnknown(sign As String) As Boolean
        Return String.IsNullOrEmpty(sign) OrElse sign = "*"
    End Function
End Class
End Namespace
