' Builds an on/off timeline for a receiving exercise: lead-in silence, the preamble, as much of
' the candidate message as fits in the time limit, word-space filler up to the minute's end, the
' postamble, then a tail. Build walks the text and emits Segment records through AddCharacter and
' AddSegment, which share a time cursor passed ByRef and merge adjacent silences. Tones are timed
' with dotMs and gaps with spaceDotMs, which FarnsworthSpaceDotMs may stretch. ToPlayerSchedule
' converts a finished Transmission into a renderer schedule.
Imports System.Text

Namespace CW1
''' <summary>
''' Timeline generator for the RX Groups text strategy.
'''
''' Timing convention:
'''   intra-character element gap = 1 x DotTime
'''   inter-character letter gap = 3 x space DotTime
'''   inter-word gap = 7 x space DotTime
''' </summary>
Public NotInheritable Class ClassRxGroupsTiming

    Public Const Preamble As String = "VVV   =   "
    Public Const Postamble As String = "   +"

    ''' <summary>
    ''' Default limitMs for Build, measured from MessageStartMs and not from time zero.
    ''' </summary>
    Public Const MessageMilliseconds As Double = 60000.0
    Public Const LeadInMilliseconds As Double = 150.0
    Public Const TailMilliseconds As Double = 100.0

    Private Const LetterGapUnits As Double = 3.0
    Private Const SpaceUnits As Double = 7.0

    ''' <summary>
    ''' One on/off timing interval.
    ''' </summary>
    Public Structure Segment
        ''' <summary>
        ''' Written only by AddSegment; silences may later have DurationMs extended in place.
        ''' </summary>
        Public StartMs As Double
        Public DurationMs As Double
        Public IsTone As Boolean
        Public ReadOnly Property EndMs As Double
            Get
                Return StartMs + DurationMs
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' A generated HST-shaped message. Message holds the candidate's visible
    ''' answer; the text is padded with spaces to keep the minute a full minute long.
    ''' </summary>
    Public NotInheritable Class Transmission
        Public Property Text As String = ""
        Public Property Message As String = ""
        Public Property Segments As List(Of Segment) = New List(Of Segment)

        Public Property MessageStartMs As Double
        Public Property MessageEndMs As Double
        Public Property MinuteEndMs As Double
        Public Property ArStartMs As Double
        Public Property TotalMs As Double
        Public Property DotMs As Double
        Public Property SpaceDotMs As Double

        Public ReadOnly Property MessageSeconds As Double
            Get
                ' Clamped so that an empty message reports zero seconds.
                Return Math.Max(0.0, MessageEndMs - MessageStartMs) / 1000.0
            End Get
        End Property

        ''' <summary>
        ''' Counts sent characters only, ignoring the word spaces kept in Message.
        ''' </summary>
        Public ReadOnly Property SentMarks As Integer
            Get
                Return Message.Replace(" ", "").Length
            End Get
        End Property
    End Class

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Length in dot units: dash 3, dot 1, plus a one-unit gap between elements; for example ".-"
    ''' gives 1 + 3 + 1 = 5. A character with no pattern gives 0, which Build uses to skip it.
    ''' </summary>
    Public Shared Function CharacterUnits(ch As Char) As Double
        Dim pattern As String = ClassCwMorseCode.PatternForChar(Char.ToUpperInvariant(ch).ToString)
        If String.IsNullOrEmpty(pattern) Then Return 0.0

        Dim units As Double = 0.0
        For Each sym As Char In pattern
            units += If(sym = "-"c, 3.0, 1.0)
        Next
        Return units + (pattern.Length - 1)
    End Function

    ''' <summary>
    ''' Stretched space DotTime for a Farnsworth effective speed, or Nothing when
    ''' no stretch is needed.
    ''' </summary>
    Public Shared Function FarnsworthSpaceDotMs(category As String, speedMarks As Integer, effectiveMarks As Integer) As Double?
        ' Nothing when the effective speed is not positive or is not below the sending speed.
        If effectiveMarks <= 0 OrElse effectiveMarks >= speedMarks Then Return Nothing

        Dim paris As Double = ClassRxGroupsText.DotMilliseconds(category, speedMarks)
        Dim normalOverallExcess As Double = ClassRxGroupsText.UnitsPerMark(category) - 3.8
        ' Per-mark time beyond 3.8 units is kept at the normal dot time, and the rest of the
        ' minute's share per mark is spread over 3.8 stretched units.
        Dim stretched As Double = (MessageMilliseconds / effectiveMarks - normalOverallExcess * paris) / 3.8

        ' A result no longer than the normal dot means no stretch is needed.
        If stretched <= paris Then Return Nothing
        Return stretched
    End Function

    Public Shared Function Build(candidateMessage As String, dotMs As Double,
                                 spaceDotMs As Double, Optional limitMs As Double = MessageMilliseconds) As Transmission
        If dotMs <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(dotMs))
        ' Gaps are never shorter than the element dot time.
        If spaceDotMs < dotMs Then spaceDotMs = dotMs

        Dim result As New Transmission With {.DotMs = dotMs, .SpaceDotMs = spaceDotMs}
        Dim segments As List(Of Segment) = result.Segments
        Dim t As Double = 0.0
        AddSegment(segments, t, LeadInMilliseconds, False)

        Dim textBuilder As New StringBuilder(Preamble)
        AppendText(segments, t, Preamble, dotMs, spaceDotMs)

        Dim message As String = If(candidateMessage, "").Trim.ToUpperInvariant
        Dim visible As New StringBuilder
        result.MessageStartMs = t
        Dim pendingWordSpaces As Integer = 0
        Dim lastVisibleEndMs As Double = t

        For i As Integer = 0 To message.Length - 1
            Dim ch As Char = message(i)

            If ch = " "c Then
                ' Spaces before the first visible character are dropped; runs of spaces count as
                ' several word gaps.
                If visible.Length > 0 Then pendingWordSpaces += 1
                Continue For
            End If

            If CharacterUnits(ch) <= 0 Then Continue For

            Dim prefixMs As Double = 0.0
            If visible.Length > 0 Then
                ' A pending word gap replaces the letter gap rather than adding to it.
                prefixMs = If(pendingWordSpaces > 0, pendingWordSpaces * SpaceUnits * spaceDotMs,
                              LetterGapUnits * spaceDotMs)
            End If

            ' Stops at the first character that would end past limitMs after the message start;
            ' the 0.001 absorbs floating-point drift. Later characters and any trailing spaces are
            ' dropped.
            If t + prefixMs + CharacterMs(ch, dotMs) - result.MessageStartMs > limitMs + 0.001 Then Exit For

            If prefixMs > 0 Then AddSegment(segments, t, prefixMs, False)
            If pendingWordSpaces > 0 Then
                visible.Append(" "c, pendingWordSpaces)
                textBuilder.Append(" "c, pendingWordSpaces)
            End If
            pendingWordSpaces = 0

            AddCharacter(segments, t, ch, dotMs)
            visible.Append(ch)
            textBuilder.Append(ch)
            lastVisibleEndMs = t
        Next

        result.MessageEndMs = lastVisibleEndMs
        result.MinuteEndMs = result.MessageStartMs + limitMs

        ' Complete the minute with word spaces before AR.
        Dim wordSpaceMs As Double = SpaceUnits * spaceDotMs
        ' Rounds up the word spaces needed to reach MinuteEndMs. For example, 1000 ms left with
        ' spaceDotMs 60 gives 1000 / 420 ≈ 2.38, so 3 spaces. The epsilon keeps an exact multiple
        ' from gaining an extra space, and an overrun gives zero.
        Dim fillerChars As Integer = Math.Max(0, CInt(Math.Ceiling((result.MinuteEndMs - t) / wordSpaceMs - 0.000001)))
        Dim filler As String = New String(" "c, fillerChars) & Postamble
        AppendText(segments, t, filler, dotMs, spaceDotMs)
        ' The postamble ends on '+', and AppendText adds nothing after the last character, so
        ' stepping back one '+' length gives its start.
        result.ArStartMs = t - CharacterMs("+"c, dotMs)

        textBuilder.Append(filler)
        AddSegment(segments, t, TailMilliseconds, False)
        result.TotalMs = t
        result.Message = visible.ToString
        result.Text = textBuilder.ToString
        Return result
    End Function

    Private Shared Function CharacterMs(ch As Char, dotMs As Double) As Double
        Return CharacterUnits(ch) * dotMs
    End Function

    Private Shared Sub AppendText(segments As List(Of Segment), ByRef t As Double, text As String,
                                  dotMs As Double, spaceDotMs As Double)
        For i As Integer = 0 To text.Length - 1
            Dim ch As Char = text(i)
            If ch = " "c Then
                AddSegment(segments, t, SpaceUnits * spaceDotMs, False)
            Else
                AddCharacter(segments, t, ch, dotMs)
                ' A letter gap goes only between adjacent non-space characters; a space instead
                ' contributes a full word gap.
                If i + 1 < text.Length AndAlso text(i + 1) <> " "c Then
                    AddSegment(segments, t, LetterGapUnits * spaceDotMs, False)
                End If
            End If
        Next
    End Sub

    Private Shared Sub AddCharacter(segments As List(Of Segment), ByRef t As Double, ch As Char,
                                    dotMs As Double)
        Dim pattern As String = ClassCwMorseCode.PatternForChar(Char.ToUpperInvariant(ch).ToString)
        If String.IsNullOrEmpty(pattern) Then Exit Sub

        For i As Integer = 0 To pattern.Length - 1
            AddSegment(segments, t, If(pattern(i) = "-"c, 3.0, 1.0) * dotMs, True)
            ' Gaps within a character use dotMs, not spaceDotMs, and none follows the last
            ' element.
            If i < pattern.Length - 1 Then AddSegment(segments, t, dotMs, False)
        Next
    End Sub

    Private Shared Sub AddSegment(segments As List(Of Segment), ByRef t As Double,
                                  durationMs As Double, isTone As Boolean)
        ' Zero-length gaps, such as a Nothing pattern's skipped output, are dropped so no empty
        ' segments appear.
        If durationMs <= 0 Then Exit Sub

        ' Consecutive silences merge into one segment. Segment is a structure, so the copy is
        ' changed and written back.
        If Not isTone AndAlso segments.Count > 0 AndAlso Not segments(segments.Count - 1).IsTone Then
            Dim previous As Segment = segments(segments.Count - 1)
            previous.DurationMs += durationMs
            segments(segments.Count - 1) = previous
        Else
            segments.Add(New Segment With {.StartMs = t, .DurationMs = durationMs, .IsTone = isTone})
        End If
        t += durationMs
    End Sub

    Public Shared Function ToPlayerSchedule(transmission As Transmission) _
        As ClassMorseSymbolRenderer.TextMorseSchedule
        Dim elements As New List(Of ClassMorseSymbolRenderer.TextMorseElement)
        For Each s As Segment In transmission.Segments
            ' TimingType 0 marks a tone and 1 a silence; the duration is converted to whole
            ' microseconds.
            Dim timing As New ClassTiming With {
                .TimingType = If(s.IsTone, 0, 1),
                .TimingMicroSeconds = CLng(s.DurationMs * 1000.0)
            }
            ' Each element is keyed by the segment's end time on the timeline.
            elements.Add(New ClassMorseSymbolRenderer.TextMorseElement(s.EndMs, timing))
        Next
        Return New ClassMorseSymbolRenderer.TextMorseSchedule(transmission.DotMs, elements, transmission.TotalMs)
    End Function
End Class
End Namespace
