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
    Private ReadOnly _rows As New Dictionary(Of String, Text.StringBuilder)(StringComparer.OrdinalIgnoreCase)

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
