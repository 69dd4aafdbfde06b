Imports System.Reflection
Imports System.Text

Namespace CW1
''' <summary>
''' In-process checks of the TX side of the arena's meter block.
''' <para>
''' The lamp on the meter (<c>LedMeterTx</c>) lights with your own
''' transmission, as the status bar's TX LED does. It stays dark while only a
''' station transmits.
''' </para>
''' <para>
''' The other checks cover what the meter reads while you send. These are the
''' key trace's take (<c>TestKeyTraceTake</c>), the PC sidetone's latch
''' (<c>TestSidetoneLatch</c>), the engine's meter take and the meter reading.
''' The needle must follow your keying the way it follows a received S9 signal.
''' </para>
''' </summary>
Friend Module TestDxArenaTxMeter

    ''' <summary>
    ''' Check throws on the first failed check, so no later check runs and the report lists passes
    ''' only. That is why the summary can always say 0 failed.
    ''' </summary>
    Friend Function RunAlone() As String
        Dim report As New StringBuilder()
        Dim passedCount As Integer = 0
        ' The lambda captures passedCount and report, so every test method adds to the same count
        ' and text.
        Dim check As Action(Of String, Boolean) = Sub(name As String, ok As Boolean)
                                                      If Not ok Then Throw New InvalidOperationException("TX METER check failed: " & name)
                                                      passedCount += 1
                                                      report.AppendLine("[PASS] " & name)
                                                  End Sub
        TestKeyTraceTake(check)
        TestSidetoneLatch(check)
        TestEngineMeterTake(check)
        TestMeterReadingAndNeedle(check)
        TestMeterTxLamp(check)
        Return $"TX METER checks: {passedCount} passed, 0 failed." & vbCrLf & report.ToString()
    End Function

    ''' <summary>
    ''' Checks the trace at the poll boundaries. The instant reading and the
    ''' take are compared at both polls, and the mark is read by one take only.
    ''' An old mark does not come back after a pause in the polling, and a
    ''' reset forgets the mark.
    ''' </summary>
    Friend Sub TestKeyTraceTake(check As Action(Of String, Boolean))
        ' The trace reads time only through this lambda, so setting nowMs steps the clock without
        ' sleeping.
        Dim nowMs As Double = 1000
        Dim trace As New ClassOperatorKeyTrace(Function() nowMs)

        Dim secondBefore As Boolean = trace.TakeKeyedForDisplay()
        ' The dot is reported at 1840 and lasts 30 ms. The two polls that follow are 60 ms apart,
        ' at 2000 and 2060, the same spacing the meter reads at in NeedleTrace.
        nowMs = 1840
        trace.ReportPeriod(True, 30)
        nowMs = 2000
        Dim instantAt2000 As Boolean = trace.KeyDownForDisplay
        Dim takeAt2000 As Boolean = trace.TakeKeyedForDisplay()
        nowMs = 2060
        Dim instantAt2060 As Boolean = trace.KeyDownForDisplay
        Dim takeAt2060 As Boolean = trace.TakeKeyedForDisplay()
        nowMs = 2120
        ' A third take at 2120 must read False: one take consumes the mark.
        Dim secondAfter As Boolean = trace.TakeKeyedForDisplay()
        check("TX meter, Box trace: a 30 ms dot between two polls — the instant reading misses it at both, the take reads it once, in the poll that covers it",
              secondBefore = False AndAlso instantAt2000 = False AndAlso instantAt2060 = False AndAlso takeAt2000 = False AndAlso takeAt2060 = True AndAlso secondAfter = False)

        ' A pause in the polling does not bring back an old mark.
        nowMs = 2500
        ' A 100 ms mark at 2500 is followed by a take 2500 ms later, which must read False.
        trace.ReportPeriod(True, 100)
        nowMs = 5000
        Dim afterGap As Boolean = trace.TakeKeyedForDisplay()
        check("TX meter, Box trace: after a pause in the polling an old mark does not show",
              afterGap = False)

        ' A reset forgets the value and the mark.
        nowMs = 5240
        ' The mark is reported and then reset before any take reads it.
        trace.ReportPeriod(True, 40)
        trace.Reset()
        nowMs = 5420
        check("TX meter, Box trace: a reset forgets the marks and the last reading",
              Not trace.TakeKeyedForDisplay())
    End Sub

    ''' <summary>
    ''' Checks the latching PC-sidetone source. A dot shorter than one frame
    ''' is not airing when the take runs, but it is read once and not twice.
    ''' A reset drops a latched dot.
    ''' </summary>
    Friend Sub TestSidetoneLatch(check As Action(Of String, Boolean))
        Dim tone As New ClassListenSidetoneGenerator()
        ' With no prebuffer, the queued segments fall into the first frame read.
        tone.PrebufferMs = 0
        tone.FaithfulTiming = True

        Dim beforeKeying As Boolean = tone.TakeAiredKeyDown()

        ' A 20 ms dot inside one 50 ms frame: not airing at the take, read once.
        tone.EnqueueSegment(True, 20)
        ' The dot is 20 ms down, then key up until 220 ms. A 50 ms frame therefore ends in key up,
        ' so AiringKeyDown is False while the latch still holds the dot.
        tone.EnqueueSegment(False, 200)
        Dim frame As Byte() = New Byte(4799) {}
        tone.ReadFrame(frame, 2400)
        Dim airing As Boolean = tone.AiringKeyDown
        Dim tookAiring As Boolean = tone.TakeAiredKeyDown()
        ' The latch clears on take, so the second take reads False.
        Dim tookAgain As Boolean = tone.TakeAiredKeyDown()
        check("TX meter, PC sidetone: nothing before keying; a 20 ms dot that ended inside one frame is not airing at the take but is read once",
              beforeKeying = False AndAlso airing = False AndAlso tookAiring = True AndAlso tookAgain = False)

        ' The same dot is read but not taken, and then a reset forgets the latch.
        tone.EnqueueSegment(True, 20)
        tone.EnqueueSegment(False, 200)
        ' The frame is read but not taken, so the dot is still latched when Reset runs.
        tone.ReadFrame(frame, 2400)
        tone.Reset()
        check("TX meter, PC sidetone: a reset drops a latched dot",
              tone.TakeAiredKeyDown() = False)
    End Sub

    ''' <summary>
    ''' Checks the engine's meter take. Outside a run it reads nothing, but it
    ''' still empties the sidetone latch. In a run a keyed sidetone is read
    ''' once. After the run the take reads nothing again.
    ''' </summary>
    Friend Sub TestEngineMeterTake(check As Action(Of String, Boolean))
        ' The scripted router's Keyed is a one-shot latch. Each take counts in Takes and clears
        ' it.
        Dim router As New ScriptedSidetoneRouter()
        Dim engine As New ClassContestArenaEngine(router)

        ' Outside a run the take still empties the router's sidetone latch.
        router.Keyed = True
        ' Takes = 1 together with Keyed = False shows the engine called the router even though it
        ' returned False.
        Dim outside As Boolean = engine.TakeOperatorKeyedForMeter()
        check("TX meter, engine: outside a run the take reads nothing and still empties the sidetone latch",
              outside = False AndAlso router.Keyed = False AndAlso router.Takes = 1)

        ' Single throws unless the built-ins hold exactly one contest with this id.
        Dim contest As ClassContestDefinition = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
        ' StopSession sits in Finally because a failed check throws. Without it the run would stay
        ' up into later checks.
        Try
            engine.StartSession(New ContestArenaSessionConfig() With {
                .Contest = contest,
                .Style = QsoStyleDefinition.FromContest(contest),
                .MyCall = "DL1ABC",
                .Wpm = 28,
                .ToneHz = 600,
                .Mode = ContestArenaMode.PileUp,
                .DurationMinutes = 0,
                .HeadlessAudio = True,
                .NoiseEnabled = False,
                .BandEnabled = False
            })
            router.Keyed = True
            Dim first As Boolean = engine.TakeOperatorKeyedForMeter()
            ' The first take emptied the router latch, so this one reads False.
            Dim second As Boolean = engine.TakeOperatorKeyedForMeter()
            check("TX meter, engine: in a run a keyed sidetone reads once, the next take reads nothing",
                  engine.IsRunning AndAlso first = True AndAlso second = False)
        Finally
            engine.StopSession()
        End Try

        ' After the run the take reads nothing again.
        router.Keyed = True
        ' Keyed is set again after the stop. The take must still read False.
        check("TX meter, engine: after the run the take reads nothing again",
              engine.TakeOperatorKeyedForMeter() = False)
    End Sub

    ''' <summary>
    ''' Your keying reads like a received S9 signal that is keyed the same way.
    ''' The first check covers the reading rule. The second drives the meter's
    ''' own motion code on a simulated clock.
    ''' </summary>
    Friend Sub TestMeterReadingAndNeedle(check As Action(Of String, Boolean))
        Dim s5 As Double = ClassQsoContentGenerator.AmplitudeForSUnits(5.0)

        ' The reading rule: key down reads S9, key up in the over reads nothing,
        ' and receive reads the detector.
        Dim detectorRead As Double = FormContestArena.MeterReading(s5, False, False)
        ' A second argument of True reads 0.833 whatever the others are. With it False, a third
        ' argument of True reads 0, and False passes the first argument through.
        check($"TX meter, reading: key down reads S9 (in the over and in a key period read after it), key up in the over reads nothing, receive reads the detector (S5 = {detectorRead:0.000})",
              FormContestArena.MeterReading(s5, True, True) = 0.833 AndAlso
              FormContestArena.MeterReading(s5, True, False) = 0.833 AndAlso
              FormContestArena.MeterReading(s5, False, True) = 0 AndAlso
              Math.Abs(detectorRead - 0.4627777777777778) < 0.01 AndAlso
              Math.Abs(0.0) < 0.000001)

        ' One key period, down for the readings up to 300 ms. The meter is read
        ' every 60 ms and the needle is sampled every 33 ms. Your keying and a
        ' received S9 signal keyed the same way must move the needle the same.
        Dim signal As Double = ClassQsoContentGenerator.AmplitudeForSUnits(9.0)
        ' The first trace drives the key argument and the second feeds an S9 amplitude through the
        ' receive path. Every sample must agree within 0.005.
        Dim detectorTrace As List(Of Double) = NeedleTrace(Function(down As Boolean) FormContestArena.MeterReading(0, down, True))
        Dim keyedTrace As List(Of Double) = NeedleTrace(Function(down As Boolean) FormContestArena.MeterReading(If(down, signal, 0.0), False, False))
        Dim tracesAgree As Boolean = detectorTrace.Count = keyedTrace.Count AndAlso Enumerable.Range(0, detectorTrace.Count).All(Function(i) Math.Abs(detectorTrace(i) - keyedTrace(i)) < 0.005)
        ' Sample i is taken at 33 * (i + 1) ms: index 5 is 198 ms, 9 is 330, 21 is 726, 38 is
        ' 1287. 1300 ticks give 39 samples.
        check($"TX meter, needle: your keying moves it as a received S9 signal keyed the same — {detectorTrace(5):0.00} at 198 ms, {detectorTrace(9):0.00} at 330 ms, falling to {detectorTrace(21):0.00} at 726 ms, {detectorTrace(38):0.00} at 1287 ms",
              tracesAgree AndAlso detectorTrace.Count = 39 AndAlso
              detectorTrace(5) > 0.75 AndAlso
              detectorTrace(9) > 0.8 AndAlso
              detectorTrace(21) > 0.25 AndAlso detectorTrace(21) < 0.5 AndAlso
              detectorTrace(38) = 0)
    End Sub

    ''' <summary>
    ''' Drives the meter's real display-motion code on a simulated clock. It
    ''' sets a reading every 60 ms and collects the needle every 33 ms. The key
    ''' is down for the readings up to 300 ms.
    ''' </summary>
    Private Function NeedleTrace(reading As Func(Of Boolean, Double)) As List(Of Double)
        Dim trace As New List(Of Double)
        Using meter As New ClassRemoteControlV2AnalogMeter()
            ' Both traces use the same meter settings, so any difference comes from the reading
            ' alone.
            meter.EnableSlowRelease(0.8, 0.5)
            Dim lastRead As Integer = 0
            ' One tick is one simulated millisecond.
            For tick As Integer = 1 To 1300
                If tick Mod 60 = 0 Then
                    ' lastRead holds the previous reading's tick. Readings at 60 to 300 see 0 to
                    ' 240 and are key down; from 360 on, lastRead is at least 300 and the key is
                    ' up.
                    meter.SetValue(reading(lastRead < 300))
                    lastRead = tick
                End If
                If tick Mod 33 = 0 Then
                    ' The animation handler is called directly, so the needle moves one step per
                    ' 33 ms without a running timer. _displayValue is where it stands.
                    InvokePrivate(meter, "OnAnimTick", Nothing, EventArgs.Empty)
                    trace.Add(GetPrivate(Of Double)(meter, "_displayValue"))
                End If
            Next
        End Using
        Return trace
    End Function

    ''' <summary>
    ''' Checks the caption lamp. It sits inside the top-right corner of the
    ''' meter face, clear of the title and the scale. It is red on a
    ''' transparent ground and has a one-line tooltip. It lights while you
    ''' transmit, as the status bar's TX LED does. A station sending does not
    ''' light it, and it goes out with your TX.
    ''' </summary>
    Friend Sub TestMeterTxLamp(check As Action(Of String, Boolean))
        ' Creating a form installs a Windows Forms synchronization context on this thread. Finally
        ' puts the earlier one back.
        Dim previousContext As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        Try
            Using form As New FormContestArena()
                Dim meter As ClassRemoteControlV2AnalogMeter = form.MeterS
                Dim lamp As ClassRemoteControlV2Led = form.LedMeterTx
                ' The face is the meter inset 6 px on each side, less 1. On a 200x120 meter it is
                ' (6,6) 187x107: centerX 99.5, radius Min(83.5, 87) = 83.5, and the 30 degree
                ' scale end at 99.5 + 83.5 * 0.866 = 171.8.
                Dim face As Rectangle = New Rectangle(6, 6, meter.Width - 2 * 6 - 1, meter.Height - 2 * 6 - 1)
                Dim centerX As Double = face.X + face.Width / 2.0
                Dim radius As Double = Math.Min(face.Width * 0.5 - 10, face.Height - 20)
                Dim topRightX As Double = centerX + radius * Math.Cos(Math.PI / 6.0)
                Dim titleRight As Double
                ' A 1x1 bitmap gives a Graphics to measure with, so the form never has to be
                ' shown.
                Using bitmap As New Bitmap(1, 1)
                    Using g As Graphics = Graphics.FromImage(bitmap)
                        Using titleFont As New Font("Segoe UI", 7.25!, FontStyle.Bold, GraphicsUnit.Point)
                            titleRight = centerX + g.MeasureString(meter.Title, titleFont).Width / 2.0
                        End Using
                    End Using
                End Using
                check($"TX lamp: on the meter itself, inside the face's top-right corner ({lamp.Left},{lamp.Top} {lamp.Width}x{lamp.Height} on {meter.Width}x{meter.Height}), right of the title (ends {titleRight:0}) and the scale (ends {topRightX:0})",
                      ReferenceEquals(lamp.Parent, meter) AndAlso
                      face.Contains(lamp.Bounds) AndAlso
                      lamp.Top <= face.Top + 6 AndAlso
                      lamp.Right >= face.Right - 6 AndAlso
                      lamp.Left > titleRight + 4 AndAlso
                      lamp.Left > topRightX + 4)
                ' The form is never shown, so Visible reads False for every child. IntendedVisible
                ' reads the control's own flag instead.
                check("TX lamp: hidden and dark before any TX",
                      Not IntendedVisible(lamp) AndAlso Not lamp.IsOn)

                ' Colours are checked only after this styling pass, which is called here directly.
                InvokePrivate(form, "ApplyConsoleStyling")
                check("TX lamp: red, the fixed state colour, on a transparent ground (style pass)",
                      lamp.OnColor = ClassRemoteControlV2Theme.LedRedOn AndAlso
                      lamp.OffColor = ClassRemoteControlV2Theme.LedRedOff AndAlso
                      lamp.BackColor = Color.Transparent)

                Dim tip As ToolTip = GetPrivate(Of ToolTip)(form, "_toolTip")
                check("TX lamp: a one-line tooltip; the meter's is its name (Mara, 2026-11-10: ""S-Meter is just S-Meter"")",
                      tip.GetToolTip(lamp) = "Lights while you transmit." AndAlso
                      tip.GetToolTip(meter) = "S-Meter")

                ' The lamp lights with your transmission and stays dark while
                ' only a station transmits.
                InvokePrivate(form, "Engine_TransmissionStateChanged", True, True)
                ' Each state is read after its call. (True, True) lights the lamp and the status
                ' LED, and (False, True) must still leave the lamp lit.
                Dim sending As Boolean = IntendedVisible(lamp) AndAlso lamp.IsOn AndAlso form.LedTx.IsLit
                InvokePrivate(form, "Engine_TransmissionStateChanged", False, True)
                Dim idle As Boolean = IntendedVisible(lamp) AndAlso lamp.IsOn
                InvokePrivate(form, "Engine_TransmissionStateChanged", True, False)
                ' (True, False) must leave both dark. The final (False, True) must leave the lamp
                ' hidden.
                Dim stationOnly As Boolean = Not IntendedVisible(lamp) AndAlso Not lamp.IsOn AndAlso Not form.LedTx.IsLit
                InvokePrivate(form, "Engine_TransmissionStateChanged", False, True)
                check("TX lamp: appears and lights with your TX (as the status bar's TX LED), a station sending does not touch it, it goes with your TX",
                      sending AndAlso idle AndAlso stationOnly AndAlso
                      Not IntendedVisible(lamp))
            End Using
        Finally
            Threading.SynchronizationContext.SetSynchronizationContext(previousContext)
        End Try
    End Sub

    ''' <summary>Reads the control's own visible-state flag through GetState.
    ''' This lets the check see "showing" while the parent stays hidden.</summary>
    Friend Function IntendedVisible(control As Control) As Boolean
        ' Mono's Windows Forms keeps the flag in a field of its own (it has no GetState).
        Dim monoFlag As FieldInfo = GetType(Control).GetField("is_visible", BindingFlags.Instance Or BindingFlags.NonPublic)
        If monoFlag IsNot Nothing Then Return CBool(monoFlag.GetValue(control))
        ' GetState is non-public, so it is found by name and by its single parameter.
        Dim method As MethodInfo = Enumerable.First(GetType(Control).GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic),
                                                    Function(m) m.Name = "GetState" AndAlso m.GetParameters().Length = 1)
        Dim flagType As Type = method.GetParameters()(0).ParameterType
        ' The flag is built as the parameter's enum type when it is an enum, else as an Integer,
        ' so Invoke gets a matching argument.
        Dim stateVisible As Object = If(flagType.IsEnum, System.Enum.ToObject(flagType, 2), CObj(2))
        Return CBool(method.Invoke(control, {stateVisible}))
    End Function

    Private Function GetPrivate(Of T)(target As Object, name As String) As T
        ' If the name matches no field, GetField returns Nothing and the call throws rather than
        ' reading a default.
        Return DirectCast(target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target), T)
    End Function

    Private Function InvokePrivate(target As Object, name As String, ParamArray args() As Object) As Object
        ' Invoke wraps an exception from the target in TargetInvocationException.
        Return target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args)
    End Function

    Private NotInheritable Class ScriptedSidetoneRouter
        Inherits ClassQsoAudioRouter
        Public Property Keyed() As Boolean
        Public Property Takes() As Integer
        Public Overrides Function TakeOwnSidetoneKeyed() As Boolean
            Takes += 1
            Dim was As Boolean = Keyed
            Keyed = False
            Return was
        End Function
        ''' <summary>
        ''' This completes at once with True, so the engine never waits on audio.
        ''' </summary>
        Public Overrides Function PlayOwnAsync(text As String, Optional turnaroundGate As Func(Of Boolean) = Nothing, Optional callToken As String = "") As Threading.Tasks.Task(Of Boolean)
            Return Threading.Tasks.Task.FromResult(True)
        End Function
    End Class

End Module
End Namespace
