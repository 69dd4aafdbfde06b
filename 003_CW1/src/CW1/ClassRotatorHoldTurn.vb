Namespace CW1
''' <summary>
''' "Hold to turn" logic for the rotator remote control.
'''
''' While the client holds a direction button it sends a keep-alive every few hundred
''' milliseconds. The hold steers the rotor in steps of at most <see cref="LeadDegrees"/>
''' degrees towards the next north/south line in the direction of travel, stopping
''' <see cref="LineMarginDegrees"/> short of it. Once the antenna stands still at the line
''' it is sent <see cref="LeadDegrees"/> degrees past it (crossing phase). A turn-back of
''' <see cref="CrossReverseDegrees"/> degrees while crossing, or a turn-back while driving,
''' is taken as an end stop: the rotor is stopped and the direction is remembered as the limit.
''' Without keep-alive for <see cref="HoldTimeoutMs"/> ms the hold ends with a STOP.
''' </summary>
Public Class ClassRotatorHoldTurn
    ''' <summary>Direction of the turn: +1 = CW, -1 = CCW.
    ''' <see cref="TurnDirection.None"/> = no hold.</summary>
    Public Enum TurnDirection
        ''' <summary>
        ''' The values are used as the sign of travel through CInt, so Clockwise must stay +1 and
        ''' CounterClockwise -1. None gives sign 0.
        ''' </summary>
        None = 0
        Clockwise = 1
        CounterClockwise = -1
    End Enum

    ''' <summary>The phase of the hold.</summary>
    Private Enum HoldPhase
        Idle = 0
        Driving = 1
        Crossing = 2
    End Enum

    Private ReadOnly _steer As Action(Of Integer)
    Private ReadOnly _stopRotor As Action
    Private ReadOnly _log As Action(Of String)
    Private ReadOnly _clock As Func(Of Date)
    ''' <summary>
    ''' Guards every field below. _steer and _stopRotor run inside the lock, while log lines and
    ''' StateChanged wait for Finish, outside it.
    ''' </summary>
    Private ReadOnly _lock As New Object()

    Private _phase As HoldPhase = HoldPhase.Idle
    Private _direction As TurnDirection = TurnDirection.None
    Private _limit As TurnDirection = TurnDirection.None
    Private _bearing As Double? = Nothing
    Private _lastChangeUtc As Date = Date.MinValue
    Private _lastKeepAliveUtc As Date = Date.MinValue

    ' State held by a hold: last target sent and travel.
    Private _target As Integer? = Nothing
    Private _targetAtLine As Boolean = False
    Private _lastSteerUtc As Date = Date.MinValue
    Private _travel As Double = 0.0
    Private _bestTravel As Double = 0.0
    Private _startedStill As Boolean = False

    ' Bearing where the crossing of the line began.
    Private _crossStart As Double = 0.0

    Public Const LeadDegrees As Integer = 20
    Public Const ResteerBelowDegrees As Double = 10.0
    Public Const LineMarginDegrees As Double = 1.0
    Public Const MinStepDegrees As Double = 2.0
    Public Const SettleMs As Integer = 1000
    Public Const CrossZoneDegrees As Double = 10.0
    Public Const CrossReverseDegrees As Double = 3.0
    Public Const DriveReverseDegrees As Double = 5.0
    Public Const ArmDegrees As Double = 2.0
    Public Const KeepAliveGraceMs As Integer = 2500
    Public Const HoldTimeoutMs As Integer = 5000

    Public Event StateChanged()

    Public Sub New(steer As Action(Of Integer), stopRotor As Action, log As Action(Of String), Optional clock As Func(Of Date) = Nothing)
        _steer = steer
        _stopRotor = stopRotor
        _log = log
        _clock = If(clock, Function() Date.UtcNow)
    End Sub

    ''' <summary>Direction of the running hold, otherwise None.</summary>
    Public ReadOnly Property Direction() As TurnDirection
        Get
            SyncLock _lock
                Return _direction
            End SyncLock
        End Get
    End Property

    ''' <summary>The direction in which the last hold ended at an end stop,
    ''' otherwise <see cref="TurnDirection.None"/>.</summary>
    Public ReadOnly Property LimitDirection() As TurnDirection
        Get
            SyncLock _lock
                Return _limit
            End SyncLock
        End Get
    End Property

    ''' <summary>Start a hold in the given direction. Without a known bearing the
    ''' request is ignored.
    ''' Returns whether a hold was started.</summary>
    Public Function Start(direction As TurnDirection) As Boolean
        If direction = TurnDirection.None Then Return False
        Dim lines As New List(Of String)()
        Dim hadLimit As Boolean = False
        Dim changed As Boolean = False
        SyncLock _lock
            If _bearing Is Nothing Then
                lines.Add($"hold {DirectionWord(direction)} ignored — no bearing from PSTROTATORAZ yet.")
            Else
                Dim now As Date = _clock()
                ' Passed to Finish as "changed", so StateChanged fires only when the direction
                ' differs from the running hold or a remembered limit is cleared.
                hadLimit = (_direction <> direction) OrElse (_limit <> TurnDirection.None)
                _direction = direction
                _limit = TurnDirection.None
                _phase = HoldPhase.Driving
                _target = Nothing
                _targetAtLine = False
                _lastSteerUtc = Date.MinValue
                _travel = 0.0
                _bestTravel = 0.0
                ' The antenna counts as standing still when no bearing arrived for SettleMs. Only
                ' then can a turn-back of CrossReverseDegrees end the hold before 2° of travel.
                _startedStill = (now - _lastChangeUtc).TotalMilliseconds >= SettleMs
                _lastKeepAliveUtc = now
                lines.Add($"hold {DirectionWord(direction)} from {_bearing.Value:F1}°" &
                          If(_startedStill, " (antenna standing still).", " (antenna still moving)."))
                Evaluate(now, lines)
                changed = True
            End If
        End SyncLock
        Finish(lines, hadLimit)
        Return changed
    End Function

    ''' <summary>Keep-alive received from the client. When it comes back after more than
    ''' <see cref="KeepAliveGraceMs"/> ms of silence, the hold continues turning.</summary>
    Public Sub KeepAlive()
        Dim lines As New List(Of String)()
        SyncLock _lock
            If _phase = HoldPhase.Idle Then Return
            Dim now As Date = _clock()
            ' During silence beyond the grace period Evaluate sent no targets, so steering
            ' restarts here. Regular keep-alives leave steering to Tick and OnBearing.
            Dim resumed As Boolean = (now - _lastKeepAliveUtc).TotalMilliseconds > KeepAliveGraceMs
            _lastKeepAliveUtc = now
            If resumed Then
                lines.Add("hold: keep-alive back — turning on.")
                Evaluate(now, lines)
            End If
        End SyncLock
        Finish(lines, False)
    End Sub

    ''' <summary>The button was released: the rotor is stopped and the hold ends.</summary>
    Public Sub Release()
        Dim lines As New List(Of String)()
        Dim changed As Boolean = False
        SyncLock _lock
            If _phase = HoldPhase.Idle Then Return
            _stopRotor()
            lines.Add($"hold {DirectionWord(_direction)} released at {BearingText()} — STOP.")
            EndHold(TurnDirection.None)
            changed = True
        End SyncLock
        Finish(lines, changed)
    End Sub

    ''' <summary>Another command (<paramref name="reason"/>) replaces the hold: the hold
    ''' and a remembered limit end without a STOP.</summary>
    Public Sub Cancel(reason As String)
        Dim lines As New List(Of String)()
        Dim changed As Boolean = False
        SyncLock _lock
            ' With no hold but a remembered limit, the limit is cleared without a log line and
            ' StateChanged still fires.
            If _phase = HoldPhase.Idle AndAlso _limit = TurnDirection.None Then Return
            If _phase <> HoldPhase.Idle Then
                lines.Add($"hold {DirectionWord(_direction)} replaced by {reason}.")
            End If
            EndHold(TurnDirection.None)
            changed = True
        End SyncLock
        Finish(lines, changed)
    End Sub

    ''' <summary>A new bearing was reported. Tracks the crossing of the line, the travel
    ''' of the hold and a turn-back at an end stop.</summary>
    Public Sub OnBearing(azimuth As Double)
        Dim lines As New List(Of String)()
        Dim changed As Boolean = False
        SyncLock _lock
            Dim now As Date = _clock()
            Dim previous As Double? = _bearing
            _bearing = Norm360(azimuth)
            ' Bearing and change time are kept while idle too, so Start has a bearing and can
            ' judge whether the antenna stands still.
            _lastChangeUtc = now
            If _phase = HoldPhase.Idle Then Return
            Dim sign As Integer = CInt(_direction)
            If _phase = HoldPhase.Crossing Then
                ' Travel since the crossing began, positive in the hold direction. Example CW from
                ' 359.5°: 2.5° gives +3.0 (crossed), 356.0° gives -3.5 (end stop).
                Dim reversed As Double = SignedDelta(_crossStart, _bearing.Value) * sign
                If reversed <= -CrossReverseDegrees Then
                    ' The antenna turned back from the line: end stop.
                    _stopRotor()
                    lines.Add($"hold {DirectionWord(_direction)}: antenna turned back at the {LineName(_crossStart, _direction)} line " &
                              $"({_crossStart:F1}° -> {_bearing.Value:F1}°) — end stop, STOP.")
                    EndHold(_direction)
                    changed = True
                ElseIf reversed >= CrossReverseDegrees Then
                    lines.Add($"hold {DirectionWord(_direction)}: crossed the {LineName(_crossStart, _direction)} line ({_bearing.Value:F1}°).")
                    _phase = HoldPhase.Driving
                    ' Driving resumes with the travel already made past the line, so the turn-back
                    ' rule keeps its reference.
                    _travel = reversed
                    _bestTravel = reversed
                    _targetAtLine = False
                    Evaluate(now, lines)
                End If
            Else
                ' Driving phase: accumulate the travel in the direction of the hold.
                If previous IsNot Nothing Then
                    ' SignedDelta handles the wrap: 359° to 1° adds +2 for CW and -2 for CCW.
                    Dim delta As Double = SignedDelta(previous.Value, _bearing.Value)
                    _travel += delta * sign
                    If _travel > _bestTravel Then _bestTravel = _travel
                End If
                ' End-stop rule: once the antenna has moved, a turn-back of DriveReverseDegrees
                ' from the farthest point counts as an end stop; before that, CrossReverseDegrees,
                ' and only when the hold started with the antenna standing still.
                Dim ceiling As Double = If(_bestTravel >= 2.0, DriveReverseDegrees, CrossReverseDegrees)
                ' Example: best travel 12°, now 7° is a turn-back of 5 ≥ DriveReverseDegrees, so
                ' STOP. A hold started while the antenna was moving ignores turn-backs until its
                ' best travel reaches 2°.
                If (_bestTravel >= 2.0 OrElse _startedStill) AndAlso _bestTravel - _travel >= ceiling Then
                    _stopRotor()
                    lines.Add($"hold {DirectionWord(_direction)}: antenna turned back {(_bestTravel - _travel):F1}° at {_bearing.Value:F1}° — end stop, STOP.")
                    EndHold(_direction)
                    changed = True
                Else
                    Evaluate(now, lines)
                End If
            End If
        End SyncLock
        Finish(lines, changed)
    End Sub

    ''' <summary>Periodic check: without keep-alive from the client for
    ''' <see cref="HoldTimeoutMs"/> ms the rotor is stopped and the hold ends.</summary>
    Public Sub Tick()
        Dim lines As New List(Of String)()
        Dim changed As Boolean = False
        SyncLock _lock
            If _phase = HoldPhase.Idle Then Return
            Dim now As Date = _clock()
            Dim silence As Double = (now - _lastKeepAliveUtc).TotalMilliseconds
            If silence >= HoldTimeoutMs Then
                _stopRotor()
                lines.Add($"hold {DirectionWord(_direction)}: no keep-alive from the client for {silence / 1000.0:F1} s at {BearingText()} — STOP.")
                EndHold(TurnDirection.None)
                changed = True
            Else
                Evaluate(now, lines)
            End If
        End SyncLock
        Finish(lines, changed)
    End Sub

    ' --- inside SyncLock ---

    ''' <summary>Steers the driving hold: a target at most <see cref="LeadDegrees"/> degrees
    ''' ahead and <see cref="LineMarginDegrees"/> short of the line, renewed when the antenna
    ''' is within <see cref="ResteerBelowDegrees"/> degrees of the last target. When the antenna
    ''' stands still at the line for <see cref="SettleMs"/> ms, the crossing phase starts with
    ''' a target <see cref="LeadDegrees"/> degrees past the line.</summary>
    Private Sub Evaluate(now As Date, lines As List(Of String))
        If _phase <> HoldPhase.Driving OrElse _bearing Is Nothing Then Return
        ' No keep-alive within the grace period: wait for the client or for Tick.
        If (now - _lastKeepAliveUtc).TotalMilliseconds > KeepAliveGraceMs Then Return
        Dim bearing As Double = _bearing.Value
        Dim sign As Integer = CInt(_direction)
        ' Example CW at 150°: 30° to the south line minus 1 gives 29, so step 20 and target 170°.
        ' At 161° the distance is 18, giving target 179°, marked as at the line.
        Dim distance As Double = DistanceToLine(bearing, _direction) - LineMarginDegrees
        If distance >= MinStepDegrees Then
            Dim [step] As Double = Math.Min(LeadDegrees, distance)
            Dim target As Integer = WholeDegrees(bearing + sign * [step])
            Dim resteer As Boolean
            If _target Is Nothing Then
                resteer = True
            Else
                ' A new target goes out only when the antenna is within ResteerBelowDegrees of the
                ' last one, or past it, and the target moved by at least 1°. This way the same
                ' target is not resent on every tick.
                resteer = SignedDelta(bearing, _target.Value) * sign < ResteerBelowDegrees AndAlso Math.Abs(SignedDelta(_target.Value, target)) >= 1.0
            End If
            If resteer Then
                _target = target
                _targetAtLine = (distance <= LeadDegrees)
                _lastSteerUtc = now
                _steer(target)
                lines.Add($"hold {DirectionWord(_direction)}: {bearing:F1}° -> target {target}°" &
                          If(_targetAtLine, $" (1° short of the {LineName(bearing, _direction)} line)", "") & ".")
            End If
        End If
        ' At the line and quiet since the last steer or bearing change: cross the line.
        Dim crossing As Boolean = (distance < MinStepDegrees) OrElse (_targetAtLine AndAlso distance <= CrossZoneDegrees)
        ' Crossing waits SettleMs after the later of the last steer and the last bearing change,
        ' so a freshly sent target or a moving antenna delays it.
        Dim quiet As Date = If(_lastSteerUtc > _lastChangeUtc, _lastSteerUtc, _lastChangeUtc)
        If crossing AndAlso (now - quiet).TotalMilliseconds >= SettleMs Then
            Dim preTarget As Integer = WholeDegrees(LineAhead(bearing, _direction) + sign * LeadDegrees)
            _phase = HoldPhase.Crossing
            _crossStart = bearing
            _target = preTarget
            _targetAtLine = False
            _steer(preTarget)
            lines.Add($"hold {DirectionWord(_direction)}: standing at {bearing:F1}°, crossing the {LineName(bearing, _direction)} line -> target {preTarget}° " &
                      "(a turn-back means the end stop is there).")
        End If
    End Sub

    ''' <summary>Ends the hold and remembers <paramref name="limit"/> as the end-stop direction.</summary>
    Private Sub EndHold(limit As TurnDirection)
        ' Bearing and travel values survive here. Start resets the travel fields before the next
        ' hold.
        _phase = HoldPhase.Idle
        _direction = TurnDirection.None
        _limit = limit
        _target = Nothing
        _targetAtLine = False
    End Sub

    ''' <summary>The current bearing as text for the log.</summary>
    Private Function BearingText() As String
        If _bearing Is Nothing Then Return "unknown bearing"
        Return $"{_bearing.Value:F1}°"
    End Function

    ''' <summary>Single exit: logs the lines outside the lock and
    ''' raises StateChanged if "changed".</summary>
    Private Sub Finish(lines As List(Of String), changed As Boolean)
        ' Runs outside the lock, so a slow log or StateChanged handler does not block other
        ' callers of this class.
        If _log IsNot Nothing Then
            For Each line In lines
                _log(line)
            Next
        End If
        If changed Then RaiseEvent StateChanged()
    End Sub

    ''' <summary>Normalizes an azimuth to 0..360.</summary>
    Friend Shared Function Norm360(value As Double) As Double
        ' Mod keeps the sign of the dividend: -10 Mod 360 is -10, which is corrected to 350.
        Dim normalized As Double = value Mod 360.0
        If normalized < 0 Then normalized += 360.0
        ' A tiny negative input plus 360 can round to exactly 360.0. This brings it back to 0.
        If normalized >= 360.0 Then normalized -= 360.0
        Return normalized
    End Function

    ''' <summary>An azimuth as a whole number of degrees in 0..359.</summary>
    Friend Shared Function WholeDegrees(value As Double) As Integer
        ' Rounding can reach 360 (359.6 gives 360), which Mod maps to 0.
        Return CInt(Math.Round(Norm360(value), MidpointRounding.AwayFromZero)) Mod 360
    End Function

    ''' <summary>Signed difference of two azimuths in the interval -180..180 (+ = CW).</summary>
    Friend Shared Function SignedDelta(fromDeg As Double, toDeg As Double) As Double
        Dim delta As Double = Norm360(toDeg - fromDeg)
        ' Example 350° to 10°: Norm360(-340) = 20. An exact 180 stays +180, so it counts as CW.
        If delta > 180.0 Then delta -= 360.0
        Return delta
    End Function

    ''' <summary>Distance to the next north/south line in the direction of travel.</summary>
    Friend Shared Function DistanceToLine(bearing As Double, direction As TurnDirection) As Double
        Dim value As Double = Norm360(bearing)
        If direction = TurnDirection.Clockwise Then
            ' CW from 90° is 90° to the south line, and from 270° it is 90° to the north line. A
            ' bearing exactly on a line gives 180, so the line counts as passed.
            Return If(value < 180.0, 180.0 - value, 360.0 - value)
        Else
            ' CCW from 270° is 90° to the south line, and from 90° it is 90° to the north line.
            Return If(value > 180.0, value - 180.0, value)
        End If
    End Function

    ''' <summary>The next north/south line (0 or 180) in the direction of travel.</summary>
    Friend Shared Function LineAhead(bearing As Double, direction As TurnDirection) As Integer
        Dim value As Double = Norm360(bearing)
        If direction = TurnDirection.Clockwise Then
            ' Returns the line DistanceToLine measures to, since both split at 180 the same way.
            Return If(value < 180.0, 180, 0)
        Else
            Return If(value > 180.0, 180, 0)
        End If
    End Function

    ''' <summary>The name of the line ahead, for logging.</summary>
    Private Shared Function LineName(bearing As Double, direction As TurnDirection) As String
        Return If(LineAhead(bearing, direction) = 180, "south", "north")
    End Function

    ''' <summary>The short name of the direction of travel (for logging).</summary>
    Private Shared Function DirectionWord(direction As TurnDirection) As String
        Select Case direction
            Case TurnDirection.Clockwise : Return "CW"
            Case TurnDirection.CounterClockwise : Return "CCW"
            Case Else : Return "-"
        End Select
    End Function
End Class
End Namespace
