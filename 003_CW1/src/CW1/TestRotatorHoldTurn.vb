' Runs self tests of the rotator hold-turn logic, the motion detector, the rotator payload keys,
' the guest command filter, a real UDP exchange with a fake rotator controller and the rotator
' window, and returns a PASS/FAIL report with a summary on top. RunTests hands one shared ok
' callback to each test group in a fixed order. The hold and motion tests drive their own clocks,
' so timing checks are exact. The UDP test runs on loopback in real time, and the window tests
' reach private fields and methods of the form by reflection. Every picture goes to one folder
' under the temp path.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text

Namespace CW1

' ============================================================================
'  Self tests for the rotator antenna controls:
'    * ClassRotatorHoldTurn: helpers, hold, release, keep-alive timeout,
'      line crossing, net-track end stop, cancel,
'    * ClassRotatorMotionDetector: movement versus wobble,
'    * the TURN / LIMIT / MOVE payload keys,
'    * the guest (RX-only secret) policy for TURN / STOP,
'    * a loopback UDP exchange with a fake PSTRotatorAZ,
'    * FormRemoteConnectRotator: layout (nothing overlapping, everything
'      inside the window, legible readout), the turn buttons, the MOVING LED,
'      the status line and the compact STOP,
'  and pictures of the window for a manual check.
' ============================================================================
Module TestRotatorHoldTurn

    ''' <summary>
    ''' Binding flags used by every reflection lookup here, so that private, protected and shared
    ''' members of the form and of Control are found.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or
                                           BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>
    ''' The exact datagram the fake controller must receive for a stop; several UDP checks compare
    ''' the received payload against it.
    ''' </summary>
    Private Const StopText As String = "<PST><STOP>1</STOP></PST>"

    ''' <summary>
    ''' Fixed start of every test clock, so that timings computed from it repeat identically on each
    ''' run.
    ''' </summary>
    Private ReadOnly T0 As New DateTime(2026, 11, 20, 12, 0, 0, DateTimeKind.Utc)

    ''' <summary>
    ''' Runs every test group and returns the report text; a summary line is put in front once the
    ''' counts are final.
    ''' </summary>
    Public Function RunTests() As String
        ' Collects one PASS or FAIL line per check plus any measurements and rendered file paths
        ' that the groups add.
        Dim output As New StringBuilder
        Dim passed = 0
        Dim failed = 0
        ' Shared assertion callback: counts the result and writes its line, so each group records
        ' checks without keeping its own totals.
        Dim ok As Action(Of Boolean, String) =
            Sub(condition, name)
                If condition Then
                    passed += 1
                    output.AppendLine("PASS " & name)
                Else
                    failed += 1
                    output.AppendLine("FAIL " & name)
                End If
            End Sub

        ' Creating Windows Forms controls can install a Windows Forms synchronization context on
        ' this thread; it is saved here and restored in Finally so the caller's context is
        ' unchanged afterwards.
        Dim saved = Threading.SynchronizationContext.Current
        ' The groups run in this order; an exception stops all the groups after it and counts as a
        ' single failure.
        Try
            RunHelperTests(ok)
            RunHoldLogicTests(ok)
            RunMotionTests(ok)
            RunPayloadTests(ok)
            RunGuestPolicyTests(ok)
            ' The UDP and window groups also get the output builder, so they can add measurements
            ' and log lines under their checks.
            RunAdapterUdpTests(ok, output)
            RunWindowTests(ok, output)
            RenderManualPictures(ok, output)
        Catch ex As Exception
            failed += 1
            output.AppendLine("FAIL exception: " & ex.ToString)
        Finally
            ' Restored even when a group throws, so a failed run leaves the thread in its original
            ' state.
            Threading.SynchronizationContext.SetSynchronizationContext(saved)
        End Try

        ' Inserted at position 0 after all groups finish, because the counts are only known then.
        output.Insert(0, $"Rotator hold-turn tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        Return output.ToString
    End Function

    ' ------------------------------------------------------------------ helpers
    Private Sub RunHelperTests(ok As Action(Of Boolean, String))
        ' Clockwise and counterclockwise shortcuts used by the helper checks below.
        Dim cw = ClassRotatorHoldTurn.TurnDirection.Clockwise
        Dim ccw = ClassRotatorHoldTurn.TurnDirection.CounterClockwise

        ' Clockwise distance to the next north or south line, for example 179.5 is 0.5 from 180,
        ' 350 is 10 from 360, and a bearing of 0 already sits on north, so the next line ahead is
        ' south, 180 away.
        ok(ClassRotatorHoldTurn.DistanceToLine(179.5, cw) = 0.5 AndAlso
           ClassRotatorHoldTurn.DistanceToLine(0, cw) = 180 AndAlso
           ClassRotatorHoldTurn.DistanceToLine(350, cw) = 10,
           "helpers: clockwise distance to the next north/south line")
        ' Counterclockwise, a bearing of 0 counts as standing on north with distance 0, while 190
        ' is 10 above 180 and 10 is 10 above 0.
        ok(ClassRotatorHoldTurn.DistanceToLine(0, ccw) = 0 AndAlso
           ClassRotatorHoldTurn.DistanceToLine(190, ccw) = 10 AndAlso
           ClassRotatorHoldTurn.DistanceToLine(10, ccw) = 10,
           "helpers: counterclockwise distance to the next line")
        ' The line ahead is 0 or 180: counterclockwise from 10 it is north (0), clockwise from 350
        ' north is reported as 0 rather than 360.
        ok(ClassRotatorHoldTurn.LineAhead(10, ccw) = 0 AndAlso
           ClassRotatorHoldTurn.LineAhead(350, cw) = 0 AndAlso
           ClassRotatorHoldTurn.LineAhead(170, cw) = 180 AndAlso
           ClassRotatorHoldTurn.LineAhead(190, ccw) = 180,
           "helpers: line ahead")
        ' Targets are rounded to whole degrees and wrapped: 359.6 rounds to 360, which becomes 0;
        ' -20 becomes 340; 380 becomes 20.
        ok(ClassRotatorHoldTurn.WholeDegrees(359.6) = 0 AndAlso
           ClassRotatorHoldTurn.WholeDegrees(-20) = 340 AndAlso
           ClassRotatorHoldTurn.WholeDegrees(380) = 20,
           "helpers: whole-degree targets wrap to 0..359")
        ' Shortest signed turn from the first bearing to the second: 350 to 10 is +20 across
        ' north, 10 to 350 is -20, and the exact half turn 90 to 270 is reported as +180.
        ok(ClassRotatorHoldTurn.SignedDelta(350, 10) = 20 AndAlso
           ClassRotatorHoldTurn.SignedDelta(10, 350) = -20 AndAlso
           ClassRotatorHoldTurn.SignedDelta(90, 270) = 180,
           "helpers: shortest signed turn")
    End Sub

    ' Hold / release / end stop / net tracking / line crossing / keep-alive
    ' timeout of the turn button.
    Private Sub RunHoldLogicTests(ok As Action(Of Boolean, String))
        ' Direction shortcuts for the hold scenarios; each scenario below starts from a new
        ' HoldRig so no state carries over.
        Dim cw = ClassRotatorHoldTurn.TurnDirection.Clockwise
        Dim ccw = ClassRotatorHoldTurn.TurnDirection.CounterClockwise

        ' No bearing yet: the turn button does not start.
        Dim rig As New HoldRig
        ' With no bearing received yet, Start must return False, send nothing and leave the
        ' direction at None.
        ok(Not rig.Hold.Start(cw) AndAlso rig.Take() = "" AndAlso
           rig.Hold.Direction = ClassRotatorHoldTurn.TurnDirection.None,
           "hold: no bearing yet -> not started, nothing sent")

        ' Holding clockwise from 90 degrees: the target is 20 degrees ahead
        ' and moves forward with the antenna.
        rig = New HoldRig
        ' StandingAt feeds 90 and then lets two seconds pass without movement, so the hold sees an
        ' antenna standing still at 90.
        rig.StandingAt(90)
        ' The first steer goes 20 degrees ahead (90 + 20 = 110), and the state change is raised
        ' exactly once.
        ok(rig.Hold.Start(cw) AndAlso rig.Take() = "STEER 110" AndAlso
           rig.Hold.Direction = cw AndAlso rig.StateChanges = 1,
           "hold CW at 90°: target 110° (20° ahead), TURN reported")
        ' At 95 and 100 the target 110 is still 15 and 10 degrees ahead, so there must be no new
        ' steer.
        rig.Bearing(95)
        rig.Bearing(100)
        ok(rig.Take() = "",
           "hold CW: no re-steer while the target is still 10° or more ahead (95°, 100°)")
        ' At 101 the target is only 9 degrees ahead, below 10, so it moves to 101 + 20 = 121.
        rig.Bearing(101)
        ok(rig.Take() = "STEER 121",
           "hold CW: 9° short of the target -> moved forward to 121°")

        ' Release: STOP, no TURN, made once.
        rig.Advance(300)
        ' Release after 300 ms must send one STOP, clear both the turn and the end-stop direction
        ' and raise the second state change.
        rig.Hold.Release()
        ok(rig.Take() = "STOP" AndAlso
           rig.Hold.Direction = ClassRotatorHoldTurn.TurnDirection.None AndAlso
           rig.Hold.LimitDirection = ClassRotatorHoldTurn.TurnDirection.None AndAlso
           rig.StateChanges = 2,
           "hold CW: release -> STOP, no TURN, no end stop")
        ' After release, a bearing, a tick 6 s later, a keep-alive and a second release must all
        ' stay silent, so release ends the hold for good.
        rig.Bearing(104)
        ' Six seconds is past the 5 s keep-alive timeout checked below, so a leftover timer would
        ' show up here as a stray STOP.
        rig.Advance(6000)
        rig.Hold.Tick()
        rig.Hold.KeepAlive()
        rig.Hold.Release()
        ok(rig.Take() = "",
           "hold: after release no bearing, tick, keep-alive or second release sends anything")

        ' Keep-alive timeout: after 5.0 s without a keep-alive the turn stops
        ' with only STOP (no end stop); after the timeout a keep-alive does
        ' not start it again.
        rig = New HoldRig
        ' Timeout scenario: start clockwise at 90, which sends STEER 110, taken and discarded on
        ' the next lines.
        rig.StandingAt(90)
        rig.Hold.Start(cw)
        rig.Take()
        ' Bearing 101 comes 3 s later without a keep-alive; at 101 the target would normally move
        ' forward to 121.
        rig.Bearing(101, 3000, False)         ' keep-alive 3.0 s ago
        ' With the keep-alive 3 s old the hold stays on but must not move the target on, so the
        ' antenna runs out only to 110.
        rig.Hold.Tick()
        ok(rig.Take() = "" AndAlso rig.Hold.Direction = cw,
           "keep-alive 3.0 s old: target not moved forward, hold still on (antenna runs out to 110°)")
        ' A fresh keep-alive resets the age to zero; the hold then moves the target forward at
        ' once from the last bearing 101 to 121.
        rig.Hold.KeepAlive()                  ' 0.0 s ago again
        ok(rig.Take() = "STEER 121",
           "late keep-alive: the turn is picked up again (121°)")
        ' From the last keep-alive, 4.9 s passes with no new one, as if the button had been let go
        ' without a release.
        rig.Advance(4900)
        ' the button is let go (keep-alive 4.9 s ago)
        rig.Hold.Tick()
        ' At 4.9 s the hold is still on; the limit is exceeded only after 5.0 s.
        ok(rig.Take() = "" AndAlso rig.Hold.Direction = cw,
           "keep-alive 4.9 s old: no STOP yet")
        ' Another 200 ms makes 5.1 s since the last keep-alive, past the limit.
        rig.Advance(200)
        ' Only Tick checks the timeout here, so the STOP comes from the tick without any new
        ' bearing.
        rig.Hold.Tick()                       ' keep-alive 5.1 s ago
        ' A timeout stop sends STOP only and leaves LimitDirection at None, unlike an end stop.
        ok(rig.Take() = "STOP" AndAlso
           rig.Hold.Direction = ClassRotatorHoldTurn.TurnDirection.None AndAlso
           rig.Hold.LimitDirection = ClassRotatorHoldTurn.TurnDirection.None,
           "keep-alive 5.1 s old: STOP, hold ended (no end stop reported)")
        ' After the timeout neither a keep-alive nor a new bearing may restart the turn; only a
        ' new Start would.
        rig.Hold.KeepAlive()
        rig.Bearing(108)
        ok(rig.Take() = "" AndAlso rig.Hold.Direction = ClassRotatorHoldTurn.TurnDirection.None,
           "after the timeout a keep-alive does not restart the turn")
        ' The timeout must leave a debug log line containing the words no keep-alive.
        ok(rig.Log.Any(Function(l) l.Contains("no keep-alive")),
           "timeout written to the debug log")

        ' Crossing the line: holding clockwise from 170 degrees steers to 1
        ' degree short of the line south (180). Standing for a moment at
        ' roughly 179 degrees steers across the line (to 200); after that the
        ' target moves forward like before.
        rig = New HoldRig
        ' Line-crossing scenario: from 170 clockwise the next line is south at 180, 10 degrees
        ' away, nearer than the usual 20-degree step.
        rig.StandingAt(170)
        rig.Hold.Start(cw)
        ' The target stops 1 degree short of the line: 180 - 1 = 179.
        ok(rig.Take() = "STEER 179",
           "hold CW at 170°: target 179° (1° short of south)")
        ' Approaching 179 no further steer is sent, because the target cannot move past the line
        ' before a standstill.
        rig.Bearing(175)
        rig.Bearing(179)
        ok(rig.Take() = "",
           "approaching south: no further steer")
        ' Only 0.5 s at 179 so far; the crossing waits for a longer standstill.
        rig.Advance(500)
        rig.Hold.KeepAlive()
        rig.Hold.Tick()
        ok(rig.Take() = "",
           "at 179° for 0.5 s: still waiting for standstill")
        ' 600 ms more makes 1.1 s without movement at 179, long enough to count as standing.
        rig.Advance(600)                      ' 1.1 s of standstill
        rig.Hold.KeepAlive()
        rig.Hold.Tick()
        ' From standstill the hold steers across the line to 180 + 20 = 200.
        ok(rig.Take() = "STEER 200",
           "at 179° for 1.1 s: steers across south to 200°")
        ' At 181 the crossing is only 2 degrees on; nothing is sent and the hold stays clockwise.
        rig.Bearing(181)
        ok(rig.Take() = "" AndAlso rig.Hold.Direction = cw,
           "crossing: 2° on, nothing yet")
        ' At 183 and 188 the line is crossed for certain and no end stop is set; 188 is still 12
        ' degrees short of 200, so no re-steer yet.
        rig.Bearing(183)
        rig.Bearing(188)
        ok(rig.Take() = "" AndAlso rig.Hold.Direction = cw AndAlso
           rig.Hold.LimitDirection = ClassRotatorHoldTurn.TurnDirection.None,
           "crossed south (183°): turning on, no end stop")
        ' At 191 the target 200 is only 9 ahead, so the normal rule resumes: 191 + 20 = 211.
        rig.Bearing(191)
        ok(rig.Take() = "STEER 211",
           "after the crossing the target moves forward as before (211°)")

        ' Turning-back scenario: the same approach to 179 and the same steer across to 200, whose
        ' STEER is discarded by Take.
        rig = New HoldRig
        rig.StandingAt(170)
        rig.Hold.Start(cw)
        rig.Bearing(179)
        rig.Advance(1100)
        rig.Hold.KeepAlive()
        rig.Hold.Tick()                       ' at 179° for 1.1 s -> steer to 200
        rig.Take()
        ' 177 is 2 degrees the wrong way from 179, not yet enough for an end stop.
        rig.Bearing(177)
        ok(rig.Take() = "",
           "crossing: 2° the wrong way, nothing yet")
        ' 175.5 is 3.5 degrees back from 179, which the hold must treat as the rotor refusing to
        ' cross.
        rig.Bearing(175.5)                    ' turned back 3.5°
        ' An end stop sends STOP, ends the hold and records the blocked sense in LimitDirection,
        ' here clockwise.
        ok(rig.Take() = "STOP" AndAlso
           rig.Hold.Direction = ClassRotatorHoldTurn.TurnDirection.None AndAlso
           rig.Hold.LimitDirection = cw,
           "crossing turned back 3.5° -> STOP, end stop clockwise (LIMIT=CW)")
        ' Once stopped at an end stop, a keep-alive and a tick 6 s later must not produce a
        ' timeout STOP.
        rig.Hold.KeepAlive()
        rig.Advance(6000)
        rig.Hold.Tick()
        ok(rig.Take() = "",
           "after the end stop: keep-alives and ticks send nothing")
        ' A new press turns the other way and clears the end stop.
        rig.Hold.Start(ccw)
        ' A press the other way clears the end stop; the target is 175.5 - 20 = 155.5, rounded to
        ' whole degrees as 156.
        ok(rig.Hold.LimitDirection = ClassRotatorHoldTurn.TurnDirection.None AndAlso
           rig.Hold.Direction = ccw AndAlso
           rig.Take() = "STEER 156",
           "a new press the other way clears the end stop and turns (156°)")

        ' Counterclockwise: from 10 degrees the target is 1 degree short of
        ' north; from standstill at roughly 1 degree the hold steers across
        ' north to 340 and on counterclockwise.
        rig = New HoldRig
        ' Counterclockwise from 10 the next line is north at 0, so the target is 0 + 1 = 1.
        rig.StandingAt(10)
        rig.Hold.Start(ccw)
        ok(rig.Take() = "STEER 1",
           "hold CCW at 10°: target 1° (1° short of north)")
        ' The bearing reaches 1 and stays 1.1 s; the tick then counts it as standing.
        rig.Bearing(1)
        rig.Advance(1100)
        rig.Hold.KeepAlive()
        rig.Hold.Tick()
        ' From standstill the hold steers across north: 0 - 20 wraps to 340.
        ok(rig.Take() = "STEER 340",
           "standing at 1°: steers across north to 340°")
        ' At 358 the crossing is done counterclockwise with nothing to send, since 340 is still 18
        ' ahead.
        rig.Bearing(358)
        ok(rig.Hold.Direction = ccw AndAlso rig.Take() = "",
           "crossed north counterclockwise (358°)")

        ' Clockwise across north: from 350 degrees the target stops 1 degree
        ' short of north; after the standstill the hold steers across.
        rig = New HoldRig
        ' Clockwise from 350 the line ahead is north, reported as 0; the target is 1 short of it,
        ' 359.
        rig.StandingAt(350)
        rig.Hold.Start(cw)
        ok(rig.Take() = "STEER 359",
           "hold CW at 350°: target 359°")
        ' Standing at 359 for 1.1 s leads to the steer across north: 0 + 20 = 20.
        rig.Bearing(359)
        rig.Advance(1100)
        rig.Hold.KeepAlive()
        rig.Hold.Tick()
        ok(rig.Take() = "STEER 20",
           "standing at 359°: steers across north to 20°")

        ' Already within 1 degree, standing still: no wait, one steer across
        ' the line.
        rig = New HoldRig
        ' Pressed at 179.5, already within 1 degree of the line and standing still for 2 s, the
        ' hold skips the wait.
        rig.StandingAt(179.5)
        rig.Hold.Start(cw)
        ' A single steer goes straight across to 200, with no intermediate STEER 179.
        ok(rig.Take() = "STEER 200",
           "pressed at 179.5° standing still: one steer straight across south (200°)")

        ' Net tracking: 3 degrees back from the furthest point reached is
        ' tolerated, 5.5 degrees is not.
        rig = New HoldRig
        ' Net-tracking scenario: the hold remembers the furthest bearing reached in the turning
        ' sense and measures any turning back from it.
        rig.StandingAt(90)
        rig.Hold.Start(cw)
        rig.Take()
        rig.Bearing(92)
        rig.Bearing(95)
        rig.Bearing(99)
        ' The furthest point is 99; 96 is 3 degrees back, which the test requires to be tolerated.
        rig.Bearing(96)                       ' 3° back
        ok(rig.Take() = "" AndAlso rig.Hold.Direction = cw,
           "net: 3° back from the furthest point is tolerated")
        ' 93.5 is 5.5 degrees back from 99, which must give STOP and a clockwise end stop.
        rig.Bearing(93.5)                     ' 5.5° back
        ok(rig.Take() = "STOP" AndAlso rig.Hold.LimitDirection = cw,
           "net: 5.5° back -> STOP, end stop")

        ' Pressed while the rotor is still running out the other way
        ' (120 -> 118): running out further that way first is no end stop.
        rig = New HoldRig
        ' Two bearings 200 ms apart show the rotor running counterclockwise (120 to 118) before
        ' the press, without StandingAt.
        rig.Hold.OnBearing(120)
        rig.Advance(200)
        rig.Hold.OnBearing(118)
        ' Start uses the latest bearing, so the target is 118 + 20 = 138.
        rig.Hold.Start(cw)
        ' STEER 138 is the only command expected after the press.
        ok(rig.Take() = "STEER 138",
           "pressed while still moving: target 138°")
        ' The rotor runs on to 114.5, 3.5 degrees further the other way, then comes back to 118;
        ' this overrun must not count as an end stop.
        rig.Bearing(116)
        rig.Bearing(114.5)
        rig.Bearing(115)
        rig.Bearing(118)
        ok(rig.Take() = "" AndAlso rig.Hold.Direction = cw AndAlso
           rig.Hold.LimitDirection = ClassRotatorHoldTurn.TurnDirection.None,
           "rotor running out 3.5° the other way first: no end stop")

        ' Pressed just past south (180.3°): the target is 200°; turning the
        ' wrong way to 177° gives STOP and the end stop.
        rig = New HoldRig
        ' Pressed at 180.3, just past south, so the line at 180 lies behind the turn.
        rig.StandingAt(180.3)
        rig.Hold.Start(cw)
        ok(rig.Take() = "STEER 200",
           "pressed at 180.3° (just past south): target 200°")
        ' 180.3 + 20 = 200.3 becomes target 200; then the bearing goes backwards to 179.5 and 177.
        rig.Bearing(179.5)
        rig.Bearing(177)
        ' 177 is 3.3 degrees back from the press point 180.3, and this case must end in STOP with
        ' a clockwise end stop.
        ok(rig.Take() = "STOP" AndAlso rig.Hold.LimitDirection = cw,
           "turning the wrong way from standstill: STOP after 3.3°, end stop")

        ' Cancel (steer / STOP button press): ends the hold turn locally,
        ' sends nothing from the hold, no re-steer, no STOP.
        rig = New HoldRig
        ' Cancel scenario: a counterclockwise hold from 90 with its first steer discarded and the
        ' state-change count recorded.
        rig.StandingAt(90)
        rig.Hold.Start(ccw)
        rig.Take()
        Dim changes = rig.StateChanges
        ' Cancel takes a reason text and ends the hold without sending anything, because the
        ' command that caused it sends its own steer or STOP.
        rig.Hold.Cancel("a steer to 200°")
        ' Exactly one more state change is expected, so the window can clear TURN.
        ok(rig.Take() = "" AndAlso
           rig.Hold.Direction = ClassRotatorHoldTurn.TurnDirection.None AndAlso
           rig.StateChanges = changes + 1,
           "cancel (steer / STOP button): hold ended, nothing sent from the hold, TURN cleared")
        ' After a cancel, neither a bearing nor a 6 s silence may lead to a re-steer or a timeout
        ' STOP.
        rig.Bearing(80)
        rig.Advance(6000)
        rig.Hold.Tick()
        ok(rig.Take() = "",
           "after cancel: no re-steer, no timeout STOP")
    End Sub

    ' Movement detection for the MOVING LED: steady progress counts, wobble
    ' between two neighbouring degrees does not.
    Private Sub RunMotionTests(ok As Action(Of Boolean, String))
        ' Direction shortcuts compared against the detector's Direction property.
        Dim cw = ClassRotatorHoldTurn.TurnDirection.Clockwise
        Dim ccw = ClassRotatorHoldTurn.TurnDirection.CounterClockwise
        Dim none = ClassRotatorHoldTurn.TurnDirection.None

        ' The detector reads the local variable now through its clock function, so moving now
        ' moves the detector's clock.
        Dim now = T0
        ' The detector is built with this clock function; later scenarios replace both now and the
        ' detector.
        Dim det As New ClassRotatorMotionDetector(Function() now)
        ' Bearing update after the given time advance.
        Dim bearing As Func(Of Double, Integer, Boolean) =
            Function(az, afterMs)
                ' Each bearing call first advances the clock and then returns OnBearing's result,
                ' which the checks read as a change of direction.
                now = now.AddMilliseconds(afterMs)
                Return det.OnBearing(az)
            End Function

        ' A bearing flipping between 213 and 214 degrees every second is
        ' wobble, never progress.
        Dim flips = 0
        ' Ten rounds of 213 and 214 alternating each second, with a Tick after each; any True
        ' result counts as a flip.
        For i = 0 To 9
            ' Even rounds give 213, odd rounds 214, so the bearing never gets further than 1
            ' degree from where it started.
            If bearing(If(i Mod 2 = 0, 213.0, 214.0), 1000) Then flips += 1
            If det.Tick() Then flips += 1
        Next
        ' The wobble must never start motion, and the direction must stay None.
        ok(flips = 0 AndAlso det.Direction = none,
           "motion: 213° / 214° flipping every second never counts as moving")

        ' From rest: 1 degree is not yet movement, 4 degrees is.
        now = T0
        det = New ClassRotatorMotionDetector(Function() now)
        ' The first bearing only sets the starting point.
        bearing(196, 0)                       ' first bearing
        ' 197 is 1 degree from rest at 196, not yet movement.
        ok(Not bearing(197, 1000) AndAlso det.Direction = none,
           "motion: 1° from rest is not yet moving")
        ' 200 is 4 degrees from the rest point 196, which switches to clockwise and returns True
        ' once.
        ok(bearing(200, 1000) AndAlso det.Direction = cw,
           "motion: 4° from rest -> turning CW")
        ' Steady progress to 204, 209 and 213 must keep clockwise without reporting another
        ' change.
        ok(Not bearing(204, 1000) AndAlso Not bearing(209, 1000) AndAlso
           Not bearing(213, 1000) AndAlso det.Direction = cw,
           "motion: further steps keep it on, no repeated change")
        ' A final 1-degree step to 214 still counts as progress, so the Tick right after it
        ' reports nothing.
        ok(Not bearing(214, 1000) AndAlso Not det.Tick(),
           "motion: a last 1° step is progress too")
        ' 1.9 s after that last progress the detector still reports turning.
        now = now.AddMilliseconds(1900)
        ok(Not det.Tick() AndAlso det.Direction = cw,
           "motion: 1.9 s without progress -> still on")
        ' 200 ms more makes 2.1 s without progress.
        now = now.AddMilliseconds(200)        ' 2.1 s without progress
        ' The Tick reports one change, to None.
        ok(det.Tick() AndAlso det.Direction = none,
           "motion: 2.1 s without progress -> stands (one change)")
        ' After standing, 1-degree jitter to 213 and 214 must not start motion again.
        ok(Not bearing(213, 1000) AndAlso Not bearing(214, 1000) AndAlso
           det.Direction = none,
           "motion: jitter after the stop stays off")

        ' Turning back: a 1 degree wobble back does not switch, 3 degrees back
        ' does.
        now = T0
        ' Turning-back scenario: rest at 100, then clockwise to 102.
        det = New ClassRotatorMotionDetector(Function() now)
        bearing(100, 0)
        bearing(102, 1000)                    ' clockwise
        ' 101 is 1 degree back from 102 and must not switch; 103 then continues clockwise.
        ok(Not bearing(101, 500) AndAlso det.Direction = cw AndAlso
           Not bearing(103, 500),
           "motion: a 1° wobble back while turning does not switch")
        ' 100 is 3 degrees back from the furthest point 103, which switches to counterclockwise.
        ok(bearing(100, 500) AndAlso det.Direction = ccw,
           "motion: 3° back -> turning CCW")

        ' Across the north line: the shortest way (358° to 1° is clockwise).
        now = T0
        det = New ClassRotatorMotionDetector(Function() now)
        ' North-crossing scenario: 358 to 1 is 3 degrees along the shortest way, which is
        ' clockwise.
        bearing(358, 0)
        ' A naive difference of 1 - 358 would be large and negative; the detector must take the
        ' shortest way through north.
        ok(bearing(1, 1000) AndAlso det.Direction = cw,
           "motion: across north 358° -> 1° is clockwise")

        ' A slow rotor at 1 degree per second is on after 2 s and stays on.
        now = T0
        det = New ClassRotatorMotionDetector(Function() now)
        ' Slow-rotor scenario: one degree per second from 50.
        bearing(50, 0)
        bearing(51, 1000)
        ' At 52, 2 degrees in 2 s, the detector must already report clockwise, although the jump
        ' test above needed 4 degrees from rest.
        ok(bearing(52, 1000) AndAlso det.Direction = cw,
           "motion: a 1°/s rotor is on after 2 s")
        ' At 53 the slow progress keeps motion on, with no change and no stop from the tick.
        ok(Not bearing(53, 1000) AndAlso Not det.Tick() AndAlso det.Direction = cw,
           "motion: 1°/s keeps it on")
    End Sub

    ''' <summary>
    ''' Checks the rotator STATUS text in both directions: the optional TURN, LIMIT and MOVE keys,
    ''' parsing of older texts and change detection.
    ''' </summary>
    Private Sub RunPayloadTests(ok As Action(Of Boolean, String))
        ' An idle model with a bearing and name; the azimuth is written with one decimal.
        Dim model As New AuxRotatorModel() With {
            .ModelId = "ROTATOR_10", .DeviceName = "Tower", .Azimuth = 123.4, .HasAzimuth = True}
        ' With no turn, limit or move set, the text carries only AZ and NAME.
        ok(ClassAuxDevicePayload.SerializeRotator(model) =
           "ROTATOR_10:STATUS:AZ=123.4,NAME=Tower",
           "payload: no TURN / LIMIT keys when idle (unchanged format)")

        ' TURN=CW is added after NAME only while TurnDirection is set.
        model.TurnDirection = "CW"
        Dim turning = ClassAuxDevicePayload.SerializeRotator(model)
        ok(turning = "ROTATOR_10:STATUS:AZ=123.4,NAME=Tower,TURN=CW",
           "payload: TURN=CW while turning")
        model.TurnDirection = ""
        model.LimitDirection = "CCW"
        Dim limited = ClassAuxDevicePayload.SerializeRotator(model)
        ok(limited = "ROTATOR_10:STATUS:AZ=123.4,NAME=Tower,LIMIT=CCW",
           "payload: LIMIT=CCW after an end stop")

        ' Parses the two texts built above, so both keys are checked through a full round trip.
        Dim a = ClassAuxDevicePayload.ParseRotator(turning)
        Dim b = ClassAuxDevicePayload.ParseRotator(limited)
        ' Each parsed model keeps only the key that was written; the azimuth is compared with a
        ' tolerance because it went through text.
        ok(a.TurnDirection = "CW" AndAlso a.LimitDirection = "" AndAlso
           b.LimitDirection = "CCW" AndAlso b.TurnDirection = "" AndAlso
           a.DeviceName = "Tower" AndAlso Math.Abs(a.Azimuth - 123.4) < 0.001,
           "payload: TURN / LIMIT parse back")

        ' MOVE: the antenna actually turns (steer to a bearing, or coasting
        ' after a turn button release). A MOVE change counts as a model
        ' change (-> STATUS).
        model.LimitDirection = ""
        ' MOVE is written after NAME in the same way as TURN and LIMIT; here TURN and LIMIT are
        ' both empty.
        model.MoveDirection = "CCW"
        Dim moving = ClassAuxDevicePayload.SerializeRotator(model)
        Dim movingParsed = ClassAuxDevicePayload.ParseRotator(moving)
        ' A clone without MOVE serves as the earlier state for the change check.
        Dim movingWithout = movingParsed.Clone
        movingWithout.MoveDirection = ""
        ok(moving = "ROTATOR_10:STATUS:AZ=123.4,NAME=Tower,MOVE=CCW" AndAlso
           movingParsed.MoveDirection = "CCW" AndAlso
           movingParsed.HasChangedFrom(movingWithout) AndAlso
           movingParsed.Clone.MoveDirection = "CCW",
           "payload: MOVE=CCW while the antenna turns, parses back, counts as a change, survives Clone")
        ' An older STATUS without the new keys must parse with all three empty.
        Dim legacy = ClassAuxDevicePayload.ParseRotator("ROTATOR_10:STATUS:AZ=12.0,NAME=Tower")
        Dim legacyJunk = ClassAuxDevicePayload.ParseRotator("ROTATOR_10:STATUS:AZ=12.0,NAME=Tower,TURN=LEFT,LIMIT=1")
        ' Unknown values such as TURN=LEFT or LIMIT=1 must be dropped, not kept as text.
        ok(legacy.TurnDirection = "" AndAlso legacy.LimitDirection = "" AndAlso
           legacy.MoveDirection = "" AndAlso
           legacyJunk.TurnDirection = "" AndAlso legacyJunk.LimitDirection = "",
           "payload: an older host's STATUS and junk values give no TURN / LIMIT")

        ' A TURN / LIMIT change also counts as a model change (-> STATUS).
        Dim withoutTurn = a.Clone
        ' Clones with the TURN or LIMIT value removed serve as the earlier states for the change
        ' checks.
        withoutTurn.TurnDirection = ""
        Dim withoutLimit = b.Clone
        withoutLimit.LimitDirection = ""
        ' A difference in TURN or LIMIT alone must count as a change, both keys must survive
        ' Clone, and a model compared with its own clone must not count as changed.
        ok(a.HasChangedFrom(withoutTurn) AndAlso b.HasChangedFrom(withoutLimit) AndAlso
           a.Clone.TurnDirection = "CW" AndAlso b.Clone.LimitDirection = "CCW" AndAlso
           Not a.HasChangedFrom(a.Clone),
           "model: a TURN or LIMIT change alone counts as a change (STATUS sent), both survive Clone")
    End Sub

    ''' <summary>
    ''' Checks that the guest filter rejects every turn and stop command for slot 10.
    ''' </summary>
    Private Sub RunGuestPolicyTests(ok As Action(Of Boolean, String))
        ' A guest holds an RX-only secret: TURN and the STOP command are
        ' blocked exactly like STEER.
        For Each cmd In {"ROTATOR_10:CMD:TURN=CW", "ROTATOR_10:CMD:TURN=CCW",
                         "ROTATOR_10:CMD:TURN=HOLD", "ROTATOR_10:CMD:TURN=STOP",
                         "ROTATOR_10:CMD:STOP"}
            ' All four TURN values and the plain STOP must be refused, just like STEER.
            ok(Not ClassRemoteGuestAccessFilter.IsAuxTrackingCommandAllowed(cmd),
               "guest (RX-only secret) blocked: " & cmd)
        Next
    End Sub

    ' -------------------------------------------- loopback UDP with the host
    ' A fake PSTRotatorAZ: answers AZ? polls with the current bearing and
    ' stores every other command with the time of arrival.
    Private Class FakePstRotator
        Implements IDisposable

        ''' <summary>
        ''' The command port this end listens on; replies go to Port + 1.
        ''' </summary>
        Public ReadOnly Port As Integer
        ''' <summary>
        ''' Commands other than the bearing poll, each with the time of arrival, filled by the
        ''' receive loop and emptied by NextCommand across threads.
        ''' </summary>
        Public ReadOnly Received As New ConcurrentQueue(Of (Payload As String, Time As DateTime))
        ''' <summary>
        ''' The last pushed bearing, returned whenever the adapter polls; it starts at 90.
        ''' </summary>
        Public Bearing As Double = 90

        ''' <summary>
        ''' One socket, bound by OpenFakePst, both receives commands and sends the replies.
        ''' </summary>
        Private ReadOnly _udp As UdpClient
        ''' <summary>
        ''' Cancelled by Dispose to end the receive loop.
        ''' </summary>
        Private ReadOnly _cts As New Threading.CancellationTokenSource

        ''' <summary>
        ''' Takes over a socket already bound to the port and starts receiving at once on the thread
        ''' pool.
        ''' </summary>
        Public Sub New(port As Integer, udp As UdpClient)
            Me.Port = port
            _udp = udp
            ' The loop's task is not kept; it ends through cancellation or a socket error.
            Task.Run(Function() ReceiveLoop())
        End Sub

        ' AZ:<deg> reply, sent to the port above the command port.
        Public Sub Push(az As Double)
            ' Stores the bearing first, so the next poll repeats it.
            Bearing = az
            ' The reply is ASCII, with one decimal and an invariant decimal point, ending in a
            ' carriage return.
            Dim reply = System.Text.Encoding.ASCII.GetBytes(
                "AZ:" & az.ToString("F1", Globalization.CultureInfo.InvariantCulture) & vbCr)
            ' The reply is always sent to loopback at Port + 1, whether it is pushed by the test
            ' or answers a poll.
            _udp.Send(reply, reply.Length, New IPEndPoint(IPAddress.Loopback, Port + 1))
        End Sub

        ' Waits for the next command (AZ? polls are answered, not stored).
        Public Function NextCommand(timeoutMs As Integer) As (Payload As String, Time As DateTime)?
            ' Checks the queue every 10 ms until the deadline.
            Dim deadline = DateTime.UtcNow.AddMilliseconds(timeoutMs)
            Do
                Dim entry As (Payload As String, Time As DateTime) = Nothing
                ' Commands come out in arrival order, one per call.
                If Received.TryDequeue(entry) Then Return entry
                Threading.Thread.Sleep(10)
            Loop While DateTime.UtcNow < deadline
            ' A timeout returns an empty nullable, which the checks test with HasValue.
            Return Nothing
        End Function

        ''' <summary>
        ''' Answers polls directly and queues everything else, until cancelled or until the socket
        ''' fails.
        ''' </summary>
        Private Async Function ReceiveLoop() As Task
            While Not _cts.IsCancellationRequested
                Try
                    ' The token-taking ReceiveAsync ends the wait when Dispose cancels.
                    Dim result = Await _udp.ReceiveAsync(_cts.Token)
                    Dim payload = System.Text.Encoding.ASCII.GetString(result.Buffer)
                    ' Only the exact poll text is answered; any other payload, even a near match,
                    ' is stored as a command.
                    If payload = "<PST>AZ?</PST>" Then
                        Push(Bearing)
                    Else
                        ' The time is taken on arrival, so the timeout test can measure when STOP
                        ' came.
                        Received.Enqueue((payload, DateTime.UtcNow))
                    End If
                Catch
                    ' Any failure, including cancellation or the disposed socket, ends the loop.
                    Exit While
                End Try
            End While
        End Function

        ''' <summary>
        ''' Cancels before closing the socket so the pending receive ends.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _cts.Cancel()
            _udp.Dispose()
        End Sub
    End Class

    ' Finds a free loopback port pair on an even base number.
    Private Function OpenFakePst() As FakePstRotator
        ' Even base ports from 47310 to 47400; each candidate pair is the base and base + 1.
        For basePort = 47310 To 47400 Step 2
            Dim udp As UdpClient = Nothing
            Try
                ' Binds the command port on loopback; this socket belongs to the fake.
                udp = New UdpClient(New IPEndPoint(IPAddress.Loopback, basePort))
                ' Binding base + 1 and releasing it at once only checks that the reply port is
                ' free for the adapter.
                Using probe As New UdpClient(basePort + 1)
                End Using
                ' From here the fake owns the socket and closes it on Dispose.
                Return New FakePstRotator(basePort, udp)
            Catch
                ' If either bind fails, the socket opened for this base is closed before the next
                ' base is tried.
                udp?.Dispose()
            End Try
        Next
        ' With the highest base 47400 the range covered ends at 47401, as the message says.
        Throw New InvalidOperationException("no free loopback UDP port pair in 47310-47401")
    End Function

    ''' <summary>
    ''' The datagram expected for a steer to a whole-degree bearing.
    ''' </summary>
    Private Function SteerText(deg As Integer) As String
        Return $"<PST><ON>1</ON><TRACK>1</TRACK><AZIMUTH>{deg}</AZIMUTH></PST>"
    End Function

    ' The whole path through the rotator adapter, UDP-level on loopback.
    Private Sub RunAdapterUdpTests(ok As Action(Of Boolean, String), output As StringBuilder)
        ' The fake and its socket are disposed when this block ends, after the adapter is stopped
        ' in Finally.
        Using fake = OpenFakePst()
            ' The adapter is pointed at loopback and the fake's command port.
            Dim adapter As New ClassAuxDevRotator(
                New RotatorConfig With {.Enabled = True, .IpAddress = "127.0.0.1",
                                        .Port = fake.Port, .Name = "Tower"})
            ' Slot 10 gives the ROTATOR_10 prefix that every expected STATUS text below starts
            ' with.
            adapter.SetSlot(10)
            ' Every model update is stored as serialized text, so the checks compare plain
            ' strings.
            Dim models As New ConcurrentQueue(Of String)
            Dim hostLog As New ConcurrentQueue(Of String)
            ' Model updates arrive on the adapter's threads, which is why a concurrent queue is
            ' used.
            AddHandler adapter.RotatorModelUpdated,
                Sub(s, m) models.Enqueue(ClassAuxDevicePayload.SerializeRotator(m))
            ' The debug lines are kept and printed at the end, filtered to hold and STOP.
            AddHandler adapter.DebugMessageRaised, Sub(line) hostLog.Enqueue(line)

            ' Returns the latest serialized status, or an empty string before the first update.
            Dim status = Function() As String
                             Dim all = models.ToArray
                             Return If(all.Length > 0, all(all.Length - 1), "")
                         End Function
            ' Polls a condition every 10 ms until the deadline and evaluates it once more at the
            ' end, so a condition that comes true on the last pass is not missed.
            Dim waitFor As Func(Of Func(Of Boolean), Integer, Boolean) =
                Function(cond, ms)
                    ' The waits are real time, so the timings depend on the adapter's own timers.
                    Dim deadline = DateTime.UtcNow.AddMilliseconds(ms)
                    Do
                        If cond() Then Return True
                        Threading.Thread.Sleep(10)
                    Loop While DateTime.UtcNow < deadline
                    ' This final evaluation gives the result after the deadline.
                    Return cond()
                End Function
            ' A command runs on a background thread, as it does on the host.
            Dim command As Action(Of String) =
                Sub(cmd)
                    ' The 2 s wait bounds a command that hangs, so the test continues instead of
                    ' blocking.
                    Task.Run(Function() adapter.SendCommandAsync(cmd)).Wait(2000)
                End Sub

            ' The Finally stops the adapter even when a check throws before the explicit Stop
            ' further down.
            Try
                ' Start the adapter; the fake answers its AZ? poll with 90
                ' degrees.
                Task.Run(Function() adapter.StartAsync()).Wait(5000)
                ' The fake starts at bearing 90, so the first STATUS must show AZ=90.0 and the
                ' name.
                ok(waitFor(Function() status().StartsWith("ROTATOR_10:STATUS:AZ=90.0,NAME=Tower"), 3000),
                   "udp: adapter started, bearing 90.0° from the fake PSTROTATORAZ")

                ' Turn button press: TURN=CW steers 20 degrees ahead.
                command("TURN=CW")
                ' 90 + 20 gives the first steer to 110.
                Dim first = fake.NextCommand(1000)
                ok(first.HasValue AndAlso first.Value.Payload = SteerText(110),
                   "udp: TURN=CW -> " & If(first.HasValue, first.Value.Payload, "nothing"))
                ok(waitFor(Function() status().EndsWith(",TURN=CW"), 1000),
                   "udp: STATUS carries TURN=CW")

                ' TURN=HOLD acts as the keep-alive, so the pushed bearing 101 may move the target
                ' on.
                command("TURN=HOLD")
                ' 101 is 9 short of 110, so the host must steer on to 121.
                fake.Push(101)
                Dim steered = fake.NextCommand(1000)
                ok(steered.HasValue AndAlso steered.Value.Payload = SteerText(121),
                   "udp: pushed bearing 101° -> target moved to 121° on the host")
                ' The antenna moved 11 degrees: MOVE=CW; without further
                ' movement MOVE is cleared (after at least 1.7 s).
                ok(waitFor(Function() status() = "ROTATOR_10:STATUS:AZ=101.0,NAME=Tower,TURN=CW,MOVE=CW", 1000),
                   "udp: the antenna moved 11° -> STATUS MOVE=CW (" & status() & ")")
                ' Measures from the moment MOVE=CW was seen how long MOVE takes to disappear.
                Dim idleStart = DateTime.UtcNow
                ' MOVE must clear within 3.5 s, but not before 1.7 s.
                ok(waitFor(Function() Not status().Contains("MOVE="), 3500) AndAlso
                   (DateTime.UtcNow - idleStart).TotalSeconds >= 1.7,
                   $"udp: no further movement -> MOVE cleared after {(DateTime.UtcNow - idleStart).TotalSeconds:F1} s")

                ' Release: TURN=STOP.
                command("TURN=STOP")
                ' TURN=STOP is the release and must produce exactly the stop datagram.
                Dim released = fake.NextCommand(1000)
                ok(released.HasValue AndAlso released.Value.Payload = StopText,
                   "udp: TURN=STOP -> " & If(released.HasValue, released.Value.Payload, "nothing"))
                ok(waitFor(Function() Not status().Contains("TURN="), 1000),
                   "udp: STATUS without TURN after the release")

                ' Without a turn: the STOP button after a steer sends STOP.
                command("STEER=200")
                ' A plain steer to 200 while no hold is active.
                Dim steer = fake.NextCommand(1000)
                ' The STOP button after a steer must send the stop datagram.
                command("STOP")
                Dim stopOnly = fake.NextCommand(1000)
                ok(steer.HasValue AndAlso steer.Value.Payload = SteerText(200) AndAlso
                   stopOnly.HasValue AndAlso stopOnly.Value.Payload = StopText,
                   "udp: STOP button after a steer -> <STOP>")

                ' Keep-alive timeout: no keep-alive after TURN=CCW, the adapter
                ' stops after about 5 s.
                command("TURN=CCW")
                ' The time is taken before waiting, so the measured delay runs from the command to
                ' the STOP.
                Dim held = DateTime.UtcNow
                Dim turnStart = fake.NextCommand(1000)
                ' Waits up to 7 s, longer than the 5 s timeout.
                Dim turnStop = fake.NextCommand(7000)
                ' -1 marks a missing STOP, so the range check fails.
                Dim elapsed = If(turnStop.HasValue, (turnStop.Value.Time - held).TotalSeconds, -1)
                ' The fake still reports 101, so counterclockwise gives 101 - 20 = 81; the STOP
                ' must come between 4.8 and 5.8 s after it.
                ok(turnStart.HasValue AndAlso turnStart.Value.Payload = SteerText(81) AndAlso
                   turnStop.HasValue AndAlso turnStop.Value.Payload = StopText AndAlso
                   elapsed >= 4.8 AndAlso elapsed <= 5.8,
                   $"udp: no keep-alive after TURN=CCW -> STOP after {elapsed:F1} s")
                ok(waitFor(Function() Not status().Contains("TURN="), 1000),
                   "udp: STATUS without TURN after the timeout")

                ' Stopping the adapter during a hold sends STOP before the
                ' socket closes.
                command("TURN=CW")
                ' From the bearing 101 a new clockwise hold steers to 121.
                Dim turnAgain = fake.NextCommand(1000)
                ' Stopping the adapter during a hold must send STOP before the socket closes.
                adapter.Stop()
                Dim afterStop = fake.NextCommand(1000)
                ok(turnAgain.HasValue AndAlso turnAgain.Value.Payload = SteerText(121) AndAlso
                   afterStop.HasValue AndAlso afterStop.Value.Payload = StopText,
                   "udp: adapter stopped during a hold -> STOP before the socket closes")
                ' Nothing more may arrive within 300 ms.
                ok(Not fake.NextCommand(300).HasValue,
                   "udp: nothing else sent")

                ' Prints the adapter's log lines about the hold and STOP under the checks, for
                ' reading.
                output.AppendLine("  host log:")
                For Each line In hostLog
                    If line.Contains("hold") OrElse line.Contains("STOP") Then output.AppendLine("    " & line)
                Next
            Finally
                ' Runs again after the explicit Stop above.
                adapter.Stop()
            End Try
        End Using
    End Sub

    ' ------------------------------------------------- window tests (render)
    Private Function F(Of T)(form As Object, name As String) As T
        ' Reads a field by exact name; if the name changes, GetField returns Nothing and the call
        ' throws, which RunTests counts as a failure.
        Return CType(form.GetType().GetField(name, Flags).GetValue(form), T)
    End Function

    ''' <summary>
    ''' Calls a method by name; if overloads share a name and argument count, the first one found is
    ''' used.
    ''' </summary>
    Private Sub CallPrivate(target As Object, name As String, ParamArray args() As Object)
        ' Only the name and the argument count are matched, so argument types must fit the method
        ' that is found.
        Dim method = target.GetType().GetMethods(Flags).
            First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        ' The result is ignored, so only methods called for their effect fit here.
        method.Invoke(target, args)
    End Sub

    ''' <summary>
    ''' Calls a Control On method such as OnMouseDown through reflection, as a real mouse or click
    ''' event would.
    ''' </summary>
    Private Sub Raise(c As Control, name As String, e As EventArgs)
        ' The lookup matches the exact runtime type of e, so MouseEventArgs finds
        ' OnMouseDown(MouseEventArgs); Invoke dispatches virtually, so the button's overrides run.
        GetType(Control).GetMethod(name, Flags, Nothing, {e.GetType()}, Nothing).
            Invoke(c, New Object() {e})
    End Sub

    ' Keeps everything the window sends to the host for the assertions.
    Private Class RecordingSink
        Implements IAuxDevCommandSink

        ''' <summary>
        ''' Payloads in the order the window sent them; Take empties the list.
        ''' </summary>
        Public ReadOnly Sent As New List(Of String)

        ''' <summary>
        ''' Completes at once, so the form continues without waiting.
        ''' </summary>
        Public Function SendAuxDevAsync(payload As String) As Task Implements IAuxDevCommandSink.SendAuxDevAsync
            Sent.Add(payload)
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' Joins the payloads since the last Take, without the slot prefix, for example TURN=CW |
        ''' TURN=STOP.
        ''' </summary>
        Public Function Take() As String
            ' Only the ROTATOR_10 command prefix is removed, so a payload for another slot would
            ' stay whole.
            Dim joined = String.Join(" | ", Sent.Select(Function(p) p.Replace("ROTATOR_10:CMD:", "")))
            Sent.Clear()
            Return joined
        End Function
    End Class

    ' Readout width of the segment display for the given text.
    Private Function SegmentTextWidth(d As ClassRemoteControlV2SegmentDisplay, text As String) As Integer
        ' The digit height is the display height minus the padding at top and bottom.
        Dim digitHeight = d.Height - (d.DigitPadding * 2)
        ' Digits are 0.58 of the height wide and gaps 0.14; with a digit height of 40 that gives
        ' 23 and 6 px.
        Dim digitWidth = CInt(digitHeight * 0.58)
        Dim gap = CInt(digitHeight * 0.14)
        Dim width = 0
        For Each ch In text
            ' A dot takes 0.35 of a digit width plus a gap: for 359.9 at height 40 that is four
            ' digits of 29 plus one dot of 8 + 6 = 14, total 130.
            width += If(ch = "."c, CInt(digitWidth * 0.35) + gap, digitWidth + gap)
        Next
        ' The gap after the last character is removed: 130 - 6 = 124 px.
        Return width - gap
    End Function

    ' True when the arrow glyph of the turn button is drawn centred on the
    ' button face; prints the measurement.
    Private Function GlyphCentred(b As ClassRemoteControlV2RigButton, output As StringBuilder) As Boolean
        ' Draws the button into a bitmap of its own size; the pixels are scanned below.
        Using bmp As New Bitmap(b.Width, b.Height)
            b.DrawToBitmap(bmp, New Rectangle(0, 0, b.Width, b.Height))
            Dim minX = Integer.MaxValue
            Dim minY = Integer.MaxValue
            Dim maxX = -1
            Dim maxY = -1
            ' A 3-pixel border is skipped, so the frame is not counted as ink.
            For y = 3 To b.Height - 4
                For x = 3 To b.Width - 4
                    Dim c = bmp.GetPixel(x, y)
                    ' A pixel with any channel at 150 or more counts as part of the glyph.
                    If Math.Max(c.R, Math.Max(c.G, c.B)) >= 150 Then
                        minX = Math.Min(minX, x) : maxX = Math.Max(maxX, x)
                        minY = Math.Min(minY, y) : maxY = Math.Max(maxY, y)
                    End If
                Next
            Next
            ' Without bright pixels there is no glyph, and the check fails with a note.
            If maxX < 0 Then
                output.AppendLine($"  {b.Caption}: no arrow ink")
                Return False
            End If
            ' Left margin minus right margin; half of it is the offset from centre, so with width
            ' 60 and ink from 20 to 39 both margins are 20 and the offset is 0.
            Dim offX = minX - (b.Width - 1 - maxX)
            Dim offY = minY - (b.Height - 1 - maxY)
            output.AppendLine($"  {b.Caption}: ink {maxX - minX + 1} x {maxY - minY + 1} px, off-centre {offX / 2:F1} / {offY / 2:F1} px")
            ' Passes if the margins differ by at most 4 px (2 px off centre) and the ink spans at
            ' least 13 px.
            Return Math.Abs(offX) <= 4 AndAlso Math.Abs(offY) <= 4 AndAlso (maxX - minX) >= 12
        End Using
    End Function

    ''' <summary>
    ''' Builds the rotator window without showing it and checks layout, the turn buttons, the LED,
    ''' the status line, GO/STOP and compact mode; the order matters, because the steps build on
    ''' each other's state.
    ''' </summary>
    Private Sub RunWindowTests(ok As Action(Of Boolean, String), output As StringBuilder)
        Dim sink As New RecordingSink
        ' Slot 10 and the recording sink; everything the window sends can be read back with
        ' sink.Take.
        Dim form As New FormRemoteConnectRotator(10, sink)
        Try
            ' The controls are private fields of the form, read by name.
            Dim turnCcw = F(Of ClassRemoteControlV2RigButton)(form, "_turnCcwButton")
            Dim turnCw = F(Of ClassRemoteControlV2RigButton)(form, "_turnCwButton")
            Dim bearing = F(Of ClassRemoteControlV2SegmentDisplay)(form, "_bearingDisplay")
            Dim compass = F(Of ClassRotatorCompassControl)(form, "_compass")
            Dim target = F(Of TextBox)(form, "_targetInput")
            Dim goButton = F(Of ClassRemoteControlV2RigButton)(form, "_goButton")
            Dim stopButton = F(Of ClassRemoteControlV2RigButton)(form, "_stopButton")
            Dim compactStop = F(Of ClassRemoteControlV2RigButton)(form, "_compactStopButton")
            Dim compactBearing = F(Of Label)(form, "_compactBearingLabel")
            Dim status = F(Of Label)(form, "_statusLabel")
            Dim moving = F(Of ClassRemoteControlV2Led)(form, "_movingLed")
            ' The form's keep-alive timer; its Enabled and Interval show whether keep-alives run
            ' while a button is held.
            Dim keepAlive = F(Of Timer)(form, "_turnKeepAliveTimer")
            ' The controls shown only in the full panel, used for the visibility and overlap
            ' checks.
            Dim fullOnly = F(Of List(Of Control))(form, "_fullOnlyControls")

            ' ---- layout: three columns spanning the compass width ----
            ok(turnCcw.Left = compass.Left AndAlso bearing.Left = turnCcw.Right + 6 AndAlso
               turnCw.Left = bearing.Right + 6 AndAlso turnCw.Right = compass.Right,
               $"layout: ↺ {turnCcw.Left}-{turnCcw.Right} | readout {bearing.Left}-{bearing.Right} | ↻ {turnCw.Left}-{turnCw.Right}, 6 px apart, as wide as the rose ({compass.Left}-{compass.Right})")
            ' Both turn buttons share the readout's row and height.
            ok(turnCcw.Top = bearing.Top AndAlso turnCw.Top = bearing.Top AndAlso
               turnCcw.Height = bearing.Height AndAlso turnCw.Height = bearing.Height,
               $"layout: both turn buttons as tall as the readout ({bearing.Height} px) on its row")
            ' The captions are the arrow glyphs that decide which way each button turns.
            ok(turnCcw.Caption = "↺" AndAlso turnCw.Caption = "↻",
               "layout: ↺ left (counterclockwise), ↻ right (clockwise)")
            ' No separate captions for bearing and movement.
            ok(Not form.Controls.OfType(Of Label).Any(Function(l) l.Text.StartsWith("BEARING") OrElse l.Text = "MOVING"),
               "layout: no BEARING / MOVING captions")
            ' The LED centre x equals the readout centre x in integer division, and the gaps above
            ' and below it differ by at most 1 px.
            ok(moving.Left + moving.Width \ 2 = bearing.Left + bearing.Width \ 2 AndAlso
               Math.Abs(moving.Top - compass.Bottom - (bearing.Top - moving.Bottom)) <= 1 AndAlso
               moving.Top >= compass.Bottom,
               $"layout: movement LED centred over the readout (x {moving.Left + moving.Width \ 2} = {bearing.Left + bearing.Width \ 2}), " &
               $"midway between rose and readout ({moving.Top - compass.Bottom} / {bearing.Top - moving.Bottom} px)")
            ' The degree box starts at x = 16, and GO and STOP follow it 6 px apart, ending at the
            ' rose's right edge.
            ok(target.Left = 16 AndAlso goButton.Left = target.Right + 6 AndAlso
               stopButton.Left = goButton.Right + 6 AndAlso stopButton.Right = compass.Right AndAlso
               stopButton.Top = goButton.Top AndAlso stopButton.Height = goButton.Height,
               $"layout: degree box {target.Left}-{target.Right} | GO {goButton.Left}-{goButton.Right} | STOP {stopButton.Left}-{stopButton.Right}")
            ' A non-empty face colour marks the STOP style.
            ok(stopButton.Caption = "STOP" AndAlso Not stopButton.FaceColor.IsEmpty,
               "layout: STOP has the stop face")

            ' ---- status line on the GO TO caption row, instead of a new row ----
            Dim gotoCaption = fullOnly.OfType(Of Label).First(Function(l) l.Text.StartsWith("GO"))
            ' The status label shares the GO caption's row, starts to its right, is right-aligned
            ' and ends above the degree box.
            ok(status.Top = gotoCaption.Top AndAlso status.Left > gotoCaption.Right AndAlso
               status.Right = compass.Right AndAlso
               status.TextAlign = ContentAlignment.TopRight AndAlso
               status.Bottom <= target.Top,
               $"layout: status text on the GO TO caption row, right-aligned ({status.Left}-{status.Right}), no row of its own")
            ' The full window is 272 x 432; the rose starts at 50, which is 10 px below a 40 px
            ' title area, as the GO row ends 10 px above the bottom.
            ok(form.ClientSize = New Size(272, 432) AndAlso
               form.ClientSize.Height - Math.Max(goButton.Bottom, target.Bottom) = 10 AndAlso
               compass.Top - 40 = 10,
               $"layout: window {form.ClientSize.Width} x {form.ClientSize.Height}, 10 px below the GO row as under the title bar")

            ' ---- complete layout: no overlaps, everything inside the window ----
            Dim full As New List(Of Control)(fullOnly) From {compass}
            ' Every full-panel control plus the rose must stay clear of every other and inside the
            ' client area below the 40 px title area.
            ok(NoOverlap(full, output) AndAlso
               full.All(Function(c) c.Left >= 0 AndAlso c.Top >= 40 AndAlso
                                    c.Right <= form.ClientSize.Width AndAlso c.Bottom <= form.ClientSize.Height),
               $"layout: full panel — no two controls overlap, all inside {form.ClientSize.Width} x {form.ClientSize.Height}")

            ' ---- the readout and the degree box stay legible ----
            ' The widest reading - degrees with one decimal place - must fit.
            Dim readoutWidth = SegmentTextWidth(bearing, "359.9")
            ' The width of 359.9 must fit inside the display minus its padding.
            ok(readoutWidth <= bearing.Width - 2 * bearing.DigitPadding,
               $"layout: readout still fits ""359.9"" ({readoutWidth} of {bearing.Width - 2 * bearing.DigitPadding} px)")
            ' The degree box needs the text width of 359.9 plus 8 px.
            ok(target.Width >= TextRenderer.MeasureText("359.9", target.Font).Width + 8,
               "layout: degree box fits ""359.9""")

            ' ---- turn buttons until the first bearing ----
            ok(Not turnCcw.Enabled AndAlso Not turnCw.Enabled AndAlso stopButton.Enabled,
               "before a bearing: turn buttons off, STOP available")

            form.UpdateFromPayload("ROTATOR_10:STATUS:AZ=90.0,NAME=Tower")
            ' The first STATUS with a bearing enables both turn buttons and fills the readout with
            ' one decimal.
            ok(turnCcw.Enabled AndAlso turnCw.Enabled AndAlso bearing.DisplayText = "90.0",
               "bearing 90.0 from the host: turn buttons on")

            ' ---- glyphs centred ----
            ok(GlyphCentred(turnCw, output) AndAlso GlyphCentred(turnCcw, output),
               "layout: ↺ / ↻ drawn and centred on their buttons")

            ' ---- turn button: press, keep-alive, release ----
            Dim press As New MouseEventArgs(MouseButtons.Left, 1, 20, 20, 0)
            ' A left press at (20, 20) must send TURN=CW at once.
            Raise(turnCw, "OnMouseDown", press)
            ' The timer then runs with a 1 s interval for the keep-alives.
            ok(sink.Take() = "TURN=CW" AndAlso keepAlive.Enabled AndAlso keepAlive.Interval = 1000,
               "press ↻: TURN=CW, keep-alive every 1 s")
            ' The button only glows once the host confirms, and the LED waits for actual movement.
            ok(Not turnCw.IsActive AndAlso Not moving.IsOn,
               "press ↻: no glow, LED off until the host reports")
            ' Calls the tick handler directly with the timer as sender; it must send TURN=HOLD.
            CallPrivate(form, "TurnKeepAliveTimer_Tick", keepAlive, EventArgs.Empty)
            ok(sink.Take() = "TURN=HOLD",
               "held: keep-alive TURN=HOLD")

            ' TURN=CW from the host makes the clockwise button glow; without MOVE the LED stays
            ' off.
            form.UpdateFromPayload("ROTATOR_10:STATUS:AZ=90.0,NAME=Tower,TURN=CW")
            ' Only the clockwise button glows.
            ok(turnCw.IsActive AndAlso Not turnCcw.IsActive AndAlso Not moving.IsOn,
               "host TURN=CW: ↻ glows; LED still off (the antenna has not moved yet)")
            ' MOVE=CW turns the LED on.
            form.UpdateFromPayload("ROTATOR_10:STATUS:AZ=95.0,NAME=Tower,TURN=CW,MOVE=CW")
            ok(turnCw.IsActive AndAlso moving.IsOn,
               "host MOVE=CW: LED on")

            ' Screenshot while turning
            RenderWindow(form, "rotator-full-turning", output)

            ' Mouse up followed by capture change both try to release, and one TURN=STOP must
            ' result.
            Raise(turnCw, "OnMouseUp", press)
            ' The capture change comes after the mouse up, as in normal use, and must not send a
            ' second stop.
            Raise(turnCw, "OnMouseCaptureChanged", EventArgs.Empty)
            ' Release also stops the keep-alive timer.
            ok(sink.Take() = "TURN=STOP" AndAlso Not keepAlive.Enabled,
               "release: one TURN=STOP (mouse up + capture change), keep-alive off")
            ' Glow and LED follow the host's reports, so they stay on until a new STATUS arrives.
            ok(turnCw.IsActive AndAlso moving.IsOn,
               "release: ↻ glow and LED stay until the host reports otherwise")

            ' Without TURN the glow goes, and MOVE keeps the LED on while the antenna runs out.
            form.UpdateFromPayload("ROTATOR_10:STATUS:AZ=100.0,NAME=Tower,MOVE=CW")
            ok(Not turnCw.IsActive AndAlso moving.IsOn,
               "host turn ended but antenna still running out: no glow, LED on")

            ' A STATUS without MOVE switches the LED off.
            form.UpdateFromPayload("ROTATOR_10:STATUS:AZ=100.0,NAME=Tower")
            ok(Not moving.IsOn,
               "host without MOVE: LED off")

            ' ---- steer: the same LED as the turn button, no glow ----
            ' A MOVE caused by a bearing command lights the LED, but does not
            ' glow the turn button that was not pressed.
            form.UpdateFromPayload("ROTATOR_10:STATUS:AZ=97.0,NAME=Tower,MOVE=CCW")
            ' MOVE from a steer lights the LED, but no turn button glows.
            ok(moving.IsOn AndAlso Not turnCcw.IsActive,
               "MOVE=CCW from a steer (no held button): the same LED, no glow")
            form.UpdateFromPayload("ROTATOR_10:STATUS:AZ=97.0,NAME=Tower")

            ' ---- pointer slides off while held: STOP follows ----
            Raise(turnCcw, "OnMouseDown", press)
            ' Leaving the button while it is held counts as a release.
            Raise(turnCcw, "OnMouseLeave", EventArgs.Empty)
            ' The press and the stop come in this order.
            ok(sink.Take() = "TURN=CCW | TURN=STOP",
               "press ↺, pointer slides off: TURN=CCW then TURN=STOP")

            ' ---- mouse capture lost, right-click ----
            Raise(turnCw, "OnMouseDown", press)
            ' Losing the capture, as when another window takes it, also releases.
            Raise(turnCw, "OnMouseCaptureChanged", EventArgs.Empty)
            ' The turn and the stop are sent as a pair.
            ok(sink.Take() = "TURN=CW | TURN=STOP",
               "press ↻, capture lost (another window): TURN=STOP")
            ' Only the left button starts a turn.
            Raise(turnCw, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, 20, 20, 0))
            ok(sink.Take() = "",
               "right mouse button: nothing sent")

            ' ---- end stop reported by the host while held ----
            Raise(turnCw, "OnMouseDown", press)
            ' The host confirms the clockwise turn while the button is held.
            form.UpdateFromPayload("ROTATOR_10:STATUS:AZ=176.0,NAME=Tower,TURN=CW")
            ' LIMIT=CW without TURN is the end stop reported while the button is held.
            form.UpdateFromPayload("ROTATOR_10:STATUS:AZ=175.5,NAME=Tower,LIMIT=CW")
            ' The status line names the sense, the keep-alive stops and the glow goes.
            ok(status.Text = "End stop reached (clockwise)." AndAlso
               Not keepAlive.Enabled AndAlso Not turnCw.IsActive,
               "host LIMIT=CW while held: end stop in the status line, keep-alive off, no glow")
            ' Screenshot of the end stop text.
            RenderWindow(form, "rotator-full-end-stop", output)
            ' After an end stop, a timer tick must not send TURN=HOLD.
            CallPrivate(form, "TurnKeepAliveTimer_Tick", keepAlive, EventArgs.Empty)
            Raise(turnCw, "OnMouseUp", press)
            ' The TURN=CW is the press sent before the end stop and not yet taken; the release
            ' still sends TURN=STOP.
            ok(sink.Take() = "TURN=CW | TURN=STOP",
               "after the end stop: no keep-alive, the release still sends TURN=STOP")
            ' A new counterclockwise press clears the status line and sends TURN=CCW.
            Raise(turnCcw, "OnMouseDown", press)
            ok(status.Text = "" AndAlso sink.Take() = "TURN=CCW",
               "a new press clears the status line")

            ' ---- the host ends the turn on its own (timeout) while held ----
            form.UpdateFromPayload("ROTATOR_10:STATUS:AZ=170.0,NAME=Tower,TURN=CCW")
            ' The button is still held, but the host drops TURN without LIMIT, which the window
            ' reads as the host ending the turn itself.
            form.UpdateFromPayload("ROTATOR_10:STATUS:AZ=160.0,NAME=Tower")           ' no TURN: the host has stopped
            ' The status line says so and the keep-alive stops.
            ok(status.Text = "The station stopped the turn." AndAlso Not keepAlive.Enabled,
               "host ends the turn on its own while held (timeout): status line says so")

            ' The end stop texts for both senses and the other status texts
            ' fit in the status label.
            For Each text As String In {FormRemoteConnectRotator.EndStopText("CW"),
                              FormRemoteConnectRotator.EndStopText("CCW"),
                              "The station stopped the turn.",
                              "Enter a bearing from 0 to 360."}
                ' Measured without padding and without a size limit, so the real text size is
                ' compared with the label.
                Dim tested = TextRenderer.MeasureText(text, status.Font,
                    New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding)
                ' Both width and height must fit.
                ok(tested.Width <= status.Width AndAlso tested.Height <= status.Height,
                   $"status text fits ""{text}"" ({tested.Width} x {tested.Height} of {status.Width} x {status.Height} px)")
            Next
            ' Releases the counterclockwise button and discards what it sent.
            Raise(turnCcw, "OnMouseUp", press)
            sink.Take()

            ' ---- degree box + GO ----
            target.Text = "north"
            ' A non-numeric entry must not send anything and shows the bearing-range message.
            CallPrivate(form, "ParseAndSendTargetFromTextBox")
            ' The message appears in the status line, and nothing reaches the sink.
            ok(status.Text = "Enter a bearing from 0 to 360." AndAlso sink.Take() = "",
               "degree box ""north"" + GO: ""Enter a bearing from 0 to 360."", nothing sent")
            target.Text = ""
            ' SetTarget sends STEER=300 and places the target needle on the rose.
            CallPrivate(form, "SetTarget", 300.0)
            ok(sink.Take() = "STEER=300" AndAlso compass.TargetAzimuth.HasValue AndAlso
               Not moving.IsOn,
               "steer to 300°: target needle; LED waits for the antenna to move")
            ' The STOP click sends STOP and removes the target needle.
            Raise(stopButton, "OnClick", EventArgs.Empty)
            ' The target azimuth on the rose is cleared.
            ok(sink.Take() = "STOP" AndAlso Not compass.TargetAzimuth.HasValue,
               "STOP: ROTATOR_10:CMD:STOP, needle gone")

            ' ---- manual screenshot: full window ----
            RenderWindow(form, "rotator-full-idle", output)

            ' ---- compact view: small STOP next to the bearing number ----
            CallPrivate(form, "SetCompactMode", True, False)
            ' In compact view only the rose, the bearing number and the small STOP are checked.
            Dim compactControls As Control() = {compass, compactBearing, compactStop}
            ' The control's own Visible flag is read, because the form is never shown here and
            ' Visible would be False for every child.
            ok(IsSetVisible(compactStop) AndAlso IsSetVisible(compactBearing) AndAlso
               fullOnly.All(Function(c) Not IsSetVisible(c)),
               "compact: small STOP and bearing number shown, full-panel controls hidden")
            ' The three compact controls may not overlap and must fit in the client area.
            ok(NoOverlap(compactControls.ToList(), output) AndAlso
               compactControls.All(Function(c) c.Right <= form.ClientSize.Width AndAlso c.Bottom <= form.ClientSize.Height),
               $"compact: rose, bearing number and STOP do not overlap and fit {form.ClientSize.Width} x {form.ClientSize.Height}")
            ' The bearing number is centred under the rose in integer division, and 359° must fit
            ' its width.
            ok(compactBearing.Left + compactBearing.Width \ 2 = compass.Left + compass.Width \ 2 AndAlso
               TextRenderer.MeasureText("359°", compactBearing.Font).Width <= compactBearing.Width,
               "compact: bearing number centred under the rose, ""359°"" fits")

            ' The compact STOP sends STOP just like the large one.
            Raise(compactStop, "OnClick", EventArgs.Empty)
            ' The compact STOP sends the same plain STOP payload.
            ok(sink.Take() = "STOP",
               "compact STOP: ROTATOR_10:CMD:STOP")

            ' ---- manual screenshot: compact view ----
            RenderWindow(form, "rotator-compact", output)
            ' Back to the full panel; every full-panel control must be set visible again and the
            ' compact STOP hidden.
            CallPrivate(form, "SetCompactMode", False, False)
            ' The check reads only the own flags, as in compact mode.
            ok(fullOnly.All(Function(c) IsSetVisible(c)) AndAlso Not IsSetVisible(compactStop),
               "back to the full panel: compact STOP hidden")
        Finally
            ' The form is disposed even after an exception.
            form?.Dispose()
        End Try
    End Sub

    ' Renders the manual pictures of the rotator window (full and compact)
    ' into the temp folder - for a human eye check of the layout.
    Private Sub RenderManualPictures(ok As Action(Of Boolean, String), output As StringBuilder)
        ' The same temp folder as RenderWindow; CreateDirectory does nothing if it exists.
        Dim directory = IO.Path.Combine(IO.Path.GetTempPath(), "OpenShack-RotatorHold")
        IO.Directory.CreateDirectory(directory)

        ' A new form with its own sink; nothing it sends is checked.
        Using form As New FormRemoteConnectRotator(10, New RecordingSink())
            ' The form is shown but invisible and not in the taskbar, so handles exist and layout
            ' runs without appearing on screen.
            form.Opacity = 0
            form.ShowInTaskbar = False
            form.Show()
            ' The full view is rendered first, then the compact one.
            For Each compact In {False, True}
                ' The mode is switched before each picture, and the bearing 52.0 is set with an
                ' empty name.
                CallPrivate(form, "SetCompactMode", compact, False)
                form.UpdateFromPayload("ROTATOR_10:STATUS:AZ=52.0,NAME=")
                ' Five DoEvents passes let pending layout and paint messages run before the
                ' capture.
                For i = 1 To 5 : Application.DoEvents() : Next
                Using bmp As New Bitmap(form.Width, form.Height)
                    form.DrawToBitmap(bmp, New Rectangle(0, 0, form.Width, form.Height))
                    Dim path = IO.Path.Combine(directory, If(compact, "rotator-window-compact.png", "rotator-window.png"))
                    bmp.Save(path, Imaging.ImageFormat.Png)
                    output.AppendLine($"  rendered {path} ({form.Width} x {form.Height})")
                End Using
            Next
            ' The check runs after the compact pass, so 200 x 230 is the compact client size.
            ok(form.ClientSize = New Size(200, 230), "manual pictures: drawn in both views")
            ' Hidden before Using disposes the form.
            form.Hide()
        End Using
    End Sub

    ' Collision test: no two controls may intersect.
    Private Function NoOverlap(controls As List(Of Control), output As StringBuilder) As Boolean
        ' Every pair is tested and reported, so one run lists all overlaps, not just the first.
        Dim ok = True
        For i = 0 To controls.Count - 1
            For j = i + 1 To controls.Count - 1
                ' Rectangle.IntersectsWith needs a real overlap; controls that only touch at an
                ' edge pass.
                If controls(i).Bounds.IntersectsWith(controls(j).Bounds) Then
                    output.AppendLine($"  overlap: {Describe(controls(i))} {controls(i).Bounds} / {Describe(controls(j))} {controls(j).Bounds}")
                    ok = False
                End If
            Next
        Next
        ' True only when no pair overlapped.
        Return ok
    End Function

    ''' <summary>
    ''' Type name plus text, if any, for the overlap report.
    ''' </summary>
    Private Function Describe(c As Control) As String
        Return c.GetType().Name & If(String.IsNullOrEmpty(c.Text), "", $" '{c.Text}'")
    End Function

    ' Renders the window as PNG into the temp folder.
    Private Sub RenderWindow(form As Form, name As String, output As StringBuilder)
        ' Pictures go into a fixed folder under the temp path, and an existing file with the same
        ' name is overwritten.
        Dim directory = IO.Path.Combine(IO.Path.GetTempPath(), "OpenShack-RotatorHold")
        IO.Directory.CreateDirectory(directory)
        ' Draw each child once on its own.
        For Each child As Control In form.Controls
            ' Zero-sized controls are skipped, since a bitmap needs a positive size.
            If child.Width > 0 AndAlso child.Height > 0 Then
                Using scratch As New Bitmap(child.Width, child.Height)
                    child.DrawToBitmap(scratch, New Rectangle(0, 0, child.Width, child.Height))
                End Using
            End If
        Next
        ' The bitmap matches the client size, not the whole window.
        Using bmp As New Bitmap(form.ClientSize.Width, form.ClientSize.Height)
            form.DrawToBitmap(bmp, New Rectangle(0, 0, form.ClientSize.Width, form.ClientSize.Height))
            ' Draw every visible child on top of the window picture, one by
            ' one, last to first.
            Using graphics = Drawing.Graphics.FromImage(bmp)
                ' Index 0 of Controls is the front of the z-order, so drawing from the last index
                ' to the first puts the frontmost control on top.
                For i = form.Controls.Count - 1 To 0 Step -1
                    Dim child = form.Controls(i)
                    ' Controls whose own Visible flag is off or that have no size are skipped, so
                    ' the compact picture shows only what compact mode leaves on.
                    If Not IsSetVisible(child) OrElse child.Width <= 0 OrElse child.Height <= 0 Then Continue For
                    Using tile As New Bitmap(child.Width, child.Height)
                        child.DrawToBitmap(tile, New Rectangle(0, 0, child.Width, child.Height))
                        ' Each child is drawn at its location within the form.
                        graphics.DrawImage(tile, child.Location)
                    End Using
                Next
            End Using
            ' The picture name gets a .png extension in the folder.
            Dim path = IO.Path.Combine(directory, name & ".png")
            bmp.Save(path, Imaging.ImageFormat.Png)
            output.AppendLine($"  rendered {path}")
        End Using
    End Sub

    ' The control's own Visible setting, independent of its parents.
    Private Function IsSetVisible(c As Control) As Boolean
        ' Mono's Windows Forms keeps the flag in a field of its own (it has no GetState).
        Dim monoFlag As FieldInfo = GetType(Control).GetField("is_visible", BindingFlags.Instance Or BindingFlags.NonPublic)
        ' Where this private field exists, its value is the control's own visible flag.
        If monoFlag IsNot Nothing Then Return CBool(monoFlag.GetValue(c))
        ' Otherwise the nested States enum and the GetState method of Control are looked up.
        Dim statesType As Type = GetType(Control).GetNestedType("States", BindingFlags.NonPublic)
        Dim method = GetType(Control).GetMethod("GetState", BindingFlags.Instance Or BindingFlags.NonPublic,
                                                Nothing, {statesType}, Nothing)
        ' Asks for the Visible bit of the control's own state, which ignores whether the parent is
        ' shown.
        Return CBool(method.Invoke(c, {[Enum].Parse(statesType, "Visible")}))
    End Function

    ' A recording rig with its own clock and an in-memory log.
    Private Class HoldRig
        ''' <summary>
        ''' Starts at T0; the hold reads this field through its clock function, so Advance moves the
        ''' hold's time.
        ''' </summary>
        Public Now As DateTime = T0
        Public ReadOnly Sent As New List(Of String)
        Public ReadOnly Log As New List(Of String)
        ''' <summary>
        ''' Counts StateChanged events, so the checks can require one change per start, release or
        ''' cancel.
        ''' </summary>
        Public StateChanges As Integer = 0
        ''' <summary>
        ''' Created with a steer action, a stop action, a log action and the rig's clock.
        ''' </summary>
        Public ReadOnly Hold As ClassRotatorHoldTurn

        Public Sub New()
            ' Steers are stored as STEER with the whole degree and stops as STOP, so Take gives
            ' texts such as STEER 110 | STOP.
            Hold = New ClassRotatorHoldTurn(
                Sub(degrees) Sent.Add($"STEER {degrees}"),
                Sub() Sent.Add("STOP"),
                Sub(line) Log.Add(line),
                Function() Now)
            ' Each StateChanged raised by the hold adds one to the counter.
            AddHandler Hold.StateChanged, Sub() StateChanges += 1
        End Sub

        Public Sub Advance(ms As Integer)
            ' Only the rig's clock moves; ticks must be called separately.
            Now = Now.AddMilliseconds(ms)
        End Sub

        ' A bearing update, by default with a keep-alive (the button is held
        ' down).
        Public Sub Bearing(az As Double, Optional afterMs As Integer = 200, Optional keepAlive As Boolean = True)
            ' By default 200 ms pass and a keep-alive comes before the bearing, as while the
            ' button is held.
            Advance(afterMs)
            If keepAlive Then Hold.KeepAlive()
            Hold.OnBearing(az)
        End Sub

        ' One bearing, then two seconds without movement.
        Public Sub StandingAt(az As Double)
            ' A single bearing followed by 2 s of quiet, longer than the 1.1 s standstill used in
            ' the crossing tests.
            Hold.OnBearing(az)
            ' No tick is run, so the hold sees the quiet only at the next call.
            Advance(2000)
        End Sub

        Public Function Take() As String
            ' Joined with a vertical bar and cleared, so each check sees only what was sent since
            ' the last Take.
            Dim joined = String.Join(" | ", Sent)
            Sent.Clear()
            Return joined
        End Function
    End Class

End Module
End Namespace
