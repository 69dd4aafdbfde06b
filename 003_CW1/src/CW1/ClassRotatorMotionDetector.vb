Namespace CW1
''' <summary>
''' Classifies the reported azimuth as moving CW, moving CCW or standing, regardless of
''' who moved the rotor. A hysteresis rule ignores noise: from standing, a change of
''' <see cref="StartDegrees"/> from the anchor starts a motion; while moving, progress of
''' <see cref="ProgressDegrees"/> moves the anchor, a reversal of <see cref="StartDegrees"/>
''' switches the direction, and <see cref="StopMs"/> ms without progress ends the motion.
''' </summary>
Public Class ClassRotatorMotionDetector
    ''' <summary>Change from the anchor that starts or reverses a motion.</summary>
    Public Const StartDegrees As Double = 2.0
    ''' <summary>Forward progress from the anchor that counts as movement.</summary>
    Public Const ProgressDegrees As Double = 1.0
    ''' <summary>Time without progress after which the motion ends.</summary>
    Public Const StopMs As Integer = 2000

    Private ReadOnly _clock As Func(Of Date)
    ''' <summary>
    ''' Null until the first bearing. That first value only sets the anchor and never reports a
    ''' motion.
    ''' </summary>
    Private _anchor As Double? = Nothing
    Private _lastProgressUtc As Date = Date.MinValue
    Private _direction As ClassRotatorHoldTurn.TurnDirection = ClassRotatorHoldTurn.TurnDirection.None

    Public Sub New(Optional clock As Func(Of Date) = Nothing)
        _clock = If(clock, Function() Date.UtcNow)
    End Sub

    ''' <summary>The current direction of motion.
    ''' <see cref="ClassRotatorHoldTurn.TurnDirection.None"/> = standing.</summary>
    Public ReadOnly Property Direction() As ClassRotatorHoldTurn.TurnDirection
        Get
            Return _direction
        End Get
    End Property

    ''' <summary>A new bearing was received: True if the motion state changed.</summary>
    Public Function OnBearing(azimuth As Double) As Boolean
        Dim value As Double = ClassRotatorHoldTurn.Norm360(azimuth)
        Dim now As Date = _clock()
        If Not _anchor.HasValue Then
            ' The first value becomes the anchor.
            _anchor = value
            Return False
        End If
        Dim delta As Double = ClassRotatorHoldTurn.SignedDelta(_anchor.Value, value)
        Dim previous As ClassRotatorHoldTurn.TurnDirection = _direction
        If _direction = ClassRotatorHoldTurn.TurnDirection.None Then
            ' Standing: a motion starts once the change reaches the start distance.
            If Math.Abs(delta) >= StartDegrees Then
                _direction = DirectionOf(delta)
                _anchor = value
                _lastProgressUtc = now
            End If
        Else
            Dim align As Double = delta * CInt(_direction)
            ' Example CW anchored at 100°: 100.5° is ignored and does not restart the stop timer,
            ' 101.2° moves the anchor, and 98.0° (align -2) switches to CCW.
            If align >= ProgressDegrees Then
                ' Forward progress: the anchor follows and the stop timer restarts.
                _anchor = value
                _lastProgressUtc = now
            ElseIf align <= -StartDegrees Then
                ' Reversal: the direction switches and the anchor moves to the current azimuth.
                _direction = DirectionOf(delta)
                _anchor = value
                _lastProgressUtc = now
            End If
            ' Otherwise the change is within the threshold and is ignored.
        End If
        Return _direction <> previous
    End Function

    ''' <summary>Ends the motion when no progress came within <see cref="StopMs"/> ms.
    ''' True if the motion state changed.</summary>
    Public Function Tick() As Boolean
        ' Standing is reached only here, because OnBearing never returns to None. Tick must
        ' therefore be called periodically.
        If _direction = ClassRotatorHoldTurn.TurnDirection.None Then Return False
        Dim quiet As Double = (_clock() - _lastProgressUtc).TotalMilliseconds
        If quiet < StopMs Then Return False
        ' The anchor stays at the last progress point, so the next start is measured from there.
        _direction = ClassRotatorHoldTurn.TurnDirection.None
        Return True
    End Function

    Private Shared Function DirectionOf(delta As Double) As ClassRotatorHoldTurn.TurnDirection
        ' delta is never 0 here, because callers pass only |delta| ≥ StartDegrees.
        Return If(delta > 0.0, ClassRotatorHoldTurn.TurnDirection.Clockwise, ClassRotatorHoldTurn.TurnDirection.CounterClockwise)
    End Function
End Class
End Namespace
