' Runs a self-checking test pass over the Box battery status feature and returns its report as
' text, one PASS or FAIL line per check followed by a count. Battery lines are parsed into
' ClassBoxBatteryStatus objects, which then feed the text checks, the app-wide summary and the
' comparison with the settings form's tooltip, so the parser section must run first. The form
' section drives FormHardwareSettings entirely through reflection and saves header images to a
' temp folder. The probe section needs a cross-connected virtual serial pair and only reports SKIP
' when none is free.
Imports System.IO.Ports
Imports System.Reflection

Namespace CW1
Public Module TestBoxBatteryStatus
    ' Layer 1, hardware-free: the parser, the word for each state and the one
    ' app-wide summary, against the board's battery lines
    ' (V2 Firmware/dev-guide/BOARD_BATTERY_CONTRACT.md). Layer 2 drives
    ' FormHardwareSettings itself and checks the header field: the state words,
    ' the width next to the other first field texts and the tooltip. Layer 3 runs
    ' the start-up probe reader through a com0com pair; the other end plays the
    ' Box.
    Private Const BOARD_SOLO_PLUS As String = "<BOARD id=solo-plus name=""OpenShack Solo Plus"" features=BLE,PTT,USB_AUDIO,SHAPES outputs=ACTIVE-HIGH mixmode=NONE tone=300-1500>"

    ' Battery lines as the board sends them.
    Private Const BAT_CHARGING As String = "<BATTERY state=CHARGING warn=0 act=0 source=TYPEC input_ma=500 text=""Charging"">"
    ''' <summary>
    ''' A settled state: the form section expects this one in the green status colour.
    ''' </summary>
    Private Const BAT_CHARGED As String = "<BATTERY state=CHARGED warn=0 act=0 source=HOST input_ma=400 text=""Charged"">"
    ''' <summary>
    ''' Carries both warn=1 and act=1, a quoted text with spaces and a quoted detail with a full
    ''' stop and a comma, so it exercises the quoted-value parsing and every optional part of the
    ''' notice, tooltip and log texts.
    ''' </summary>
    Private Const BAT_STOPPED As String = "<BATTERY state=STOPPED_NO_CHARGE warn=1 act=1 source=HOST input_ma=400 text=""Charging stopped after 30 minutes"" detail=""The battery took no charge. Check the battery plug, then unplug and replug USB."">"
    ''' <summary>
    ''' A warning without act; the form section expects the amber colour and the "not set up yet or
    ''' asleep" wording for source USB.
    ''' </summary>
    Private Const BAT_PORT As String = "<BATTERY state=PORT_TOO_WEAK warn=1 act=0 source=USB input_ma=100 text=""Not charging: USB port too weak"" detail=""Charging needs a USB charger, a power bank or a computer port the computer has set up."">"
    ''' <summary>
    ''' Has no source or input_ma keys; the parser checks expect "" and 0 for them, and 3862 mV to
    ''' appear as "3.86 V".
    ''' </summary>
    Private Const BAT_ON_BATTERY As String = "<BATTERY state=ON_BATTERY level=MORE_THAN_HALF battery_mv=3862 warn=0 act=0 text=""More than half left"">"
    ''' <summary>
    ''' The tests expect this state to count as not known, so the form hides its battery field for
    ''' it.
    ''' </summary>
    Private Const BAT_UNKNOWN As String = "<BATTERY state=UNKNOWN warn=0 act=0 text=""Status not available"">"

    ''' <summary>
    ''' Instance members only, public or not, so the helpers below reach the form's private fields
    ''' and methods; shared members are not found with these flags.
    ''' </summary>
    Private ReadOnly Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>
    ''' The firmware's battery texts, for the width check.
    ''' </summary>
    Private ReadOnly FirmwareTexts As String() = {
        "Not charging: no temperature sensor",
        "Charging stopped after 30 minutes",
        "Not charging: too hot or too cold",
        "Not charging: type not approved",
        "Not charging: USB voltage too low",
        "Not charging: USB port too weak",
        "Charging stopped after 12 hours",
        "Empty or not connected",
        "Charging slowly: cool",
        "Charging, nearly full",
        "Charging: warm",
        "Charging paused",
        "Starting to charge",
        "Reading the charger",
        "Charger fault",
        "Charged",
        "Charging",
        "Nearly full",
        "More than half left",
        "Less than half left",
        "Low: charge soon",
        "Very low: charge now"}

    ''' <summary>
    ''' Works through the sections in a fixed order, and later sections reuse objects parsed in
    ''' earlier ones. Check and expectText close over PassCount, FailCount and Output, so every
    ''' section adds to one tally. A failure is recorded, not thrown, and only the form section
    ''' catches exceptions.
    ''' </summary>
    Public Function RunTests() As String
        Dim Output As New Text.StringBuilder()
        Dim PassCount As Integer = 0
        Dim FailCount As Integer = 0
        ' Every check passes through here, so the counts in the closing line always match the PASS
        ' and FAIL lines.
        Dim Check As Action(Of Boolean, String) =
            Sub(condition As Boolean, name As String)
                If condition Then
                    PassCount += 1
                    Output.AppendLine("PASS: " & name)
                Else
                    FailCount += 1
                    Output.AppendLine("FAIL: " & name)
                End If
            End Sub
        Dim expectText As Action(Of String, String, String) =
            Sub(name As String, expected As String, got As String)
                ' Puts both values in the check name, so a FAIL line shows the text that was
                ' actually produced.
                Check.Invoke(expected = got, $"{name}: expected ""{expected}"", got ""{got}""")
            End Sub

#Region "Parser"
        Output.AppendLine("== Parser ==")

        ' Reused below for the header, tooltip, summary and form tooltip checks.
        Dim charging As ClassBoxBatteryStatus = ClassBoxBatteryStatus.Parse(BAT_CHARGING)
        Check.Invoke(charging IsNot Nothing AndAlso charging.State = "CHARGING" AndAlso
                     charging.Source = "TYPEC" AndAlso charging.InputMilliAmps = 500 AndAlso
                     Not charging.Warn AndAlso Not charging.Act AndAlso
                     charging.Text = "Charging" AndAlso charging.Detail = "" AndAlso
                     charging.IsKnown AndAlso Not charging.IsOnBattery, "Charging line from the board")

        ' Only Warn and Act are tested for this line, not its other keys.
        Dim stopped As ClassBoxBatteryStatus = ClassBoxBatteryStatus.Parse(BAT_STOPPED)
        Check.Invoke(stopped.Warn AndAlso stopped.Act AndAlso
                     stopped.Text = "Charging stopped after 30 minutes" AndAlso
                     stopped.Detail = "The battery took no charge. Check the battery plug, then unplug and replug USB.",
                     "Quoted text and detail with spaces, colon and comma")

        ' A Source of "" and an InputMilliAmps of 0 show how the parser fills keys the line does
        ' not carry.
        Dim onBattery As ClassBoxBatteryStatus = ClassBoxBatteryStatus.Parse(BAT_ON_BATTERY)
        Check.Invoke(onBattery.IsOnBattery AndAlso onBattery.Level = "MORE_THAN_HALF" AndAlso
                     onBattery.BatteryMilliVolts = 3862 AndAlso onBattery.Source = "" AndAlso
                     onBattery.InputMilliAmps = 0, "On-battery line: level and voltage")

        Check.Invoke(ClassBoxBatteryStatus.Parse(BAT_CHARGED).IsCharged, "Charged")
        Check.Invoke(Not ClassBoxBatteryStatus.Parse(BAT_UNKNOWN).IsKnown, "UNKNOWN is not shown")

        ' Only lines with the BATTERY tag count; a CHARGER line from the same board must give
        ' Nothing.
        Check.Invoke(ClassBoxBatteryStatus.Parse("<CHARGER charging=1 reason=CHARGING>") Is Nothing,
                     "Other lines are not a summary")
        ' A BATTERY line without state= must give Nothing as well, not a summary with an empty
        ' state.
        Check.Invoke(ClassBoxBatteryStatus.Parse("<BATTERY warn=0 text=""x"">") Is Nothing,
                     "A line without a state is not a summary")
        Check.Invoke(ClassBoxBatteryStatus.Parse(Nothing) Is Nothing AndAlso
                     ClassBoxBatteryStatus.Parse("") Is Nothing, "Nothing / empty")
        ' Lines read off a serial port can keep a trailing CR and stray spaces; the parser must
        ' trim both first.
        Check.Invoke(ClassBoxBatteryStatus.Parse("  <BATTERY state=CHARGING warn=0 act=0 source=TYPEC input_ma=500 text=""Charging"">" & vbCr) IsNot Nothing,
                     "Surrounding white space and CR")
#End Region

#Region "Texts"
        Output.AppendLine("== Texts ==")

        expectText.Invoke("Header", "Battery: Charging", charging.HeaderText())
        ' On battery the voltage joins the header, rounded to two decimals: 3862 mV gives "(3.86
        ' V)".
        expectText.Invoke("Header on battery", "Battery: More than half left (3.86 V)", onBattery.HeaderText())
        ' With a detail the notice is "name battery: text. detail"; without one it ends at the
        ' text and adds no full stop, as the next check shows.
        expectText.Invoke("Notice", "OpenShack Solo Plus battery: Charging stopped after 30 minutes. " &
                          "The battery took no charge. Check the battery plug, then unplug and replug USB.", stopped.NoticeText())
        expectText.Invoke("Notice without detail", "OpenShack Solo Plus battery: Charging", charging.NoticeText())
        ' Lines are joined by CRLF: the state text, then the detail if there is one, then the
        ' power line, where TYPEC is described and input_ma follows in parentheses.
        expectText.Invoke("Tooltip", "Battery: Charging" & vbCrLf &
                          "Power: USB-C power source (500 mA)", charging.ToolTipText())
        expectText.Invoke("Tooltip with detail", "Battery: Charging stopped after 30 minutes" & vbCrLf &
                          "The battery took no charge. Check the battery plug, then unplug and replug USB." & vbCrLf &
                          "Power: Computer USB port (400 mA)", stopped.ToolTipText())
        ' On battery the power line gives the voltage instead of a source and a current.
        expectText.Invoke("Tooltip on battery", "Battery: More than half left" & vbCrLf &
                          "Power: battery, 3.86 V", onBattery.ToolTipText())
        expectText.Invoke("Source USB", "Computer USB port, not set up yet or asleep",
                          ClassBoxBatteryStatus.DescribeSource("USB"))
        ' Passed in lower case, so the source lookup is expected to ignore case.
        expectText.Invoke("Source CHARGER", "USB charger or power bank",
                          ClassBoxBatteryStatus.DescribeSource("charger"))
        ' An unknown token must come back unchanged, so a source added to the firmware later still
        ' shows something.
        expectText.Invoke("Unknown source token as sent", "NEW",
                          ClassBoxBatteryStatus.DescribeSource("NEW"))
        ' Expected layout: state, source and current, then "warn" and "act" when set, a colon, and
        ' the text joined to the detail by " - ".
        expectText.Invoke("Log", "state=STOPPED_NO_CHARGE source=HOST 400 mA warn act: " &
                          "Charging stopped after 30 minutes - The battery took no charge. Check the battery " &
                          "plug, then unplug and replug USB.",
                          stopped.LogText())
#End Region

#Region "App-wide summary"
        Output.AppendLine("== App-wide summary ==")

        ' The summary is shared app-wide, so it is cleared first; otherwise a reading left over
        ' from an earlier run would change the first Changed count.
        ClassBoxBatteryStatus.ResetForTests()
        Dim ChangedCount As Integer = 0
        ' Counts Changed raises; each check below compares against the running total.
        Dim onChanged As EventHandler = Sub() ChangedCount += 1
        AddHandler ClassBoxBatteryStatus.Changed, onChanged
        Try
            ClassBoxBatteryStatus.Report(charging, "test")
            ' The same object that was reported is kept as Current, not a copy.
            Check.Invoke(ChangedCount = 1 AndAlso ClassBoxBatteryStatus.Current Is charging, "First summary raises Changed")
            ' A freshly parsed but equal line must not raise Changed, so the comparison is by
            ' content, not by reference.
            ClassBoxBatteryStatus.Report(ClassBoxBatteryStatus.Parse(BAT_CHARGING), "test")
            Check.Invoke(ChangedCount = 1, "The same summary again raises nothing")
            ClassBoxBatteryStatus.Report(stopped, "test")
            Check.Invoke(ChangedCount = 2 AndAlso ClassBoxBatteryStatus.Current.Act, "A stop raises Changed")
            ClassBoxBatteryStatus.Report(Nothing, "test")
            ' Reporting Nothing clears Current and raises Changed once; a second Nothing must
            ' leave the count at 3.
            Check.Invoke(ChangedCount = 3 AndAlso ClassBoxBatteryStatus.Current Is Nothing, "A board without battery clears it")
            ClassBoxBatteryStatus.Report(Nothing, "test")
            Check.Invoke(ChangedCount = 3, "No battery twice raises nothing")
        Finally
            ' The event is shared, so the handler is removed and the summary reset even on
            ' failure, so later sections and runs start clean.
            RemoveHandler ClassBoxBatteryStatus.Changed, onChanged
            ClassBoxBatteryStatus.ResetForTests()
        End Try
#End Region

#Region "Box Settings header"
        Output.AppendLine("== Box Settings header ==")

        ' Both switches are set before the form is built and are cleared in Finally, so every exit
        ' path restores them.
        ClassGeneralSettingsStore.SuspendDiskWritesForTests = True
        ClassBoxAudioEnhancements.SuspendForTests = True
        ' The rendered header images go here; the INFO line at the end of the section names the
        ' folder.
        Dim tempFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "OpenShack-BatteryHeader")
        IO.Directory.CreateDirectory(tempFolder)
        Try
            Using form As New FormHardwareSettings
                ' Controls are read by name through reflection; the device, firmware and MAC
                ' fields are TextBoxes, although their names start with "lbl".
                Dim headerLabel As Label = CType(GetField(form, "lblBatteryStatus"), Label)
                Dim boardTypeText As TextBox = CType(GetField(form, "lblBoardType"), TextBox)
                Dim firmwareVersionText As TextBox = CType(GetField(form, "lblFirmwareVersion"), TextBox)
                Dim macAddressText As TextBox = CType(GetField(form, "lblMacAddress"), TextBox)
                Dim toolUpdate As ToolTip = CType(GetField(form, "ttBluetooth"), ToolTip)
                ' The form is never shown, so the set-up these methods do is triggered by hand.
                Invoke(form, "PopulateFixedComboItems")
                Invoke(form, "DetachBoardTabs")

                ' Visibility is read through IsSetVisible because the form is never shown.
                Check.Invoke(Not IsSetVisible(headerLabel), "Hidden before any connection")

                ' Marks the form as connected without opening a port; the connection flag is
                ' cleared again at the end of the section.
                SetField(form, "_isConnected", True)
                Feed(form, BOARD_SOLO_PLUS)
                expectText.Invoke("Device name", "Device: OpenShack Solo Plus", boardTypeText.Text)

                ' Connected, but no battery report yet: the field stays hidden
                ' until the board sends a summary.
                Check.Invoke(Not IsSetVisible(headerLabel), "Hidden until the board sends a summary")

                Feed(form, BAT_CHARGING)
                Check.Invoke(IsSetVisible(headerLabel), "Shown after the summary")
                expectText.Invoke("Header text", "Battery: Charging", headerLabel.Text)
                ' Expected colours: CHARGING in the normal text colour, CHARGED in green, and warn
                ' lines in amber.
                Check.Invoke(headerLabel.ForeColor = ClassRemoteControlV2Theme.TextPrimary, "Charging in the text colour")
                ' The form must show the model's tooltip text unchanged.
                expectText.Invoke("Header tooltip", charging.ToolTipText(), toolUpdate.GetToolTip(headerLabel))

                ' Width and position: the field sits next to the device name
                ' and clear of firmware and MAC.
                Dim nameWidth As Integer = TextRenderer.MeasureText(
                    boardTypeText.Text, boardTypeText.Font).Width
                ' The name field must fit its text, and the battery field must start after the
                ' name field but within 16 px of the rendered name. Example: a name at 100 that
                ' measures 180 px ends at 280, so the field may start no later than 296.
                Check.Invoke(boardTypeText.Width >= nameWidth AndAlso
                             headerLabel.Left >= boardTypeText.Right AndAlso
                             headerLabel.Left - (boardTypeText.Left + nameWidth) <= 16,
                             $"Follows the device name (name {boardTypeText.Left}+{nameWidth}, field at {headerLabel.Left})")
                ' At least 4 px must stay free before both the firmware and the MAC fields.
                Check.Invoke(headerLabel.Right <= firmwareVersionText.Left - 4 AndAlso
                             headerLabel.Right <= macAddressText.Left - 4,
                             $"Clear of firmware / MAC (field ends {headerLabel.Right}, firmware at {firmwareVersionText.Left})")

                ' The main window reads the same reading and warns of it.
                Check.Invoke(ClassBoxBatteryStatus.Current IsNot Nothing AndAlso
                             ClassBoxBatteryStatus.Current.State = "CHARGING", "Reported app-wide")
                ' Renders the charging header for a viewer to look at; the image itself is not
                ' checked.
                Render(form, IO.Path.Combine(tempFolder, "charging.png"))

                Feed(form, BAT_CHARGED)
                Check.Invoke(headerLabel.ForeColor = ClassRemoteControlV2Theme.StatusGreenText, "Charged in green")

                Feed(form, BAT_PORT)
                Check.Invoke(headerLabel.ForeColor = ClassRemoteControlV2Theme.StatusAmberText, "Warn in amber")
                ' The form tooltip for a warn line must carry the detail and the described USB
                ' source together with its 100 mA.
                expectText.Invoke("Warn tooltip", "Battery: Not charging: USB port too weak" & vbCrLf &
                                  "Charging needs a USB charger, a power bank or a computer port the computer has set up." & vbCrLf &
                                  "Power: Computer USB port, not set up yet or asleep (100 mA)",
                                  toolUpdate.GetToolTip(headerLabel))
                Render(form, IO.Path.Combine(tempFolder, "port-too-weak.png"))

                Feed(form, BAT_STOPPED)
                ' A stop must reach the app-wide summary with Act set, not only the form.
                Check.Invoke(ClassBoxBatteryStatus.Current.Act,
                             "Stop reported app-wide (main-window notice)")
                Render(form, IO.Path.Combine(tempFolder, "stopped.png"))

                Feed(form, BAT_ON_BATTERY)
                ' Feeding an on-battery line must change the header text to the level with its
                ' voltage.
                expectText.Invoke("On battery", "Battery: More than half left (3.86 V)", headerLabel.Text)

                ' The widest firmware texts under "Battery: " must stay inside
                ' the field with a gap, or they overlap the firmware version.
                Dim widest As String = ""
                Dim widestWidth As Integer = 0
                ' Each firmware text gets its own check under the "Battery: " prefix, while the
                ' loop keeps the widest one for the picture. Example: in a 260 px field a 250 px
                ' text fails, since 250 + 12 = 262.
                For Each firmwareText As String In FirmwareTexts
                    Dim textWidth As Integer = TextRenderer.MeasureText("Battery: " & firmwareText, headerLabel.Font).Width
                    If textWidth > widestWidth Then
                        widestWidth = textWidth
                        widest = firmwareText
                    End If
                    Check.Invoke(textWidth + 12 <= headerLabel.Width,
                                 $"Fits with 12 px to spare: ""Battery: {firmwareText}"" {textWidth} px in {headerLabel.Width} px")
                Next
                ' Feeds the widest text with a state not used above, so the saved picture shows
                ' the worst case in the warning look.
                Feed(form, $"<BATTERY state=SENSOR_MISSING warn=1 act=1 source=TYPEC input_ma=500 text=""{widest}"" detail=""Check the battery temperature sensor."">")
                Render(form, IO.Path.Combine(tempFolder, "widest.png"))
                Output.AppendLine($"INFO: widest header ""Battery: {widest}"" {widestWidth} px, field {headerLabel.Width} px; images in {tempFolder}")

                ' The hardware without a battery (UNKNOWN) hides the field.
                Feed(form, BAT_UNKNOWN)
                ' An UNKNOWN line hides the field even after it has been shown.
                Check.Invoke(Not IsSetVisible(headerLabel), "UNKNOWN hides the field")

                ' The last known field state does not survive a disconnect, and
                ' a Box ID without battery ("A1S") leaves no stale display.
                Feed(form, BAT_CHARGING)
                ' Resets detection and clears the connection, then asks for a label update, as
                ' happens on disconnect; the field must hide while the shared summary keeps its
                ' last value.
                Invoke(form, "ResetBoardDetection")
                SetField(form, "_isConnected", False)
                Invoke(form, "UpdateBatteryLabel")
                Check.Invoke(Not IsSetVisible(headerLabel), "Hidden after the disconnect")
                Check.Invoke(ClassBoxBatteryStatus.Current IsNot Nothing,
                             "The app-wide summary stays (last known)")

                SetField(form, "_isConnected", True)
                ' A board line for a board without battery, sent while connected; after the reset
                ' above, the field must not come back with the earlier reading.
                Feed(form, "<BOARD id=A1S name=""ESP32-A1S"" features=BLE,A2DP outputs=SELECTABLE mixmode=SELECTABLE>")
                Check.Invoke(Not IsSetVisible(headerLabel), "A Box shows no battery field")
                ' The name field must also grow to fit this board's name.
                Check.Invoke(boardTypeText.Width >= TextRenderer.MeasureText(
                    boardTypeText.Text, boardTypeText.Font).Width,
                    $"Box device name fits ({boardTypeText.Text})")
                ' Cleared before the form is disposed.
                SetField(form, "_isConnected", False)
            End Using
        Catch ex As Exception
            ' Any exception in the form section counts as a single failure and is written out in
            ' full, and the probe section still runs.
            FailCount += 1
            Output.AppendLine("FAIL exception: " & ex.ToString())
        Finally
            ClassGeneralSettingsStore.SuspendDiskWritesForTests = False
            ' Waits up to 10 s for work that may still be pending before the suspension is lifted.
            ClassBoxAudioEnhancements.WaitForPendingRuns(10000)
            ClassBoxAudioEnhancements.SuspendForTests = False
            ' Leaves no summary behind from the form section for the probe section.
            ClassBoxBatteryStatus.ResetForTests()
        End Try
#End Region

#Region "Start-up probe reader (com0com)"
        Output.AppendLine("== Start-up probe reader (com0com) ==")
        ' Shares the same Check, so its results join the final count.
        CheckProbeReader(Check, Output)
#End Region

        Output.AppendLine($"{PassCount} passed, {FailCount} failed.")
        Return Output.ToString()
    End Function

#Region "Tests"
    ''' <summary>
    ''' The start-up probe reads the values into the same app-wide summary as
    ''' the event reader, through a com0com cross-connected pair; the other end
    ''' plays the Box.
    ''' </summary>
    Private Sub CheckProbeReader(check As Action(Of Boolean, String), output As Text.StringBuilder)
        ' Pairs are tried in this order; the first pair whose two ports both open is used.
        Dim pair As String() = FindFreePair(
            {New String() {"COM25", "COM26"}, New String() {"COM23", "COM24"}, New String() {"COM21", "COM22"}})
        If pair Is Nothing Then
            ' Without a free pair the section is skipped; nothing is counted as passed or failed.
            output.AppendLine("SKIP: no free com0com pair (25/26, 23/24, 21/22)")
            Return
        End If
        ' The reader is private on ClassHardware, so it is found by reflection and invoked on its
        ' Instance.
        Dim probeRead As MethodInfo = GetType(ClassHardware).GetMethod(
            "ReadBatteryStatus", Flags)

        ' Three outcomes: a battery line after another line must set the state, an error reply
        ' must clear the summary ("none"), and silence must leave the seeded CHARGING ("kept").
        Dim scenarios = {
            New With {.Name = "Solo Plus summary", .Reply = "<CHARGER on reason=CHARGING>" & vbCrLf &
                "<BATTERY state=STOPPED_NO_CHARGE warn=1 act=1 source=HOST input_ma=400 " &
                "text=""Charging stopped after 30 minutes"" detail=""The battery took no charge. " &
                "Check the battery plug, then unplug and replug USB."">" & vbCrLf, .Expect = "STOPPED_NO_CHARGE"},
            New With {.Name = "Box <ERR UNKNOWN>", .Reply = "<ERR UNKNOWN>" & vbCrLf, .Expect = "none"},
            New With {.Name = "No reply", .Reply = "", .Expect = "kept"}}
        ' Uses the seeded value so that "kept" can be told apart from "none".
        For Each Probe In scenarios
            ' Each scenario starts from a known app-wide summary (CHARGING), so
            ' "kept" shows that no answer changed it.
            ClassBoxBatteryStatus.ResetForTests()
            ClassBoxBatteryStatus.Report(ClassBoxBatteryStatus.Parse(BAT_CHARGING), "test seed")
            ' port is the app's end, handed to the reader; ProbePort plays the board. Both read
            ' with a 2000 ms timeout.
            Using port As New SerialPort(pair(0), 115200), ProbePort As New SerialPort(pair(1), 115200)
                port.ReadTimeout = 2000
                ProbePort.ReadTimeout = 2000
                port.Open()
                ProbePort.Open()

                ' The board end answers in a worker, so the reader can ask its
                ' status question meanwhile.
                Dim board As Threading.Tasks.Task = Threading.Tasks.Task.Run(
                    Sub()
                        ' The board answers only when the reader sends exactly BATTERY:SHOW after
                        ' trimming, so a wrong question also ends in "kept".
                        If ProbePort.ReadLine().Trim() = "BATTERY:SHOW" AndAlso Probe.Reply <> "" Then
                            ProbePort.Write(Probe.Reply)
                        End If
                    End Sub)
                Dim watch As Stopwatch = Stopwatch.StartNew()
                ' Timed on its own, so the check below measures only the reader's wait.
                probeRead.Invoke(ClassHardware.Instance, {port})
                watch.Stop()
                ' Lets the board worker finish before both ports are disposed.
                board.Wait(3000)

                ' An answer settles the app-wide summary at once; an unanswering
                ' board leaves the last known state standing.
                Dim current As ClassBoxBatteryStatus = ClassBoxBatteryStatus.Current
                ' Maps the outcome to a word: Nothing gives "none" and the seeded CHARGING gives
                ' "kept"; any other state is shown by name.
                Dim got As String = If(current Is Nothing, "none",
                                       If(current.State = "CHARGING", "kept", current.State))
                check.Invoke(got = Probe.Expect, $"{Probe.Name}: {got} in {watch.ElapsedMilliseconds} ms")

                ' Fast Box switch-on: a prompt answer must not hold the start-up
                ' back by the full reading timeout.
                check.Invoke(watch.ElapsedMilliseconds <= If(Probe.Reply = "", 600, 300),
                             $"{Probe.Name}: wait {watch.ElapsedMilliseconds} ms")
            End Using
        Next
        ' Clears the seeded summary once the last scenario is done.
        ClassBoxBatteryStatus.ResetForTests()
    End Sub

    ''' <summary>The first pair of the list whose two ports exist and open.</summary>
    Private Function FindFreePair(pairs As String()()) As String()
        ' A pair is tried only if both names are listed; any error from an open moves on to the
        ' next pair.
        Dim ports As String() = SerialPort.GetPortNames()
        For Each pair In pairs
            If ports.Contains(pair(0)) AndAlso ports.Contains(pair(1)) Then
                Try
                    ' Open and close both: a port of the pair will not open while
                    ' another program holds it.
                    Using busy As New SerialPort(pair(0)), free As New SerialPort(pair(1))
                        ' If the second open throws, Using still closes the first port before the
                        ' catch continues.
                        busy.Open()
                        free.Open()
                    End Using
                    Return pair
                Catch
                    Continue For
                End Try
            End If
        Next
        ' Nothing here makes the caller report SKIP.
        Return Nothing
    End Function
#End Region

#Region "Helpers"
    ''' <summary>Whether a control has the visible state; the other visibility
    ''' states (inherited, painting) are not asked.</summary>
    Private Function IsSetVisible(c As Control) As Boolean
        ' Mono's Windows Forms keeps the flag in a field of its own (it has no GetState).
        Dim monoFlag As FieldInfo = GetType(Control).GetField("is_visible", BindingFlags.Instance Or BindingFlags.NonPublic)
        ' On .NET the same flag is read through the private GetState with the nested States enum;
        ' if neither is found the check throws rather than guess.
        If monoFlag IsNot Nothing Then Return CBool(monoFlag.GetValue(c))
        Dim states As Type = GetType(Control).GetNestedType("States", BindingFlags.NonPublic)
        Dim getter As MethodInfo = If(states Is Nothing, Nothing,
            GetType(Control).GetMethod("GetState", BindingFlags.Instance Or BindingFlags.NonPublic,
                                       Nothing, {states}, Nothing))
        If getter Is Nothing Then
            Throw New InvalidOperationException("Control visibility state is not readable on this runtime.")
        End If
        ' Reads only the control's own Visible flag. The public Visible property also depends on
        ' the parents being shown, and this form never is.
        Return CBool(getter.Invoke(c, {[Enum].Parse(states, "Visible")}))
    End Function

    ''' <summary>Draws the header panel, the visible controls over its
    ''' background, and saves it, so a viewer gets a look.</summary>
    Private Sub Render(form As FormHardwareSettings, file As String)
        ' Fills the status, firmware and MAC fields with fixed sample text, so the saved image
        ' shows a fully filled header next to the battery field.
        Dim header As Panel = CType(GetField(form, "PanelTop"), Panel)
        CType(GetField(form, "lblStatus"), Label).Text = "COM19 @ 115200"
        CType(GetField(form, "lblFirmwareVersion"), TextBox).Text = "OpenShack Solo Plus · port-dev · built Nov 19 2026"
        CType(GetField(form, "lblMacAddress"), TextBox).Text = "MAC: E8:F6:0A:51:7F:6C"
        Using image As New Bitmap(header.Width, header.Height)
            Using canvas As Graphics = Graphics.FromImage(image)
                ' A dark background stands in for the panel's own background, which is not drawn.
                canvas.Clear(Color.FromArgb(28, 31, 38))
                ' Controls(0) is at the top of the z-order, so walking from the last index to the
                ' first paints back to front.
                For index As Integer = header.Controls.Count - 1 To 0 Step -1
                    Dim child As Control = header.Controls(index)
                    ' Skips hidden controls and those of zero size; a Bitmap cannot have a zero
                    ' width or height.
                    If IsSetVisible(child) AndAlso child.Width > 0 AndAlso child.Height > 0 Then
                        Using layer As New Bitmap(child.Width, child.Height)
                            child.DrawToBitmap(layer, New Rectangle(0, 0, child.Width, child.Height))
                            canvas.DrawImage(layer, child.Location)
                        End Using
                        ' TextBox text is drawn again over the control's image, at a small inset,
                        ' with the control's font and colour.
                        If TypeOf child Is TextBox Then
                            TextRenderer.DrawText(canvas, child.Text, child.Font, New Point(child.Left + 2, child.Top + 1), child.ForeColor)
                        End If
                    End If
                Next
            End Using
            ' Overwrites any image of the same name left by an earlier run.
            image.Save(file, Drawing.Imaging.ImageFormat.Png)
        End Using
    End Sub

    Private Sub Feed(form As FormHardwareSettings, line As String)
        ' Passes a line through the same entry point that parses lines coming from the board.
        Invoke(form, "ParseAndUpdateUi", line)
    End Sub

    Private Function Invoke(target As Object, name As String, ParamArray args As Object()) As Object
        ' Looks up by name only, with Flags, so the method must be an instance member; args is
        ' empty for methods without parameters.
        Dim method As MethodInfo = target.GetType().GetMethod(name, Flags)
        If method Is Nothing Then Throw New MissingMethodException(target.GetType().Name, name)
        Return method.Invoke(target, args)
    End Function

    Private Function GetField(target As Object, name As String) As Object
        Dim field As FieldInfo = target.GetType().GetField(name, Flags)
        ' Fields are tried first. VB WithEvents controls are properties that wrap a hidden field,
        ' so the property lookup covers them.
        If Not field Is Nothing Then Return field.GetValue(target)
        Dim prop As PropertyInfo = target.GetType().GetProperty(name, Flags)
        If Not prop Is Nothing Then Return prop.GetValue(target)
        Throw New MissingMemberException(target.GetType().Name, name)
    End Function

    Private Sub SetField(target As Object, name As String, value As Object)
        ' Only fields are searched here, with no property fallback, so the name must be a real
        ' field.
        Dim field As FieldInfo = target.GetType().GetField(name, Flags)
        If field Is Nothing Then Throw New MissingFieldException(target.GetType().Name, name)
        field.SetValue(target, value)
    End Sub
#End Region

End Module
End Namespace
