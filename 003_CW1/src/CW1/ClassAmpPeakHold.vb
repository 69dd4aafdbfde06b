Namespace CW1
''' <summary>
''' Peak-hold filter for an amplitude/level signal, intended for visual output
''' (e.g. a peak meter): the displayed peak holds for <see cref="HoldTime"/>
''' (10 seconds) once reached and then follows the signal down again. Renewed
''' peaks push the expiry forward, and any higher current value overrides an
''' older, lower peak.
''' </summary>
Friend NotInheritable Class ClassAmpPeakHold

    Public Shared ReadOnly HoldTime As TimeSpan = TimeSpan.FromSeconds(10)

    ' Window of candidate peaks, oldest to newest, values strictly decreasing
    Private ReadOnly _window As New List(Of WindowEntry)
    ''' <summary>
    ''' The current value is not in the window yet. It joins on the next Update.
    ''' </summary>
    Private _current As Double
    Private _peak As Double

    ''' <summary>Latest value fed into <see cref="Update"/>.</summary>
    Public ReadOnly Property Current As Double
        Get
            Return _current
        End Get
    End Property

    ''' <summary>Currently displayed (held) peak.</summary>
    Public ReadOnly Property Peak As Double
        Get
            Return _peak
        End Get
    End Property

    ''' <summary>Time until which <see cref="Peak"/> is held, or
    ''' <see cref="DateTime.MinValue"/> if it currently follows the signal.</summary>
    Public ReadOnly Property HoldUntil As DateTime
        Get
            Return If(IsHolding, _window(0).Until, DateTime.MinValue)
        End Get
    End Property

    ''' <summary>True while the displayed peak is above the current signal.</summary>
    Public ReadOnly Property IsHolding As Boolean
        Get
            Return _window.Count > 0 AndAlso _window(0).Value > _current
        End Get
    End Property

    ''' <summary>
    ''' Feeds a new value at the given time and updates <see cref="Peak"/>.
    ''' </summary>
    ''' <returns>True when <see cref="Peak"/> changed.</returns>
    Public Function Update(value As Double, now As DateTime) As Boolean
        ' NaN and negative input count as silence.
        If Double.IsNaN(value) OrElse value < 0 Then value = 0.0
        Dim prev As Double = _peak
        ' The previous non-zero value starts its 10s hold countdown, replacing
        ' newer entries that are not higher
        If _current > 0.0 Then
            ' Removing entries that are not higher keeps the values strictly decreasing. An equal
            ' value replaces the older entry and gets a later expiry. For example, with the window
            ' at [0.8, 0.5] and a current value of 0.6, the window becomes [0.8, 0.6].
            While _window.Count > 0 AndAlso _window(_window.Count - 1).Value <= _current
                _window.RemoveAt(_window.Count - 1)
            End While
            _window.Add(New WindowEntry With {.Value = _current, .Until = now + HoldTime})
        End If
        _current = value
        DropExpired(now)
        _peak = HighestInWindow()
        Return _peak <> prev
    End Function

    ''' <summary>Expires held peaks without feeding a new value. Call
    ''' periodically so the hold decays when the signal stays constant.</summary>
    ''' <returns>True when <see cref="Peak"/> changed.</returns>
    Public Function Tick(now As DateTime) As Boolean
        Dim prev As Double = _peak
        DropExpired(now)
        _peak = HighestInWindow()
        Return _peak <> prev
    End Function

    ''' <summary>Clears the window and resets to a silent signal.</summary>
    Public Sub Reset()
        _window.Clear()
        _current = 0.0
        _peak = 0.0
    End Sub

    Private Sub DropExpired(now As DateTime)
        ' While now never goes backwards, expiry times rise from front to back, so the loop can
        ' stop at the first entry that is still live.
        While _window.Count > 0 AndAlso _window(0).Until <= now
            _window.RemoveAt(0)
        End While
    End Sub

    ' With the decreasing invariant the oldest entry is the highest, unless the
    ' current value has risen above it
    Private Function HighestInWindow() As Double
        ' A zero window entry can't exist, so an empty window yields the current value.
        Return If(_window.Count > 0 AndAlso _window(0).Value > _current, _window(0).Value, _current)
    End Function

    Private Structure WindowEntry
        Public Value As Double
        Public Until As DateTime
    End Structure

End Class
End Namespace
