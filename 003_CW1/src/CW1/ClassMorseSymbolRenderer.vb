Namespace CW1
''' <summary>
''' Turns text into the timed Morse schedule that the chat plays and draws, and keeps the symbol
''' rows that the chat opens a sender.
''' </summary>
Public Class ClassMorseSymbolRenderer

    ''' <summary>ClassTiming.TimingType of a schedule element.</summary>
    Public Enum TimingType
        Tone = 0
        Silence = 1
    End Enum

    ''' <summary>One mark or pause; AtMs is where it ends on the schedule.</summary>
    Public NotInheritable Class TextMorseElement
        Public ReadOnly Property AtMs As Double
        Public ReadOnly Property Timing As ClassTiming

        Public Sub New(atMs As Double, timing As ClassTiming)
            Me.AtMs = atMs
            Me.Timing = timing
        End Sub
    End Class

    Public NotInheritable Class TextMorseSchedule
        Public ReadOnly Property DotMs As Double
        Public ReadOnly Property Elements As List(Of TextMorseElement)
        Public ReadOnly Property TotalMs As Double

        Public Sub New(dotMs As Double, elements As List(Of TextMorseElement), totalMs As Double)
            Me.DotMs = dotMs
            Me.Elements = elements
            Me.TotalMs = totalMs
        End Sub
    End Class

    Public Event RowUpdated(sender As String, glyphs As String)
    Public Event RowDecodedUpdated(sender As String, text As String)

    Private ReadOnly _showDecoded As Boolean
    Private ReadOnly _owner As Control
    Private ReadOnly _rows As New Dictionary(Of String, List(Of ClassTiming))(StringComparer.OrdinalIgnoreCase)

    Public Sub New(showDecoded As Boolean, owner As Control)
        _showDecoded = showDecoded
        _owner = owner
    End Sub

    ''' <summary>Ends the symbol row of a sender; its next element opens a new one.</summary>
    Public Sub CloseRow(sender As String)
        SyncLock _rows
            _rows.Remove(sender)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Adds a sender's keyed edges to their row and raises the row's marks (● dot, ▬ dash, a
    ''' space between characters, three between words) and, when decoding shows, its text. Each
    ''' row keeps its own speed: the sender's dit hint where the edges carry one, else the
    ''' shortest mark or pause inside a character.
    ''' </summary>
    Public Sub AddTimings(sender As String, timings As IEnumerable(Of ClassTiming))
        Dim row As List(Of ClassTiming) = Nothing
        Dim edges As List(Of ClassTiming)
        SyncLock _rows
            If Not _rows.TryGetValue(sender, row) Then
                row = New List(Of ClassTiming)
                _rows(sender) = row
            End If
            row.AddRange(timings.Where(Function(t) t IsNot Nothing))
            edges = row.ToList()
        End SyncLock
        Dim hinted = edges.LastOrDefault(Function(t) t.DitMicroseconds > 0)
        Dim unit As Double
        If hinted IsNot Nothing Then
            unit = hinted.DitMicroseconds
        Else
            Dim marks = edges.Where(Function(t) t.TimingType = 0 AndAlso t.TimingMicroSeconds > 0).Select(Function(t) CDbl(t.TimingMicroSeconds)).ToList()
            If marks.Count = 0 Then Return
            Dim shortest = marks.Min()
            ' A pause shorter than twice the shortest mark lies inside a character: one unit.
            Dim gaps = edges.Where(Function(t) t.TimingType = 1 AndAlso t.TimingMicroSeconds > 0 AndAlso t.TimingMicroSeconds < 2 * shortest).Select(Function(t) CDbl(t.TimingMicroSeconds))
            unit = If(gaps.Any(), Math.Min(shortest, gaps.Min()), shortest)
            If marks.Max() < 2 * unit AndAlso Not gaps.Any() Then unit = shortest
        End If
        Dim glyphs As New Text.StringBuilder, decoded As New Text.StringBuilder, pattern As New Text.StringBuilder
        Dim endCharacter = Sub()
                               If pattern.Length = 0 Then Return
                               decoded.Append(ClassCwMorseCode.CharForPattern(pattern.ToString()))
                               pattern.Clear()
                           End Sub
        For Each edge In edges
            If edge.TimingType = 0 Then
                Dim isDash = edge.TimingMicroSeconds >= 2 * unit
                glyphs.Append(If(isDash, "▬", "●"))
                pattern.Append(If(isDash, "-"c, "."c))
            ElseIf edge.TimingMicroSeconds >= 5 * unit Then
                endCharacter()
                If glyphs.Length > 0 AndAlso Not glyphs.ToString().EndsWith(" ") Then glyphs.Append("   ")
                If decoded.Length > 0 AndAlso Not decoded.ToString().EndsWith(" ") Then decoded.Append(" ")
            ElseIf edge.TimingMicroSeconds >= 2 * unit Then
                endCharacter()
                If glyphs.Length > 0 AndAlso Not glyphs.ToString().EndsWith(" ") Then glyphs.Append(" ")
            End If
        Next
        endCharacter()
        Dim raise = Sub()
                        RaiseEvent RowUpdated(sender, glyphs.ToString().TrimEnd())
                        RaiseEvent RowDecodedUpdated(sender, decoded.ToString())
                    End Sub
        If _owner IsNot Nothing AndAlso _owner.IsHandleCreated AndAlso _owner.InvokeRequired Then
            _owner.BeginInvoke(raise)
        Else
            raise()
        End If
    End Sub

    Public Sub StopAll()
        SyncLock _rows
            _rows.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The schedule of text at wpm: each mark (a dot one unit of 1200 / wpm ms, a dash three)
    ''' with the pause after it, one unit inside a character (PauseType 1), three after it (2),
    ''' seven where a word ends (3).
    ''' </summary>
    Public Shared Function BuildTextMorseSchedule(text As String, wpm As Integer) As TextMorseSchedule
        Dim dotMs = 1200.0 / Math.Max(1, wpm)
        Dim elements As New List(Of TextMorseElement)
        Dim t As Double = 0
        Dim add = Sub(type As Integer, units As Integer, dotDash As Integer, pauseType As Integer, sign As String)
                      t += units * dotMs
                      elements.Add(New TextMorseElement(t, New ClassTiming With {
                          .TimingType = type, .TimingMicroSeconds = CLng(units * dotMs * 1000),
                          .DotDash = dotDash, .PauseType = pauseType, .DecodedSign = sign}))
                  End Sub
        Dim chars = If(text, "").ToUpperInvariant()
        For i = 0 To chars.Length - 1
            Dim pattern = ClassCwMorseCode.PatternForChar(chars(i).ToString())
            If pattern = "" Then Continue For
            For j = 0 To pattern.Length - 1
                Dim isDash = pattern(j) = "-"c
                add(0, If(isDash, 3, 1), If(isDash, 2, 1), 0, "")
                If j < pattern.Length - 1 Then add(1, 1, 0, 1, "")
            Next
            Dim wordEnds = i + 1 < chars.Length AndAlso Char.IsWhiteSpace(chars(i + 1))
            add(1, If(wordEnds, 7, 3), 0, If(wordEnds, 3, 2), chars(i).ToString())
        Next
        Return New TextMorseSchedule(dotMs, elements, t)
    End Function
End Class
End Namespace
