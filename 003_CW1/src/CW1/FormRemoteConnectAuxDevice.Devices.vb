Imports System.Globalization

Namespace CW1
''' <summary>
''' The device pages of the aux device window: the host's STATUS payloads fill the page of the
''' device they come from, the buttons send that device's commands, a device the host cannot
''' reach shows its reason on the red line below the cards, and the band panel drives the band of
''' the device that has one.
''' </summary>
Partial Public Class FormRemoteConnectAuxDevice
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>Bands of the band panel in meters, in the order of its buttons.</summary>
    Private Shared ReadOnly BandMeters As Integer() = {160, 80, 60, 40, 30, 20, 17, 15, 12, 10, 6}
    ''' <summary>Band edges in kHz, in the order of BandMeters.</summary>
    Private Shared ReadOnly BandEdgesKhz As Integer(,) = {
        {1800, 2000}, {3500, 4000}, {5250, 5450}, {7000, 7300}, {10100, 10150}, {14000, 14350},
        {18068, 18168}, {21000, 21450}, {24890, 24990}, {28000, 29700}, {50000, 54000}}
    Private Const BandStepKhz As Integer = 25

    Private _stackPending As Boolean = False

    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right,
            .BrandText = "AUX DEVICES"
        }
        Me.Controls.Add(_chromeBar)
        _chromeBar.BringToFront()
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' TextChanged fires during InitializeComponent, before the chrome bar exists.
        If _chromeBar IsNot Nothing Then
            Dim t As String = If(Text, "").Trim()
            _chromeBar.BrandText = If(t.Length = 0, "AUX DEVICES", t.ToUpperInvariant())
        End If
    End Sub

#Region "Payloads"

    ''' <summary>
    ''' Feed an AMP_, TUNER_, ANT_ or STACK_ STATUS payload from the host.
    ''' </summary>
    Public Sub UpdateFromPayload(payload As String)
        If String.IsNullOrWhiteSpace(payload) Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Of String)(AddressOf UpdateFromPayload), payload)
            Return
        End If
        If payload.StartsWith("AMP_", StringComparison.OrdinalIgnoreCase) Then
            Dim m = ClassAuxDevicePayload.ParseAmp(payload)
            If m Is Nothing Then Return
            _ampModel = m
        ElseIf payload.StartsWith("TUNER_", StringComparison.OrdinalIgnoreCase) Then
            Dim m = ClassAuxDevicePayload.ParseTuner(payload)
            If m Is Nothing Then Return
            _tunerModel = m
        ElseIf payload.StartsWith("ANT_", StringComparison.OrdinalIgnoreCase) Then
            Dim m = ClassAuxDevicePayload.ParseAntenna(payload)
            If m Is Nothing Then Return
            _antennaModel = m
        ElseIf ClassAuxStackPayload.IsStackPayload(payload) Then
            Dim m = ClassAuxStackPayload.Parse(payload)
            If m Is Nothing Then Return
            _stackModel = m
            _stackPending = False
        Else
            Return
        End If
        Dim page As TabPage = PageOfDevices()
        If page IsNot Nothing AndAlso tabControl1.SelectedTab IsNot page Then tabControl1.SelectedTab = page
        Text = WindowTitle()
        ApplyAmp()
        ApplyTuner()
        ApplyAntenna()
        ApplyStack()
        ApplyEnabledState()
        RefreshBandPanel()
    End Sub

    Private Shared Function Upper(name As String) As String
        Return If(name, "").ToUpperInvariant()
    End Function

    ''' <summary>The page that shows the devices announced so far.</summary>
    Private Function PageOfDevices() As TabPage
        If _stackModel IsNot Nothing Then Return tabStackMax
        Dim amp = Upper(_ampModel?.DeviceName)
        Dim tuner = Upper(_tunerModel?.DeviceName)
        Dim either = amp & "|" & tuner
        If either.Contains("KPA1500") Then Return tabKpa1500
        If either.Contains("RF2K") Then Return tabRf2ks
        If either.Contains("EXPERT") OrElse either.Contains("SPE") Then Return tabSpeExpert
        If amp.Contains("KPA500") Then Return If(tuner.Contains("KAT500"), tabKpaKat, tabKpaOnly)
        If amp.Contains("JUMA") Then Return tabJuma
        If amp.Contains("ACOM") Then Return tabAcom
        If amp.StartsWith("OM", StringComparison.Ordinal) Then Return tabOmPower
        If tuner.Contains("KAT500") Then Return tabKatOnly
        If tuner.Contains("DU4000") Then Return tabDu4000
        If _antennaModel IsNot Nothing Then Return tabUltrabeam
        Return Nothing
    End Function

    Private Function WindowTitle() As String
        If tabControl1.SelectedTab Is tabStackMax Then Return If(String.IsNullOrWhiteSpace(_stackModel?.DeviceName), "micro STACK MAX", _stackModel.DeviceName)
        If tabControl1.SelectedTab Is tabUltrabeam Then Return If(_antennaModel?.DeviceName, "Ultrabeam")
        If tabControl1.SelectedTab Is tabKpaKat Then Return $"{_ampModel.DeviceName} + {_tunerModel.DeviceName}"
        If tabControl1.SelectedTab Is tabKatOnly OrElse tabControl1.SelectedTab Is tabDu4000 Then Return _tunerModel.DeviceName
        Return If(_ampModel?.DeviceName, If(_tunerModel?.DeviceName, "Aux Devices"))
    End Function

    ''' <summary>Off, standby or operate as the status word of an amplifier.</summary>
    Private Shared Function AmpStatus(m As AuxAmpModel) As String
        If m.Fault = "OFF" Then Return "OFF"
        If AuxAmpModel.IsTransitionStatus(m.PowerLevel) Then Return m.PowerLevel.Trim().ToUpperInvariant()
        Return If(m.Standby, "STANDBY", "OPERATE")
    End Function

    Private Sub ApplyAmp()
        Dim m = _ampModel
        If m Is Nothing Then Return
        Dim band = $"Band: {If(m.Band = "", "---", m.Band)}"
        Dim temp = $"Temp: {If(m.Fault = "OFF", "---", m.Temp & " °C")}"
        Dim fault = $"Fault: {m.Fault}"
        Dim status = AmpStatus(m)
        Dim vi = If(m.Fault = "OFF", "--- V / --- A", $"{m.PaVoltage.ToString("0.0", CultureInfo.InvariantCulture)} V / {m.PaCurrent.ToString("0.0", CultureInfo.InvariantCulture)} A")
        Dim ant = $"Antenna: {If(m.AntActive > 0 AndAlso m.Fault <> "OFF", m.AntActive.ToString(), "---")}"
        Dim freq = If(m.FrequencyKhz > 0, $"{m.FrequencyKhz} kHz", "--- kHz")
        Select Case tabControl1.SelectedTab.Name
            Case tabSpeExpert.Name
                SetBars(barSpePwr, barSpeSwr, m) : lblSpeBand.Text = band : lblSpeTemp.Text = temp : lblSpeFault.Text = fault : lblSpeStatus.Text = status
                lblSpeRxTx.Text = If(m.IsTransmitting, "TX", "RX")
                lblSpeInput.Text = $"Input: {If(m.InputChannel > 0, m.InputChannel.ToString(), "---")}"
                lblSpePwrLevel.Text = $"Level: {If(m.PowerLevel = "", "---", m.PowerLevel)}"
                SetLatched(btnSpeOperate, Not m.Standby AndAlso m.Fault <> "OFF") : SetLatched(btnSpeStandby, m.Standby AndAlso m.Fault <> "OFF")
            Case tabKpaKat.Name
                SetBars(barKpaKatPwr, barKpaKatSwr, m) : lblKpaKatBand.Text = band : lblKpaKatTemp.Text = temp : lblKpaKatFault.Text = fault : lblKpaKatStatus.Text = status
                SetLatched(btnKpaKatOperate, Not m.Standby AndAlso m.Fault <> "OFF") : SetLatched(btnKpaKatStandby, m.Standby AndAlso m.Fault <> "OFF")
            Case tabKpaOnly.Name
                SetBars(barKpaOnlyPwr, barKpaOnlySwr, m) : lblKpaOnlyBand.Text = band : lblKpaOnlyTemp.Text = temp : lblKpaOnlyFault.Text = fault : lblKpaOnlyStatus.Text = status
                SetLatched(btnKpaOnlyOperate, Not m.Standby AndAlso m.Fault <> "OFF") : SetLatched(btnKpaOnlyStandby, m.Standby AndAlso m.Fault <> "OFF")
            Case tabKpa1500.Name
                SetBars(barKpa1500Pwr, barKpa1500Swr, m) : lblKpa1500Band.Text = band : lblKpa1500Temp.Text = temp : lblKpa1500Fault.Text = fault : lblKpa1500Status.Text = status
                lblKpa1500VoltCurrent.Text = vi.Replace("---", "0.0")
                SetLatched(btnKpa1500Operate, Not m.Standby AndAlso m.Fault <> "OFF") : SetLatched(btnKpa1500Standby, m.Standby AndAlso m.Fault <> "OFF")
            Case tabRf2ks.Name
                SetBars(barRf2ksPwr, barRf2ksSwr, m) : lblRf2ksBand.Text = band : lblRf2ksTemp.Text = temp : lblRf2ksFault.Text = fault : lblRf2ksStatus.Text = status
                SetLatched(btnRf2ksOperate, Not m.Standby AndAlso m.Fault <> "OFF") : SetLatched(btnRf2ksStandby, m.Standby AndAlso m.Fault <> "OFF")
                SetLatched(btnRf2ksAnt1, m.AntActive = 1) : SetLatched(btnRf2ksAnt2, m.AntActive = 2) : SetLatched(btnRf2ksAnt3, m.AntActive = 3)
            Case tabJuma.Name
                SetBars(barJumaPwr, barJumaSwr, m) : lblJumaBand.Text = band : lblJumaTemp.Text = temp : lblJumaFault.Text = fault : lblJumaStatus.Text = status
                lblJumaVoltCurrent.Text = vi
                lblJumaGain.Text = $"Gain: {If(m.PowerLevel = "", "---", m.PowerLevel)}"
                SetLatched(btnJumaOperate, Not m.Standby AndAlso m.Fault <> "OFF") : SetLatched(btnJumaStandby, m.Standby AndAlso m.Fault <> "OFF")
            Case tabOmPower.Name
                SetBars(barOmPowerPwr, barOmPowerSwr, m) : lblOmPowerBand.Text = band : lblOmPowerTemp.Text = temp : lblOmPowerFault.Text = fault : lblOmPowerStatus.Text = status
                lblOmPowerFreq.Text = $"Frequency: {If(m.FrequencyKhz > 0, m.FrequencyKhz & " kHz", "---")}"
                lblOmPowerAnt.Text = ant : lblOmPowerVoltCurrent.Text = vi
                SetLatched(btnOmPowerOperate, Not m.Standby AndAlso m.Fault <> "OFF") : SetLatched(btnOmPowerStandby, m.Standby AndAlso m.Fault <> "OFF")
            Case tabAcom.Name
                SetBars(barAcomPwr, barAcomSwr, m)
                ' Only the 2000A's bar has a red zone.
                barAcomPwr.RedFromWatts = If(Upper(m.DeviceName).Contains("2000A"), Acom2000ARedFromWatts, 0)
                lblAcomBand.Text = band : lblAcomTemp.Text = temp : lblAcomFault.Text = m.Fault : lblAcomStatus.Text = status
                lblAcomFreq.Text = freq : lblAcomAnt.Text = ant : lblAcomVoltCurrent.Text = vi
                SetLatched(btnAcomOperate, Not m.Standby AndAlso m.Fault <> "OFF") : SetLatched(btnAcomStandby, m.Standby AndAlso m.Fault <> "OFF")
                btnAcomTune.Visible = m.CanTune
        End Select
    End Sub

    Private Shared Sub SetBars(power As ClassRemoteControlV2AmpBargraph, swr As ClassRemoteControlV2AmpBargraph, m As AuxAmpModel)
        power.SetPower(m.OutputPower, m.RatedPower)
        swr.SetSwr(m.StandingWaveRatio)
    End Sub

    Private Shared Sub SetLatched(b As ClassRemoteControlV2RigButton, active As Boolean)
        b.ShowActiveLed = True
        b.LedColor = ClassRemoteControlV2Theme.LedGreenOn
        b.IsActive = active
    End Sub

    Private Sub ApplyTuner()
        Dim m = _tunerModel
        If m Is Nothing Then Return
        Dim off = m.Standby OrElse m.HasLinkFault
        Dim swr = $"SWR: {If(off OrElse m.StandingWaveRatio <= 0, "---", m.StandingWaveRatio.ToString("0.00", CultureInfo.InvariantCulture))}"
        Dim ant = $"Ant: {If(off OrElse m.AntActive <= 0, "---", m.AntActive.ToString())}"
        Select Case tabControl1.SelectedTab.Name
            Case tabSpeExpert.Name
                ApplyTunerCard(lblSpeTunerSwr, lblSpeTunerAnt, lblSpeBypass, lblSpeInTune, swr, ant, m)
            Case tabKpaKat.Name
                ApplyTunerCard(lblKpaKatTunerSwr, lblKpaKatTunerAnt, lblKpaKatBypass, lblKpaKatInTune, swr, ant, m)
                SetKatButtons(btnKpaKatAnt1, btnKpaKatAnt2, btnKpaKatAnt3, btnKpaKatModeAuto, btnKpaKatModeMan, btnKpaKatModeByp, m)
                SetLatched(btnKpaKatTunerPower, Not off)
            Case tabKatOnly.Name
                ApplyTunerCard(lblKatOnlySwr, lblKatOnlyAnt, lblKatOnlyBypass, lblKatOnlyInTune, swr, ant, m)
                SetKatButtons(btnKatOnlyAnt1, btnKatOnlyAnt2, btnKatOnlyAnt3, btnKatOnlyModeAuto, btnKatOnlyModeMan, btnKatOnlyModeByp, m)
            Case tabKpa1500.Name
                ApplyTunerCard(lblKpa1500TunerSwr, lblKpa1500TunerAnt, lblKpa1500Bypass, lblKpa1500InTune, swr, ant, m)
                SetLatched(btnKpa1500Ant1, m.AntActive = 1) : SetLatched(btnKpa1500Ant2, m.AntActive = 2)
            Case tabRf2ks.Name
                ApplyTunerCard(lblRf2ksTunerSwr, lblRf2ksTunerAnt, lblRf2ksBypass, lblRf2ksInTune, swr, ant, m)
            Case tabDu4000.Name
                ApplyDu4000(m)
        End Select
    End Sub

    Private Shared Sub ApplyTunerCard(swrLabel As Label, antLabel As Label, bypassLabel As Label, inTuneLabel As Label,
                                      swr As String, ant As String, m As AuxTunerModel)
        swrLabel.Text = swr
        antLabel.Text = ant
        bypassLabel.Visible = m.Bypass AndAlso Not m.HasLinkFault
        inTuneLabel.Visible = m.InTune AndAlso Not m.HasLinkFault
    End Sub

    Private Shared Sub SetKatButtons(ant1 As ClassRemoteControlV2RigButton, ant2 As ClassRemoteControlV2RigButton, ant3 As ClassRemoteControlV2RigButton,
                                     auto As ClassRemoteControlV2RigButton, man As ClassRemoteControlV2RigButton, byp As ClassRemoteControlV2RigButton, m As AuxTunerModel)
        SetLatched(ant1, m.AntActive = 1) : SetLatched(ant2, m.AntActive = 2) : SetLatched(ant3, m.AntActive = 3)
        SetLatched(auto, m.Mode = "AUTO") : SetLatched(man, m.Mode = "MAN") : SetLatched(byp, m.Bypass)
    End Sub

    Private Sub ApplyDu4000(m As AuxTunerModel)
        If m.HasLinkFault Then
            lblDuFault.Text = "Status: ---"
            lblDuCat.Text = "CAT: ---"
            lblDuPower.Text = "Power: OFF"
            lblDuSwr.Text = "SWR: ---"
            lblDuAntenna.Text = "Antenna: ---"
        Else
            lblDuFault.Text = $"Status: {If(m.Fault = "", "OK", m.Fault)}"
            lblDuCat.Text = $"CAT: {If(m.Passive, "PASSIVE", "ACTIVE")}"
            lblDuPower.Text = $"Power: {If(m.Standby, "OFF", "ON")}"
            lblDuSwr.Text = $"SWR: {If(m.StandingWaveRatio > 0, m.StandingWaveRatio.ToString("0.00", CultureInfo.InvariantCulture), "---")}"
            lblDuAntenna.Text = $"Antenna: {If(m.SwitchPosition > 0, m.SwitchPosition.ToString(), "---")}"
        End If
        lblDuFrequency.Text = $"Frequency: {If(m.FrequencyKhz > 0 AndAlso Not m.HasLinkFault, m.FrequencyKhz & " kHz", "---")}"
        Dim positions = {btnDuPos1, btnDuPos2, btnDuPos3, btnDuPos4, btnDuPos5, btnDuPos6, btnDuPos7, btnDuPos8, btnDuPos9}
        For i = 0 To positions.Length - 1
            SetLatched(positions(i), Not m.HasLinkFault AndAlso m.SwitchPosition = i + 1)
        Next
        SetLatched(btnDuCatActive, Not m.HasLinkFault AndAlso Not m.Passive)
        SetLatched(btnDuCatPassive, Not m.HasLinkFault AndAlso m.Passive)
    End Sub

    Private Sub ApplyAntenna()
        Dim m = _antennaModel
        If m Is Nothing OrElse tabControl1.SelectedTab IsNot tabUltrabeam Then Return
        lblUbTitle.Text = If(String.IsNullOrWhiteSpace(m.DeviceName), "Ultrabeam", m.DeviceName)
        Dim fault = m.HasFault()
        lblUbFault.Text = If(fault, m.Fault, "")
        lblUbFault.ForeColor = ClassRemoteControlV2Theme.LedRedOn
        lblUbFault.Visible = fault
        lblUbCommandedFreq.Visible = Not fault
        lblUbCommandedFreq.Text = $"Set: {If(_commandedFreqKhz > 0, _commandedFreqKhz & " kHz", "---")}"
        If fault Then
            lblUbFreq.Text = "--- kHz"
            lblUbBand.Text = "Band: ---"
            lblUbOrientation.Text = "Dir: ---"
            lblUbMotorStatus.Text = "---"
        Else
            Dim bandIndex = BandIndexOfKhz(m.FrequencyKhz)
            lblUbFreq.Text = $"{m.FrequencyKhz} kHz"
            lblUbBand.Text = $"Band: {If(bandIndex < 0, "---", BandMeters(bandIndex) & " m")}"
            lblUbOrientation.Text = $"Dir: {OrientationText(m.Orientation)}"
            lblUbMotorStatus.Text = If(m.MotorsMoving = 0, "IDLE", $"MOVING {m.ProgressCurrent}%")
        End If
        SetLatched(btnUbOriNormal, Not fault AndAlso m.Orientation = 0)
        SetLatched(btnUbOri180, Not fault AndAlso m.Orientation = 1)
        SetLatched(btnUbOriBidir, Not fault AndAlso m.Orientation = 2)
    End Sub

    Private Shared Function OrientationText(orientation As Integer) As String
        Select Case orientation
            Case 0 : Return "Normal"
            Case 1 : Return "180°"
            Case 2 : Return "Bidir"
            Case Else : Return "---"
        End Select
    End Function

    Private Sub ApplyStack()
        Dim m = _stackModel
        If m Is Nothing Then Return
        lblStackTitle.Text = If(String.IsNullOrWhiteSpace(m.DeviceName), "micro STACK MAX", m.DeviceName)
        Dim selection = m.ActiveSelection
        Dim names As New List(Of String)
        For i = 0 To 3
            If (selection And (1 << i)) <> 0 Then names.Add(If(m.Labels(i) = "", (i + 1).ToString(), m.Labels(i)))
            If (selection And (&H10 << i)) <> 0 Then names.Add($"{If(m.Labels(i) = "", (i + 1).ToString(), m.Labels(i))} REV")
        Next
        lblStackSelection.Text = $"Antennas: {If(names.Count = 0, "---", String.Join(" + ", names))}"
        lblStackInfo.Text = If(Not m.LinkUp, If(m.Fault = "", "Waiting for the controller", m.Fault),
                               $"{m.StackType} {m.Firmware}".Trim())
        Dim ants = {btnStackAnt1, btnStackAnt2, btnStackAnt3, btnStackAnt4}
        For i = 0 To 3
            ants(i).Visible = i < Math.Max(m.AntCount, 1)
            If m.Labels(i) <> "" Then toolTipStack.SetToolTip(ants(i), m.Labels(i))
            SetLatched(ants(i), (selection And (1 << i)) <> 0)
        Next
        SetLatched(btnStackAll, m.AntCount > 0 AndAlso (selection And &HF) = (1 << m.AntCount) - 1)
        SetLatched(btnStackSplit, m.Split)
        SetLatched(btnStackAux, m.AuxMask <> 0)
        Dim bop = m.ActiveBopIndex()
        SetLatched(btnStackBop1, bop = 0)
        SetLatched(btnStackBop2, bop = 1)
        btnStackSplit.Visible = m.SplitEnabled
        btnStackBop1.Visible = m.BopList.Count > 0
        btnStackBop2.Visible = m.BopList.Count > 1
        Dim mems = {btnStackMem1, btnStackMem2, btnStackMem3, btnStackMem4}
        For i = 0 To 3
            mems(i).Visible = m.MemoryEnabled
            If m.MemoryLabels(i) <> "" Then mems(i).Caption = m.MemoryLabels(i)
        Next
        cardStackOptions.Height = If(m.MemoryEnabled, StackOptionsHeightWithMemories, StackOptionsHeightNoMemories)
    End Sub

#End Region

#Region "Link fault and the page rule"

    ''' <summary>
    ''' While a device of the page cannot be reached, its buttons do not answer and the red line
    ''' below the cards tells why: with two devices on the page, one line per device, named.
    ''' An antenna's fault stays in its own card.
    ''' </summary>
    Private Sub ApplyEnabledState()
        Dim page = tabControl1.SelectedTab
        Dim ampFault = _ampModel IsNot Nothing AndAlso _ampModel.HasLinkFault AndAlso PageShowsAmp(page)
        Dim tunerFault = _tunerModel IsNot Nothing AndAlso _tunerModel.HasLinkFault AndAlso PageShowsTuner(page)
        Dim lines As New List(Of String)
        If page Is tabKpaKat Then
            SetButtonsEnabled(page, Not ampFault)
            SetButtonsEnabled(cardKpaKatTuner, Not tunerFault)
            If ampFault Then lines.Add($"{_ampModel.DeviceName}: {_ampModel.LinkFault}")
            If tunerFault Then lines.Add($"{_tunerModel.DeviceName}: {_tunerModel.LinkFault}")
        Else
            SetButtonsEnabled(page, Not (ampFault OrElse tunerFault))
            If ampFault Then lines.Add(_ampModel.LinkFault)
            If tunerFault AndAlso Not lines.Contains(_tunerModel.LinkFault) Then lines.Add(_tunerModel.LinkFault)
        End If
        If page Is tabAcom AndAlso Not ampFault AndAlso _ampModel IsNot Nothing Then
            ' Power switches an amplifier off, or on where the host can switch it on.
            btnAcomPower.Enabled = _ampModel.Fault <> "OFF" OrElse _ampModel.CanPowerOn
        End If
        If page Is tabUltrabeam AndAlso _antennaModel IsNot Nothing Then
            SetButtonsEnabled(cardUbControl, Not _antennaModel.HasFault())
        End If
        ShowLinkFault(String.Join(vbLf, lines))
    End Sub

    Private Function PageShowsAmp(page As TabPage) As Boolean
        Return page IsNot tabKatOnly AndAlso page IsNot tabDu4000 AndAlso page IsNot tabUltrabeam AndAlso page IsNot tabStackMax
    End Function

    Private Function PageShowsTuner(page As TabPage) As Boolean
        Return page Is tabSpeExpert OrElse page Is tabKpaKat OrElse page Is tabKatOnly OrElse page Is tabKpa1500 OrElse
            page Is tabRf2ks OrElse page Is tabDu4000
    End Function

    Private Shared Sub SetButtonsEnabled(parent As Control, enabled As Boolean)
        For Each c As Control In parent.Controls
            If TypeOf c Is ClassRemoteControlV2RigButton Then c.Enabled = enabled
            If c.HasChildren Then SetButtonsEnabled(c, enabled)
        Next
    End Sub

    Private Sub ShowLinkFault(text As String)
        _linkFaultShown = text.Length > 0
        lblLinkFault.Text = text
        lblLinkFault.ForeColor = ClassRemoteControlV2Theme.LedRedOn
        If _linkFaultShown Then
            Dim entries = text.Split(ChrW(10)).Length
            Dim measured = TextRenderer.MeasureText(text, lblLinkFault.Font, New Size(lblLinkFault.Width, Integer.MaxValue), TextFormatFlags.WordBreak).Height
            Dim lineCount = Math.Max(entries, CInt(Math.Ceiling(measured / CDbl(LinkFaultLineHeight))))
            lblLinkFault.Height = lineCount * LinkFaultLineHeight
            lblLinkFault.Top = LinkFaultPadding
            cardLinkFault.Height = lblLinkFault.Height + 2 * LinkFaultPadding
        End If
        cardLinkFault.Visible = _linkFaultShown
    End Sub

    ''' <summary>
    ''' Stacks the red line and the band panel below the cards of the page and sizes the window
    ''' to them.
    ''' </summary>
    Private Sub LayoutWindow()
        Dim page = tabControl1.SelectedTab
        If page Is Nothing Then Return
        Dim origin As Point = If(IsHandleCreated AndAlso page.IsHandleCreated,
                                 PointToClient(page.PointToScreen(Point.Empty)),
                                 New Point(tabControl1.Left + page.Left, tabControl1.Top + page.Top))
        Dim contentBottom = 0
        For Each c As Control In page.Controls
            contentBottom = Math.Max(contentBottom, origin.Y + c.Bottom)
        Next
        Dim y = contentBottom + 4
        If _linkFaultShown Then
            cardLinkFault.Top = contentBottom + 2
            y = cardLinkFault.Bottom + 4
        End If
        If _bandPanelDeviceType <> BandDeviceType.None Then
            cardBandPanel.Top = y
            y = cardBandPanel.Bottom + 4
        End If
        cardLinkFault.BringToFront()
        cardBandPanel.BringToFront()
        _chromeBar?.BringToFront()
        Dim locked = MaximumSize <> Size.Empty
        MinimumSize = Size.Empty
        MaximumSize = Size.Empty
        ClientSize = New Size(ClientSize.Width, y + Padding.Bottom)
        If locked Then
            MinimumSize = Size
            MaximumSize = Size
        End If
    End Sub

#End Region

#Region "Band panel"

    Private Function BandDeviceOfPage() As BandDeviceType
        Dim page = tabControl1.SelectedTab
        If page Is tabSpeExpert Then Return BandDeviceType.Spe
        If page Is tabKpaKat OrElse page Is tabKpaOnly OrElse page Is tabKpa1500 Then Return BandDeviceType.Elecraft
        If page Is tabKatOnly Then Return BandDeviceType.ElecraftTuner
        If page Is tabJuma Then Return BandDeviceType.Juma
        If page Is tabUltrabeam Then Return BandDeviceType.Ultrabeam
        Return BandDeviceType.None
    End Function

    ''' <summary>Shows the band panel for a device that has a band, latches its band and lays
    ''' the window out again.</summary>
    Private Sub RefreshBandPanel()
        If _ampModel Is Nothing AndAlso _tunerModel Is Nothing AndAlso _antennaModel Is Nothing AndAlso _stackModel Is Nothing Then
            _bandPanelDeviceType = BandDeviceType.None
        Else
            _bandPanelDeviceType = BandDeviceOfPage()
        End If
        cardBandPanel.Visible = _bandPanelDeviceType <> BandDeviceType.None
        Dim ultrabeam = _bandPanelDeviceType = BandDeviceType.Ultrabeam
        btnBandFreqDown.Visible = ultrabeam
        btnBandFreqUp.Visible = ultrabeam
        btnBandTrack.Caption = If(_bandTrackMode = BandTrackMode.Remote, "Remote", "Device")
        Dim supported As String = ""
        Dim currentBand As Integer = -1
        Dim fault As Boolean = False
        Select Case _bandPanelDeviceType
            Case BandDeviceType.Ultrabeam
                supported = _antennaModel?.SupportedBands
                fault = _antennaModel Is Nothing OrElse _antennaModel.HasFault()
                If Not fault Then currentBand = BandIndexOfKhz(_antennaModel.FrequencyKhz)
            Case BandDeviceType.ElecraftTuner
                supported = _tunerModel?.SupportedBands
                fault = _tunerModel Is Nothing OrElse _tunerModel.HasLinkFault
                If Not fault Then currentBand = BandIndexOfKhz(_tunerModel.FrequencyKhz)
            Case BandDeviceType.Elecraft, BandDeviceType.Spe, BandDeviceType.Juma
                supported = _ampModel?.SupportedBands
                fault = _ampModel Is Nothing OrElse _ampModel.HasLinkFault
                If Not fault Then currentBand = Array.IndexOf(BandMeters, CInt(Val(_ampModel.Band)))
        End Select
        Dim supportedBands = If(supported, "").Split(";"c)
        Dim buttons = BandButtons()
        For i = 0 To buttons.Length - 1
            buttons(i).Enabled = Not fault AndAlso (supported = "" OrElse supportedBands.Contains(BandMeters(i).ToString()))
            SetLatched(buttons(i), i = currentBand)
        Next
        btnBandFreqDown.Enabled = Not fault
        btnBandFreqUp.Enabled = Not fault
        btnBandTrack.Enabled = Not fault
        If _lastTrackedFreqKhz > 0 Then
            lblBandPanelFreq.Text = $"Rig: {_lastTrackedFreqKhz} kHz"
        Else
            lblBandPanelFreq.Text = $"Band: {If(currentBand < 0, "---", BandMeters(currentBand) & " m")}"
        End If
        LayoutWindow()
    End Sub

    Private Function BandButtons() As ClassRemoteControlV2RigButton()
        Return {btnBand160, btnBand80, btnBand60, btnBand40, btnBand30, btnBand20, btnBand17, btnBand15, btnBand12, btnBand10, btnBand6}
    End Function

    Private Shared Function BandIndexOfKhz(khz As Integer) As Integer
        For i = 0 To BandMeters.Length - 1
            If khz >= BandEdgesKhz(i, 0) AndAlso khz <= BandEdgesKhz(i, 1) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Sends the device to a band: the antenna to a frequency in it, an amplifier or
    ''' a tuner to the band itself.</summary>
    Private Sub SendBand(index As Integer, Optional khz As Integer = 0)
        Select Case _bandPanelDeviceType
            Case BandDeviceType.Ultrabeam
                If khz <= 0 Then khz = (BandEdgesKhz(index, 0) + BandEdgesKhz(index, 1)) \ 2
                SendFrequency(khz)
            Case BandDeviceType.ElecraftTuner
                SendTunerCommand($"BAND_{BandMeters(index)}")
            Case BandDeviceType.Elecraft, BandDeviceType.Spe, BandDeviceType.Juma
                SendAmpCommand($"BAND_{BandMeters(index)}")
        End Select
    End Sub

    Private Sub SendFrequency(khz As Integer)
        _commandedFreqKhz = khz
        SendAntennaCommand($"FREQ={khz}")
        ApplyAntenna()
    End Sub

    Private Sub BandButton_Click(sender As Object, e As EventArgs) Handles btnBand160.Click, btnBand80.Click, btnBand60.Click,
            btnBand40.Click, btnBand30.Click, btnBand20.Click, btnBand17.Click, btnBand15.Click, btnBand12.Click, btnBand10.Click, btnBand6.Click
        ' A band chosen by hand ends the tracking of the remote rig.
        _bandTrackMode = BandTrackMode.Device
        SendBand(Array.IndexOf(BandButtons(), sender))
        UpdateHubPollingState()
        RefreshBandPanel()
    End Sub

    Private Sub btnBandFreqDown_Click(sender As Object, e As EventArgs) Handles btnBandFreqDown.Click
        StepFrequency(-BandStepKhz)
    End Sub

    Private Sub btnBandFreqUp_Click(sender As Object, e As EventArgs) Handles btnBandFreqUp.Click
        StepFrequency(BandStepKhz)
    End Sub

    Private Sub StepFrequency(deltaKhz As Integer)
        Dim from = If(_commandedFreqKhz > 0, _commandedFreqKhz, If(_antennaModel?.FrequencyKhz, 0))
        If from <= 0 Then Return
        _bandTrackMode = BandTrackMode.Device
        SendFrequency(from + deltaKhz)
        UpdateHubPollingState()
        RefreshBandPanel()
    End Sub

    Private Sub btnBandTrack_Click(sender As Object, e As EventArgs) Handles btnBandTrack.Click
        _bandTrackMode = If(_bandTrackMode = BandTrackMode.Remote, BandTrackMode.Device, BandTrackMode.Remote)
        _lastTrackedBandIndex = -1
        UpdateHubPollingState()
        SeedCachedFrequency()
        RefreshBandPanel()
    End Sub

    ''' <summary>The rigctld hub polls the rig for this window only while the band panel
    ''' follows the remote rig.</summary>
    Private Sub UpdateHubPollingState()
        Dim active = _bandTrackMode = BandTrackMode.Remote AndAlso _bandPanelDeviceType <> BandDeviceType.None AndAlso Not IsDisposed
        If _rigctldHub Is Nothing OrElse active = _hubPollingActive Then Return
        _hubPollingActive = active
        _rigctldHub.SetConsumerActive(_hubConsumerId, active)
    End Sub

    ''' <summary>Takes the rig frequency the source already knows, so the panel does not wait for
    ''' the next change.</summary>
    Private Sub SeedCachedFrequency()
        Dim hz = CurrentRigHz()
        If hz > 0 Then TrackRigFrequency(CInt(hz \ 1000))
    End Sub

    Private Function CurrentRigHz() As Long
        If _hostRigFreqTap IsNot Nothing Then Return _hostRigFreqTap.GetCurrentFrequencyHz()
        If _rigctldHub IsNot Nothing Then Return _rigctldHub.GetCachedVfoAFrequency()
        Return 0
    End Function

    Private Sub OnRigFrequencyChanged()
        Dim hz = CurrentRigHz()
        If hz <= 0 Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Of Integer)(AddressOf TrackRigFrequency), CInt(hz \ 1000))
        Else
            TrackRigFrequency(CInt(hz \ 1000))
        End If
    End Sub

    Private Sub OnRigFrequencyObserved()
        OnRigFrequencyChanged()
    End Sub

    ''' <summary>In Remote mode the device follows the rig: a new band is sent at once, the
    ''' shown frequency at most every few seconds.</summary>
    Private Sub TrackRigFrequency(khz As Integer)
        If IsDisposed OrElse _bandTrackMode <> BandTrackMode.Remote OrElse _bandPanelDeviceType = BandDeviceType.None Then Return
        Dim index = BandIndexOfKhz(khz)
        If index >= 0 AndAlso index <> _lastTrackedBandIndex Then
            _lastTrackedBandIndex = index
            SendBand(index, khz)
        ElseIf _bandPanelDeviceType = BandDeviceType.Ultrabeam AndAlso Math.Abs(khz - _commandedFreqKhz) >= BandStepKhz Then
            SendFrequency(khz)
        End If
        If (DateTime.UtcNow - _lastFreqDisplayUtc).TotalSeconds >= FreqDisplayThrottleSec Then
            _lastFreqDisplayUtc = DateTime.UtcNow
            _lastTrackedFreqKhz = khz
            RefreshBandPanel()
        End If
    End Sub

#End Region

#Region "Buttons"

    Private Sub SendStackCommand(cmd As String)
        If _session Is Nothing Then Return
        _stackPending = True
        SendAux($"STACK_{_slotNr}:CMD:{cmd}")
    End Sub

    Private Async Sub SendAux(payload As String)
        Try
            Await _session.SendAuxDevAsync(payload)
        Catch
        End Try
    End Sub

    Private Sub Amp_Click(sender As Object, e As EventArgs) Handles btnSpeOperate.Click, btnKpaKatOperate.Click, btnKpaOnlyOperate.Click,
            btnKpa1500Operate.Click, btnRf2ksOperate.Click, btnJumaOperate.Click, btnOmPowerOperate.Click, btnAcomOperate.Click
        SendAmpCommand("OPERATE")
    End Sub

    Private Sub AmpStandby_Click(sender As Object, e As EventArgs) Handles btnSpeStandby.Click, btnKpaKatStandby.Click, btnKpaOnlyStandby.Click,
            btnKpa1500Standby.Click, btnRf2ksStandby.Click, btnJumaStandby.Click, btnOmPowerStandby.Click, btnAcomStandby.Click
        SendAmpCommand("STANDBY")
    End Sub

    Private Sub AmpPowerOn_Click(sender As Object, e As EventArgs) Handles btnSpePowerOn.Click, btnKpaKatPowerOn.Click, btnKpaOnlyPowerOn.Click,
            btnKpa1500PowerOn.Click
        SendAmpCommand("POWER_ON")
    End Sub

    Private Sub AmpPowerOff_Click(sender As Object, e As EventArgs) Handles btnKpaKatPowerOff.Click, btnKpaOnlyPowerOff.Click, btnKpa1500PowerOff.Click
        SendAmpCommand("POWER_OFF")
    End Sub

    Private Sub AmpTune_Click(sender As Object, e As EventArgs) Handles btnSpeTune.Click, btnAcomTune.Click
        SendAmpCommand("TUNE")
    End Sub

    Private Sub btnSpeAntNext_Click(sender As Object, e As EventArgs) Handles btnSpeAntNext.Click
        SendAmpCommand("ANT_NEXT")
    End Sub

    Private Sub btnSpeInput_Click(sender As Object, e As EventArgs) Handles btnSpeInput.Click
        SendAmpCommand("INPUT")
    End Sub

    Private Sub btnSpePwrCycle_Click(sender As Object, e As EventArgs) Handles btnSpePwrCycle.Click
        SendAmpCommand("PWR_LEVEL")
    End Sub

    Private Sub btnKpa1500Tune_Click(sender As Object, e As EventArgs) Handles btnKpa1500Tune.Click
        SendTunerCommand("TUNE")
    End Sub

    Private Sub btnKpa1500Ant_Click(sender As Object, e As EventArgs) Handles btnKpa1500Ant1.Click, btnKpa1500Ant2.Click
        SendTunerCommand(If(sender Is btnKpa1500Ant1, "ANT_1", "ANT_2"))
    End Sub

    Private Sub btnKpa1500Byp_Click(sender As Object, e As EventArgs) Handles btnKpa1500BypOn.Click, btnKpa1500BypOff.Click
        SendTunerCommand(If(sender Is btnKpa1500BypOn, "BYP_ON", "BYP_OFF"))
    End Sub

    Private Sub KatTune_Click(sender As Object, e As EventArgs) Handles btnKpaKatTune.Click, btnKatOnlyTune.Click
        SendTunerCommand("TUNE")
    End Sub

    Private Sub KatAnt_Click(sender As Object, e As EventArgs) Handles btnKpaKatAnt1.Click, btnKpaKatAnt2.Click, btnKpaKatAnt3.Click,
            btnKatOnlyAnt1.Click, btnKatOnlyAnt2.Click, btnKatOnlyAnt3.Click
        Dim caption = CType(sender, ClassRemoteControlV2RigButton).Caption
        SendTunerCommand("ANT_" & caption.Substring(caption.Length - 1))
    End Sub

    Private Sub KatMode_Click(sender As Object, e As EventArgs) Handles btnKpaKatModeAuto.Click, btnKpaKatModeMan.Click, btnKpaKatModeByp.Click,
            btnKatOnlyModeAuto.Click, btnKatOnlyModeMan.Click, btnKatOnlyModeByp.Click
        If sender Is btnKpaKatModeAuto OrElse sender Is btnKatOnlyModeAuto Then
            SendTunerCommand("MODE_AUTO")
        ElseIf sender Is btnKpaKatModeMan OrElse sender Is btnKatOnlyModeMan Then
            SendTunerCommand("MODE_MAN")
        Else
            SendTunerCommand("MODE_BYP")
        End If
    End Sub

    Private Sub btnKpaKatTunerPower_Click(sender As Object, e As EventArgs) Handles btnKpaKatTunerPower.Click
        SendTunerCommand(If(_tunerModel IsNot Nothing AndAlso Not _tunerModel.Standby, "POWER_OFF", "POWER_ON"))
    End Sub

    Private Sub KatPower_Click(sender As Object, e As EventArgs) Handles btnKatOnlyPowerOn.Click, btnKatOnlyPowerOff.Click
        SendTunerCommand(If(sender Is btnKatOnlyPowerOn, "POWER_ON", "POWER_OFF"))
    End Sub

    Private Sub Rf2ksAnt_Click(sender As Object, e As EventArgs) Handles btnRf2ksAnt1.Click, btnRf2ksAnt2.Click, btnRf2ksAnt3.Click
        SendAmpCommand("ANT_" & CType(sender, ClassRemoteControlV2RigButton).Caption.Substring(3))
    End Sub

    Private Sub AmpReset_Click(sender As Object, e As EventArgs) Handles btnRf2ksErrorReset.Click, btnOmPowerReset.Click, btnAcomReset.Click
        SendAmpCommand("RESET")
    End Sub

    Private Sub btnJumaGain_Click(sender As Object, e As EventArgs) Handles btnJumaGainUp.Click, btnJumaGainDn.Click
        SendAmpCommand(If(sender Is btnJumaGainUp, "GAIN_UP", "GAIN_DOWN"))
    End Sub

    Private Sub btnJumaAuto_Click(sender As Object, e As EventArgs) Handles btnJumaAuto.Click
        SendAmpCommand("AUTO")
    End Sub

    Private Sub AmpAnt_Click(sender As Object, e As EventArgs) Handles btnOmPowerAntUp.Click, btnOmPowerAntDn.Click, btnAcomAntUp.Click, btnAcomAntDn.Click
        If sender Is btnAcomAntUp Then
            SendAmpCommand("ANT_NEXT")
        ElseIf sender Is btnAcomAntDn Then
            SendAmpCommand("ANT_PREV")
        Else
            SendAmpCommand(If(sender Is btnOmPowerAntUp, "ANT_UP", "ANT_DOWN"))
        End If
    End Sub

    Private Sub btnOmPowerPower_Click(sender As Object, e As EventArgs) Handles btnOmPowerPower.Click
        SendAmpCommand("POWER")
    End Sub

    Private Sub btnAcomPower_Click(sender As Object, e As EventArgs) Handles btnAcomPower.Click
        SendAmpCommand(If(_ampModel IsNot Nothing AndAlso _ampModel.Fault <> "OFF", "POWER_OFF", "POWER_ON"))
    End Sub

    Private Sub UbOrientation_Click(sender As Object, e As EventArgs) Handles btnUbOriNormal.Click, btnUbOri180.Click, btnUbOriBidir.Click, btnUbRetract.Click
        If sender Is btnUbOriNormal Then
            SendAntennaCommand("ORI_NORMAL")
        ElseIf sender Is btnUbOri180 Then
            SendAntennaCommand("ORI_180")
        ElseIf sender Is btnUbOriBidir Then
            SendAntennaCommand("ORI_BIDIR")
        Else
            SendAntennaCommand("RETRACT")
        End If
    End Sub

    Private Sub DuPower_Click(sender As Object, e As EventArgs) Handles btnDuPowerOn.Click, btnDuPowerOff.Click
        SendTunerCommand(If(sender Is btnDuPowerOn, "POWER_ON", "POWER_OFF"))
    End Sub

    Private Sub DuCat_Click(sender As Object, e As EventArgs) Handles btnDuCatActive.Click, btnDuCatPassive.Click
        SendTunerCommand(If(sender Is btnDuCatActive, "CAT_ACTIVE", "CAT_PASSIVE"))
    End Sub

    Private Sub DuPos_Click(sender As Object, e As EventArgs) Handles btnDuPos1.Click, btnDuPos2.Click, btnDuPos3.Click, btnDuPos4.Click,
            btnDuPos5.Click, btnDuPos6.Click, btnDuPos7.Click, btnDuPos8.Click, btnDuPos9.Click
        Dim positions = {btnDuPos1, btnDuPos2, btnDuPos3, btnDuPos4, btnDuPos5, btnDuPos6, btnDuPos7, btnDuPos8, btnDuPos9}
        SendTunerCommand($"POS_{Array.IndexOf(positions, sender) + 1}")
    End Sub

    Private Sub StackAnt_Click(sender As Object, e As EventArgs) Handles btnStackAnt1.Click, btnStackAnt2.Click, btnStackAnt3.Click, btnStackAnt4.Click, btnStackAll.Click
        If _stackModel Is Nothing Then Return
        Dim mask As Integer
        If sender Is btnStackAll Then
            mask = (1 << Math.Max(_stackModel.AntCount, 1)) - 1
        Else
            mask = 1 << Array.IndexOf({btnStackAnt1, btnStackAnt2, btnStackAnt3, btnStackAnt4}, sender)
        End If
        SendStackCommand($"ANT_{mask}")
    End Sub

    Private Sub StackOption_Click(sender As Object, e As EventArgs) Handles btnStackSplit.Click, btnStackBop1.Click, btnStackBop2.Click, btnStackAux.Click
        If _stackModel Is Nothing Then Return
        If sender Is btnStackSplit Then
            SendStackCommand(If(_stackModel.Split, "SPLIT_OFF", "SPLIT_ON"))
        ElseIf sender Is btnStackAux Then
            If _stackModel.AuxMask <> 0 Then
                SendStackCommand("AUX_OFF")
            Else
                ' The lowest antenna of the selection goes to AUX.
                Dim sel = _stackModel.ActiveSelection And &HF
                If sel <> 0 Then SendStackCommand($"AUX_{CInt(Math.Log(sel And -sel, 2)) + 1}")
            End If
        Else
            Dim index = If(sender Is btnStackBop1, 0, 1)
            SendStackCommand(If(_stackModel.ActiveBopIndex() = index, "BOP_OFF", $"BOP_{index + 1}"))
        End If
    End Sub

    Private Sub StackMemory_Click(sender As Object, e As EventArgs) Handles btnStackMem1.Click, btnStackMem2.Click, btnStackMem3.Click, btnStackMem4.Click
        SendStackCommand($"MEM_{Array.IndexOf({btnStackMem1, btnStackMem2, btnStackMem3, btnStackMem4}, sender) + 1}")
    End Sub

    Private Sub FormRemoteConnectAuxDevice_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If _slotNr <> 0 OrElse _session IsNot Nothing Then ClassWindowStateManager.SaveWindowState(Me, WindowStateKey())
        If _rigFreqSource IsNot Nothing Then RemoveHandler _rigFreqSource.FrequencyChanged, AddressOf OnRigFrequencyChanged
        If _hostRigFreqTap IsNot Nothing Then RemoveHandler _hostRigFreqTap.ObservedFrequencyChanged, AddressOf OnRigFrequencyObserved
        If _hubPollingActive Then
            _hubPollingActive = False
            _rigctldHub?.SetConsumerActive(_hubConsumerId, False)
        End If
    End Sub

#End Region

End Class
End Namespace
