' Drives the two ACOM amplifier adapters offline by subclassing them. Every frame they would write
' is captured in a list, and every DTR/RTS change is recorded as a "dtr/rts" string. Received
' frames go straight into ProcessReceived with a timestamp chosen by the caller. Each scenario
' builds its own fake, then feeds frames and calls ExecuteCommand and Tick at offsets from one t0.
' It checks the captured frames and the most recently published AuxAmpModel, so timeouts and
' throttles are exercised without waiting. Results are counted through ByRef counters and written
' as PASS/FAIL lines, and RunTests prepends the totals.
Namespace CW1
''' <summary>Offline ellenorzes az Acom S-sorozat es 2000A adapterekhez; mindket adapter
''' belso frame-feldolgozasat meghivja, a valaszok konstrualtak (makett-modszer).</summary>
Public Module TestAcomAdapters

    ''' <summary>
    ''' An Integer array, matching the Integer ParamArray of Fake2000A.Feed. The second element is
    ''' the amplifier address byte: 0x41 for address 1, while the address-2 case below uses 0x42.
    ''' </summary>
    Private ReadOnly HeartbeatFrame() As Integer = {255, &H41, &H4C, 0}
    ''' <summary>
    ''' Outgoing frames for address 1 start with 65, and the address-2 check expects the same
    ''' request starting with 66. These constants therefore only match an adapter configured with
    ''' AmpAddress 1.
    ''' </summary>
    Private ReadOnly StatusRequestFrame() As Byte = {65, 113, 87, 55, 0}
    Private ReadOnly OperateFrame() As Byte = {65, 113, 79, 0}
    Private ReadOnly StandbyFrame() As Byte = {65, 113, 83, 0}

    ''' <summary>Lefuttatja az adapterteszteket, visszaadja a jelentest.</summary>
    Function RunTests() As String
        ' The counters are passed ByRef to every scenario, so one pair accumulates across all of
        ' them.
        Dim output As New Text.StringBuilder
        Dim passed As Integer = 0
        Dim failed As Integer = 0

        ' Each scenario creates its own fake adapter and its own t0, so the order of these calls
        ' changes no result, only the order of the report.
        RunSeriesSession(output, passed, failed)
        RunSeriesPowerOn(output, passed, failed)
        Run2000ASession(output, passed, failed)
        Run2000AWarmupAndTune(output, passed, failed)
        RunTransitionStatus(output, passed, failed)

        ' The summary needs the final counts, so it is inserted at the front after all scenarios
        ' have appended their lines.
        output.Insert(0, $"AcomAdapters tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        Return output.ToString()
    End Function

    ''' <summary>Az S-sorozat adapter munkamenete: slot, UPDATE, telemetria, parancsok, timeout.</summary>
    Private Sub RunSeriesSession(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== S-series adapter: session ==")
        ' All times below are offsets from t0 handed to the adapter explicitly; real elapsed time
        ' plays no part.
        Dim t0 As DateTime = DateTime.UtcNow
        ' The fake's Transmit and SetPowerLines only record, so the empty ComPort is never opened
        ' by them. RemotePowerOn True is what the first model check reads back as CanPowerOn.
        Dim amp As New FakeAcomS(New AcomSConfig With {.ComPort = "", .Model = "1200S", .RemotePowerOn = True, .Name = "Main"})
        ' Slot 20 is what the adapter reports as ModelId AMP_20.
        amp.SetSlot(20)

        ' Mode 80 is the standby telemetry used throughout. The first telemetry frame must trigger
        ' requests 22 and 39 but, unlike the 0x27 frame later, draws no ack.
        amp.Feed(Telemetry(80), t0)
        Assert(output, passed, failed, "first frame: asks for ATU info and antenna/band, no ack for 0x2F",
               ContainsFrame(amp.Sent, ClassAcomSProtocol.BuildRequestMessage(22)) AndAlso
               ContainsFrame(amp.Sent, ClassAcomSProtocol.BuildRequestMessage(39)) AndAlso
               Not ContainsFrame(amp.Sent, ClassAcomSProtocol.BuildAck(47)))
        ' Last is Nothing until the adapter raises AmpModelUpdated, so the Nothing check must come
        ' first. The device name joins the normalized model with the configured Name.
        Assert(output, passed, failed, "model: ACOM 1200S Main on AMP_20, standby, OK, 33 C, power-on capable, no tuner",
               amp.Last IsNot Nothing AndAlso amp.Last.DeviceName = "ACOM 1200S Main" AndAlso
               amp.Last.ModelId = "AMP_20" AndAlso amp.Last.Standby AndAlso amp.Last.Fault = "OK" AndAlso
               amp.Last.Temp = 33 AndAlso amp.Last.CanPowerOn AndAlso Not amp.Last.CanTune AndAlso
               amp.Last.Band = "20M")

        ' Sent is cleared before each command so the count checks only see frames produced by that
        ' command.
        amp.Sent.Clear()
        amp.ExecuteCommand("OPERATE", t0.AddMilliseconds(100))
        Assert(output, passed, failed, "OPERATE from standby sends the operate command",
               amp.Sent.Count = 1 AndAlso SameFrame(amp.Sent(0), ClassAcomSProtocol.BuildOperate()))

        ' Mode 96 telemetry takes the adapter out of standby, and the following OPERATE check
        ' depends on this state.
        amp.Feed(Telemetry(96), t0.AddMilliseconds(200))
        Assert(output, passed, failed, "OPR/RX telemetry clears standby", Not amp.Last.Standby)

        amp.Sent.Clear()
        ' The adapter tracks amplifier state from telemetry, so a command matching the current
        ' state is suppressed rather than sent again.
        amp.ExecuteCommand("OPERATE", t0.AddMilliseconds(250))
        Assert(output, passed, failed, "OPERATE while operating sends nothing", amp.Sent.Count = 0)
        amp.ExecuteCommand("STANDBY", t0.AddMilliseconds(260))
        Assert(output, passed, failed, "STANDBY while operating sends the standby command",
               amp.Sent.Count = 1 AndAlso SameFrame(amp.Sent(0), ClassAcomSProtocol.BuildStandby()))

        amp.Sent.Clear()
        ' Reports antenna 2 on band 5. The ANT_NEXT/ANT_PREV steps below are computed from this
        ' stored antenna and band.
        amp.Feed(AntennaBand(2, 5), t0.AddMilliseconds(300))
        Assert(output, passed, failed, "0x27 is acked with 55 86 05 27 F9 and sets antenna 2 of 10",
               ContainsFrame(amp.Sent, New Byte() {85, 134, 5, 39, 249}) AndAlso amp.Last.AntActive = 2 AndAlso amp.Last.AntCount = 10)

        amp.Sent.Clear()
        ' From antenna 2, ANT_NEXT requests 3 and ANT_PREV requests 1, not 2. No new 0x27 frame
        ' arrives between the two commands, so each step starts from the last reported antenna.
        amp.ExecuteCommand("ANT_NEXT", t0.AddMilliseconds(350))
        amp.ExecuteCommand("ANT_PREV", t0.AddMilliseconds(360))
        Assert(output, passed, failed, "ANT_NEXT -> antenna 3, ANT_PREV -> antenna 1, both on band 5",
               amp.Sent.Count = 2 AndAlso SameFrame(amp.Sent(0), ClassAcomSProtocol.BuildAntennaBand(3, 5)) AndAlso
               SameFrame(amp.Sent(1), ClassAcomSProtocol.BuildAntennaBand(1, 5)))

        amp.Sent.Clear()
        ' No ATU info has been received yet, so CanTune is still false and TUNE produces no frame.
        amp.ExecuteCommand("TUNE", t0.AddMilliseconds(400))
        Assert(output, passed, failed, "TUNE without an ATU sends nothing", amp.Sent.Count = 0)
        ' A frame of type 22 (the ATU info requested after the first telemetry) with ATU type 1 is
        ' what turns CanTune on.
        amp.Feed(ClassAcomSProtocol.BuildFrame(22, New Byte() {1, 1, 0, 1, 0}), t0.AddMilliseconds(450))
        Assert(output, passed, failed, "0x16 with ATU type 1 enables TUNE", amp.Last.CanTune)
        amp.Sent.Clear()
        amp.ExecuteCommand("TUNE", t0.AddMilliseconds(500))
        Assert(output, passed, failed, "TUNE with an ATU starts ATAC",
               amp.Sent.Count = 1 AndAlso SameFrame(amp.Sent(0), ClassAcomSProtocol.BuildAtac()))

        ' Model counts are sampled around each feed to show which frames publish a model at once
        ' and which are held back.
        Dim txModels As Integer = amp.Models.Count
        ' Mode 112 with forward 500 at 1000 ms is the first transmitting frame and is published
        ' immediately.
        amp.Feed(Telemetry(112, 500), t0.AddMilliseconds(1000))
        Dim keyDelayModels As Integer = amp.Models.Count
        ' These arrive 50 and 100 ms after the key-down publish, inside the 200 ms window, so no
        ' model is added.
        amp.Feed(Telemetry(112, 600), t0.AddMilliseconds(1050))
        amp.Feed(Telemetry(112, 700), t0.AddMilliseconds(1100))
        Dim modelsBeforeTick As Integer = amp.Models.Count
        ' At 1250 ms, 250 ms after the last publish, the tick releases one model carrying the
        ' latest value 700, not 600.
        amp.Tick(t0.AddMilliseconds(1250))
        Assert(output, passed, failed, "key-down pushes at once, the next frames wait for the 200 ms throttle",
               keyDelayModels = txModels + 1 AndAlso modelsBeforeTick = keyDelayModels AndAlso amp.Models.Count = modelsBeforeTick + 1 AndAlso
               amp.Last.IsTransmitting AndAlso amp.Last.OutputPower = 700)

        ' Error code 0x0D goes into byte 63; the default 0xFF in Telemetry is what the earlier
        ' check reads as fault OK.
        amp.Feed(Telemetry(96, 0, &HD), t0.AddMilliseconds(1300))
        Assert(output, passed, failed, "error 0x0D shows as PA LOAD SWR TOO HIGH",
               amp.Last.Fault = "PA LOAD SWR TOO HIGH")

        ' The last telemetry was at 1300 ms, so 4500 ms is 3.2 s of silence, past the 3 s limit.
        ' The adapter then reports OFF, standby and not transmitting.
        amp.Tick(t0.AddMilliseconds(4500))
        Assert(output, passed, failed, "3 s without telemetry -> OFF, standby",
               amp.Last.Fault = "OFF" AndAlso amp.Last.Standby AndAlso Not amp.Last.IsTransmitting)
        amp.Sent.Clear()
        ' Still silent at 5600 ms, the tick must resend the telemetry-on request.
        amp.Tick(t0.AddMilliseconds(5600))
        Assert(output, passed, failed, "while silent, telemetry-on is repeated",
               ContainsFrame(amp.Sent, ClassAcomSProtocol.BuildTelemetryOn()))

        ' Kikapcsolt allapotban a STANDBY es a tovabbi POWER_OFF nem megy ki
        amp.Sent.Clear()
        amp.ExecuteCommand("STANDBY", t0.AddMilliseconds(5700))
        amp.ExecuteCommand("POWER_OFF", t0.AddMilliseconds(5710))
        Assert(output, passed, failed, "STANDBY and POWER_OFF are dropped while the amp is off", amp.Sent.Count = 0)
    End Sub

    ''' <summary>Az S-sorozat tavoli bekapcsolasanak logikaja a vonalvezerlessel.</summary>
    Private Sub RunSeriesPowerOn(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== S-series adapter: remote power-on ==")
        Dim t0 As DateTime = DateTime.UtcNow

        ' Lower-case "700s" with no Name must come out as exactly "ACOM 700S", so normalization
        ' upper-cases the model and appends nothing when Name is unset.
        Dim amp As New FakeAcomS(New AcomSConfig With {.ComPort = "", .Model = "700s", .RemotePowerOn = True})
        amp.SetSlot(20)
        ' The amp has not answered yet, so POWER_ON drives both lines high once; Lines records
        ' each SetPowerLines call as "dtr/rts".
        amp.ExecuteCommand("POWER_ON", t0)
        Assert(output, passed, failed, "POWER_ON raises DTR and RTS", amp.Lines.Count = 1 AndAlso amp.Lines(0) = "True/True")
        ' 500 ms into the pulse the lines are already high, so a repeated POWER_ON adds no entry.
        amp.ExecuteCommand("POWER_ON", t0.AddMilliseconds(500))
        Assert(output, passed, failed, "a second POWER_ON during the pulse does nothing", amp.Lines.Count = 1)
        ' 2.9 s is still inside the 3 s pulse; the tick at 3.1 s is past it and lowers both lines.
        amp.Tick(t0.AddMilliseconds(2900))
        Assert(output, passed, failed, "lines stay high for the 3 s pulse", amp.Lines.Count = 1)
        amp.Tick(t0.AddMilliseconds(3100))
        Assert(output, passed, failed, "lines drop after 3 s", amp.Lines.Count = 2 AndAlso amp.Lines(1) = "False/False")
        ' Once telemetry arrives the amplifier counts as answering, and POWER_ON no longer touches
        ' the lines.
        amp.Feed(Telemetry(80), t0.AddMilliseconds(4000))
        amp.ExecuteCommand("POWER_ON", t0.AddMilliseconds(4100))
        Assert(output, passed, failed, "POWER_ON while the amp answers does nothing", amp.Lines.Count = 2)
        Assert(output, passed, failed, "model name is normalized to ACOM 700S", amp.Last.DeviceName = "ACOM 700S")

        ' Ha le van tiltva az RPON, nincs vezerles es nincs tavoli bekapcsolas
        Dim amp2 As New FakeAcomS(New AcomSConfig With {.ComPort = "", .Model = "2020S", .RemotePowerOn = False})
        ' With RemotePowerOn False, POWER_ON makes no SetPowerLines call. The model published
        ' after telemetry also reports CanPowerOn false.
        amp2.SetSlot(20)
        amp2.ExecuteCommand("POWER_ON", t0)
        amp2.Feed(Telemetry(80), t0)
        Assert(output, passed, failed, "without remote power-on: no line change and CanPowerOn is off",
               amp2.Lines.Count = 0 AndAlso Not amp2.Last.CanPowerOn)
    End Sub

    ''' <summary>Telemetria 0x2F frame (mod + elore + hibakod).</summary>
    Private Function Telemetry(mode As Integer, Optional forward As Integer = 0, Optional errorCode As Integer = &HFF) As Byte()
        ' Builds the 68-byte payload (indices 0 to 67) of a type-47 frame. Byte 0 carries the
        ' mode, and two-byte little-endian fields are written with PutLE; bytes not set here stay
        ' zero.
        Dim b(67) As Byte
        b(0) = CByte(mode)
        PutLE(b, 13, 314)
        ' Forward power goes at offset 19. The field at 23 is filled only while forward is
        ' non-zero, so an RX frame (forward 0) has both fields zero.
        PutLE(b, 19, forward)
        PutLE(b, 23, If(forward > 0, 130, 0))
        PutLE(b, 37, 500)
        PutLE(b, 45, 14100)             ' FREQ = 14100 kHz
        ' CByte throws for values outside 0 to 255, so errorCode must fit in one byte.
        b(63) = CByte(errorCode)
        b(66) = 21
        Return ClassAcomSProtocol.BuildFrame(47, b)
    End Function

    ''' <summary>Antenna/band valasz 0x27 frame.</summary>
    Private Function AntennaBand(antenna As Integer, band As Integer) As Byte()
        ' 13-byte payload (indices 0 to 12) for a type-39 frame: byte 0 is the antenna and byte 2
        ' the band. The other bytes are fixed, and the session check reads AntCount 10 from this
        ' frame.
        Dim payload(12) As Byte
        payload(0) = CByte(antenna)
        payload(1) = 1
        payload(2) = CByte(band)
        payload(3) = 4
        payload(4) = 1
        payload(5) = 176
        payload(6) = 54
        payload(7) = 142
        payload(8) = 56
        payload(9) = 20
        payload(10) = 55
        payload(11) = 120
        payload(12) = 55
        Return ClassAcomSProtocol.BuildFrame(39, payload)
    End Function

    ''' <summary>
    ''' Writes the low 16 bits of value little-endian, low byte at offset and high byte at offset+1.
    ''' For 14100 (0x3714) that is 20 then 55. Higher bits are dropped, and offset+1 must lie inside
    ''' the buffer.
    ''' </summary>
    Private Sub PutLE(buffer() As Byte, offset As Integer, value As Integer)
        buffer(offset) = CByte(value And &HFF)
        buffer(offset + 1) = CByte((value >> 8) And &HFF)
    End Sub

    ''' <summary>A 2000A adapter munkamenete: heartbeat, fogadott mero, parancsok, timeout.</summary>
    Private Sub Run2000ASession(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== 2000A adapter: session ==")
        Dim t0 As DateTime = DateTime.UtcNow

        ' Address 1 makes the adapter accept frames whose second byte is 0x41 and start its own
        ' frames with 65.
        Dim amp As New Fake2000A(New Acom2000AConfig With {.ComPort = "", .AmpAddress = 1, .RemotePowerOn = True, .Name = "Shack"})
        amp.SetSlot(19)

        ' A heartbeat as the very first frame brings the link up and makes the adapter send the
        ' status request. The model it publishes already has CanTune and CanPowerOn.
        amp.Feed(t0, HeartbeatFrame)
        Assert(output, passed, failed, "heartbeat: link up, status request W7 sent, model OK on AMP_19",
               ContainsFrame(amp.Sent, StatusRequestFrame) AndAlso amp.Last IsNot Nothing AndAlso
               amp.Last.Fault = "OK" AndAlso amp.Last.ModelId = "AMP_19" AndAlso
               amp.Last.DeviceName = "ACOM 2000A Shack" AndAlso amp.Last.CanTune AndAlso amp.Last.CanPowerOn)

        ' Status reply W1 carrying band, antenna and segment digits; the expected 14250 kHz is the
        ' midpoint the adapter derives for segment 165.
        amp.Feed(t0.AddMilliseconds(100), New Integer() {&H71, &H41, &H57, 49, 58, 53, 51, 49, 53, 0})
        Assert(output, passed, failed, "W1: 20 m, antenna 4 of 10, segment 165 midpoint 14250 kHz",
               amp.Last.Band = "20M" AndAlso amp.Last.AntActive = 4 AndAlso amp.Last.AntCount = 10 AndAlso
               amp.Last.FrequencyKhz = 14250)

        amp.Feed(t0.AddMilliseconds(200), New Integer() {&H71, &H41, &H55, 48, 48, 0})
        amp.Sent.Clear()
        amp.ExecuteCommand("OPERATE", t0.AddMilliseconds(300))
        Assert(output, passed, failed, "OPERATE from standby sends 41 71 4F 00",
               amp.Sent.Count = 1 AndAlso SameFrame(amp.Sent(0), OperateFrame))

        ' The amplifier's reply to operate clears Standby, so the next OPERATE is recognised as
        ' redundant.
        amp.Feed(t0.AddMilliseconds(350), New Integer() {&H71, &H41, &H4F, 0})
        Assert(output, passed, failed, "O reply: operating", Not amp.Last.Standby)

        amp.Sent.Clear()
        amp.ExecuteCommand("OPERATE", t0.AddMilliseconds(400))
        Assert(output, passed, failed, "OPERATE while operating sends nothing", amp.Sent.Count = 0)

        ' While not transmitting, the tick starts the receive measurement pair TEMP-F and TEMP-R.
        amp.Tick(t0.AddMilliseconds(500))
        Assert(output, passed, failed, "receive measurement pair TEMP-F + TEMP-R starts",
               ContainsFrame(amp.Sent, New Byte() {65, 113, 77, 120, 121, 0}))
        ' A single-byte frame 0x88, which the check reads as forward LED 8: transmitting, with
        ' 1200 W before any measured refinement.
        amp.Feed(t0.AddMilliseconds(2000), New Integer() {&H88})
        Assert(output, passed, failed, "forward LED 8: TX, 1200 W", amp.Last.IsTransmitting AndAlso amp.Last.OutputPower = 1200)

        amp.Sent.Clear()
        ' On the next tick during TX the adapter replaces the receive pair, sending MM first and
        ' then the FWD-P/VSWR request, in that order.
        amp.Tick(t0.AddMilliseconds(2050))
        Assert(output, passed, failed, "TX switches to FWD-P + VSWR (MM first)",
               amp.Sent.Count = 2 AndAlso SameFrame(amp.Sent(0), New Byte() {65, 113, 77, 77, 0}) AndAlso
               SameFrame(amp.Sent(1), New Byte() {65, 113, 77, 105, 122, 0}))
        ' The check follows a tick 250 ms after this reply, so it reads the model published by
        ' then, expected to carry 1521 W.
        amp.Feed(t0.AddMilliseconds(2100), New Integer() {&H71, &H41, &H69, 57, 60, 0})
        amp.Tick(t0.AddMilliseconds(2350))
        Assert(output, passed, failed, "FWD-P reading 0x9C refines the power to 1521 W", amp.Last.OutputPower = 1521)

        ' Hibauzenet
        amp.Feed(t0.AddMilliseconds(3000), New Integer() {&H71, &H41, &H45, 50, 61, 0})
        Assert(output, passed, failed, "E 45 -> LOW AIRFLOW", amp.Last.Fault = "LOW AIRFLOW")

        ' An S reply both clears a fault such as LOW AIRFLOW and sets Standby.
        amp.Feed(t0.AddMilliseconds(3100), New Integer() {&H71, &H41, &H53, 0})
        Assert(output, passed, failed, "S reply clears the fault and shows standby",
               amp.Last.Fault = "OK" AndAlso amp.Last.Standby)

        ' Masik eroegyseg valasza nem torheti meg a munkameneteket
        amp.Feed(t0.AddMilliseconds(3200), New Integer() {&H71, &H42, &H4F, 0})
        ' Standby is still true from the S reply, so the operate reply from address 0x42 must not
        ' have changed it.
        Assert(output, passed, failed, "a frame from amplifier 0x42 is ignored", amp.Last.Standby)

        ' An MM frame from the other side. Afterwards the ticks at 5 s and 15 s must send no frame
        ' whose third byte is 0x4D, the command byte of the measurement frames above.
        amp.Feed(t0.AddMilliseconds(4000), New Integer() {&H71, &H41, &H4D, &H4D, 0})
        amp.Sent.Clear()
        amp.Tick(t0.AddMilliseconds(5000))
        amp.Tick(t0.AddMilliseconds(15000))
        Assert(output, passed, failed, "after the RCU's MM no measurement is started",
               Not amp.Sent.Any(Function(f) f.Length >= 3 AndAlso f(2) = &H4D))

        ' Heartbeat-kihagyas: a linkfelvigyazas timeout-ja 12 s
        amp.Tick(t0.AddMilliseconds(16200))
        ' 16.2 s is 12.2 s after the last frame fed at 4 s, beyond the 12 s limit, so the model
        ' falls to OFF and standby.
        Assert(output, passed, failed, "12 s without heartbeat -> OFF", amp.Last.Fault = "OFF" AndAlso amp.Last.Standby)

        ' 2-es cim: masik bajt, RPON letiltva: se vezerles, se CanPowerOn
        Dim amp2 As New Fake2000A(New Acom2000AConfig With {.ComPort = "", .AmpAddress = 2, .RemotePowerOn = False})
        amp2.SetSlot(19)
        amp2.ExecuteCommand("POWER_ON", t0)
        ' The address-2 adapter accepts a heartbeat carrying 0x42 and sends its status request
        ' starting with 66 instead of 65.
        amp2.Feed(t0, New Integer() {255, &H42, &H4C, 0})
        Assert(output, passed, failed, "address 2 talks to 0x42; without RPON no line change and CanPowerOn off",
               amp2.Lines.Count = 0 AndAlso amp2.Last IsNot Nothing AndAlso Not amp2.Last.CanPowerOn AndAlso
               ContainsFrame(amp2.Sent, New Byte() {66, 113, 87, 55, 0}))
    End Sub


    ''' <summary>2000A bekapcsolas, bemelegedes es auto-tune:
    ''' kezi tuneolas (F), auto-tune folyamat (Q), befejezes (W7 + S).</summary>
    Private Sub Run2000AWarmupAndTune(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== 2000A adapter: power-on, warm-up gate, auto-tune ==")
        Dim t0 As DateTime = DateTime.UtcNow

        Dim amp As New Fake2000A(New Acom2000AConfig With {.ComPort = "", .AmpAddress = 1, .RemotePowerOn = True})
        amp.SetSlot(19)

        ' Unlike the S-series adapter, POWER_ON here publishes a model at once, with status
        ' HEATING.
        amp.ExecuteCommand("POWER_ON", t0)
        Assert(output, passed, failed, "POWER_ON: DTR+RTS high, status HEATING",
               amp.Lines.Count = 1 AndAlso amp.Lines(0) = "True/True" AndAlso amp.Last IsNot Nothing AndAlso
               amp.Last.Fault = "HEATING")
        ' A bekapcsolas kozben kiadott kapcsolo parancsok eldobodnak
        amp.Sent.Clear()
        ' While power-on is in progress, OPERATE and ANT_NEXT produce no frames.
        amp.ExecuteCommand("OPERATE", t0.AddSeconds(1))
        amp.ExecuteCommand("ANT_NEXT", t0.AddSeconds(1))
        Assert(output, passed, failed, "commands during power-on are dropped", amp.Sent.Count = 0)

        ' 10 s pulzus leall, megjon a bekapcsolasi uzenet (150 s hatralek)
        amp.Tick(t0.AddMilliseconds(10100))
        ' The tick at 10.1 s is just past the 10 s pulse, so the second SetPowerLines call lowers
        ' both lines.
        Assert(output, passed, failed, "the 10 s RPON pulse ends",
               amp.Lines.Count = 2 AndAlso amp.Lines(1) = "False/False")
        ' Power-on message "1" starts a warm-up countdown at 150 s.
        amp.Feed(t0.AddSeconds(13), New Integer() {&H71, &H41, 49, 0})
        Assert(output, passed, failed, "power-on message: HEATING 150s", amp.Last.Fault = "HEATING 150s")
        ' 60 s after the message the status shows 150 - 60 = 90 s left, so the countdown runs from
        ' the message time.
        amp.Tick(t0.AddSeconds(73))
        Assert(output, passed, failed, "60 s later: HEATING 90s", amp.Last.Fault = "HEATING 90s")

        ' 87 s have passed since the last frame at 13 s, far beyond the 12 s heartbeat limit, yet
        ' the status keeps its HEATING prefix.
        amp.Tick(t0.AddSeconds(100))
        Assert(output, passed, failed, "warm-up silence does not count as link loss",
               amp.Last.Fault.StartsWith("HEATING", StringComparison.Ordinal))

        amp.Sent.Clear()
        ' Switching commands stay blocked for the whole warm-up, not only during the line pulse.
        amp.ExecuteCommand("OPERATE", t0.AddSeconds(101))
        amp.ExecuteCommand("TUNE", t0.AddSeconds(101))
        Assert(output, passed, failed, "OPERATE and TUNE are dropped during the warm-up", amp.Sent.Count = 0)

        ' Message "2" during warm-up means HV on: the status becomes OK and a status request goes
        ' out. After POWER_OFF further down, the same byte means cooling.
        amp.Feed(t0.AddSeconds(163), New Integer() {&H71, &H41, 50, 0})
        Assert(output, passed, failed, "HV on: ready, status request sent", amp.Last.Fault = "OK" AndAlso ContainsFrame(amp.Sent, StatusRequestFrame))

        ' The following TUNE takes segment 165 and antenna 3 from this status reply for the W8
        ' frame it sends.
        amp.Feed(t0.AddSeconds(163.5), New Integer() {&H71, &H41, &H57, 49, 58, 53, 51, 48, 53, 0})
        amp.Sent.Clear()
        ' TUNE sends three frames in a fixed order: W8 with segment and antenna, then F, then
        ' operate. The status asks for 10-20 W of drive.
        amp.ExecuteCommand("TUNE", t0.AddSeconds(164))
        Assert(output, passed, failed, "TUNE: W8 for segment 165 antenna 3, F right after it, then operate",
               amp.Sent.Count = 3 AndAlso
               SameFrame(amp.Sent(0), New Byte() {65, 113, 87, 56, 58, 53, 51, 0}) AndAlso
               SameFrame(amp.Sent(1), New Byte() {65, 113, 70, 0}) AndAlso
               SameFrame(amp.Sent(2), OperateFrame) AndAlso
               amp.Last.Fault = "TUNING - APPLY 10-20 W")

        amp.Sent.Clear()
        ' About 1.1 s after TUNE, the tick polls the drive marker with P.
        amp.Tick(t0.AddSeconds(165.1))
        Assert(output, passed, failed, "the drive marker is polled with P",
               ContainsFrame(amp.Sent, New Byte() {65, 113, 80, 0}))
        ' Marker 7 is within the accepted range, and the status shows the marker in parentheses.
        amp.Feed(t0.AddSeconds(165.2), New Integer() {&H71, &H41, &H50, 55, 0}) ' 'P' 7 (tartomanyon belul)
        Assert(output, passed, failed, "marker 7 is in range",
               amp.Last.Fault = "TUNING - DRIVE OK (7)")

        amp.Sent.Clear()
        ' The marker was reported in range at 165.2 s; 167.3 s is 2.1 s later, past the 2 s hold,
        ' so the tick sends Q to start the auto-tune.
        amp.Tick(t0.AddSeconds(167.3))
        Assert(output, passed, failed, "after 2 s in range the auto-tune is started with Q",
               ContainsFrame(amp.Sent, New Byte() {65, 113, 81, 0}))

        ' Q1 reports success. Q3 then ends the procedure, sending W7 and standby while keeping the
        ' same status text.
        amp.Feed(t0.AddSeconds(168), New Integer() {&H71, &H41, &H51, 49, 0})
        Assert(output, passed, failed, "Q1: TUNE OK - SAVED", amp.Last.Fault = "TUNE OK - SAVED")
        amp.Sent.Clear()
        amp.Feed(t0.AddSeconds(169), New Integer() {&H71, &H41, &H51, 51, 0})
        Assert(output, passed, failed, "Q3 ends the procedure with W7 and standby",
               ContainsFrame(amp.Sent, StatusRequestFrame) AndAlso ContainsFrame(amp.Sent, StandbyFrame) AndAlso
               amp.Last.Fault = "TUNE OK - SAVED")

        ' The result text is held for a while: after a heartbeat, the tick at 180 s (11 s after
        ' Q3) brings the status back to OK.
        amp.Feed(t0.AddSeconds(175), HeartbeatFrame)
        amp.Tick(t0.AddSeconds(180))
        Assert(output, passed, failed, "10 s later the status line is back to OK", amp.Last.Fault = "OK")

        ' Kikapcsolas parancs
        amp.Sent.Clear()
        ' POWER_OFF is a single frame, unlike POWER_ON, which pulses the lines.
        amp.ExecuteCommand("POWER_OFF", t0.AddSeconds(181))
        Assert(output, passed, failed, "POWER_OFF sends 41 71 30 00",
               amp.Sent.Count = 1 AndAlso SameFrame(amp.Sent(0), New Byte() {65, 113, 48, 0}))

        amp.Sent.Clear()
        ' After POWER_OFF, message "2" is read as HV off: COOLING, standby and no status request,
        ' unlike the same byte at 163 s.
        amp.Feed(t0.AddSeconds(181.5), New Integer() {&H71, &H41, &H32, 0})
        Assert(output, passed, failed, "2 after power off = HV off: COOLING, no status request",
               amp.Last.Fault = "COOLING" AndAlso amp.Last.Standby AndAlso amp.Sent.Count = 0)
        amp.Feed(t0.AddSeconds(182), New Integer() {&H71, &H41, &H33, 0})
        Assert(output, passed, failed, "3: still COOLING", amp.Last.Fault = "COOLING")
        ' Even after a heartbeat and a tick 18 s past message "3", COOLING holds until message "4"
        ' gives OFF.
        amp.Feed(t0.AddSeconds(190), HeartbeatFrame)
        amp.Tick(t0.AddSeconds(200))
        Assert(output, passed, failed, "after 3 the cooling phase stays (no fallback to ready)", amp.Last.Fault = "COOLING")
        amp.Feed(t0.AddSeconds(240), New Integer() {&H71, &H41, &H34, 0})
        Assert(output, passed, failed, "4: OFF", amp.Last.Fault = "OFF")

        ' A separate adapter that joins a running amplifier without ever sending POWER_ON.
        Dim amp3 As New Fake2000A(New Acom2000AConfig With {.ComPort = "", .AmpAddress = 1, .RemotePowerOn = False})
        amp3.SetSlot(19)
        amp3.Feed(t0, HeartbeatFrame)
        ' With no power-on seen, message "2" is first taken as cooling.
        amp3.Feed(t0.AddSeconds(30), New Integer() {&H71, &H41, &H32, 0})
        Assert(output, passed, failed, "joined warm-up: the HV-on 2 first shows COOLING", amp3.Last.Fault = "COOLING")
        amp3.Sent.Clear()
        amp3.Feed(t0.AddSeconds(40), HeartbeatFrame)
        ' 10 s after the "2", inside the 15 s window, COOLING holds and nothing is sent.
        amp3.Tick(t0.AddSeconds(40))
        Assert(output, passed, failed, "10 s later still COOLING, nothing sent",
               amp3.Last.Fault = "COOLING" AndAlso amp3.Sent.Count = 0)
        amp3.Feed(t0.AddSeconds(46), HeartbeatFrame)
        ' 16 s after the "2" with no "3" or "4" received, the 15 s window has passed. The adapter
        ' then treats the amp as ready and sends the status request.
        amp3.Tick(t0.AddSeconds(46))
        Assert(output, passed, failed, "no 3/4 within 15 s: ready again, status request sent",
               amp3.Last.Fault = "OK" AndAlso ContainsFrame(amp3.Sent, StatusRequestFrame))
    End Sub

    ''' <summary>
    ''' Byte-by-byte equality; Nothing on either side or a length difference gives False rather than
    ''' an exception.
    ''' </summary>
    Private Function SameFrame(actual() As Byte, expected() As Byte) As Boolean
        If actual Is Nothing OrElse expected Is Nothing OrElse actual.Length <> expected.Length Then Return False
        For i As Integer = 0 To expected.Length - 1
            If actual(i) <> expected(i) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' True when any captured frame equals expected; an empty list gives False.
    ''' </summary>
    Private Function ContainsFrame(frames As List(Of Byte()), expected() As Byte) As Boolean
        Return frames.Any(Function(f) SameFrame(f, expected))
    End Function

    ''' <summary>Az atmeneti allapotszovegek felismerese.</summary>
    Private Sub RunTransitionStatus(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer)
        ' The lower-case, space-padded " heating 5s " must still match. Steady texts that start
        ' with the same words, such as "STARTING FAILED" or "TUNING WITH NO POWER", must not, so a
        ' plain prefix test would not satisfy these cases.
        Dim transitions() As String = {"HEATING", "HEATING 120s", "COOLING", "COOLING 45s",
                                        "COOLING 40°C", "TUNING", "TUNING - APPLY 10-20 W (3)",
                                        "TUNE OK - SAVED", "TUNE FAILED - NO ANSWER", "TUNE ABORTED",
                                        "TUNE FINISHED", "STARTING", " heating 5s "}
        For Each status As String In transitions
            Assert(output, passed, failed, $"transition status: '{status}'", AuxAmpModel.IsTransitionStatus(status))
        Next
        Dim steady() As String = {"OK", "OFF", "", "TUNING WITH NO POWER",
                                  "TUNE CAPACITOR SYSTEM MALFUNCTION",
                                  "HEATING VOLTAGE OUT OF LIMIT", "W: HEATING VOLTAGE OUT OF LIMIT",
                                  "STARTING FAILED"}
        For Each status As String In steady
            Assert(output, passed, failed, $"not a transition status: '{status}'", Not AuxAmpModel.IsTransitionStatus(status))
        Next
        ' Nothing is checked separately from the empty string; both must give False.
        Assert(output, passed, failed, "not a transition status: Nothing", Not AuxAmpModel.IsTransitionStatus(Nothing))
    End Sub

    ''' <summary>
    ''' A failing check only records FAIL and counts it. The scenario keeps running, so later checks
    ''' may fail as a result of an earlier one.
    ''' </summary>
    Private Sub Assert(output As Text.StringBuilder, ByRef passed As Integer, ByRef failed As Integer, name As String, condition As Boolean)
        If condition Then
            passed += 1
            output.AppendLine("PASS: " & name)
        Else
            failed += 1
            output.AppendLine("FAIL: " & name)
        End If
    End Sub

    ''' <summary>S-sorozat adapter csupasz, halott backendel: a kuldott frameket gyujti, a
    ''' feldolgozast meghivja, a vonal- es modellvaltozasokat gyujti.</summary>
    Private NotInheritable Class FakeAcomS
        Inherits ClassAuxDevAcomS
        ''' <summary>
        ''' Every frame handed to Transmit, in send order; the scenarios clear it before a step to
        ''' isolate that step's output.
        ''' </summary>
        Public ReadOnly Sent As New List(Of Byte())
        Public ReadOnly Lines As New List(Of String)
        Public ReadOnly Models As New List(Of AuxAmpModel)

        ''' <summary>
        ''' The handler is attached in the constructor, so every AmpModelUpdated raised after
        ''' construction lands in Models.
        ''' </summary>
        Public Sub New(config As AcomSConfig)
            MyBase.New(config)
            AddHandler AmpModelUpdated, AddressOf OnModelUpdated
        End Sub

        Private Sub OnModelUpdated(sender As Object, e As AuxAmpModel)
            Models.Add(e)
        End Sub

        ''' <summary>
        ''' The frame is stored instead of written, and logName is ignored.
        ''' </summary>
        Protected Overrides Sub Transmit(frame() As Byte, logName As String)
            Sent.Add(frame)
        End Sub

        Protected Overrides Sub SetPowerLines(dtr As Boolean, rts As Boolean)
            Lines.Add($"{dtr}/{rts}")
        End Sub

        ''' <summary>
        ''' Passes the whole array as one received chunk with an explicit timestamp, so the scenario
        ''' decides the time the adapter sees.
        ''' </summary>
        Public Sub Feed(frame() As Byte, at As DateTime)
            ProcessReceived(frame, frame.Length, at)
        End Sub

        ''' <summary>
        ''' The most recently published model, or Nothing before the first AmpModelUpdated.
        ''' </summary>
        Public ReadOnly Property Last As AuxAmpModel
            Get
                Return If(Models.Count > 0, Models(Models.Count - 1), Nothing)
            End Get
        End Property
    End Class

    ''' <summary>2000A adapter csupasz, halott backendel.</summary>
    Private NotInheritable Class Fake2000A
        Inherits ClassAuxDevAcom2000A
        Public ReadOnly Sent As New List(Of Byte())
        Public ReadOnly Lines As New List(Of String)
        Public ReadOnly Models As New List(Of AuxAmpModel)

        ''' <summary>
        ''' Same recording setup as FakeAcomS, built over the 2000A adapter.
        ''' </summary>
        Public Sub New(config As Acom2000AConfig)
            MyBase.New(config)
            AddHandler AmpModelUpdated, AddressOf OnModelUpdated
        End Sub

        Private Sub OnModelUpdated(sender As Object, e As AuxAmpModel)
            Models.Add(e)
        End Sub

        Protected Overrides Sub Transmit(frame() As Byte, logName As String)
            Sent.Add(frame)
        End Sub

        Protected Overrides Sub SetPowerLines(dtr As Boolean, rts As Boolean)
            Lines.Add($"{dtr}/{rts}")
        End Sub

        ''' <summary>
        ''' Takes Integers so frames can be written as mixed hex and decimal literals. Each value
        ''' passes through CByte, so anything outside 0 to 255 throws OverflowException before
        ''' ProcessReceived runs.
        ''' </summary>
        Public Sub Feed(at As DateTime, ParamArray bytes() As Integer)
            Dim frame(bytes.Length - 1) As Byte
            For i As Integer = 0 To bytes.Length - 1
                frame(i) = CByte(bytes(i))
            Next
            ProcessReceived(frame, frame.Length, at)
        End Sub

        Public ReadOnly Property Last As AuxAmpModel
            Get
                Return If(Models.Count > 0, Models(Models.Count - 1), Nothing)
            End Get
        End Property
    End Class
End Module
End Namespace
