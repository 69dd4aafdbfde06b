' Runs an end-to-end check of how unreachable aux amplifiers and tuners are reported, and returns
' a PASS/FAIL text report. RunTests is the single entry point and calls five groups in order: wire
' and model, serial adapters, network adapters, the hub, and the form. Every group reports through
' the shared ok callback, which counts results and appends one line per check. The adapter groups
' start real adapters against a port or address that cannot answer, record what they announce
' through ModelLog, and reach private members by reflection to simulate a port opening or a poll
' being answered. The form group feeds serialized payloads into an off-screen window, checks the
' visibility, text, colour and position of the red line and which buttons are enabled, and saves a
' PNG per scene.
Imports System.Reflection
Imports System.Text
Imports System.Threading

Namespace CW1
Friend Module TestAuxLinkFault

    ' ===========================================================================
    ' TestAuxLinkFault
    ' ---------------------------------------------------------------------------
    ' The red one-line fault display for unreachable aux devices, end to end:
    '
    ' 1. Wire and model: LINKFAULT round trips; an older host without the key
    '    reads as reachable; Clone and the comparison carry the reason, so a
    '    change is a change.
    ' 2. Host side: a device whose port cannot be opened, or whose network
    '    link does not answer, is announced with the reason.
    ' 3. Hub: the announced devices and their STATUS carry the reason.
    ' 4. Page: while the line is there, no button on the page answers - Acom
    '    Power excepted - and all answer again once it is gone. The line sits
    '    below the cards, above the band panel and inside the window.
    ' 5. Rendering: one image per scene in the temp folder.
    ' ===========================================================================

    Private Const Flags =
        BindingFlags.Instance Or BindingFlags.Static Or
        BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>
    ''' A port name expected not to exist on the test machine, so every serial adapter fails to open
    ''' it.
    ''' </summary>
    Private Const MissingPort As String = "COM250"
    ''' <summary>
    ''' ReadOnly rather than Const because it is interpolated. The text must match the adapters' own
    ''' wording character for character, because the checks compare it with '=' and with Contains.
    ''' </summary>
    Private ReadOnly MissingText As String =
        $"{MissingPort} not found - check the USB cable and the power"

    ''' <summary>
    ''' Runs every scene and returns a report: passed and failed counted at the
    ''' top, every check named below.
    ''' </summary>
    Public Function RunTests() As String
        ' The header with the totals is inserted at index 0 only after every group has run, when
        ' the counts are final.
        Dim sb As New StringBuilder
        Dim passed = 0
        Dim failed = 0

        ' The lambda captures passed, failed and sb from this method, so the increments made
        ' inside it are visible when the header is built below.
        Dim ok As Action(Of Boolean, String) = Sub(condition As Boolean, name As String)
                                                   If condition Then
                                                       passed += 1
                                                       sb.AppendLine("PASS " & name)
                                                   Else
                                                       failed += 1
                                                       sb.AppendLine("FAIL " & name)
                                                   End If
                                               End Sub

        ' Creating forms in the page tests can install a Windows Forms synchronization context on
        ' this thread, so the current one is saved here and restored in Finally.
        Dim ctx = SynchronizationContext.Current
        ' An exception in any group stops the groups after it and is counted as a single failure,
        ' so a report with fewer lines than usual points to a thrown exception.
        Try
            RunPayloadTests(ok)
            RunSerialAdapterTests(ok)
            RunNetworkAdapterTests(ok)
            RunHubTests(ok, sb)
            RunPageTests(ok, sb)
        Catch ex As Exception
            failed += 1
            sb.AppendLine("FAIL exception: " & ex.ToString())
        Finally
            SynchronizationContext.SetSynchronizationContext(ctx)
        End Try

        ' For example, 80 passes and 2 failures produce "Aux link fault tests: 80 passed, 2
        ' failed." followed by a blank line and then the per-check lines.
        sb.Insert(0, $"Aux link fault tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        Return sb.ToString()
    End Function

    ' ---------------------------------------------------------------------------
    ' 1. Wire and model
    ' ---------------------------------------------------------------------------

    Private Sub RunPayloadTests(ok As Action(Of Boolean, String))
        ' The reason deliberately contains a comma, an equals sign and a percent sign, the
        ' characters that would otherwise clash with the wire's field syntax.
        Dim payload As New AuxAmpModel With {
            .ModelId = "AMP_1", .DeviceName = "Expert2K", .OutputPower = 900,
            .Fault = "OK",
            .LinkFault = "COM7 not found, check = 100%"}
        Dim wire = ClassAuxDevicePayload.SerializeAmp(payload)

        ' The expected text shows the escaping: ',' becomes %2C, '=' becomes %3D and '%' becomes
        ' %25. It also requires LINKFAULT to sit directly before NAME.
        ok(wire.Contains(",LINKFAULT=COM7 not found%2C check %3D 100%25,NAME=Expert2K"),
           "wire: amp LINKFAULT encoded, before NAME")

        ' Parsing must undo the escaping exactly, so the reason compares equal to the original and
        ' HasLinkFault becomes true.
        Dim back = ClassAuxDevicePayload.ParseAmp(wire)
        ok(back IsNot Nothing AndAlso back.LinkFault = payload.LinkFault AndAlso back.HasLinkFault AndAlso
           back.OutputPower = 900, "wire: amp LINKFAULT round trip, other fields unchanged")

        ' A host before LINKFAULT existed reads as reachable.
        Dim older = ClassAuxDevicePayload.ParseAmp(
            "AMP_1:STATUS:PWR=0,SWR=0.0,BAND=40M,FAULT=OFF,STBY=1,NAME=Expert2K")
        ' A STATUS line without the LINKFAULT key must give an empty reason, not Nothing, so
        ' HasLinkFault is false.
        ok(older IsNot Nothing AndAlso older.LinkFault = "" AndAlso older.HasLinkFault = False,
           "wire: an older host without LINKFAULT reads as reachable")

        ' The tuner reason contains no escaped characters, so this round trip only checks that the
        ' key survives and that DeviceName is still parsed after it.
        Dim tunerPayload As New AuxTunerModel With {
            .ModelId = "TUNER_18", .DeviceName = "DU4000AL", .Fault = "OK",
            .LinkFault = "No connection to 10.0.0.9:10001 - tuner off, or another program connected"}
        Dim tunerBack = ClassAuxDevicePayload.ParseTuner(
            ClassAuxDevicePayload.SerializeTuner(tunerPayload))
        ok(tunerBack IsNot Nothing AndAlso tunerBack.LinkFault = tunerPayload.LinkFault AndAlso
           tunerBack.DeviceName = "DU4000AL", "wire: tuner LINKFAULT round trip")
        ok(ClassAuxDevicePayload.ParseTuner("TUNER_2:STATUS:SWR=1.1,NAME=KAT500").LinkFault = "",
           "wire: an older tuner STATUS reads as reachable")

        ' Clone and the comparison: a change in LinkFault is a change.
        Dim copy = payload.Clone()
        ' An unchanged clone must not count as changed. Otherwise every announce would look like
        ' an update.
        ok(copy.LinkFault = payload.LinkFault AndAlso Not copy.HasChangedFrom(payload),
           "model: amp Clone copies LinkFault")
        ' Clearing only LinkFault on the copy is enough to make HasChangedFrom report a change,
        ' which is what lets a recovered link be sent out.
        copy.LinkFault = ""
        ok(copy.HasChangedFrom(payload), "model: a cleared amp LinkFault is a change")

        Dim tunerCopy = tunerPayload.Clone()
        ok(tunerCopy.LinkFault = tunerPayload.LinkFault AndAlso
           Not tunerCopy.HasChangedFrom(tunerPayload), "model: tuner Clone copies LinkFault")
        tunerCopy.LinkFault = ""
        ok(tunerCopy.HasChangedFrom(tunerPayload), "model: a cleared tuner LinkFault is a change")

        ' MarkUnreachable: no fault, no power, no SWR, no transmit.
        Dim unreachableAmp As New AuxAmpModel With {
            .Fault = "OK", .Standby = False, .OutputPower = 1200, .StandingWaveRatio = 1.8F, .IsTransmitting = True}
        ' MarkUnreachable both stores the reason and resets the live readings. Here 1200 W, SWR
        ' 1.8 and transmitting must become 0, 0.0 and receive, with Fault "OFF" and Standby set.
        unreachableAmp.MarkUnreachable("x")
        ok(unreachableAmp.LinkFault = "x" AndAlso unreachableAmp.Fault = "OFF" AndAlso unreachableAmp.Standby AndAlso
           unreachableAmp.OutputPower = 0 AndAlso unreachableAmp.StandingWaveRatio = 0.0F AndAlso Not unreachableAmp.IsTransmitting,
           "model: amp MarkUnreachable - OFF, standby, no power, no SWR, RX")

        Dim unreachableTuner As New AuxTunerModel With {
            .InTune = True, .StandingWaveRatio = 2.0F, .ForwardPower = 100.0F, .Standby = False}
        ' For a tuner, unreachable means standby with no tune state and zero SWR and forward
        ' power. No Fault value is checked.
        unreachableTuner.MarkUnreachable("y")
        ok(unreachableTuner.LinkFault = "y" AndAlso unreachableTuner.Standby AndAlso Not unreachableTuner.InTune AndAlso
           unreachableTuner.StandingWaveRatio = 0.0F AndAlso unreachableTuner.ForwardPower = 0.0F,
           "model: tuner MarkUnreachable - off, no tune, no SWR or power")
    End Sub

    ' ---------------------------------------------------------------------------
    ' 2. Host side - a device that cannot be reached
    ' ---------------------------------------------------------------------------

    ' Starts a host adapter and records what it announces.
    Private Function StartAndWatch(adapter As ClassAuxDeviceAdapterBase,
                                   waitMs As Integer) As ModelLog
        ' The log subscribes before StartAsync, so announcements raised while the adapter is still
        ' starting are also recorded.
        Dim log As New ModelLog(adapter)
        ' StartAsync is blocked on synchronously. The sleep then gives background work time to
        ' announce; callers pass 0 when they poll with WaitFor instead.
        adapter.StartAsync().GetAwaiter().GetResult()
        Thread.Sleep(waitMs)
        Return log
    End Function

    ''' <summary>
    ''' Polls every 100 ms until the deadline, then checks once more so a condition that turns true
    ''' at the last moment still counts. A 10000 ms timeout means at most about 100 polls.
    ''' </summary>
    Private Function WaitFor(condition As Func(Of Boolean), timeoutMs As Integer) As Boolean
        Dim deadline = DateTime.UtcNow.AddMilliseconds(timeoutMs)
        While DateTime.UtcNow < deadline
            ' The returned Boolean is not used by the callers in this file; the ok checks that
            ' follow decide pass or fail.
            If condition() Then Return True
            Thread.Sleep(100)
        End While
        Return condition()
    End Function

    ' Calls a non-public method of the adapter by name.
    Private Sub Invoke(target As Object, method As String)
        ' Only parameterless methods can be called this way, since no arguments are passed. An
        ' unknown name makes GetMethod return Nothing, and the resulting exception is caught in
        ' RunTests.
        target.GetType().GetMethod(method, Flags).Invoke(target, Nothing)
    End Sub

    ''' <summary>
    ''' Each serial adapter is given MissingPort and a slot, started, and then checked. The slot
    ''' number becomes the model id suffix, so SetSlot(19) is expected to produce "AMP_19". Each
    ''' adapter is stopped in Finally so a failed check does not leave it running.
    ''' </summary>
    Private Sub RunSerialAdapterTests(ok As Action(Of Boolean, String))

        ' SPE: AMP_1 and TUNER_1, both with the reason.
        Dim spe As New ClassAuxDevSpeAmplifier(
            New SpeAmplifierConfig() With {.Enabled = True,
                                           .ComPort = MissingPort})
        ' This adapter announces both an amp and a tuner under the same slot, AMP_1 and TUNER_1.
        spe.SetSlot(1)
        ' 200 ms is assumed to be enough for a port-open failure, which needs no network timeout.
        Dim speLog = StartAndWatch(spe, 200)
        Try
            ' LastAmp and LastTuner return Nothing when nothing was announced, hence the IsNot
            ' Nothing guards and the ?. in the check names.
            Dim speAmp = speLog.LastAmp()
            Dim speTuner = speLog.LastTuner()
            ' The actual reason is put into the check name, so a failed check shows what the
            ' adapter sent instead.
            ok(speAmp IsNot Nothing AndAlso speAmp.ModelId = "AMP_1" AndAlso
               speAmp.LinkFault = MissingText AndAlso speAmp.Fault = "OFF" AndAlso speAmp.Standby,
               $"spe missing port: AMP_1 with the reason, OFF, standby ({speAmp?.LinkFault})")
            ok(speTuner IsNot Nothing AndAlso speTuner.ModelId = "TUNER_1" AndAlso
               speTuner.LinkFault = MissingText, "spe missing port: TUNER_1 with the reason")

            ' Port opens while running: the reason drops at once, the amp
            ' stays OFF until it answers.
            Invoke(spe, "OnPortOpened")
            ' Simulates the port opening. The reason must clear in the very next announce, while
            ' Fault stays "OFF" because no amplifier data has arrived yet.
            ok(speLog.LastAmp().LinkFault = "" AndAlso speLog.LastTuner().LinkFault = "" AndAlso
               speLog.LastAmp().Fault = "OFF",
               "spe port opened: reason dropped at once, still OFF until the amp answers")
        Finally
            ' The same pattern repeats for each serial adapter: start, check, simulate
            ' OnPortOpened where supported, then Stop in Finally.
            spe.Stop()
        End Try

        ' KPA500: AMP_2, slot 2.
        Dim kpa As New ClassAuxDevElecraftKpa500(
            New Kpa500Config() With {.Enabled = True,
                                     .ComPort = MissingPort})
        kpa.SetSlot(2)
        Dim kpaLog = StartAndWatch(kpa, 200)
        Try
            ' If LastAmp() is Nothing, ?. turns the comparison false, and AndAlso stops before the
            ' unguarded LastAmp() calls that follow.
            ok(kpaLog.LastAmp()?.ModelId = "AMP_2" AndAlso kpaLog.LastAmp().LinkFault = MissingText AndAlso
               kpaLog.LastAmp().Fault = "OFF", "kpa500 missing port: AMP_2 with the reason")
            Invoke(kpa, "OnPortOpened")
            ok(kpaLog.LastAmp().LinkFault = "", "kpa500 port opened: reason dropped")
        Finally
            kpa.Stop()
        End Try

        ' KAT500: TUNER_2, slot 2, shown off.
        Dim kat As New ClassAuxDevElecraftKat500(
            New Kat500Config() With {.Enabled = True,
                                     .ComPort = MissingPort})
        ' A tuner-only adapter in slot 2. Unreachable is shown through Standby, since the tuner
        ' model has no Fault check.
        kat.SetSlot(2)
        Dim katLog = StartAndWatch(kat, 200)
        Try
            ok(katLog.LastTuner()?.ModelId = "TUNER_2" AndAlso katLog.LastTuner().LinkFault = MissingText AndAlso
               katLog.LastTuner().Standby, "kat500 missing port: TUNER_2 with the reason, shown off")
            Invoke(kat, "OnPortOpened")
            ok(katLog.LastTuner().LinkFault = "", "kat500 port opened: reason dropped")
        Finally
            kat.Stop()
        End Try

        ' KPA1500: AMP_3 and TUNER_3.
        Dim kpa1500 As New ClassAuxDevElecraftKpa1500(
            New Kpa1500Config() With {.Enabled = True,
                                      .ComPort = MissingPort})
        ' Only the reasons are compared here; the ?. on both sides makes a missing amp or tuner
        ' announce fail the check rather than throw.
        kpa1500.SetSlot(3)
        Dim kpa1500Log = StartAndWatch(kpa1500, 200)
        Try
            ok(kpa1500Log.LastAmp()?.LinkFault = MissingText AndAlso
               kpa1500Log.LastTuner()?.LinkFault = MissingText,
               "kpa1500 missing port: AMP_3 and TUNER_3 with the reason")
        Finally
            kpa1500.Stop()
        End Try

        ' JUMA: same shape as the SPE.
        Dim juma As New ClassAuxDevJumaAmplifier(
            New JumaConfig() With {.Enabled = True,
                                   .ComPort = MissingPort})
        ' Slot 6 should give AMP_6.
        juma.SetSlot(6)
        Dim jumaLog = StartAndWatch(juma, 200)
        Try
            ok(jumaLog.LastAmp()?.ModelId = "AMP_6" AndAlso jumaLog.LastAmp().LinkFault = MissingText,
               "juma missing port: AMP_6 with the reason")
        Finally
            juma.Stop()
        End Try

        ' ACOM 2000A: AMP_19, OFF with the reason.
        Dim acom As New ClassAuxDevAcom2000A(
            New Acom2000AConfig() With {.Enabled = True,
                                        .ComPort = MissingPort})
        ' Slot 19 should give AMP_19.
        acom.SetSlot(19)
        Dim acomLog = StartAndWatch(acom, 200)
        Try
            ok(acomLog.LastAmp()?.ModelId = "AMP_19" AndAlso acomLog.LastAmp().LinkFault = MissingText AndAlso
               acomLog.LastAmp().Fault = "OFF",
               $"acom 2000A missing port: AMP_19 with the reason ({acomLog.LastAmp()?.LinkFault})")

            ' Port opens while running: the reason drops, and the wake
            ' announce carries none.
            Invoke(acom, "OnPortOpened")
            ' WakeDeviceAsync takes a CancellationToken, so it is called through reflection with
            ' an argument array rather than through Invoke. The check expects the announce it
            ' produces to carry no reason.
            acom.GetType().GetMethod("WakeDeviceAsync", Flags).
                Invoke(acom, New Object() {Threading.CancellationToken.None})
            ok(acomLog.LastAmp().LinkFault = "", "acom 2000A port opened: the wake announce carries no reason")
        Finally
            acom.Stop()
        End Try

        ' ACOM S: AMP_20.
        Dim acomS As New ClassAuxDevAcomS(
            New AcomSConfig() With {.Enabled = True,
                                    .ComPort = MissingPort})
        acomS.SetSlot(20)
        Dim acomSLog = StartAndWatch(acomS, 200)
        Try
            ok(acomSLog.LastAmp()?.ModelId = "AMP_20" AndAlso acomSLog.LastAmp().LinkFault = MissingText,
               "acom S missing port: AMP_20 with the reason")
            Invoke(acomS, "OnPortOpened")
            ' The same two steps as above: open the port, then announce the wake, which must carry
            ' no reason.
            acomS.GetType().GetMethod("WakeDeviceAsync", Flags).
                Invoke(acomS, New Object() {Threading.CancellationToken.None})
            ok(acomSLog.LastAmp().LinkFault = "", "acom S port opened: the wake announce carries no reason")
        Finally
            acomS.Stop()
        End Try

        ' With no port set, the reason says so.
        Dim noPort As New ClassAuxDevElecraftKpa500(
            New Kpa500Config() With {.Enabled = True, .ComPort = ""})
        noPort.SetSlot(2)
        ' 50 ms suffices because no port is opened at all.
        Dim noPortLog = StartAndWatch(noPort, 50)
        ok(noPortLog.LastAmp()?.LinkFault = "No COM port set in the aux device settings",
           "kpa500 without a COM port: says so")
    End Sub

    ''' <summary>
    ''' Network devices: a closed or silent link is announced with the reason,
    ''' and a missing IP address is named as such.
    ''' </summary>
    Private Sub RunNetworkAdapterTests(ok As Action(Of Boolean, String))

        ' DU4000AL: TUNER_18, off, with the reason.
        Dim du As New ClassAuxDevDu4000Al(
            New Du4000AlConfig() With {.Enabled = True,
                                       .IpAddress = "127.0.0.1", .Port = 1})
        ' Port 1 on the loopback address is expected to refuse the connection, which exercises the
        ' closed-link path without a network.
        du.SetSlot(18)
        ' Waits 0 here, then polls for up to 10 s for a non-empty reason, since the connection
        ' attempt completes asynchronously.
        Dim duLog = StartAndWatch(du, 0)
        WaitFor(Function() If(duLog.LastTuner()?.LinkFault, "").Length > 0, 10000)
        Try
            ok(duLog.LastTuner()?.ModelId = "TUNER_18" AndAlso
               duLog.LastTuner().LinkFault = "No connection to 127.0.0.1:1 - tuner off, or another program connected" AndAlso
               duLog.LastTuner().Standby,
               $"du4000 closed port: TUNER_18 with the reason, shown off ({duLog.LastTuner()?.LinkFault})")
        Finally
            du.Stop()
        End Try

        ' No IP address set: says so.
        Dim noIp As New ClassAuxDevDu4000Al(
            New Du4000AlConfig() With {.Enabled = True, .IpAddress = ""})
        ' With an empty IpAddress the adapter is expected to report the missing setting instead of
        ' trying to connect.
        noIp.SetSlot(18)
        Dim noIpLog = StartAndWatch(noIp, 50)
        ok(noIpLog.LastTuner()?.LinkFault = "No IP address set in the aux device settings",
           "du4000 without an IP address: says so")

        ' OM Power amplifier: AMP_14, OFF, with the reason.
        Dim om As New ClassAuxDevOmPowerAmplifier(
            New OmPowerConfig() With {.Enabled = True,
                                      .IpAddress = "127.0.0.1", .Port = 1})
        om.SetSlot(14)
        Dim omLog = StartAndWatch(om, 0)
        WaitFor(Function() If(omLog.LastAmp()?.LinkFault, "").Length > 0, 10000)
        Try
            ' The amplifier's wording differs from the tuner's ("off at the mains"), so each
            ' adapter's text is compared in full.
            ok(omLog.LastAmp()?.ModelId = "AMP_14" AndAlso
               omLog.LastAmp().LinkFault = "No connection to 127.0.0.1:1 - amplifier off at the mains, or another program connected" AndAlso
               omLog.LastAmp().Fault = "OFF",
               $"om power closed port: AMP_14 OFF with the reason ({omLog.LastAmp()?.LinkFault})")
        Finally
            om.Stop()
        End Try

        Dim omNoIp As New ClassAuxDevOmPowerAmplifier(
            New OmPowerConfig() With {.Enabled = True, .IpAddress = ""})
        ' The same missing-address case for the amplifier adapter, expecting the same settings
        ' text as the tuner.
        omNoIp.SetSlot(14)
        Dim omNoIpLog = StartAndWatch(omNoIp, 50)
        ok(omNoIpLog.LastAmp()?.LinkFault = "No IP address set in the aux device settings",
           "om power without an IP address: says so")

        ' RF2K-S: a poll without an answer marks both of its slots, amp and
        ' tuner, unreachable.
        Dim rf As New ClassAuxDevRf2ks(
            New Rf2ksConfig() With {.Enabled = True,
                                    .IpAddress = "127.0.0.1", .Port = 1})
        ' Slot 4 carries both an amp and a tuner. Reachability here is decided per poll, so the
        ' wait is longer, up to 15 s.
        rf.SetSlot(4)
        Dim rf2ksLog = StartAndWatch(rf, 0)
        WaitFor(Function() If(rf2ksLog.LastAmp()?.LinkFault, "").Length > 0, 15000)
        Try
            Dim rfAmp = rf2ksLog.LastAmp()
            ' Fault must read "OFF" rather than "OK" once the poll goes unanswered. The check name
            ' prints both reason and fault for diagnosis.
            ok(rfAmp IsNot Nothing AndAlso rfAmp.LinkFault = "No answer from 127.0.0.1:1 - amplifier off, or wrong IP address" AndAlso
               rfAmp.Fault = "OFF", $"rf2k-s closed port: AMP_4 OFF with the reason, no longer 'OK' ({rfAmp?.LinkFault} / {rfAmp?.Fault})")
            ' The tuner in the same slot must carry exactly the amp's reason.
            ok(rf2ksLog.LastTuner()?.LinkFault = rfAmp?.LinkFault, "rf2k-s closed port: TUNER_4 with the reason")

            ' An answer in the next poll drops the reason at once.
            rf.GetType().GetField("_answeredThisPoll", Flags).SetValue(rf, True)
            rf.GetType().GetField("_unreachableThisPoll", Flags).SetValue(rf, False)
            Invoke(rf, "ApplyReachability")
            ' Reads the adapter's private amp model field directly instead of the log, to check
            ' the state ApplyReachability left behind.
            Dim model = CType(rf.GetType().GetField("_ampModel", Flags).GetValue(rf), AuxAmpModel)
            ok(model.LinkFault = "", "rf2k-s: an answer clears the reason")
        Finally
            rf.Stop()
        End Try
    End Sub

    ' ---------------------------------------------------------------------------
    ' 3. Hub, through the real wire
    ' ---------------------------------------------------------------------------

    Private Sub RunHubTests(ok As Action(Of Boolean, String), output As StringBuilder)
        ' An SPE without its port and a DU4000AL without a connection: both
        ' are announced, and the STATUS carries the reason.
        Dim hubSettings As New ClassAuxDeviceSettings()
        ' The hub is configured with one serial device on a missing port and one network device on
        ' a refused address, so both failure kinds pass through the same hub.
        hubSettings.SpeAmplifier = New SpeAmplifierConfig() With
            {.Enabled = True, .ComPort = MissingPort}
        hubSettings.Du4000Al = New Du4000AlConfig() With
            {.Enabled = True, .IpAddress = "127.0.0.1", .Port = 1}

        Dim hub As New ClassRemoteAuxDeviceHub()
        Dim payloads As New List(Of String)
        ' Payloads may arrive from background threads, so the list is locked both when adding and
        ' when reading.
        AddHandler hub.PayloadReadyToSend,
            Sub(p As String)
                SyncLock payloads
                    payloads.Add(p)
                End SyncLock
            End Sub
        Try
            hub.StartAsync(hubSettings).GetAwaiter().GetResult()
            ' The wait keys on TUNER_18, whose announcement depends on a network attempt. The
            ' AMP_1 and TUNER_1 checks rely on those having arrived by then.
            WaitFor(Function() hub.AnnouncedModelIds.Contains("TUNER_18"), 10000)
            Dim announced = hub.AnnouncedModelIds
            output.AppendLine($"  announced: {String.Join(", ", announced)}")
            ok(announced.Contains("AMP_1") AndAlso announced.Contains("TUNER_1"),
               "hub: SPE AMP_1 / TUNER_1 (port missing) announced")
            ok(announced.Contains("TUNER_18"),
               "hub: DU4000AL TUNER_18 (no connection) announced - before, it never appeared")

            Dim ampStatus As String
            SyncLock payloads
                ' Takes the latest AMP_1 STATUS line, matched by an ordinal prefix, so an earlier
                ' announce without the reason does not decide the check.
                ampStatus = payloads.LastOrDefault(Function(p) p.StartsWith("AMP_1:STATUS:", StringComparison.Ordinal))
            End SyncLock
            ' Commas on both sides show LINKFAULT is a whole field with another field after it.
            ' MissingText has no characters that need escaping, so it appears literally.
            ok(ampStatus IsNot Nothing AndAlso
               ampStatus.Contains($",LINKFAULT={MissingText},"),
               "hub: AMP_1 STATUS carries the reason")
        Finally
            ' Stops the hub in Finally, so its adapters are shut down even when a check throws.
            hub.Stop(False)
        End Try
    End Sub

    ' ---------------------------------------------------------------------------
    ' 4. The red line and the page rule - form and every layout
    ' ---------------------------------------------------------------------------

    ' What the host sends for these tests: an amp or a tuner status, with or
    ' without a reason.
    Private Function Amp(name As String, reason As String, Optional canPowerOn As Boolean = True) As String
        ' A fixed, plausible reachable amp on slot 0. A non-empty reason is applied with
        ' MarkUnreachable before serializing, so the form receives exactly what an unreachable
        ' host would send.
        Dim model As New AuxAmpModel With {
            .ModelId = "AMP_0", .DeviceName = name, .OutputPower = 0, .RatedPower = 1000,
            .Band = "20M", .Temp = 35, .Fault = "OK", .Standby = True,
            .AntActive = 1, .AntCount = 3,
            .SupportedBands = "160;80;40;30;20;17;15;12;10;6",
            .CanPowerOn = canPowerOn}
        ' An empty reason means reachable. Callers pass "" to restore a device.
        If reason.Length > 0 Then model.MarkUnreachable(reason)
        Return ClassAuxDevicePayload.SerializeAmp(model)
    End Function

    Private Function Tuner(name As String, reason As String) As String
        ' The tuner counterpart of Amp, with the same rule for an empty reason.
        Dim model As New AuxTunerModel With {
            .ModelId = "TUNER_0", .DeviceName = name, .StandingWaveRatio = 1.2F,
            .AntActive = 1, .AntCount = 3,
            .SupportedBands = "160;80;40;30;20;17;15;12;10;6"}
        If reason.Length > 0 Then model.MarkUnreachable(reason)
        Return ClassAuxDevicePayload.SerializeTuner(model)
    End Function

    ' Off-screen, so the test forms do not appear over the desktop.
    Private Function ShowOffScreen() As FormRemoteConnectAuxDevice
        ' StartPosition Manual is needed for Location to be honoured. -4000,-4000 keeps the form
        ' off every screen, and callers still call Show themselves.
        Return New FormRemoteConnectAuxDevice With {
            .StartPosition = FormStartPosition.Manual,
            .Location = New Point(-4000, -4000),
            .ShowInTaskbar = False}
    End Function

    ' Lets the form process its pending messages.
    Private Sub Pump()
        ' Several DoEvents rounds, so messages queued while handling an earlier round, such as
        ' layout after a resize, are processed too.
        For i = 1 To 5
            Application.DoEvents()
        Next
    End Sub

    ' A control's bounds in the form's client coordinates, taken through the
    ' screen so nesting depth does not matter.
    Private Function InForm(form As Form, c As Control) As Rectangle
        ' Going through screen coordinates gives form-relative bounds however deep the control is
        ' nested, which Location alone would not.
        Return New Rectangle(form.PointToClient(c.PointToScreen(Point.Empty)), c.Size)
    End Function

    ''' <summary>
    ''' Each scene loads one device set into a fresh form and checks three states in turn:
    ''' reachable, unreachable with the scene's reason, and reachable again. The reachable client
    ''' height is kept as the baseline the later height checks compare with.
    ''' </summary>
    Private Sub RunPageTests(ok As Action(Of Boolean, String), output As StringBuilder)

        ' One scene per row: the devices on the page and the reason they
        ' become unreachable with.
        Dim scenes() As (Name As String, AmpName As String, TunerName As String,
                         Reason As String, HasBandPanel As Boolean) = {
            ("spe", "Expert2K", "Expert2K", MissingText, True),
            ("kpa-only", "KPA500", "", MissingText, True),
            ("kat-only", "", "KAT500", MissingText, True),
            ("kpa1500", "KPA1500", "KPA1500", MissingText, True),
            ("rf2k-s", "RF2K S", "RF2K S",
             "No answer from 192.168.1.50:8080 - amplifier off, or wrong IP address", False),
            ("juma", "JUMA PA1000", "", MissingText, True),
            ("om-power", "OM2501A", "",
             "No connection to 192.168.184.10:10001 - amplifier off at the mains, or another program connected", False),
            ("acom", "ACOM 2000A", "", MissingText, False),
            ("du4000", "", "DU4000AL",
             "No connection to 192.168.184.9:10001 - tuner off, or another program connected", False)}

        For Each scene In scenes
            Using form = ShowOffScreen()
                ' The tuner is sent before the amp. For devices that announce both, both models
                ' carry the same reason, so either order shows the same line.
                Dim applyReason As Action(Of String) =
                    Sub(why As String)
                        If scene.TunerName.Length > 0 Then
                            form.UpdateFromPayload(Tuner(scene.TunerName, why))
                        End If
                        If scene.AmpName.Length > 0 Then
                            ' canPowerOn is False for every scene, so the power button's own rule
                            ' is exercised in the scene that checks it.
                            form.UpdateFromPayload(Amp(scene.AmpName, why, False))
                        End If
                    End Sub
                applyReason("")
                form.Show()
                Pump()

                ' The form picks its page from the payloads. The baseline height is taken only
                ' after Show and Pump, so layout has settled.
                Dim selectedTab = form.tabControl1.SelectedTab
                Dim clientHeight = form.ClientSize.Height

                ' Reachable: no line.
                ok(form.cardLinkFault.Visible = False,
                   $"{scene.Name}: no red line while reachable ({selectedTab.Name})")

                ' Unreachable: line with the reason, in red.
                applyReason(scene.Reason)
                Pump()
                ' The label must show the reason exactly. In this loop only one device at a time
                ' is unreachable, or both share a reason, so no device-name prefix is expected.
                ok(form.cardLinkFault.Visible AndAlso form.lblLinkFault.Text = scene.Reason,
                   $"{scene.Name}: red line with the reason")
                ok(form.lblLinkFault.ForeColor = ClassRemoteControlV2Theme.LedRedOn,
                   $"{scene.Name}: the line is red")

                ' The label is tall enough for the whole reason and stays
                ' inside its card.
                Dim textHeight = TextRenderer.MeasureText(
                    scene.Reason, form.lblLinkFault.Font,
                    New Size(form.lblLinkFault.Width, Integer.MaxValue),
                    TextFormatFlags.WordBreak).Height
                ok(form.lblLinkFault.Height >= textHeight AndAlso
                   Not form.lblLinkFault.Bottom > form.cardLinkFault.Height - 4,
                   $"{scene.Name}: the whole reason fits its card ({textHeight} px text in {form.lblLinkFault.Height} px, card {form.cardLinkFault.Height})")

                ' The page rule: every button of the current page disabled.
                Dim pageButtons = RigButtons(selectedTab)
                ' Requires at least one button, so a page with no buttons found cannot pass
                ' vacuously.
                ok(pageButtons.Count > 0 AndAlso pageButtons.All(Function(b) Not b.Enabled),
                   $"{scene.Name}: all {pageButtons.Count} page buttons disabled")
                If scene.HasBandPanel Then
                    ok(form.cardBandPanel.Visible AndAlso
                       BandButtons(form).All(Function(b) Not b.Enabled),
                       $"{scene.Name}: band buttons disabled")
                End If

                ' The window gets taller by the line.
                ok(form.ClientSize.Height = clientHeight + form.cardLinkFault.Height + 2,
                   $"{scene.Name}: window taller by the line ({clientHeight} -> {form.ClientSize.Height})")

                ' The DU4000AL card itself shows the lost link too.
                If scene.Name = "du4000" Then
                    ' Besides the red line, the tuner card itself must show placeholder status and
                    ' CAT text and power OFF.
                    ok(form.lblDuFault.Text = "Status: ---" AndAlso
                       form.lblDuCat.Text = "CAT: ---" AndAlso
                       form.lblDuPower.Text = "Power: OFF",
                       $"du4000: status, CAT ---, power OFF while unreachable ({form.lblDuFault.Text}, {form.lblDuCat.Text}, {form.lblDuPower.Text})")
                End If

                ' Inside the window.
                Dim lineRect = InForm(form, form.cardLinkFault)
                Dim clientRect = form.ClientRectangle
                ok(clientRect.Contains(lineRect),
                   $"{scene.Name}: line {lineRect} inside the window {clientRect.Size}")

                ' Below the device cards, above the band panel.
                Dim cardBottom = selectedTab.Controls.Cast(Of Control)().
                    Where(Function(c) c.Visible).ToList().
                    Max(Function(c) InForm(form, c).Bottom)
                ok(lineRect.Top >= cardBottom + 2,
                   $"{scene.Name}: line below the cards ({cardBottom} / {lineRect.Top})")
                If form.cardBandPanel.Visible Then
                    Dim bandRect = InForm(form, form.cardBandPanel)
                    ' The band panel must start at least 4 px below the line and still lie fully
                    ' inside the client area.
                    ok(bandRect.Top >= lineRect.Bottom + 4 AndAlso clientRect.Contains(bandRect),
                       $"{scene.Name}: band panel {bandRect} below the line, inside the window")
                End If

                ' Rendered while the line is visible, so the image shows the unreachable state.
                Render(form, scene.Name, output)

                ' And back: line gone, height back, every button enabled again
                ' - Acom Power keeps its own rule.
                applyReason("")
                Pump()
                ' Restoring must remove the line and return the client height exactly to the
                ' baseline.
                ok(form.cardLinkFault.Visible = False AndAlso form.ClientSize.Height = clientHeight,
                   $"{scene.Name}: line gone, height back ({form.ClientSize.Height})")
                ' The power button is left out because its enabled state follows the amp's power
                ' state rather than the line.
                Dim afterBack = pageButtons.Where(Function(b) b IsNot form.btnAcomPower).ToList()
                ok(afterBack.All(Function(b) b.Enabled), $"{scene.Name}: page buttons enabled again")
                If scene.Name = "acom" Then
                    ' The restored amp has Fault "OK", so Power is enabled even though canPowerOn
                    ' was False.
                    ok(form.btnAcomPower.Enabled, "acom: Power enabled again while the amp is on")
                    ' Fault "OFF", Standby and CanPowerOn False describe an amp that is off and
                    ' cannot be powered on remotely, for which Power must be disabled.
                    form.UpdateFromPayload(ClassAuxDevicePayload.SerializeAmp(
                        New AuxAmpModel With {.ModelId = "AMP_0", .DeviceName = "ACOM 2000A",
                                              .Fault = "OFF", .Standby = True, .CanPowerOn = False}))
                    ok(form.btnAcomPower.Enabled = False,
                       "acom: Power keeps its own rule (off, no remote power-on: disabled)")
                End If
                If scene.HasBandPanel Then
                    ok(BandButtons(form).All(Function(b) b.Enabled),
                       $"{scene.Name}: band buttons enabled again")
                End If

                ' Hidden before Using disposes it, so each scene starts from a new form.
                form.Hide()
            End Using
        Next

        ' KPA500 + KAT500 on one page: the line names the device that is
        ' gone, and only that device's card stops answering.
        Using form = ShowOffScreen()
            ' The tuner and amp are sent as two payloads and end up on one shared page, tabKpaKat.
            form.UpdateFromPayload(Tuner("KAT500", ""))
            form.UpdateFromPayload(Amp("KPA500", "", True))
            form.Show()
            Pump()
            ok(form.tabControl1.SelectedTab Is form.tabKpaKat, "kpa+kat: KPA500 + KAT500 page")
            Dim twoTabHeight = form.ClientSize.Height

            ' Only the KAT500's port gone: one line, named, the tuner card dead.
            form.UpdateFromPayload(Tuner("KAT500", "COM251 not found - check the USB cable and the power"))
            Pump()
            ok(form.lblLinkFault.Text = "KAT500: COM251 not found - check the USB cable and the power",
               $"kpa+kat: the line names the KAT500 ({form.lblLinkFault.Text})")
            ok(RigButtons(form.cardKpaKatTuner).All(Function(b) Not b.Enabled),
               "kpa+kat: KAT500 card disabled")
            ' Disabling is per card: the amp card's buttons stay enabled.
            ok(RigButtons(form.cardKpaKatAmp).All(Function(b) b.Enabled),
               "kpa+kat: KPA500 card still usable")
            ' The band panel stays usable here because it commands the amp, which still answers.
            ok(BandButtons(form).All(Function(b) b.Enabled),
               "kpa+kat: band panel (commands the KPA500) still usable")
            Render(form, "kpa-kat-tuner-gone", output)

            ' Both gone: two lines, one per device - the card grows.
            form.UpdateFromPayload(Amp("KPA500", MissingText, True))
            Pump()
            ok(form.lblLinkFault.Text = "KPA500: COM250 not found - check the USB cable and the power" & vbLf &
               "KAT500: COM251 not found - check the USB cable and the power",
               "kpa+kat: both gone - two lines, one per device")
            ' Two lines make the card 54 px with a 38 px label. These fixed sizes tie the check to
            ' the form's current font and layout.
            ok(form.cardLinkFault.Height = 54 AndAlso form.lblLinkFault.Height = 38,
               $"kpa+kat: card grows to two lines ({form.cardLinkFault.Height})")
            ok(RigButtons(form.tabKpaKat).All(Function(b) Not b.Enabled) AndAlso BandButtons(form).All(Function(b) Not b.Enabled),
               "kpa+kat: both cards and the band panel disabled")
            ' The band panel's placement is checked again against the taller two-line card.
            ok(InForm(form, form.cardBandPanel).Top >= InForm(form, form.cardLinkFault).Bottom + 4 AndAlso form.ClientRectangle.Contains(InForm(form, form.cardBandPanel)),
               "kpa+kat: band panel below the two-line card, inside the window")
            Render(form, "kpa-kat-both-gone", output)

            ' Both back: every button, the line gone, the height back.
            form.UpdateFromPayload(Amp("KPA500", "", True))
            ' Both devices are restored; the height must return to the value measured before
            ' either failed.
            form.UpdateFromPayload(Tuner("KAT500", ""))
            Pump()
            ok(form.cardLinkFault.Visible = False AndAlso
               RigButtons(form.tabKpaKat).All(Function(b) b.Enabled) AndAlso
               form.ClientSize.Height = twoTabHeight,
               "kpa+kat: both back - no line, all enabled, height back")

            form.Hide()
        End Using

        ' An antenna's fault stays in its own card - no red line for it.
        Using form = ShowOffScreen()
            ' An antenna reports its fault in its own label only. The red line is for amps and
            ' tuners.
            form.UpdateFromPayload(ClassAuxDevicePayload.SerializeAntenna(
                New AuxAntennaModel With {.ModelId = "ANT_0", .DeviceName = "Ultrabeam",
                                          .Fault = "COM8 not found - check the USB cable and the power"}))
            form.Show()
            Pump()
            ok(form.cardLinkFault.Visible = False AndAlso form.lblUbFault.Visible,
               "ultrabeam: fault in its own card, no amp line")
            form.Hide()
        End Using
    End Sub

    ''' <summary>
    ''' Depth-first search of all descendants. A matching control is added and its own children are
    ''' searched too, so nested buttons in cards are found.
    ''' </summary>
    Private Function RigButtons(parent As Control) As List(Of ClassRemoteControlV2RigButton)
        Dim result As New List(Of ClassRemoteControlV2RigButton)
        For Each c As Control In parent.Controls
            Dim b = TryCast(c, ClassRemoteControlV2RigButton)
            If b IsNot Nothing Then result.Add(b)
            If c.HasChildren Then result.AddRange(RigButtons(c))
        Next
        Return result
    End Function

    ''' <summary>
    ''' A fixed selection of five band buttons stands in for the band panel; the other band buttons
    ''' are not checked.
    ''' </summary>
    Private Function BandButtons(form As FormRemoteConnectAuxDevice) As List(Of ClassRemoteControlV2RigButton)
        Return {form.btnBand160, form.btnBand80, form.btnBand40,
                form.btnBand20, form.btnBand10}.ToList()
    End Function

    ' ---------------------------------------------------------------------------
    ' 5. Rendering - one image per tested scene, drawn onto a bitmap, never
    '    captured from the desktop.
    ' ---------------------------------------------------------------------------

    Private Sub Render(form As FormRemoteConnectAuxDevice, name As String, output As StringBuilder)
        ' One subfolder of the temp folder. CreateDirectory does nothing if it already exists, and
        ' a scene name reused on a later run overwrites its image.
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "OpenShack-AuxLinkFault")
        IO.Directory.CreateDirectory(dir)

        ' The whole window first, then the fault line and the band panel
        ' drawn again on top of it, so their own content is in the image.
        Using bmp As New Bitmap(form.Width, form.Height)
            ' The form is drawn first. Then the two cards, if visible, are drawn again at their
            ' Location on top of it, so their own content appears in the image.
            form.DrawToBitmap(bmp, New Rectangle(0, 0, form.Width, form.Height))
            Using g As Graphics = Graphics.FromImage(bmp)
                For Each card As Control In {form.cardLinkFault, form.cardBandPanel}
                    If Not card.Visible Then Continue For
                    Using cbmp As New Bitmap(card.Width, card.Height)
                        card.DrawToBitmap(cbmp, New Rectangle(0, 0, card.Width, card.Height))
                        g.DrawImage(cbmp, card.Location)
                    End Using
                Next
            End Using
            Dim path = IO.Path.Combine(dir, name & ".png")
            ' Saved as PNG, and the path and window size are added to the report so the images can
            ' be found.
            bmp.Save(path, System.Drawing.Imaging.ImageFormat.Png)
            output.AppendLine($"  rendered {path} ({form.Width} x {form.Height})")
        End Using
    End Sub

    ''' <summary>
    ''' Records every model a device announces.
    ''' </summary>
    Private Class ModelLog
        ''' <summary>
        ''' The lists are locked on every access because the adapters may raise their events from
        ''' background threads.
        ''' </summary>
        Public ReadOnly Amps As New List(Of AuxAmpModel)
        Public ReadOnly Tuners As New List(Of AuxTunerModel)

        Public Sub New(adapter As ClassAuxDeviceAdapterBase)
            ' Each announce is stored as received. Only the last entry is read, through LastAmp
            ' and LastTuner.
            AddHandler adapter.AmpModelUpdated,
                Sub(s As Object, m As AuxAmpModel)
                    SyncLock Amps
                        Amps.Add(m)
                    End SyncLock
                End Sub
            AddHandler adapter.TunerModelUpdated,
                Sub(s As Object, m As AuxTunerModel)
                    SyncLock Tuners
                        Tuners.Add(m)
                    End SyncLock
                End Sub
        End Sub

        Public Function LastAmp() As AuxAmpModel
            SyncLock Amps
                ' Returns Nothing when nothing was announced yet. That is why the callers use ?.
                ' or an IsNot Nothing check first.
                Return If(Amps.Count = 0, Nothing, Amps(Amps.Count - 1))
            End SyncLock
        End Function

        Public Function LastTuner() As AuxTunerModel
            SyncLock Tuners
                ' Same rule as LastAmp: Nothing when no tuner was announced.
                Return If(Tuners.Count = 0, Nothing, Tuners(Tuners.Count - 1))
            End SyncLock
        End Function
    End Class

End Module
End Namespace
