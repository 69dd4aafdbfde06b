'#
'# Staged tests for the aux antenna fault state: an Ultrabeam controller or
'# a SteppIR controller that cannot be opened, does not answer on the wire,
'# or has no COM port configured. The fault line must state the cause in one
'# line.
'#
'# Collects the yes/no outcome of every assertion and returns it as text.
'#
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Ports
Imports System.Reflection
Imports System.Text
Imports CW1.ClassAuxDeviceAdapterBase
Imports CW1.ClassAuxDevicePayload
Imports CW1.ClassAuxDevSteppIR
Imports CW1.ClassAuxDevUltrabeam
Imports CW1.ClassRemoteAuxDeviceHub
Imports CW1.ClassRemoteControlV2Theme

Namespace CW1
Module TestAuxAntennaFault

    Private Const Flags As BindingFlags =
        BindingFlags.NonPublic Or BindingFlags.Public Or
        BindingFlags.Instance Or BindingFlags.Static

    'A port that must not exist on any machine.
    Private Const MissingPort As String = "COM250"

    Public Function RunTests() As String
        Dim output As New StringBuilder
        Dim passed As Integer = 0
        Dim failed As Integer = 0

        ' The lambda changes passed and failed through closure capture, so every stage adds to the
        ' same totals.
        Dim ok As Action(Of Boolean, String) =
            Sub(condition As Boolean, name As String)
                If condition Then
                    passed += 1
                    output.AppendLine("PASS " & name)
                Else
                    failed += 1
                    output.AppendLine("FAIL " & name)
                End If
            End Sub

        Dim savedContext = Threading.SynchronizationContext.Current
        Try
            RunPayloadTests(ok)
            RunPortTextTests(ok, output)
            RunUltrabeamMissingPortTests(ok)
            RunSteppIRMissingPortTests(ok)
            RunHubAnnounceTests(ok, output)
            RunUltrabeamSilentControllerTests(ok)
            RunFormTests(ok, output)
        Catch ex As Exception
            failed += 1
            output.AppendLine("FAIL exception: " & ex.ToString)
        Finally
            ' Creating the form installs a Windows Forms synchronization context on this thread.
            ' The caller's context is put back even when a stage throws.
            Threading.SynchronizationContext.SetSynchronizationContext(savedContext)
        End Try

        ' The summary line goes in at the top only after every stage has run, because the totals
        ' are not known until then.
        output.Insert(0, String.Format("Aux antenna fault tests: {0} passed, {1} failed.{2}{3}",
                                        passed, failed, vbCrLf, vbCrLf))
        Return output.ToString
    End Function

    'The fault travels in the wire payload, percent-encoded, before the
    'display name. An old host that does not send FAULT yet must still be
    'read.
    Private Sub RunPayloadTests(ok As Action(Of Boolean, String))
        Dim model As New AuxAntennaModel With {
            .ModelId = "ANT_5",
            .DeviceName = "Ultrabeam",
            .FrequencyKhz = 14150,
            .Band = 3,
            .SupportedBands = "40;30;20;17;15;12;10;6",
            .Fault = "COM8 not found, check = 100%"}

        Dim payload = SerializeAntenna(model)
        ' The comma, the equals sign and the percent sign are sent as %2C, %3D and %25. Without
        ' that, the fault text would split the field list.
        ok.Invoke(payload.Contains(",FAULT=COM8 not found%2C check %3D 100%25,NAME=Ultrabeam"),
                  "wire: FAULT encoded, before NAME - " & payload)

        'A comma, a = and a % in the fault would otherwise split the field
        Dim back = ParseAntenna(payload)
        ok.Invoke(back IsNot Nothing AndAlso back.Fault = model.Fault AndAlso back.HasFault,
                  "wire: FAULT round trip with comma, equals and percent")
        ok.Invoke(back IsNot Nothing AndAlso back.FrequencyKhz = 14150 AndAlso
                  back.DeviceName = "Ultrabeam" AndAlso back.SupportedBands = model.SupportedBands,
                  "wire: the other fields are unchanged")

        'An older host does not send FAULT yet, then there is no fault
        Dim oldHost = ParseAntenna(
            "ANT_5:STATUS:FREQ=7020,BAND=7,ORI=0,OFF=0,MOT=0,PTOT=0,PCUR=0," &
            "BANDS=40;30;20;17;15;12;10;6,NAME=Ultrabeam")
        ok.Invoke(oldHost IsNot Nothing AndAlso oldHost.Fault = "" AndAlso
                  Not oldHost.HasFault AndAlso oldHost.FrequencyKhz = 7020,
                  "wire: an older host without FAULT reads as no fault")

        ' No Fault is set here, so this checks what an unset fault serializes to.
        Dim cleared = SerializeAntenna(New AuxAntennaModel With {.ModelId = "ANT_5",
                                                                 .DeviceName = "Ultrabeam"})
        ok.Invoke(cleared.Contains(",FAULT=,NAME=Ultrabeam"),
                  "wire: no fault sends an empty FAULT")

        Dim copy = model.Clone
        ok.Invoke(copy.Fault = model.Fault AndAlso Not copy.HasChangedFrom(model),
                  "model: Clone copies Fault")
        ' Clearing a fault must count as a change, or the cleared state would not be sent on.
        copy.Fault = ""
        ok.Invoke(copy.HasChangedFrom(model) AndAlso Not copy.HasFault,
                  "model: a cleared fault counts as a change")
    End Sub

    'The cause of a port that cannot be opened, in one line, from the
    'shared function on the adapter base class.
    Private Function Describe(port As String, ex As Exception) As String
        ' The method is invoked with Nothing as the target, so DescribePortOpenFailure must be
        ' Shared. Flags lets a private member be found.
        Return CStr(GetType(ClassAuxDeviceAdapterBase).GetMethod(
            "DescribePortOpenFailure", Flags).Invoke(Nothing, New Object() {port, ex}))
    End Function

    Private Sub RunPortTextTests(ok As Action(Of Boolean, String), output As StringBuilder)
        'One real port attempt as a control, so the missing-port text is
        'checked against the exception this machine actually throws.
        Dim caught As Exception = Nothing
        Try
            ' Open is expected to throw. If the port does exist on this machine, caught stays
            ' Nothing and the missing-port text check below is skipped, with one failure recorded.
            Using stream = New SerialPort(MissingPort)
                stream.Open()
            End Using
        Catch ex As Exception
            caught = ex
        End Try
        ok.Invoke(caught IsNot Nothing, $"port text: opening {MissingPort} fails")
        If caught IsNot Nothing Then
            output.AppendLine($"  {MissingPort}: {caught.GetType.Name}: {caught.Message}")
            ok.Invoke(Describe(MissingPort, caught) = $"{MissingPort} not found - check the USB cable and the power",
                      $"port text: missing port - '{Describe(MissingPort, caught)}'")
        End If

        'A port the operating system has but another program is using
        ok.Invoke(Describe("COM8", New UnauthorizedAccessException(
                  "Access to the path 'COM8' is denied.")) = "COM8 is in use by another program",
                  "port text: port held by another program")

        'A name that is not a Windows port
        ok.Invoke(Describe("COMX", New ArgumentException(
                  "The given port name does not start with COM/com")) = "COMX is not a valid COM port name",
                  "port text: bad port name")

        'Any other cause keeps the operating system's text
        ok.Invoke(Describe("COM8", New IO.IOException(
                  "The semaphore timeout period has expired.")) =
                  "COM8 cannot be opened: The semaphore timeout period has expired.",
                  "port text: other errors keep their message")
    End Sub

    Private Function CollectAntennaModels(adapter As ClassAuxDeviceAdapterBase,
                                          waitMs As Integer) As List(Of AuxAntennaModel)
        Dim models As New List(Of AuxAntennaModel)
        Dim collector As AntennaModelUpdatedEventHandler =
            Sub(s, m)
                SyncLock models
                    models.Add(m)
                End SyncLock
            End Sub
        AddHandler adapter.AntennaModelUpdated, collector
        Try
            ' StartAsync is waited on synchronously. The sleep then gives the adapter time to
            ' publish. The count must be exactly 1 within that time.
            adapter.StartAsync().GetAwaiter.GetResult()
            Threading.Thread.Sleep(waitMs)
        Finally
            ' Stop and RemoveHandler run in Finally, so a failing start does not leave the adapter
            ' running or the collector attached.
            adapter.Stop()
            RemoveHandler adapter.AntennaModelUpdated, collector
        End Try
        ' The handler may add from another thread, so the list is copied under the same lock.
        SyncLock models
            Return models.ToList
        End SyncLock
    End Function

    'An Ultrabeam with a missing COM port publishes one model at start with
    'the cause of the missing port. Page and page title are filled from it.
    Private Sub RunUltrabeamMissingPortTests(ok As Action(Of Boolean, String))
        Dim ultrabeam = New ClassAuxDevUltrabeam(New UltrabeamConfig With {.Enabled = True, .ComPort = MissingPort})
        ultrabeam.SetSlot(5)
        Dim sent = CollectAntennaModels(ultrabeam, 300)
        ok.Invoke(sent.Count = 1, $"ultrabeam missing port: one model published at start ({sent.Count})")
        ' This guard avoids indexing an empty list. The missing model is already recorded as a
        ' failure above.
        If sent.Count <> 0 Then
            Dim model = sent.Item(0)
            ok.Invoke(model.ModelId = "ANT_5" AndAlso model.DeviceName = "Ultrabeam",
                      "ultrabeam missing port: ANT_5, name Ultrabeam (page and title)")
            ok.Invoke(model.Fault = $"{MissingPort} not found - check the USB cable and the power",
                      $"ultrabeam missing port: fault '{model.Fault}'")
            ok.Invoke(model.SupportedBands = "40;30;20;17;15;12;10;6",
                      "ultrabeam missing port: supported bands sent")

            'No COM port set at all says so instead of the generic port text
            Dim unset = New ClassAuxDevUltrabeam(New UltrabeamConfig With {.Enabled = True, .ComPort = ""})
            unset.SetSlot(5)
            Dim unset_sent = CollectAntennaModels(unset, 50)
            ' An empty ComPort must yield its own cause, not the not-found text.
            ok.Invoke(unset_sent.Count = 1 AndAlso unset_sent.Item(0).Fault = "No COM port set in the aux device settings",
                      "ultrabeam without a COM port: says so on the card")
        End If
    End Sub

    Private Sub RunSteppIRMissingPortTests(ok As Action(Of Boolean, String))
        Dim steppir = New ClassAuxDevSteppIR(New SteppIRConfig With {.Enabled = True, .ComPort = MissingPort, .Model = "DB36"})
        steppir.SetSlot(7)
        Dim sent = CollectAntennaModels(steppir, 300)
        ok.Invoke(sent.Count = 1, $"steppir missing port: one model published at start ({sent.Count})")
        If sent.Count <> 0 Then
            Dim model = sent.Item(0)
            ok.Invoke(model.ModelId = "ANT_7" AndAlso model.DeviceName = "SteppIR DB36" AndAlso
                      model.SupportedBands = "30;20;17;15;12;10;6",
                      "steppir missing port: ANT_7, name and bands of the configured model")
            ok.Invoke(model.Fault = $"{MissingPort} not found - check the USB cable and the power",
                      $"steppir missing port: fault '{model.Fault}'")
        End If
    End Sub

    'The fault goes on the wire as well: a controller whose COM port is
    'missing is still announced in the beacon and its status carries the
    'fault.
    Private Sub RunHubAnnounceTests(ok As Action(Of Boolean, String), output As StringBuilder)
        Dim settings As New ClassAuxDeviceSettings
        settings.Ultrabeam = New UltrabeamConfig With {.Enabled = True, .ComPort = MissingPort}
        ' COM251, like MissingPort, is not expected to exist, so both controllers start with a
        ' port fault.
        settings.SteppIR = New SteppIRConfig With {.Enabled = True, .ComPort = "COM251", .Model = "Yagi 3-El"}

        Dim hub As New ClassRemoteAuxDeviceHub
        Dim payloads As New List(Of String)
        AddHandler hub.PayloadReadyToSend, Sub(p)
                                               SyncLock payloads
                                                   payloads.Add(p)
                                               End SyncLock
                                           End Sub
        Try
            hub.StartAsync(settings).GetAwaiter.GetResult()
            Threading.Thread.Sleep(300)

            Dim announced = hub.AnnouncedModelIds
            output.AppendLine($"  announced: {String.Join(", ", announced)}")
            ok.Invoke(announced.Contains("ANT_5"),
                      "hub: ANT_5 (Ultrabeam, port missing) is announced in the beacon")
            ok.Invoke(announced.Contains("ANT_7"),
                      "hub: ANT_7 (SteppIR, port missing) is announced in the beacon")

            Dim ultraStatus As String
            SyncLock payloads
                ' Only the first STATUS payload for ANT_5 is checked. The prefix match is ordinal.
                ultraStatus = payloads.FirstOrDefault(Function(p) p.StartsWith("ANT_5:STATUS:",
                                                                               StringComparison.Ordinal))
            End SyncLock
            ok.Invoke(ultraStatus IsNot Nothing AndAlso
                      ultraStatus.Contains($"FAULT={MissingPort} not found - check the USB cable and the power"),
                      "hub: ANT_5 STATUS carries the fault - " & If(ultraStatus, "(none)"))
        Finally
            ' The hub is stopped in Finally so its adapters do not outlive a failed assertion.
            hub.Stop(False)
        End Try
    End Sub

    'The status frame an Ultrabeam answers with, for a given frequency,
    'with its checksum starting from 85.
    Private Function StatusAnswer(freqKhz As Integer) As Byte()
        ' The frequency goes in as two bytes, low byte first. For 14150 kHz (&H3746) that is 70,
        ' then 55. A frequency above 65535 would lose its upper bits.
        Dim frame As New List(Of Byte) From
            {1, 0, 5, 1, 0, CByte(freqKhz And &HFFI), CByte(freqKhz >> 8), 3, 0, 0, 0, 0, 7, 54}
        Dim crc = 85
        For Each b In frame
            ' The checksum starts at 85, and for each byte it XORs the byte in, adds 1 and keeps
            ' the low 8 bits. With the first two bytes 1 and 0: (85 Xor 1) + 1 = 85, then (85 Xor
            ' 0) + 1 = 86.
            crc = ((crc Xor b) + 1) And &HFF
        Next
        frame.Add(CByte(crc))

        'Byte stuffing: 245, 250 and 246 are escaped with 246
        Dim stuffed As New List(Of Byte) From {245}
        ' Stuffing runs after the checksum is appended, so a checksum byte of 245, 250 or 246 is
        ' escaped too.
        For Each b In frame
            Select Case b
                Case 245, 250, 246
                    stuffed.Add(246)
                    ' An escaped byte is written as 246 followed by the byte minus 128, so 245
                    ' becomes 246 117, 250 becomes 246 122 and 246 becomes 246 118.
                    stuffed.Add(CByte(b - 128))
                Case Else
                    stuffed.Add(b)
            End Select
        Next
        ' The closing 250 and the opening 245 are added outside the loop, so they are never
        ' escaped.
        stuffed.Add(250)
        Return stuffed.ToArray
    End Function

    'An Ultrabeam whose controller is connected but does not respond
    'reaches the not answering state via three silent polls instead of at
    'once. Driven directly by PollDeviceAsync, so there is no wait for the
    'poll interval and nothing happens in parallel.
    Private Sub RunUltrabeamSilentControllerTests(ok As Action(Of Boolean, String))
        Dim ultrabeam = New ClassAuxDevUltrabeam(
            New UltrabeamConfig With {.Enabled = True, .ComPort = MissingPort})
        ultrabeam.SetSlot(5)

        Dim sent As New List(Of AuxAntennaModel)
        AddHandler ultrabeam.AntennaModelUpdated, Sub(s, m) sent.Add(m)

        Dim poll = GetType(ClassAuxDevUltrabeam).GetMethod("PollDeviceAsync", Flags)
        ' This is the list instance the adapter reads from. Adding bytes to it stands in for data
        ' arriving on the serial port, and no open port is needed.
        Dim rxBuffer = CType(GetType(ClassAuxDevUltrabeam).GetField("_rxBuffer", Flags).GetValue(ultrabeam),
                             List(Of Byte))
        Dim pollAndRespond = Sub(answer As Byte())
                                 ' The poll is started before the answer is added, so the answer
                                 ' lands while the poll is already waiting for it.
                                 Dim pollTask = CType(poll.Invoke(ultrabeam, New Object() {Threading.CancellationToken.None}), Task)
                                 If answer IsNot Nothing Then
                                     'After a tick the answer arrives in the receive
                                     'buffer, like on the real serial port
                                     Threading.Thread.Sleep(60)
                                     rxBuffer.AddRange(answer)
                                 End If
                                 ' This blocks until the poll has finished, so each call is one
                                 ' whole poll and the counts below are read after it.
                                 pollTask.GetAwaiter.GetResult()
                             End Sub

        'First poll without an answer: published without a fault.
        pollAndRespond(Nothing)
        ok.Invoke(sent.Count = 1 AndAlso Not sent.Item(0).HasFault,
                  "silent ultrabeam: first poll publishes the model without a fault (window opens)")

        'Silent but not yet a problem.
        pollAndRespond(Nothing)
        ok.Invoke(sent.Count = 1,
                  "silent ultrabeam: second silent poll publishes nothing")

        'Third silent poll in a row: now the state card appears.
        pollAndRespond(Nothing)
        ok.Invoke(sent.Count = 2 AndAlso
                  sent.Item(1).Fault = "Not answering - check that the controller is on and the cable",
                  "silent ultrabeam: third silent poll in a row shows not answering")
        pollAndRespond(Nothing)
        ok.Invoke(sent.Count = 2, "silent ultrabeam: further silent polls publish nothing new")

        'The next answer means a working controller: fault gone and the
        'real readings back.
        pollAndRespond(StatusAnswer(14150))
        ok.Invoke(sent.Count = 3 AndAlso Not sent.Item(2).HasFault AndAlso
                  sent.Item(2).FrequencyKhz = 14150,
                  $"silent ultrabeam: the next answer clears the fault and reads 14150 kHz ({If(sent.Count > 2, sent.Item(2).FrequencyKhz.ToString, "-")})")

        'A single silent poll between two answers has no effect, a
        'working controller must not flash a fault on a single miss.
        pollAndRespond(Nothing)
        ' The answer comes right after one miss, so the silent count never reaches three and no
        ' new model is expected.
        pollAndRespond(StatusAnswer(14150))
        ok.Invoke(sent.Count = 3, "silent ultrabeam: a single miss between answers shows no fault")
    End Sub

    'Page tests against the Ultrabeam page: the fault line in red on one
    'line, frequency, band, direction and motor status as readbacks and
    'the orientation and band buttons enabled or disabled.
    Private Sub RunFormTests(ok As Action(Of Boolean, String), output As StringBuilder)
        'The causes the fault line can show
        Dim causes = {"COM8 not found - check the USB cable and the power",
                      "COM8 is in use by another program",
                      "COM8 lost - check the USB cable and the power",
                      "No COM port set in the aux device settings",
                      "Not answering - check that the controller is on and the cable"}

        'The buttons the fault disables, by group
        Dim orientationButtons = Function(f As FormRemoteConnectAuxDevice) New ClassRemoteControlV2RigButton() {
            f.btnUbOriNormal, f.btnUbOri180, f.btnUbOriBidir, f.btnUbRetract}
        Dim bandAndStepButtons = Function(f As FormRemoteConnectAuxDevice) New ClassRemoteControlV2RigButton() {
            f.btnBand40, f.btnBand20, f.btnBand10, f.btnBandFreqUp, f.btnBandFreqDown}

        Using form As New FormRemoteConnectAuxDevice
            'Off screen
            form.StartPosition = FormStartPosition.Manual
            form.Location = New Point(-4000, -4000)
            form.ShowInTaskbar = False
            ' The payload is applied before Show, so the first layout already holds the fault
            ' state.
            form.UpdateFromPayload(AntennaPayload(causes(0), 0))
            form.Show()
            ' This pumps pending window messages so the layout is settled before positions and
            ' texts are read.
            For i = 1 To 5
                Application.DoEvents()
            Next

            ok.Invoke(form.tabControl1.SelectedTab Is form.tabUltrabeam, "page: a fault alone selects the antenna page")
            ok.Invoke(form.Text = "Ultrabeam", $"page: window title is the device name ('{form.Text}')")

            ok.Invoke(IsSetVisible(form.lblUbFault) AndAlso
                      form.lblUbFault.Text = causes(0), "page: the fault line shows the reason")
            ok.Invoke(form.lblUbFault.ForeColor = LedRedOn, "page: the fault line is red")
            'Nothing sensible can be read off while the fault stands:
            'frequency, band, direction and motor status show '---'.
            ok.Invoke(form.lblUbFreq.Text = "--- kHz" AndAlso form.lblUbBand.Text = "Band: ---" AndAlso
                      form.lblUbOrientation.Text = "Dir: ---" AndAlso form.lblUbMotorStatus.Text = "---",
                      $"page: readings '---' while the fault stands ({form.lblUbFreq.Text}, {form.lblUbMotorStatus.Text})")
            ok.Invoke(orientationButtons.Invoke(form).All(Function(b) Not b.Enabled), "page: orientation and retract disabled")
            ok.Invoke(bandAndStepButtons.Invoke(form).All(Function(b) Not b.Enabled), "page: band and step buttons disabled")
            ok.Invoke(Not form.btnUbOriNormal.IsActive, "page: no orientation latched from a model that was never read")
            ok.Invoke(Not IsSetVisible(form.lblUbCommandedFreq), "page: commanded-frequency line hidden under the fault")

            'The fault line lies inside the card, every cause fits on it and
            'it does not overlap the title or the reading rows.
            Dim card = form.cardUbStatus
            Dim fault = form.lblUbFault
            ' The fault line must keep a 4 px margin to the card's right and bottom edges.
            ok.Invoke(fault.Right <= card.Width - 4 AndAlso fault.Bottom <= card.Height - 4,
                      $"page: fault line {fault.Bounds} inside the card {card.Size}")
            For Each cause In causes
                Dim width = TextRenderer.MeasureText(cause, fault.Font).Width
                ok.Invoke(width <= fault.Width, $"page: '{cause}' fits ({width} of {fault.Width} px)")
            Next
            Dim faultBand = New Rectangle(fault.Location,
                                          New Size(fault.Width, TextRenderer.MeasureText("Ag", fault.Font).Height))
            For Each row In {form.lblUbTitle, form.lblUbFreq, form.lblUbBand,
                             form.lblUbOrientation, form.lblUbMotorStatus}
                Dim rowBand = New Rectangle(row.Location,
                                            TextRenderer.MeasureText(row.Text, row.Font))
                ok.Invoke(Not rowBand.IntersectsWith(faultBand),
                          $"page: fault line clear of {row.Name} {rowBand}")
            Next
            RenderPage(form, "ultrabeam-fault", output)

            'A working controller answers again: cause gone, readings back.
            form.UpdateFromPayload(AntennaPayload("", 14150))
            ok.Invoke(Not IsSetVisible(form.lblUbFault), "page: the fault line goes when the controller answers")
            ok.Invoke(form.lblUbFreq.Text = "14150 kHz" AndAlso form.lblUbMotorStatus.Text = "IDLE", "page: readings back")
            ok.Invoke(orientationButtons.Invoke(form).All(Function(b) b.Enabled), "page: orientation and retract enabled again")
            ok.Invoke(bandAndStepButtons.Invoke(form).All(Function(b) b.Enabled), "page: band and step buttons enabled again")
            'The orientation and band latch again
            ok.Invoke(form.btnUbOriNormal.IsActive AndAlso form.btnBand20.IsActive,
                      "page: orientation and band latched from the readback")
            ok.Invoke(IsSetVisible(form.lblUbCommandedFreq), "page: commanded-frequency line back")
            RenderPage(form, "ultrabeam-ok", output)

            'A controller that stops answering after readings: the cause is
            'shown again and the readings fall back to '---' instead of
            'showing stale values.
            form.UpdateFromPayload(AntennaPayload(causes(4), 14150))
            ok.Invoke(IsSetVisible(form.lblUbFault) AndAlso form.lblUbFreq.Text = "--- kHz" AndAlso
                      Not form.btnBand20.IsActive, "page: not answering after readings hides the stale readings")
            RenderPage(form, "ultrabeam-not-answering", output)

            form.Hide()
        End Using
    End Sub

    Private Sub RenderPage(form As FormRemoteConnectAuxDevice, name As String, output As StringBuilder)
        Dim page = form.tabUltrabeam

        Dim cards = page.Controls.Cast(Of Control).
            Where(Function(c) IsSetVisible(c)).ToList
        Dim bandCardTop = form.cardBandPanel
        ' The image height is the lowest visible card plus an 8 px gap. If the band card is
        ' visible, it is drawn below that point and adds its own height and gap.
        Dim top = cards.Max(Function(c) c.Bottom) + 8
        Dim height = top + If(IsSetVisible(bandCardTop), bandCardTop.Height + 8, 0)

        Dim folder = Path.Combine(Path.GetTempPath, "OpenShack-AuxAntennaFault")
        Directory.CreateDirectory(folder)
        Using bitmap As New Bitmap(page.Width, height)
            Using g = Graphics.FromImage(bitmap)
                g.Clear(PanelBase)
                Dim draw = Sub(card As Control, at As Point)
                               Using part As New Bitmap(card.Width, card.Height)
                                   card.DrawToBitmap(part, New Rectangle(0, 0, card.Width, card.Height))
                                   g.DrawImage(part, at)
                               End Using
                               ' Each visible child is drawn again at the card position plus its
                               ' own offset.
                               For Each button As Control In card.Controls
                                   ' A zero-width or zero-height Bitmap throws, so empty children
                                   ' are skipped.
                                   If IsSetVisible(button) AndAlso button.Width > 0 AndAlso button.Height > 0 Then
                                       Using part As New Bitmap(button.Width, button.Height)
                                           button.DrawToBitmap(part, New Rectangle(0, 0, button.Width, button.Height))
                                           g.DrawImage(part, at.X + button.Left, at.Y + button.Top)
                                       End Using
                                   End If
                               Next
                           End Sub
                For Each card In cards
                    draw.Invoke(card, card.Location)
                Next
                If IsSetVisible(bandCardTop) Then
                    draw.Invoke(bandCardTop, New Point(4, top))
                End If
            End Using
            Dim filePath = Path.Combine(folder, name & ".png")
            bitmap.Save(filePath, ImageFormat.Png)
            output.AppendLine($"  rendered {filePath}")
        End Using
    End Sub

    'Control.Visible returns False for a child of an invisible parent,
    'so here the control's own setting is read
    Private Function IsSetVisible(c As Control) As Boolean
        ' Mono's Windows Forms keeps the flag in a field of its own (it has no GetState).
        Dim monoFlag As FieldInfo = GetType(Control).GetField("is_visible", BindingFlags.Instance Or BindingFlags.NonPublic)
        If monoFlag IsNot Nothing Then Return CBool(monoFlag.GetValue(c))
        ' This reads the Visible bit of the control's private state through reflection, because
        ' Visible also reflects the parents.
        Dim state = GetType(Control).GetNestedType("States", BindingFlags.NonPublic)
        Return CBool(GetType(Control).GetMethod("GetState", BindingFlags.Instance Or
                     BindingFlags.NonPublic, Nothing, {state}, Nothing).Invoke(c, New Object() {System.Enum.Parse(state, "Visible")}))
    End Function

    'A serialized Ultrabeam model with the given fault and frequency.
    Private Function AntennaPayload(fault As String, freqKhz As Integer) As String
        ' The page is expected to show this model on the Ultrabeam page whatever the slot in
        ' ModelId.
        Return SerializeAntenna(New AuxAntennaModel With {
            .ModelId = "ANT_0",
            .DeviceName = "Ultrabeam",
            .FrequencyKhz = freqKhz,
            .Band = 3,
            .Orientation = 0,
            .SupportedBands = "40;30;20;17;15;12;10;6",
            .Fault = fault})
    End Function

End Module
End Namespace
