' Regression checks for the Box quick-settings logic and for the way FormRemoteConnect shows and
' drives those settings. RunTests runs two groups that write into one shared report. CheckLogic
' feeds Box reply lines and simulated clicks straight into a ClassBoxQuickSettings. CheckForm
' builds a real FormRemoteConnect off screen, reaches its private members by reflection, and
' drives it first over the held idle port and then over the relay service, with a FakeBox
' answering the commands each time. Later steps expect the values that earlier steps left in the
' parser and in each FakeBox, so the order of the steps matters.
Imports System.Reflection
Imports System.Text

Namespace CW1
''' <summary>
''' The regression checks of ClassBoxQuickSettings and of the Box quick
''' setting rows in FormRemoteConnect: every change of a quick setting must
''' reach the Box, and with the Remote Station open but no CW&PTT session
''' the card reads (and reopens) the Box over the held port. A FakeBox
''' stands in for the Box: it answers the commands and sends any other
''' line on demand.
''' </summary>
Friend Module TestBoxQuickSettings

    ''' <summary>
    ''' The SIDETONE:SHOW answer used by the logic checks. Its freq=620Hz and gain=30% are the first
    ''' values the checks expect, and they equal FakeBox's default Tone and Gain.
    ''' </summary>
    Private Const ToneLine As String = "<SIDETONE enabled=ON freq=620Hz gain=30% mix_hp=400% mix_spk=300% ramp=4ms host_mute=OFF shape=SINE>"
    ''' <summary>
    ''' A full KEYER:SHOW dump: SPK=80, HP=100 and WPM=30 are read into the speaker, headphone and
    ''' speed rows. It has the same fields as FakeBox.Dump with default values, except that Dump
    ''' writes DIRTY=1.
    ''' </summary>
    Private Const KeyerDump As String = "<KEYER SPK=80 HP=100 PADDLE=3 ORIENT=L WPM=30 FARN=OFF SWPT=65/45 WGT=50 RATIO=300 COMP=0ms WDOG=30s UPRIO=LAST ASPAC=OFF PMEM=ON TONE=620Hz 1STEXT=0ms keyout=ON output=ACTIVE-LOW DIRTY=0 AUTOSAVE=OFF>"
    ''' <summary>
    ''' In this line sidetone_gain=45% comes before tone=640Hz. The check after it expects each to
    ''' land in its own row (640 Hz and 45 %), along with speaker 75 % from spk_vol and headphones
    ''' 60 % from hp_vol.
    ''' </summary>
    Private Const AudioLine As String = "<AUDIO route=SPEAKER mode=AUTO spk_vol=75 spk_mute=OFF hp_vol=60 tone=640Hz sidetone_gain=45% line_pga=0 mix_profile=1 mix_vol=29% mix_mode=DIGITAL mix=ON filter=100:5000Hz pa=ON>"

    ''' <summary>Runs all checks; returns a plain-text report.</summary>
    Public Function RunTests() As String
        ' One builder collects every PASS/FAIL line and the final count; CheckForm also appends an
        ' INFO line to it directly.
        Dim report As New StringBuilder
        Dim pass As Integer = 0
        Dim fail As Integer = 0
        ' The lambda captures pass, fail and report, so both check groups update the same counters
        ' through it.
        Dim check As Action(Of Boolean, String) =
            Sub(ok As Boolean, name As String)
                If ok Then pass += 1 Else fail += 1
                report.AppendLine((If(ok, "PASS ", "FAIL ")) & name)
            End Sub

        ' Each group has its own Try, so an exception ends only that group. It is counted as one
        ' failure with the full exception text, and any checks already recorded stay in the
        ' report.
        Try
            CheckLogic(check)
        Catch ex As Exception
            check(False, "Logic checks threw: " & ex.ToString)
        End Try
        Try
            CheckForm(check, report)
        Catch ex As Exception
            check(False, "Form checks threw: " & ex.ToString)
        End Try

        ' The summary counts every call of check, including the failures recorded from caught
        ' exceptions.
        report.AppendLine($"{pass} passed, {fail} failed.")
        Return report.ToString
    End Function

    ' ------------------------------------------------------------------
    ' The pure logic of ClassBoxQuickSettings, without a form
    ' ------------------------------------------------------------------
    Private Sub CheckLogic(check As Action(Of Boolean, String))
        ' One instance serves the whole sequence, so each expected value below depends on the
        ' lines applied and the steps taken before it.
        Dim q As New ClassBoxQuickSettings
        ' TryStep hands back its command through this ByRef variable; it starts as Nothing so the
        ' first check can show that no command was produced.
        Dim stepCommand As String = Nothing
        ' Takes every member of the enum, so the "—" check and the Reset check cover all of them,
        ' not just the five rows on the card.
        Dim settings As List(Of ClassBoxQuickSettings.Setting) =
            [Enum].GetValues(GetType(ClassBoxQuickSettings.Setting)).Cast(Of ClassBoxQuickSettings.Setting)().ToList()

        ' Until the Box has reported anything, every row shows "—" and no
        ' button can step.
        check(settings.All(Function(w As ClassBoxQuickSettings.Setting) q.FormatValue(w) = "—" AndAlso
                                                                       Not q.CanStep(w, 1) AndAlso
                                                                       Not q.CanStep(w, -1)),
              "Before the Box reported anything: every row reads — and no button can step")
        ' The third TryStep argument is the click time in milliseconds, which drives the
        ' pending-click time-out checks below; here it is 0.
        check(Not q.TryStep(ClassBoxQuickSettings.Setting.SidetoneHz, 1, 0, stepCommand) AndAlso stepCommand Is Nothing,
              "A click before the Box reported the value sends nothing")

        ' Without any BOARD line the sidetone range is 550..750 Hz.
        check(RangeIs(q, 550, 750),
              "Sidetone range before any BOARD line: 550-750 Hz (Box firmware before 2026-11-18)")

        ' The quick query asks BOARD first, so the range is known before
        ' the first frequency arrives.
        check(String.Join(",", ClassBoxQuickSettings.QueryCommands) = "BOARD:SHOW,SIDETONE:SHOW,KEYER:SHOW",
              "Queries: BOARD:SHOW first (range before the first frequency), then SIDETONE:SHOW and KEYER:SHOW")

        ' A BOARD line with tone= sets the range; without it the range
        ' follows the board.
        Dim lineLog As String

        ' ApplyLine returns a short log of what the line changed, or "" when it changed nothing;
        ' several checks test that text.
        lineLog = q.ApplyLine("<BOARD id=A1S name=""ESP32-A1S"" features=BLE,A2DP,SHAPES outputs=SELECTABLE mixmode=SELECTABLE tone=300-1500>")
        check(RangeIs(q, 300, 1500) AndAlso lineLog = "sidetone range 300-1500 Hz",
              $"BOARD line with tone=300-1500: range 300-1500 Hz (log ""{lineLog}"")")

        ' A BOARD line without tone= replaces an earlier tone= range instead of keeping it. The
        ' range then depends on the id: A1S and S3 give 550-750, while solo gives 300-1500.
        q.ApplyLine("<BOARD id=A1S name=""ESP32-A1S"" features=BLE,A2DP outputs=SELECTABLE mixmode=SELECTABLE>")
        check(RangeIs(q, 550, 750), "Older A1S BOARD line without tone=: 550-750 Hz")

        q.ApplyLine("<BOARD id=solo name=""BrateNia Solo"" features=BLE,WIFI outputs=ACTIVE-HIGH mixmode=NONE>")
        check(RangeIs(q, 300, 1500), "Solo BOARD line without tone=: 300-1500 Hz")

        q.ApplyLine("<BOARD id=S3 name=""BrateNia V2 ESP32-S3 N16R8"" features=BLE,ETH outputs=ACTIVE-HIGH mixmode=DIGITAL>")
        check(RangeIs(q, 550, 750), "Older S3 BOARD line without tone=: 550-750 Hz")

        ' The board name is quoted and contains spaces here.
        q.ApplyLine("<BOARD id=solo-plus name=""BrateNia Solo Plus"" features=BLE,PTT,USB_AUDIO,SHAPES outputs=ACTIVE-HIGH mixmode=NONE tone=300-1500>")
        ' Shows that the quoted name with spaces does not stop tone= from being read after it.
        check(RangeIs(q, 300, 1500), "Solo Plus BOARD line (quoted name with spaces): 300-1500 Hz")

        ' The answers to SIDETONE:SHOW, KEYER:SHOW and AUDIO:SHOW.
        lineLog = q.ApplyLine(ToneLine)
        ' Sidetone frequency and volume both come from the one SIDETONE:SHOW line.
        check(q.FormatValue(ClassBoxQuickSettings.Setting.SidetoneHz) = "620 Hz" AndAlso
              q.FormatValue(ClassBoxQuickSettings.Setting.SidetoneVolume) = "30 %",
              $"SIDETONE:SHOW line: 620 Hz, 30 % (log ""{lineLog}"")")

        ' The speaker, headphone and speed rows are filled from the KEYER fields SPK, HP and WPM.
        lineLog = q.ApplyLine(KeyerDump)
        check(q.FormatValue(ClassBoxQuickSettings.Setting.Speaker) = "80 %" AndAlso
              q.FormatValue(ClassBoxQuickSettings.Setting.Headphones) = "100 %" AndAlso
              q.FormatValue(ClassBoxQuickSettings.Setting.Wpm) = "30 WPM",
              $"KEYER:SHOW dump: speaker 80 %, headphones 100 %, 30 WPM (log ""{lineLog}"")")

        ' tone= must not be found inside sidetone_gain=.
        lineLog = q.ApplyLine(AudioLine)
        ' After the AUDIO line the four sound rows change to 75, 60, 640 and 45; the echo lines
        ' further down set them back.
        check(q.FormatValue(ClassBoxQuickSettings.Setting.Speaker) = "75 %" AndAlso
              q.FormatValue(ClassBoxQuickSettings.Setting.Headphones) = "60 %" AndAlso
              q.FormatValue(ClassBoxQuickSettings.Setting.SidetoneHz) = "640 Hz" AndAlso
              q.FormatValue(ClassBoxQuickSettings.Setting.SidetoneVolume) = "45 %",
              $"AUDIO:SHOW line: spk_vol, hp_vol, tone= (not inside sidetone_gain=), sidetone_gain (log ""{lineLog}"")")

        ' An AUDIOKEY line describes the audio keyer; its tone= is not the
        ' sidetone.
        lineLog = q.ApplyLine("<AUDIOKEY on=1 active=1 freq=600 afc=0 bw=500 wpm=100 min=8.4 tone=612 level=-21.4 noise=-84.0 squelch=-72.0 state=SPACE edges=318>")
        ' An empty log means no value changed: AUDIOKEY's tone=612 (and its wpm=100) must not
        ' reach the rows, so the sidetone stays at 640.
        check(lineLog = "" AndAlso
              q.FormatValue(ClassBoxQuickSettings.Setting.SidetoneHz) = "640 Hz",
              "An AUDIOKEY line (tone=612) is not the sidetone")
        ' A colon-qualified tag such as AUDIO:BENCH must not be taken for an AUDIO line.
        lineLog = q.ApplyLine("<AUDIO:BENCH clocks_measured=0 unmeasured_accepted=0 line_pass=0 pa=0 fault=0 development_audio=0>")
        check(lineLog = "", "An AUDIO:BENCH line changes nothing")

        ' The four setters' echoes.
        q.ApplyLine("<SIDETONE freq=620Hz>")
        ' The four one-field echoes restore 620 Hz, 30 %, 80 % and 100 %. These are the values the
        ' step checks below start from.
        q.ApplyLine("<SIDETONE gain=30%>")
        q.ApplyLine("<AUDIO spk_vol=80>")
        q.ApplyLine("<AUDIO hp_vol=100>")
        check(q.FormatValue(ClassBoxQuickSettings.Setting.SidetoneHz) = "620 Hz" AndAlso
              q.FormatValue(ClassBoxQuickSettings.Setting.SidetoneVolume) = "30 %" AndAlso
              q.FormatValue(ClassBoxQuickSettings.Setting.Speaker) = "80 %" AndAlso
              q.FormatValue(ClassBoxQuickSettings.Setting.Headphones) = "100 %",
              "The four setters' echoes (<SIDETONE freq=>, <SIDETONE gain=>, <AUDIO spk_vol=>, <AUDIO hp_vol=>) are read")

        ' An unchanged value is not logged.
        lineLog = q.ApplyLine("<SIDETONE freq=620Hz>")
        ' An echo equal to the shown value returns "", so repeated echoes add nothing to the log.
        check(lineLog = "", "An unchanged value logs nothing")

        ' One click, one command.
        check(q.TryStep(ClassBoxQuickSettings.Setting.SidetoneHz, 1, 1000, stepCommand) AndAlso
              stepCommand = "SIDETONE:FREQ:630",
              $"Sidetone + : SIDETONE:FREQ:630 ({stepCommand})")
        '
        ' The card shows the Box's value until the Box answers; a quick
        ' second click counts from the first click's value.
        check(q.FormatValue(ClassBoxQuickSettings.Setting.SidetoneHz) = "620 Hz",
              "After the click the card still shows the Box's 620 Hz")
        ' Sidetone steps are 10 Hz. The first click at t=1000 sent 630, which is still unanswered.
        ' This click at t=1300 is 300 ms later, so it counts from 630 and sends 640, while the row
        ' still shows the Box's 620.
        check(q.TryStep(ClassBoxQuickSettings.Setting.SidetoneHz, 1, 1300, stepCommand) AndAlso
              stepCommand = "SIDETONE:FREQ:640",
              $"Second quick click counts from the first click's 630: SIDETONE:FREQ:640 ({stepCommand})")

        ' The answer to the first click moves the shown value to 630; the newer pending click
        ' (640) is still open.
        q.ApplyLine("<SIDETONE freq=630Hz>")
        check(q.FormatValue(ClassBoxQuickSettings.Setting.SidetoneHz) = "630 Hz",
              "The Box answers 630: card shows 630 Hz")
        ' The pending 640 from t=1300 is 200 ms old at t=1500, so the click counts from it: 640 +
        ' 10 = 650.
        check(q.TryStep(ClassBoxQuickSettings.Setting.SidetoneHz, 1, 1500, stepCommand) AndAlso
              stepCommand = "SIDETONE:FREQ:650",
              $"Third click while 640 is still unanswered: SIDETONE:FREQ:650 ({stepCommand})")
        ' Both answers arrive; the last one, 650, matches the newest click, so no click is pending
        ' anymore.
        q.ApplyLine("<SIDETONE freq=640Hz>")
        q.ApplyLine("<SIDETONE freq=650Hz>")
        check(q.FormatValue(ClassBoxQuickSettings.Setting.SidetoneHz) = "650 Hz",
              "All answers in: 650 Hz")

        ' A click that is answered, or older than the time-out, no longer
        ' counts: the next one steps from the Box's value.
        check(q.TryStep(ClassBoxQuickSettings.Setting.SidetoneHz, -1, 1600, stepCommand) AndAlso
              stepCommand = "SIDETONE:FREQ:640",
              "Answered click: the next one counts from the Box's 650 (- gives 640)")
        ' The click at t=1600 sent 640 (650 − 10) and is never answered. At t=3601 it is 2001 ms
        ' old, past the 2000 ms time-out, so this click counts from the Box's 650 again and also
        ' sends 640.
        check(q.TryStep(ClassBoxQuickSettings.Setting.SidetoneHz, -1, 3601, stepCommand) AndAlso
              stepCommand = "SIDETONE:FREQ:640",
              $"Unanswered click older than {2000} ms: the next counts from the Box's 650 again ({stepCommand})")
        ' The click at t=3601 is only 99 ms old, so this one counts from its 640: 640 − 10 = 630.
        check(q.TryStep(ClassBoxQuickSettings.Setting.SidetoneHz, -1, 3700, stepCommand) AndAlso
              stepCommand = "SIDETONE:FREQ:630",
              "... and within the time-out from that click (630)")

        ' A refused frequency ends the click; the refusal names the range.
        lineLog = q.ApplyLine("<SIDETONE freq invalid: range 550..750>")
        ' The refusal names the range 550..750. The card takes that range, and the log contains
        ' "refused" and the range written as 550-750.
        check(RangeIs(q, 550, 750) AndAlso lineLog.Contains("refused") AndAlso lineLog.Contains("range 550-750"),
              $"<SIDETONE freq invalid: range 550..750>: click refused, range taken from the Box (log ""{lineLog}"")")
        ' After the refusal, the Box's 650 lies inside 550-750, so − gives 640.
        check(q.TryStep(ClassBoxQuickSettings.Setting.SidetoneHz, -1, 3800, stepCommand) AndAlso
              stepCommand = "SIDETONE:FREQ:640",
              "After a refusal the next click counts from the Box's 650")
        q.ApplyLine("<SIDETONE freq=640Hz>")

        ' The limits of the range.
        q.ApplyLine("<BOARD id=A1S name=""ESP32-A1S"" tone=300-1500>")
        ' The BOARD line restores 300-1500. Stepping up from 1495 gives 1505, which is clamped to
        ' the maximum, so 1500 is sent.
        q.ApplyLine("<SIDETONE freq=1495Hz>")
        check(q.TryStep(ClassBoxQuickSettings.Setting.SidetoneHz, 1, 10000, stepCommand) AndAlso
              stepCommand = "SIDETONE:FREQ:1500",
              $"1495 Hz + : held at the top, SIDETONE:FREQ:1500 ({stepCommand})")
        q.ApplyLine("<SIDETONE freq=1500Hz>")
        ' At the maximum, CanStep up is false and TryStep up returns False without a command; down
        ' stays possible.
        check(Not q.CanStep(ClassBoxQuickSettings.Setting.SidetoneHz, 1) AndAlso
              q.CanStep(ClassBoxQuickSettings.Setting.SidetoneHz, -1) AndAlso
              Not q.TryStep(ClassBoxQuickSettings.Setting.SidetoneHz, 1, 10100, stepCommand),
              "1500 Hz: + greyed and sends nothing, - stays")

        ' A value outside the range steps in neither direction.
        q.ApplyLine("<BOARD id=A1S name=""ESP32-A1S"">")
        ' The A1S line without tone= narrows the range to 550-750 while 1500 is shown. A value
        ' above the maximum allows no step either way, rather than a clamp down to 750.
        check(Not q.CanStep(ClassBoxQuickSettings.Setting.SidetoneHz, 1) AndAlso
              Not q.CanStep(ClassBoxQuickSettings.Setting.SidetoneHz, -1) AndAlso
              Not q.TryStep(ClassBoxQuickSettings.Setting.SidetoneHz, -1, 10200, stepCommand),
              "1500 Hz reported but the Box accepts 550-750: no step either way (never a jump to 750)")

        ' At the minimum 550 only + steps, 550 + 10 = 560.
        q.ApplyLine("<SIDETONE freq=550Hz>")
        check(Not q.CanStep(ClassBoxQuickSettings.Setting.SidetoneHz, -1) AndAlso
              q.TryStep(ClassBoxQuickSettings.Setting.SidetoneHz, 1, 10300, stepCommand) AndAlso
              stepCommand = "SIDETONE:FREQ:560",
              "550 Hz on a 550-750 Box: - greyed, + sends 560")

        ' Sidetone volume 5..200 %.
        q.ApplyLine("<SIDETONE gain=5%>")
        ' Sidetone volume steps are 5 %, within 5..200: 5 + 5 = 10, and − is greyed at 5.
        check(Not q.CanStep(ClassBoxQuickSettings.Setting.SidetoneVolume, -1) AndAlso
              q.TryStep(ClassBoxQuickSettings.Setting.SidetoneVolume, 1, 0, stepCommand) AndAlso
              stepCommand = "SIDETONE:GAIN:10",
              $"Sidetone volume 5 %: - greyed, + sends SIDETONE:GAIN:10 ({stepCommand})")
        ' An ERR line for SIDETONE:GAIN ends the pending gain click, and the log says "refused".
        lineLog = q.ApplyLine("<ERR SIDETONE:GAIN range 5-200>")
        check(lineLog.Contains("refused"), "<ERR SIDETONE:GAIN ...> ends the click")
        ' 198 + 5 = 203, which is clamped to the 200 maximum.
        q.ApplyLine("<SIDETONE gain=198%>")
        check(q.TryStep(ClassBoxQuickSettings.Setting.SidetoneVolume, 1, 0, stepCommand) AndAlso
              stepCommand = "SIDETONE:GAIN:200",
              "198 % + : held at 200 %")

        ' Headphones and speaker 0..100 %.
        check(Not q.CanStep(ClassBoxQuickSettings.Setting.Headphones, 1) AndAlso
              q.TryStep(ClassBoxQuickSettings.Setting.Headphones, -1, 0, stepCommand) AndAlso
              stepCommand = "AUDIO:HP:95",
              $"Headphones 100 %: + greyed, - sends AUDIO:HP:95 ({stepCommand})")
        ' Volume steps are also 5 %: headphones went 100 − 5 = 95 in the previous check, and
        ' speaker goes 80 + 5 = 85 here.
        check(q.TryStep(ClassBoxQuickSettings.Setting.Speaker, 1, 0, stepCommand) AndAlso
              stepCommand = "AUDIO:SPK:85",
              $"Speaker 80 % + : AUDIO:SPK:85 ({stepCommand})")
        ' A single AUDIO volume error ends both pending clicks, headphones and speaker, and the
        ' log names both.
        lineLog = q.ApplyLine("<ERR AUDIO volume range 0-100>")
        check(lineLog.Contains("headphones") AndAlso lineLog.Contains("speaker"),
              $"<ERR AUDIO volume ...> ends both volume clicks (log ""{lineLog}"")")
        ' At speaker 0 only + can step.
        q.ApplyLine("<AUDIO spk_vol=0>")
        check(Not q.CanStep(ClassBoxQuickSettings.Setting.Speaker, -1) AndAlso
              q.FormatValue(ClassBoxQuickSettings.Setting.Speaker) = "0 %",
              "Speaker 0 %: - greyed")

        ' Speed.
        check(q.TryStep(ClassBoxQuickSettings.Setting.Wpm, 1, 0, stepCommand) AndAlso
              stepCommand = "KEYER:WPM:31",
              $"Speed 30 WPM + : KEYER:WPM:31 ({stepCommand})")
        ' Speed steps by 1 WPM: the click from 30 sent 31. The acknowledgement carries no number,
        ' so the row stays at 30 until a line with the value arrives.
        lineLog = q.ApplyLine("<KEYER wpm updated>")
        check(lineLog = "" AndAlso
              q.FormatValue(ClassBoxQuickSettings.Setting.Wpm) = "30 WPM",
              "<KEYER wpm updated> carries no value")
        ' A shortened KEYER dump is enough; WPM=31 is read from it.
        q.ApplyLine("<KEYER SPK=0 HP=100 PADDLE=3 ORIENT=L WPM=31 FARN=OFF>")
        check(q.FormatValue(ClassBoxQuickSettings.Setting.Wpm) = "31 WPM",
              "The dump after KEYER:WPM: 31 WPM")
        '
        ' The value line of the Box's own speed buttons.
        q.ApplyLine("<KEYER WPM=33 PADDLE=3 ORIENT=L>")
        ' Three line shapes carry the speed: the long dump, the short WPM= value line, and the
        ' "wpm N" answer checked next.
        check(q.FormatValue(ClassBoxQuickSettings.Setting.Wpm) = "33 WPM",
              "The Box's own speed buttons (<KEYER WPM=33 PADDLE=3 ORIENT=L>): 33 WPM")
        q.ApplyLine("<KEYER wpm 34>")
        check(q.FormatValue(ClassBoxQuickSettings.Setting.Wpm) = "34 WPM",
              "KEYER:WPM:SHOW answer (<KEYER wpm 34>): 34 WPM")
        ' This notice contains "WPM" without a value; the empty log and the unchanged 34 show it
        ' is not read as a speed.
        lineLog = q.ApplyLine("<KEYER farnsworth auto-disabled (was >= WPM)>")
        check(lineLog = "" AndAlso q.FormatValue(ClassBoxQuickSettings.Setting.Wpm) = "34 WPM",
              "<KEYER farnsworth auto-disabled (was >= WPM)> changes nothing")
        q.ApplyLine("<KEYER wpm 100>")
        ' 100 WPM is the top: + is greyed and − sends 99.
        check(Not q.CanStep(ClassBoxQuickSettings.Setting.Wpm, 1) AndAlso
              q.TryStep(ClassBoxQuickSettings.Setting.Wpm, -1, 0, stepCommand) AndAlso
              stepCommand = "KEYER:WPM:99",
              "100 WPM: + greyed, - sends 99")
        lineLog = q.ApplyLine("<ERR KEYER:WPM range 5-100>")
        ' The log names the refused value, 99, taken from the pending click.
        check(lineLog.Contains("speed 99 WPM refused"),
              $"<ERR KEYER:WPM ...> ends the click (log ""{lineLog}"")")
        q.ApplyLine("<KEYER wpm 5>")
        ' 5 WPM is the bottom of the speed range.
        check(Not q.CanStep(ClassBoxQuickSettings.Setting.Wpm, -1), "5 WPM: - greyed")

        ' TX: lines carry no setting.
        check(q.ApplyText("TX:42 0 60000" & vbCrLf & "TX:0 1 61200" & vbCrLf) = "",
              "A chunk of TX: edges is not parsed")

        ' A chunk with several lines.
        lineLog = q.ApplyText("TX:42 0 60000" & vbCrLf &
                              "<KEYER WPM=28 PADDLE=3 ORIENT=L>" & vbCrLf &
                              "<SIDETONE freq=700Hz>" & vbCrLf)
        ' ApplyText splits the chunk into lines, applies each one, and joins the non-empty logs
        ' with ", " in line order. The TX: line adds nothing.
        check(lineLog = "speed 28 WPM, sidetone 700 Hz",
              $"A mixed chunk: both values, in order (log ""{lineLog}"")")

        ' Broken lines are ignored.
        check(q.ApplyLine("garbage") = "" AndAlso q.ApplyLine("<>") = "" AndAlso
              q.ApplyLine("<SIDETONE freq=abcHz>") = "" AndAlso q.ApplyLine(Nothing) = "",
              "Broken lines change nothing")

        ' Reset clears every value and the range.
        q.Reset()
        ' Reset empties every row and returns the sidetone range to the 550-750 used before any
        ' BOARD line.
        check(settings.All(Function(w As ClassBoxQuickSettings.Setting) q.FormatValue(w) = "—") AndAlso
              RangeIs(q, 550, 750),
              "Reset: every row — again, sidetone range back to 550-750 Hz")
    End Sub

    ''' <summary>True when the card's sidetone range carries these limits.</summary>
    Private Function RangeIs(q As ClassBoxQuickSettings, lo As Integer, hi As Integer) As Boolean
        ' GetRange returns a named (Min, Max) tuple for the setting; only the sidetone frequency
        ' range is compared here.
        Dim r As (Min As Integer, Max As Integer) = q.GetRange(ClassBoxQuickSettings.Setting.SidetoneHz)
        Return r.Min = lo AndAlso r.Max = hi
    End Function

    ' ------------------------------------------------------------------
    ' The card in the form: held Box port, relay session, layout
    ' ------------------------------------------------------------------
    Private Sub CheckForm(check As Action(Of Boolean, String), output As StringBuilder)
        ' The forms are built under a design-time license context.
        Dim savedLicenseContext As ComponentModel.LicenseContext =
            ComponentModel.LicenseManager.CurrentContext
        ' Card images go into a fixed folder under the temp path. CreateDirectory does nothing
        ' when the folder already exists.
        Dim workDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "BrateNia-BoxQuickSettings")
        IO.Directory.CreateDirectory(workDir)
        Try
            ' The license context is changed for as long as the form is built and used; the
            ' Finally block restores the saved one even if a check throws.
            ComponentModel.LicenseManager.CurrentContext =
                New ComponentModel.Design.DesigntimeLicenseContext()
            Threading.SynchronizationContext.SetSynchronizationContext(Nothing)

            ' Using disposes the form and its controls once the checks end, whether they pass or
            ' fail.
            Using remoteForm As New FormRemoteConnect

                ' The form is shown off screen.
                remoteForm.StartPosition = FormStartPosition.Manual
                ' Placed far off screen so that Show can create and lay out the controls without
                ' the window appearing; without Show, no control would report Visible as True.
                remoteForm.Location = New Point(-20000, -20000)
                remoteForm.ShowInTaskbar = False
                remoteForm.Show()
                ' A control on a tab page that is not selected reports Visible False, so every
                ' visibility check below needs this card's page selected first.
                BringToFrontThroughTabs(remoteForm.cardOpCwPtt)
                Application.DoEvents()
                ' All private members below are looked up by their exact names. GetField and
                ' GetMethod return Nothing for a wrong name, which then throws, and RunTests
                ' reports that as "Form checks threw".
                Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
                Dim formType As Type = GetType(FormRemoteConnect)

                Dim setField = Sub(name As String, value As Object) formType.GetField(name, flags).SetValue(remoteForm, value)
                ' Calls the form's private RefreshBoxQuickSettings with the reason text and 0, the
                ' way the form itself refreshes the rows.
                Dim refresh = Sub(reason As String)
                                  formType.GetMethod("RefreshBoxQuickSettings", flags).Invoke(remoteForm, New Object() {reason, 0})
                              End Sub

                ' Points the real RENREDEX service's outbound bytes at the form.
                Dim service As ClassRemoteRENREDEXService = CType(formType.GetField("_renredexService", flags).GetValue(remoteForm), ClassRemoteRENREDEXService)
                Dim svcEvent As EventInfo = GetType(ClassRemoteRENREDEXService).GetEvent("BytesOutbound")
                ' CreateDelegate binds the form's private handler to the event, so bytes the
                ' service sends out go through the form's own handler.
                svcEvent.AddEventHandler(service, [Delegate].CreateDelegate(svcEvent.EventHandlerType, remoteForm, formType.GetMethod("RENREDEXService_BytesOutbound", flags)))

                ' The five quick setting rows of the CW / PTT card: caption,
                ' -, value, +.
                Dim boxRows As (cap As Label, dn As ClassRemoteControlV2RigButton, val As Label, up As ClassRemoteControlV2RigButton)() = {
                    (remoteForm.lblBoxToneCaption, remoteForm.btnBoxToneDown, remoteForm.lblBoxToneValue, remoteForm.btnBoxToneUp),
                    (remoteForm.lblBoxToneVolCaption, remoteForm.btnBoxToneVolDown, remoteForm.lblBoxToneVolValue, remoteForm.btnBoxToneVolUp),
                    (remoteForm.lblBoxPhonesCaption, remoteForm.btnBoxPhonesDown, remoteForm.lblBoxPhonesValue, remoteForm.btnBoxPhonesUp),
                    (remoteForm.lblBoxSpeakerCaption, remoteForm.btnBoxSpeakerDown, remoteForm.lblBoxSpeakerValue, remoteForm.btnBoxSpeakerUp),
                    (remoteForm.lblBoxWpmCaption, remoteForm.btnBoxWpmDown, remoteForm.lblBoxWpmValue, remoteForm.btnBoxWpmUp)}
                ' All twenty row controls in one list, used for the all-shown and all-hidden
                ' checks.
                Dim rowControls As List(Of Control) =
                    boxRows.SelectMany(Function(r) New Control() {r.cap, r.dn, r.val, r.up}).ToList
                ' Joins the value labels in row order (tone, tone volume, headphones, speaker,
                ' speed) with " | ", the shape of every expected string such as "620 Hz | 30 % |
                ' 100 % | 80 % | 30 WPM".
                Dim rowValues = Function() String.Join(" | ", boxRows.Select(Function(r) r.val.Text))
                ' Clicks a control by calling its OnClick, as a mouse press does.
                Dim clickButton = Sub(button As Control)
                                      ' OnClick is protected, so it is found on Control with the
                                      ' NonPublic flag; Invoke still calls any override in the
                                      ' button class.
                                      GetType(Control).GetMethod("OnClick", flags).Invoke(button, New Object() {EventArgs.Empty})
                                  End Sub

                ' Without a Box the card is as before.
                check(remoteForm.cardOpCwPtt.Size = New Size(350, 168),
                      $"The CW / PTT card keeps its size 350 x 168 ({remoteForm.cardOpCwPtt.Size})")
                ' Nothing has fed the card yet at this point, so the rows must stay hidden.
                check(rowControls.All(Function(c As Control) Not c.Visible),
                      "No Box: the five rows are hidden (the card looks as before)")
                check(String.Join(",", boxRows.Select(Function(r) r.cap.Text)) =
                      "Sidetone,Sidetone vol,Headphones,Speaker,Speed",
                      "Rows in order: Sidetone, Sidetone vol, Headphones, Speaker, Speed")

                ' The uniform button width of Load leaves the rows' -/+ alone.
                formType.GetMethod("ApplyUniformButtonWidths", flags).Invoke(remoteForm, Nothing)
                ' Only the -/+ buttons of the rows; the check also needs another button to be
                ' wider than 22, which proves the uniform width was applied elsewhere.
                Dim boxButtons As List(Of Control) = boxRows.SelectMany(Function(r) New Control() {r.dn, r.up}).ToList
                check(boxButtons.All(Function(b As Control) b.Size = New Size(22, 21)) AndAlso
                      remoteForm.btnOpenAuxDevices.Width > 22,
                      $"Load's uniform button width leaves the rows' -/+ at their Designer 22 x 21 ({String.Join(",", boxButtons.Select(Function(b As Control) b.Width).Distinct())}; other buttons {remoteForm.btnOpenAuxDevices.Width})")

                ' Pumps the message loop until the condition holds, at most
                ' nine seconds.
                Dim waitUntil = Function(condition As Func(Of Boolean)) As Boolean
                                    ' The deadline is 9000 ms ahead on the 64-bit tick count,
                                    ' which does not wrap.
                                    Dim deadline As Long = TickCount64 + 9000
                                    While TickCount64 < deadline
                                        ' Pumping messages lets the form process queued work while
                                        ' the test thread waits on the same thread.
                                        Application.DoEvents()
                                        If condition.Invoke() Then Return True
                                        Threading.Thread.Sleep(5)
                                    End While
                                    ' One last look after the deadline, so a condition that
                                    ' becomes true at the very end still counts.
                                    Return condition.Invoke()
                                End Function

                ' Remote Station open, no session: the rows read the Box over
                ' the held port.
                Dim feed As New FakeBox
                ' wakeUps counts calls of the wake override; boxPowered decides whether a wake
                ' actually wakes the FakeBox, and portListed is what the port-present override
                ' reports.
                Dim wakeUps As Integer = 0
                Dim boxPowered As Boolean = True
                Dim portListed As Boolean = True
                ' These overrides make the form treat the FakeBox as the directly attached Box on
                ' the held port.
                remoteForm.BoxDirectHardwareOverride = Function() True
                remoteForm.BoxIdleDeviceOverride = feed
                remoteForm.BoxIdleWakeOverride = Function() As Boolean
                                                     ' Interlocked keeps the count correct if the form
                                                     ' calls the wake from another thread.
                                                     Threading.Interlocked.Increment(wakeUps)
                                                     ' An unpowered Box stays asleep after a wake, which
                                                     ' is how the "never answers" case below is
                                                     ' simulated.
                                                     If boxPowered Then feed.Asleep = False
                                                     Return True
                                                 End Function
                remoteForm.BoxIdlePortPresentOverride = Function() portListed

                ' The same ClassBoxIdleLink object is read once and used for IsOpen checks through
                ' every later close and reopen.
                Dim idleLink As ClassBoxIdleLink = CType(formType.
                    GetProperty("_boxIdleLink", flags).GetValue(remoteForm), ClassBoxIdleLink)
                ' Invokes the form's private EndBoxIdleAccess, which closes the held port; each
                ' reopen scenario starts from it.
                Dim endIdleAccess = Sub(reason As String)
                                        formType.GetMethod("EndBoxIdleAccess", flags).
                                            Invoke(remoteForm, New Object() {reason})
                                    End Sub
                ' With _isRENREDEXStarted False there is no CW&PTT session, so the rows have to
                ' use the held port.
                setField("_isRENREDEXStarted", False)
                ' The expected values are the FakeBox defaults, and waitUntil allows the read to
                ' finish after refresh returns.
                refresh("Remote Station opened")
                check(waitUntil(Function() rowControls.All(Function(c As Control) c.Visible) AndAlso rowValues() = "620 Hz | 30 % | 100 % | 80 % | 30 WPM"),
                      $"Remote Station opened, no session: the rows read the Box over the held port and show its values ({rowValues()}; sent {feed.Sent()})")
                ' A FakeBox that is awake answers the first open, so the three queries go out in
                ' order and no wake is needed.
                check(idleLink.IsOpen AndAlso feed.Sent() = "BOARD:SHOW,SIDETONE:SHOW,KEYER:SHOW" AndAlso wakeUps = 0,
                      $"... the port stays open after the read, no wake needed (sent {feed.Sent()}, wakes {wakeUps})")

                ' A click goes to the held port at once.
                feed.Commands.Clear()
                ' FakeBox answers inside Write, so the Box's echo is already on the card when the
                ' click returns; no wait is needed here.
                clickButton(remoteForm.btnBoxSpeakerUp)
                ' 80 + 5 = 85, sent on the held port, with 85 % shown from the echo.
                check(feed.Sent() = "AUDIO:SPK:85" AndAlso remoteForm.lblBoxSpeakerValue.Text = "85 %",
                      $"Speaker + before a session: AUDIO:SPK:85 on the held port, the Box's answer on the card at once ({feed.Sent()}, {remoteForm.lblBoxSpeakerValue.Text})")

                feed.Commands.Clear()
                clickButton(remoteForm.btnBoxToneUp)
                clickButton(remoteForm.btnBoxToneUp)
                clickButton(remoteForm.btnBoxToneUp)
                ' Each click is answered before the next one, so each counts from the answered
                ' value: 620, then 630, 640 and 650.
                check(feed.Sent() = "SIDETONE:FREQ:630,SIDETONE:FREQ:640,SIDETONE:FREQ:650" AndAlso
                      remoteForm.lblBoxToneValue.Text = "650 Hz",
                      $"Three clicks on Sidetone +: 630, 640, 650, card at 650 Hz ({feed.Sent()})")

                ' The Box's own pushbuttons: the card follows their value line.
                feed.Emit("<KEYER WPM=33 PADDLE=3 ORIENT=L>")
                ' Emit does not change the FakeBox's Wpm field, which stays 30; that is why the
                ' reopen below reads 30 WPM again.
                check(remoteForm.lblBoxWpmValue.Text = "33 WPM",
                      $"The Box's own speed buttons before a session: the card follows (33 WPM) - the per-click exchange missed this ({remoteForm.lblBoxWpmValue.Text})")

                ' The Host Box stats query goes to the held port as well.
                feed.Commands.Clear()
                ' Invokes the private RunHostBoxQuery with one TX:SHOW command; FakeBox answers
                ' with a line containing JB=300ms, which the stats box must show.
                formType.GetMethod("RunHostBoxQuery", flags).
                    Invoke(remoteForm, New Object() {New String() {"TX:SHOW"}, False})
                check(waitUntil(Function() remoteForm.txtBoxStats.Text.Contains("JB=300ms")) AndAlso
                      feed.Sent() = "TX:SHOW",
                      $"Host Box stats with the port held: TX:SHOW on the held port, the answer in the stats box ({feed.Sent()})")

                ' A Box in WinKey mode does not answer the first open; after
                ' one wake the second open reads the values.
                endIdleAccess("test: reopen")
                ' The new Commands list is not needed for the next check; it is cleared so the
                ' later sent-command checks start empty.
                feed.Commands.Clear()
                ' Asleep means the command is recorded but not answered, until the wake override
                ' clears it.
                feed.Asleep = True
                refresh("reopen, Box in WinKey mode")
                ' The reopened read gets FakeBox's stored state: 650 Hz and 85 % from the clicks
                ' above, and 30 WPM because the emitted 33 never changed the field.
                check(waitUntil(Function() idleLink.IsOpen AndAlso rowControls.All(Function(c As Control) c.Visible) AndAlso
                                           rowValues() = "650 Hz | 30 % | 100 % | 85 % | 30 WPM") AndAlso wakeUps = 1,
                      $"Box in WinKey mode: no answer to the first open, one wake, the second open reads the values (wakes {wakeUps}, {rowValues()})")

                ' A Box that never answers: one wake, then the port is
                ' released and the watchdog does not keep trying.
                endIdleAccess("test: never answers")
                ' With boxPowered False, the wake is counted but the FakeBox stays asleep, so no
                ' open ever gets an answer.
                boxPowered = False
                feed.Asleep = True
                wakeUps = 0
                refresh("reopen, Box silent")
                check(waitUntil(Function() Not idleLink.IsOpen AndAlso rowControls.All(Function(c As Control) Not c.Visible) AndAlso wakeUps = 1),
                      $"Box that never answers: one wake, then the port is released and the rows hidden (wakes {wakeUps}, open {idleLink.IsOpen})")
                ' Two watchdog ticks and a short sleep give the form the chance to retry; the wake
                ' count must stay at 1.
                remoteForm.BoxIdleWatchdogTick()
                remoteForm.BoxIdleWatchdogTick()
                Threading.Thread.Sleep(50)
                check(Not idleLink.IsOpen AndAlso wakeUps = 1,
                      "... and the watchdog does not keep trying (that would fight the program on the port)")
                ' Restores a Box that answers for the steps that follow.
                boxPowered = True
                feed.Asleep = False

                ' Unplugged: the watchdog sees no port in the listing.
                refresh("reopen")
                ' Only prepares an open port with visible rows; the result is not checked.
                waitUntil(Function() idleLink.IsOpen AndAlso rowControls.All(Function(c As Control) c.Visible))
                ' The watchdog sees the port missing from the listing on its next tick.
                portListed = False
                remoteForm.BoxIdleWatchdogTick()
                check(waitUntil(Function() Not idleLink.IsOpen AndAlso rowControls.All(Function(c As Control) Not c.Visible)),
                      "Box unplugged (port no longer listed): port closed, rows hidden")
                ' Listed again, but the port stays closed until the ticks below.
                portListed = True

                ' Plugged in again: the port is reopened on the second tick
                ' that lists it.
                feed.Commands.Clear()
                remoteForm.BoxIdleWatchdogTick()
                ' One tick that lists the port is not enough; the first tick alone must leave the
                ' port closed.
                check(Not idleLink.IsOpen,
                      "Port listed again on one tick: still waiting (the Box is booting)")
                remoteForm.BoxIdleWatchdogTick()
                ' The reopened port repeats the full query sequence, BOARD:SHOW first.
                check(waitUntil(Function() idleLink.IsOpen AndAlso rowControls.All(Function(c As Control) c.Visible) AndAlso feed.Sent() = "BOARD:SHOW,SIDETONE:SHOW,KEYER:SHOW"),
                      $"Listed on the second tick: port reopened, values read again ({feed.Sent()})")

                ' A failed write closes the port; the watchdog brings it back.
                feed.FailWrites = True
                ' With FailWrites set, Write throws IOException before any command is recorded, so
                ' the click's write fails.
                clickButton(remoteForm.btnBoxSpeakerDown)
                check(waitUntil(Function() Not idleLink.IsOpen AndAlso rowControls.All(Function(c As Control) Not c.Visible)),
                      "A failed write: port closed, rows hidden")
                feed.FailWrites = False
                ' Two ticks, matching the two listed ticks that the plugged-in case needs before a
                ' reopen.
                remoteForm.BoxIdleWatchdogTick()
                remoteForm.BoxIdleWatchdogTick()
                check(waitUntil(Function() idleLink.IsOpen AndAlso rowControls.All(Function(c As Control) c.Visible)),
                      "... reopened by the watchdog once the port is listed")

                ' A click the Box does not answer gets one wake.
                feed.Asleep = True
                ' The unanswered click must cause exactly one wake; the wake override also wakes
                ' the FakeBox, so the values come back.
                wakeUps = 0
                clickButton(remoteForm.btnBoxWpmDown)
                check(waitUntil(Function() wakeUps = 1 AndAlso idleLink.IsOpen AndAlso rowControls.All(Function(c As Control) c.Visible)),
                      $"A click the Box does not answer within 2.5 s: port reopened with one wake, values back (wakes {wakeUps})")

                ' CW&PTT starting: the held port is handed over to the relay.
                endIdleAccess("test: CW&PTT starting")
                ' Hand-over needs both the held port closed and the form's idle flag cleared;
                ' otherwise the relay and the held port would share the Box's port.
                check(Not idleLink.IsOpen AndAlso
                      Not CBool(formType.GetField("_boxQuickSettingsIdle", flags).GetValue(remoteForm)),
                      "CW&PTT starting: the held port is closed before the relay opens it")
                feed.Commands.Clear()
                ' A step after the hand-over must send nothing, and the watchdog must not reopen
                ' the port.
                remoteForm.StepBoxQuickSetting(ClassBoxQuickSettings.Setting.Wpm, 1)
                remoteForm.BoxIdleWatchdogTick()
                Threading.Thread.Sleep(50)
                check(feed.Sent() = "" AndAlso Not idleLink.IsOpen,
                      "After the hand-over nothing is sent and the watchdog leaves the port alone")

                ' Through the relay, with a FakeBox as the relay's device.
                remoteForm.BoxDirectHardwareOverride = Function() False
                remoteForm.BoxIdleDeviceOverride = Nothing

                ' A fresh FakeBox with default state (620 Hz, 30 %, 100 %, 80 %, 30 WPM), which
                ' the relay uses as its device.
                Dim relayFeed As New FakeBox
                check(service.StartClientVirtual(relayFeed, "a test Box"),
                      "Relay started on the test Box")
                ' These private flags describe a running session with a Box attached, which is the
                ' case where the rows use the relay.
                setField("_isRENREDEXStarted", True)
                setField("_isRenredexStartedDeviceless", False)
                setField("_isRenredexStartedOnSerialKeying", False)
                setField("_isRENREDEXError", False)
                refresh("test start")
                Application.DoEvents()

                ' The relay FakeBox answers synchronously, so one DoEvents after refresh is enough
                ' for the queries and answers.
                check(String.Join(",", relayFeed.Commands) = "BOARD:SHOW,SIDETONE:SHOW,KEYER:SHOW",
                      $"Box rows shown: the card asks BOARD:SHOW, SIDETONE:SHOW, KEYER:SHOW ({String.Join(",", relayFeed.Commands)})")
                check(rowControls.All(Function(c As Control) c.Visible),
                      "Box connected: all five rows are shown")
                check(rowValues() = "620 Hz | 30 % | 100 % | 80 % | 30 WPM",
                      $"The Box's values are on the card ({rowValues()})")
                ' Headphones at 100 % is the only value at a limit, so only its + may be greyed;
                ' the other rows have both buttons enabled.
                check(Not remoteForm.btnBoxPhonesUp.Enabled AndAlso remoteForm.btnBoxPhonesDown.Enabled AndAlso
                      boxRows.Where(Function(r) Not r.cap Is remoteForm.lblBoxPhonesCaption).
                        All(Function(r) r.dn.Enabled AndAlso r.up.Enabled),
                      "Headphones at 100 %: only its + is greyed")
                ' Saves the card for visual inspection; the image does not affect any result.
                SaveCard(remoteForm.cardOpCwPtt, IO.Path.Combine(workDir, "cw-ptt-card-box-client.png"))

                ' Three quick clicks while the Box holds its answers.
                relayFeed.Commands.Clear()
                ' With Hold set, commands are still recorded in Commands, but the answers wait in
                ' _held until Release.
                relayFeed.Hold = True
                clickButton(remoteForm.btnBoxToneUp)
                clickButton(remoteForm.btnBoxToneUp)
                clickButton(remoteForm.btnBoxToneUp)
                check(String.Join(",", relayFeed.Commands) = "SIDETONE:FREQ:630,SIDETONE:FREQ:640,SIDETONE:FREQ:650",
                      $"Three quick clicks on Sidetone +: 630, 640, 650 sent ({String.Join(",", relayFeed.Commands)})")
                ' No answer has arrived, so the label still shows the Box's 620, while each click
                ' counted from the previous pending value.
                check(remoteForm.lblBoxToneValue.Text = "620 Hz",
                      $"Before the Box answers the card still shows 620 Hz (no value of its own) ({remoteForm.lblBoxToneValue.Text})")
                ' Release sends all held answers as one chunk; the card takes the last, 650.
                relayFeed.Release()
                Application.DoEvents()
                check(remoteForm.lblBoxToneValue.Text = "650 Hz",
                      $"Box answered: 650 Hz ({remoteForm.lblBoxToneValue.Text})")

                ' One click on each of the other rows.
                relayFeed.Commands.Clear()
                clickButton(remoteForm.btnBoxToneVolDown)
                clickButton(remoteForm.btnBoxPhonesDown)
                clickButton(remoteForm.btnBoxSpeakerUp)
                clickButton(remoteForm.btnBoxWpmUp)
                Application.DoEvents()
                ' The expected commands follow the steps: gain 30 − 5 = 25, headphones 100 − 5 =
                ' 95, speaker 80 + 5 = 85, speed 30 + 1 = 31.
                check(String.Join(",", relayFeed.Commands) = "SIDETONE:GAIN:25,AUDIO:HP:95,AUDIO:SPK:85,KEYER:WPM:31",
                      $"Sidetone vol -, Headphones -, Speaker +, Speed +: one command each ({String.Join(",", relayFeed.Commands)})")
                check(rowValues() = "650 Hz | 25 % | 95 % | 85 % | 31 WPM",
                      $"Each answer is on the card ({rowValues()})")

                ' With headphones at 95, the + button leaves the 100 limit and is enabled again.
                check(remoteForm.btnBoxPhonesUp.Enabled,
                      "Headphones below 100 %: + enabled again")
                relayFeed.Emit("<KEYER WPM=33 PADDLE=3 ORIENT=L>")
                Application.DoEvents()
                ' An unsolicited WPM= line from the relay reaches the card as well.
                check(remoteForm.lblBoxWpmValue.Text = "33 WPM",
                      $"The Box's speed buttons (<KEYER WPM=33 ...>) show on the card ({remoteForm.lblBoxWpmValue.Text})")

                ' At a range limit the step is greyed and sends nothing.
                relayFeed.Emit("<AUDIO hp_vol=100>")
                ' hp_vol=100 puts headphones back at the limit for the next check.
                Application.DoEvents()
                relayFeed.Commands.Clear()
                remoteForm.StepBoxQuickSetting(ClassBoxQuickSettings.Setting.Headphones, 1)
                ' StepBoxQuickSetting at the limit sends nothing, so the relay sees no command.
                check(relayFeed.Commands.Count = 0 AndAlso Not remoteForm.btnBoxPhonesUp.Enabled,
                      "Headphones 100 %: + is greyed and sends nothing")

                ' 1500 Hz on a board without tone= is out of range.
                relayFeed.Emit("<SIDETONE freq=1500Hz gain=200%>")
                ' The BOARD line without tone= narrows the range to 550-750 after 1500 Hz has been
                ' shown, so neither sidetone direction may step; a gain of 200 % greys only its +.
                relayFeed.Emit("<BOARD id=A1S name=""ESP32-A1S"" features=BLE,A2DP outputs=SELECTABLE mixmode=SELECTABLE>")
                Application.DoEvents()
                check(Not remoteForm.btnBoxToneUp.Enabled AndAlso Not remoteForm.btnBoxToneDown.Enabled AndAlso
                      Not remoteForm.btnBoxToneVolUp.Enabled,
                      "1500 Hz on a 550-750 Hz Box: both Sidetone buttons greyed; sidetone volume 200 %: + greyed")
                relayFeed.Emit("<KEYER wpm 100>")
                relayFeed.Emit("<AUDIO spk_vol=100 hp_vol=100>")
                Application.DoEvents()
                ' These lines set the widest texts the rows can show, for the layout checks that
                ' follow.
                check(rowValues() = "1500 Hz | 200 % | 100 % | 100 % | 100 WPM",
                      $"Widest values on the card ({rowValues()})")

                ' Every CW / PTT status text, in the client (with the
                ' checkboxes) and in the host, at the widest values: nothing
                ' overlaps the rows or leaves the card.
                Dim trafficTexts As String() = {"● Disconnected", "● Not available", "● Ready", "● Waiting for other side", "● CW Active", "● Running"}
                ' Indexed with the same ti as trafficTexts, so both arrays need the same length
                ' and matching order.
                Dim pttTexts As String() = {"● Disconnected", "● Not available", "● Ready", "● Waiting for other side", "● PTT ON", "● PTT OFF"}
                Dim problems As New List(Of String)
                Dim rowGap As Integer
                Dim lostProblems As List(Of String)
                ' The client shows the two local-output checkboxes and the host hides them; both
                ' layouts must fit with the rows visible.
                For Each side As String In {"client", "host"}
                    remoteForm.cbLocalPttOut.Visible = side = "client"
                    remoteForm.cbLocalKeyOut.Visible = side = "client"
                    For ti As Integer = 0 To trafficTexts.Length - 1
                        ' Both traffic lights get each status text in turn; DoEvents lets AutoSize
                        ' labels resize before CardProblems measures them.
                        remoteForm.lblCwTrafficLight.Text = trafficTexts(ti)
                        remoteForm.lblPttTrafficLight.Text = pttTexts(ti)
                        Application.DoEvents()
                        Dim prefix As String = $"[{side}, {trafficTexts(ti)}] "
                        ' Only problems that involve the Box rows or a traffic light leaving the
                        ' card count; each one is prefixed with the side and the status text.
                        problems.AddRange(CardProblems(remoteForm.cardOpCwPtt).
                            Where(AddressOf TouchesNewRowsOrLights).
                            Select(Function(p As String) prefix & p))
                    Next
                    remoteForm.lblCwTrafficLight.Text = "● Waiting for other side"
                    remoteForm.lblPttTrafficLight.Text = "● Waiting for other side"
                    Application.DoEvents()
                    ' The longest status text is set back before the image is saved, so each image
                    ' shows the worst case for its side.
                    SaveCard(remoteForm.cardOpCwPtt, IO.Path.Combine(workDir, $"cw-ptt-card-widest-{side}.png"))
                Next
                ' At most six problems are quoted in the failure line, to keep it short.
                check(problems.Count = 0, "Client and host, every CW / PTT status text, widest values: everything fits, nothing overlaps or leaves the card" &
                      If(problems.Count > 0, ": " & String.Join(" | ", problems.Take(6)), ""))
                ' rowGap is the space between the end of the CW status text (its preferred width)
                ' and the row captions. It is reported as INFO only and does not fail any check.
                rowGap = remoteForm.lblBoxToneCaption.Left - (remoteForm.lblCwTrafficLight.Left + remoteForm.lblCwTrafficLight.PreferredSize.Width)
                output.AppendLine($"INFO gap between ""● Waiting for other side"" and the row captions: {rowGap} px; rows end at x {remoteForm.btnBoxWpmUp.Right}, y {remoteForm.btnBoxWpmUp.Bottom}; checkboxes start at y {remoteForm.cbLocalPttOut.Top}")
                ' Puts back the client layout and a running status before the "Box lost" scenario.
                remoteForm.cbLocalPttOut.Visible = True
                remoteForm.cbLocalKeyOut.Visible = True
                remoteForm.lblCwTrafficLight.Text = "● Running"
                remoteForm.lblPttTrafficLight.Text = "● PTT OFF"

                ' Box lost during the session: the rows are hidden and the
                ' long status text fits on the card.
                setField("_isRENREDEXError", True)
                ' With the error flag set, refresh has to hide the rows.
                refresh("Box lost")
                ' The longer "Hardware not connected" text is then checked against the card edges
                ' with the rows hidden.
                remoteForm.lblCwTrafficLight.Text = "● Hardware not connected"
                remoteForm.lblPttTrafficLight.Text = "● Hardware not connected"
                Application.DoEvents()
                check(rowControls.All(Function(c As Control) Not c.Visible),
                      "Box lost (Hardware not connected): rows hidden")
                lostProblems = CardProblems(remoteForm.cardOpCwPtt).
                    Where(AddressOf TouchesNewRowsOrLights).ToList
                check(lostProblems.Count = 0,
                      "... and the long ""Hardware not connected"" text stays on the card, no Box row in its way" &
                      If(lostProblems.Count > 0, ": " & String.Join(" | ", lostProblems), ""))
                SaveCard(remoteForm.cardOpCwPtt, IO.Path.Combine(workDir, "cw-ptt-card-box-lost.png"))

                ' A line that arrives while the rows are hidden is not taken;
                ' once the Box is found again it is asked again.
                relayFeed.Emit("<KEYER wpm 44>")
                ' The "wpm 44" line above arrives while the rows are hidden and must be ignored,
                ' so the values come from a new query.
                setField("_isRENREDEXError", False)
                relayFeed.Commands.Clear()
                refresh("Box found again")
                Application.DoEvents()
                ' The new answers reflect the relay FakeBox's stored fields: 650, 25, 95, 85 and
                ' 31. The emitted 1500 Hz, 100 % and 100 WPM never changed them, and the range
                ' 300-1500 comes from its default BoardLine.
                check(String.Join(",", relayFeed.Commands) = "BOARD:SHOW,SIDETONE:SHOW,KEYER:SHOW" AndAlso
                      rowControls.All(Function(c As Control) c.Visible) AndAlso
                      rowValues() = "650 Hz | 25 % | 95 % | 85 % | 31 WPM" AndAlso
                      RangeIs(CType(formType.GetField("_boxQuickSettings", flags).GetValue(remoteForm), ClassBoxQuickSettings), 300, 1500),
                      $"Box found again: asked again, rows back with the Box's values, range from its BOARD line; a line while hidden was not taken ({rowValues()})")

                ' Serial keying on the radio's COM port: no Box rows.
                setField("_isRenredexStartedOnSerialKeying", True)
                ' Keying through the radio's COM port involves no Box, so the rows must hide even
                ' though the service is running.
                refresh("serial keying")
                check(rowControls.All(Function(c As Control) Not c.Visible),
                      "Keying on the radio's COM port (no Box): rows hidden")
                setField("_isRenredexStartedOnSerialKeying", False)

                ' Deviceless: no Box rows.
                setField("_isRenredexStartedDeviceless", True)
                ' A service running without any device also hides the rows.
                refresh("deviceless")
                check(rowControls.All(Function(c As Control) Not c.Visible),
                      "Service without a Box (deviceless): rows hidden")
                setField("_isRenredexStartedDeviceless", False)

                ' With both flags cleared again, the same session shows the rows.
                refresh("back")
                check(rowControls.All(Function(c As Control) c.Visible),
                      "Box again: rows shown")

                ' CW&PTT stopped: the rows disappear and the values are
                ' forgotten.
                setField("_isRENREDEXStarted", False)
                ' Stopping the session must also forget the values, so the speed label shows "—"
                ' afterwards.
                refresh("CW&PTT stopped")
                relayFeed.Commands.Clear()
                ' The step after stopping must produce no command on the relay FakeBox.
                remoteForm.StepBoxQuickSetting(ClassBoxQuickSettings.Setting.Wpm, 1)
                check(rowControls.All(Function(c As Control) Not c.Visible) AndAlso
                      relayFeed.Commands.Count = 0 AndAlso
                      remoteForm.lblBoxWpmValue.Text = "—",
                      "CW&PTT stopped: rows hidden, values forgotten, a step sends nothing")

                ' Stops the relay service before the form is disposed at the end of the Using
                ' block.
                service.Stop()
                remoteForm.Hide()
            End Using
        Finally
            ' Runs whether the checks finished or threw, so later form construction uses the saved
            ' license context.
            ComponentModel.LicenseManager.CurrentContext = savedLicenseContext
        End Try
    End Sub

    ''' <summary>
    ''' The card problems that concern the Box rows, or a status light
    ''' that leaves the card.
    ''' </summary>
    Private Function TouchesNewRowsOrLights(problem As String) As Boolean
        ' CardProblems messages begin with the control's name, so the lblBox and btnBox name
        ' prefixes select the row controls. An overlap message names both controls, so it matches
        ' if either one is a row control. A traffic light counts only when it leaves the card.
        Return problem.Contains("lblBox") OrElse problem.Contains("btnBox") OrElse
               (problem.Contains("TrafficLight") AndAlso problem.Contains("leaves the card"))
    End Function

    ''' <summary>
    ''' Selects every TabPage that holds the control, from the control up
    ''' to the form, adding a page to its TabControl where it is missing.
    ''' </summary>
    Private Sub BringToFrontThroughTabs(target As Control)
        ' Walks from the target up through its parents; every tab page on the way is selected, so
        ' nested tab controls all show the path to the target.
        Dim c As Control = target
        While c IsNot Nothing
            Dim page As TabPage = TryCast(c, TabPage)
            If page IsNot Nothing Then
                Dim tabs As TabControl = TryCast(page.Parent, TabControl)
                If tabs IsNot Nothing Then
                    ' A page missing from its TabControl's TabPages is added back first; otherwise
                    ' it could not be selected.
                    If Not tabs.TabPages.Contains(page) Then tabs.TabPages.Add(page)
                    tabs.SelectedTab = page
                End If
            End If
            c = c.Parent
        End While
    End Sub

    ''' <summary>
    ''' The bounds a control shows on the card: an AutoSize Label by the
    ''' preferred width of its text, any other control by its Bounds.
    ''' </summary>
    Private Function SeenBounds(c As Control) As Rectangle
        ' For an AutoSize Label the width is the one its text needs, so a long status text counts
        ' at its full length in the overlap and edge checks.
        If TypeOf c Is Label AndAlso c.AutoSize Then
            Return New Rectangle(c.Left, c.Top, c.PreferredSize.Width, c.Height)
        End If
        Return c.Bounds
    End Function

    ''' <summary>
    ''' The layout problems of a card: a visible control that leaves the
    ''' card, a fixed-size Label or a checkbox that clips its text, and two
    ''' visible controls that overlap.
    ''' </summary>
    Private Function CardProblems(card As Control) As List(Of String)
        ' Only the card's direct children are checked; controls inside a child container are not
        ' examined.
        Dim problems As New List(Of String)
        Dim details As List(Of Control) = card.Controls.Cast(Of Control)().
            Where(Function(c) c.Visible).ToList
        For Each detail As Control In details
            Dim b As Rectangle = SeenBounds(detail)
            ' The card's ClientSize is the limit; a control outside it on any side is reported.
            If b.Right > card.ClientSize.Width OrElse
                    b.Bottom > card.ClientSize.Height OrElse
                    b.Left < 0 OrElse b.Top < 0 Then
                problems.Add($"{detail.Name} leaves the card ({b} in {card.ClientSize})")
            End If

            ' A control without text has nothing to clip, so the checks below are skipped for it,
            ' but it still takes part in the overlap test.
            Dim t As String = If(detail.Text, "")
            If t.Length = 0 Then Continue For
            If TypeOf detail Is Label AndAlso Not detail.AutoSize Then
                ' A fixed-size Label clips when the measured text is wider or taller than the
                ' label.
                Dim s As Size = TextRenderer.MeasureText(t, detail.Font)
                If s.Width > detail.Width OrElse s.Height > detail.Height Then
                    problems.Add($"{detail.Name} clips ""{t}"" (needs {s}, has {detail.Size})")
                End If
            ElseIf TypeOf detail Is ClassRemoteControlV2CheckBox Then
                ' A checkbox needs room for its box besides the text.
                Dim s As Size = TextRenderer.MeasureText(t, detail.Font)
                ' 24 pixels are allowed for the check box itself, so a checkbox needs the text
                ' width plus 24.
                If detail.Width < s.Width + 24 Then
                    problems.Add($"{detail.Name} clips ""{t}"" (needs {s.Width + 24}, has {detail.Width})")
                End If
            End If
        Next

        ' Every pair of visible controls is compared once (j starts after i); n controls give
        ' n(n−1)/2 comparisons.
        For i As Integer = 0 To details.Count - 1
            For j As Integer = i + 1 To details.Count - 1
                If SeenBounds(details(i)).IntersectsWith(SeenBounds(details(j))) Then
                    problems.Add($"{details(i).Name} overlaps {details(j).Name}")
                End If
            Next
        Next
        Return problems
    End Function

    ''' <summary>Saves the card — background plus controls — to a PNG.</summary>
    Private Sub SaveCard(card As Control, path As String)
        ' The image is built in two layers: the card drawn onto its back colour, then each visible
        ' child drawn again at its own position.
        Using cardImage As New Bitmap(card.Width, card.Height)
            Using g As Graphics = Graphics.FromImage(cardImage)
                Using backdrop As New Bitmap(card.Width, card.Height)
                    Using bg As Graphics = Graphics.FromImage(backdrop)
                        bg.Clear(card.BackColor)
                    End Using
                    ' Draws the card itself into the backdrop, which was cleared to the card's
                    ' back colour first.
                    card.DrawToBitmap(backdrop, New Rectangle(0, 0, card.Width, card.Height))
                    g.DrawImage(backdrop, 0, 0)
                End Using
                For Each detail As Control In card.Controls
                    ' A Bitmap cannot have zero width or height, so hidden or empty controls are
                    ' skipped before one is created.
                    If Not detail.Visible OrElse detail.Width <= 0 OrElse detail.Height <= 0 Then Continue For
                    Using shot As New Bitmap(detail.Width, detail.Height)
                        detail.DrawToBitmap(shot, New Rectangle(0, 0, detail.Width, detail.Height))
                        g.DrawImage(shot, detail.Left, detail.Top)
                    End Using
                Next
            End Using
            ' Saved as PNG to the given path under the test folder.
            cardImage.Save(path, Imaging.ImageFormat.Png)
        End Using
    End Sub

    ''' <summary>
    ''' The Box stand-in. Write answers the commands as the Box does;
    ''' Emit sends any other line; with Hold the answers wait for Release.
    ''' </summary>
    Private NotInheritable Class FakeBox
        Implements IRenredexLocalInterface

        ''' <summary>
        ''' The form or the relay subscribes to this event; every answer goes out through it as
        ''' ASCII bytes ending in CRLF.
        ''' </summary>
        Public Event DataReceived As IRenredexLocalInterface.DataReceivedEventHandler Implements IRenredexLocalInterface.DataReceived

        ''' <summary>
        ''' Every command written, in order and trimmed; the test reads it through Sent or clears it
        ''' between steps.
        ''' </summary>
        Public ReadOnly Commands As New List(Of String)
        ''' <summary>
        ''' While True, Emit queues lines in _held instead of raising DataReceived; commands are
        ''' still recorded.
        ''' </summary>
        Public Hold As Boolean

        Private ReadOnly _held As New List(Of String)
        ''' <summary>
        ''' The BOARD:SHOW answer; its tone=300-1500 sets the card's sidetone range to 300-1500.
        ''' </summary>
        Public BoardLine As String = "<BOARD id=A1S name=""ESP32-A1S"" features=BLE,A2DP,SHAPES outputs=SELECTABLE mixmode=SELECTABLE tone=300-1500>"
        ''' <summary>
        ''' Tone, Gain, Phones, Speaker and Wpm are the stored Box state. The setters update them
        ''' and the SHOW answers report them, while Emit never changes them.
        ''' </summary>
        Public Tone As Integer = 620
        Public Gain As Integer = 30
        Public Phones As Integer = 100
        Public Speaker As Integer = 80
        Public Wpm As Integer = 30
        ''' <summary>
        ''' While asleep, commands are recorded but not answered.
        ''' </summary>
        Public Asleep As Boolean
        ''' <summary>
        ''' Makes Write throw as a disconnected device does, before anything is recorded.
        ''' </summary>
        Public FailWrites As Boolean

        Public Sub Write(data As Byte()) Implements IRenredexLocalInterface.Write
            If FailWrites Then Throw New IO.IOException("The device is not connected.")
            ' A write may carry several commands; it is split on LF and each piece trimmed, which
            ' also removes a CR before the LF.
            For Each line As String In Encoding.ASCII.GetString(data).Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim cmd As String = line.Trim
                If cmd.Length = 0 Then Continue For
                ' Commands is locked because Write may be called from a thread other than the one
                ' reading Sent.
                SyncLock Commands
                    Commands.Add(cmd)
                End SyncLock
                ' Answers go out synchronously from inside Write unless Hold is set.
                If Not Asleep Then Answer(cmd)
            Next
        End Sub

        Public Function Sent() As String
            SyncLock Commands
                Return String.Join(",", Commands)
            End SyncLock
        End Function

        Private Sub Answer(line As String)
            Dim arg As Integer
            ' hasArg is True only when the text after the last ':' is an integer, so "BOARD:SHOW"
            ' gives False while "AUDIO:HP:95" gives 95.
            Dim hasArg As Boolean = Integer.TryParse(line.Substring(line.LastIndexOf(":"c) + 1), arg)
            ' Select Case True takes the first case that matches; a command that matches no case
            ' gets no answer.
            Select Case True
                Case line = "BOARD:SHOW"
                    Emit(BoardLine)
                Case line = "SIDETONE:SHOW"
                    Emit($"<SIDETONE enabled=ON freq={Tone}Hz gain={Gain}% mix_hp=400% mix_spk=300% ramp=4ms host_mute=OFF shape=SINE>")
                Case line = "KEYER:SHOW"
                    Emit(Dump())
                Case line = "TX:SHOW"
                    Emit("<TX state=idle JB=300ms dep=- diluted=0ms slip=0ms>")
                Case (line.StartsWith("SIDETONE:FREQ:") AndAlso hasArg)
                    ' The FakeBox accepts 300..1500 Hz whatever its BoardLine says, and refuses in
                    ' the same shape the logic checks parse.
                    If arg >= 300 AndAlso arg <= 1500 Then
                        Tone = arg
                        Emit($"<SIDETONE freq={arg}Hz>")
                    Else
                        Emit("<SIDETONE freq invalid: range 300..1500>")
                    End If
                Case (line.StartsWith("SIDETONE:GAIN:") AndAlso hasArg)
                    ' Gain outside 5..200 gets the ERR line that ends a pending click.
                    If arg >= 5 AndAlso arg <= 200 Then
                        Gain = arg
                        Emit($"<SIDETONE gain={arg}%>")
                    Else
                        Emit("<ERR SIDETONE:GAIN range 5-200>")
                    End If
                Case (line.StartsWith("AUDIO:HP:") AndAlso hasArg)
                    ' Headphone and speaker values are stored and echoed with no range check.
                    Phones = arg
                    Emit($"<AUDIO hp_vol={arg}>")
                Case (line.StartsWith("AUDIO:SPK:") AndAlso hasArg)
                    Speaker = arg
                    Emit($"<AUDIO spk_vol={arg}>")
                Case (line.StartsWith("KEYER:WPM:") AndAlso hasArg)
                    ' A speed change answers with three lines: an acknowledgement without a value,
                    ' the full dump, and the short value line.
                    Wpm = arg
                    Emit("<KEYER wpm updated>")
                    Emit(Dump())
                    Emit($"<KEYER WPM={arg} PADDLE=3 ORIENT=L>")
            End Select
        End Sub

        Private Function Dump() As String
            ' Builds the KEYER:SHOW dump from the stored fields, so the dump reflects earlier
            ' setter commands.
            Return $"<KEYER SPK={Speaker} HP={Phones} PADDLE=3 ORIENT=L WPM={Wpm} FARN=OFF SWPT=65/45 WGT=50 RATIO=300 COMP=0ms WDOG=30s UPRIO=LAST ASPAC=OFF PMEM=ON TONE={Tone}Hz 1STEXT=0ms keyout=ON output=ACTIVE-LOW DIRTY=1 AUTOSAVE=OFF>"
        End Function

        Public Sub Emit(line As String)
            ' Held lines are sent later by Release in one chunk, in the order they were emitted.
            If Hold Then
                _held.Add(line)
                Return
            End If
            ' Each line goes out as its own DataReceived call, ending in CRLF.
            RaiseEvent DataReceived(Encoding.ASCII.GetBytes(line & vbCrLf))
        End Sub

        Public Sub Release()
            ' Hold is cleared first, so lines emitted after Release are sent at once.
            Hold = False
            Dim all As String = String.Concat(_held.Select(Function(l As String) l & vbCrLf))
            _held.Clear()
            ' Without held lines no event is raised.
            If all.Length > 0 Then
                RaiseEvent DataReceived(Encoding.ASCII.GetBytes(all))
            End If
        End Sub
    End Class

End Module
End Namespace
