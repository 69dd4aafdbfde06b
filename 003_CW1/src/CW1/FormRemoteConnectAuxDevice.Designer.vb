Namespace CW1
Partial Class FormRemoteConnectAuxDevice
    Inherits ClassRemoteControlV2FormBase

    '''<summary>
    '''Benötigte Methode für die Designerunterstützung.
    '''Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.toolTipStack = New ToolTip(Me.components)
        Me.tabControl1 = New ClassRemoteControlV2TabHost()
        Me.tabSpeExpert = New TabPage()
        Me.cardSpeAmp = New ClassRemoteControlV2CardPanel()
        Me.lblSpeAmpTitle = New Label()
        Me.barSpePwr = New ClassRemoteControlV2AmpBargraph()
        Me.barSpeSwr = New ClassRemoteControlV2AmpBargraph()
        Me.lblSpeBand = New Label()
        Me.lblSpeStatus = New Label()
        Me.lblSpeFault = New Label()
        Me.lblSpeTemp = New Label()
        Me.lblSpeRxTx = New Label()
        Me.lblSpeInput = New Label()
        Me.btnSpeOperate = New ClassRemoteControlV2RigButton()
        Me.btnSpeStandby = New ClassRemoteControlV2RigButton()
        Me.lblSpePwrLevel = New Label()
        Me.btnSpePwrCycle = New ClassRemoteControlV2RigButton()
        Me.btnSpeInput = New ClassRemoteControlV2RigButton()
        Me.cardSpeTuner = New ClassRemoteControlV2CardPanel()
        Me.lblSpeTunerTitle = New Label()
        Me.lblSpeTunerSwr = New Label()
        Me.lblSpeTunerAnt = New Label()
        Me.lblSpeBypass = New Label()
        Me.lblSpeInTune = New Label()
        Me.btnSpeTune = New ClassRemoteControlV2RigButton()
        Me.btnSpeAntNext = New ClassRemoteControlV2RigButton()
        Me.btnSpePowerOn = New ClassRemoteControlV2RigButton()
        Me.tabKpaKat = New TabPage()
        Me.cardKpaKatAmp = New ClassRemoteControlV2CardPanel()
        Me.lblKpaKatAmpTitle = New Label()
        Me.barKpaKatPwr = New ClassRemoteControlV2AmpBargraph()
        Me.barKpaKatSwr = New ClassRemoteControlV2AmpBargraph()
        Me.lblKpaKatBand = New Label()
        Me.lblKpaKatStatus = New Label()
        Me.lblKpaKatFault = New Label()
        Me.lblKpaKatTemp = New Label()
        Me.btnKpaKatOperate = New ClassRemoteControlV2RigButton()
        Me.btnKpaKatStandby = New ClassRemoteControlV2RigButton()
        Me.cardKpaKatTuner = New ClassRemoteControlV2CardPanel()
        Me.lblKpaKatTunerTitle = New Label()
        Me.lblKpaKatTunerSwr = New Label()
        Me.lblKpaKatTunerAnt = New Label()
        Me.lblKpaKatBypass = New Label()
        Me.lblKpaKatInTune = New Label()
        Me.btnKpaKatTune = New ClassRemoteControlV2RigButton()
        Me.btnKpaKatAnt1 = New ClassRemoteControlV2RigButton()
        Me.btnKpaKatAnt2 = New ClassRemoteControlV2RigButton()
        Me.btnKpaKatAnt3 = New ClassRemoteControlV2RigButton()
        Me.btnKpaKatModeAuto = New ClassRemoteControlV2RigButton()
        Me.btnKpaKatModeMan = New ClassRemoteControlV2RigButton()
        Me.btnKpaKatModeByp = New ClassRemoteControlV2RigButton()
        Me.btnKpaKatTunerPower = New ClassRemoteControlV2RigButton()
        Me.btnKpaKatPowerOn = New ClassRemoteControlV2RigButton()
        Me.btnKpaKatPowerOff = New ClassRemoteControlV2RigButton()
        Me.tabKpaOnly = New TabPage()
        Me.cardKpaOnly = New ClassRemoteControlV2CardPanel()
        Me.lblKpaOnlyTitle = New Label()
        Me.barKpaOnlyPwr = New ClassRemoteControlV2AmpBargraph()
        Me.barKpaOnlySwr = New ClassRemoteControlV2AmpBargraph()
        Me.lblKpaOnlyBand = New Label()
        Me.lblKpaOnlyStatus = New Label()
        Me.lblKpaOnlyFault = New Label()
        Me.lblKpaOnlyTemp = New Label()
        Me.btnKpaOnlyOperate = New ClassRemoteControlV2RigButton()
        Me.btnKpaOnlyStandby = New ClassRemoteControlV2RigButton()
        Me.btnKpaOnlyPowerOn = New ClassRemoteControlV2RigButton()
        Me.btnKpaOnlyPowerOff = New ClassRemoteControlV2RigButton()
        Me.tabKatOnly = New TabPage()
        Me.cardKatOnly = New ClassRemoteControlV2CardPanel()
        Me.lblKatOnlyTitle = New Label()
        Me.lblKatOnlySwr = New Label()
        Me.lblKatOnlyAnt = New Label()
        Me.lblKatOnlyBypass = New Label()
        Me.lblKatOnlyInTune = New Label()
        Me.btnKatOnlyTune = New ClassRemoteControlV2RigButton()
        Me.btnKatOnlyAnt1 = New ClassRemoteControlV2RigButton()
        Me.btnKatOnlyAnt2 = New ClassRemoteControlV2RigButton()
        Me.btnKatOnlyAnt3 = New ClassRemoteControlV2RigButton()
        Me.btnKatOnlyModeAuto = New ClassRemoteControlV2RigButton()
        Me.btnKatOnlyModeMan = New ClassRemoteControlV2RigButton()
        Me.btnKatOnlyModeByp = New ClassRemoteControlV2RigButton()
        Me.btnKatOnlyPowerOn = New ClassRemoteControlV2RigButton()
        Me.btnKatOnlyPowerOff = New ClassRemoteControlV2RigButton()
        Me.tabKpa1500 = New TabPage()
        Me.cardKpa1500Amp = New ClassRemoteControlV2CardPanel()
        Me.lblKpa1500AmpTitle = New Label()
        Me.barKpa1500Pwr = New ClassRemoteControlV2AmpBargraph()
        Me.barKpa1500Swr = New ClassRemoteControlV2AmpBargraph()
        Me.lblKpa1500Band = New Label()
        Me.lblKpa1500Status = New Label()
        Me.lblKpa1500Fault = New Label()
        Me.lblKpa1500Temp = New Label()
        Me.lblKpa1500VoltCurrent = New Label()
        Me.btnKpa1500Operate = New ClassRemoteControlV2RigButton()
        Me.btnKpa1500Standby = New ClassRemoteControlV2RigButton()
        Me.cardKpa1500Tuner = New ClassRemoteControlV2CardPanel()
        Me.lblKpa1500TunerTitle = New Label()
        Me.lblKpa1500TunerSwr = New Label()
        Me.lblKpa1500TunerAnt = New Label()
        Me.lblKpa1500Bypass = New Label()
        Me.lblKpa1500InTune = New Label()
        Me.btnKpa1500Tune = New ClassRemoteControlV2RigButton()
        Me.btnKpa1500Ant1 = New ClassRemoteControlV2RigButton()
        Me.btnKpa1500Ant2 = New ClassRemoteControlV2RigButton()
        Me.btnKpa1500BypOn = New ClassRemoteControlV2RigButton()
        Me.btnKpa1500BypOff = New ClassRemoteControlV2RigButton()
        Me.btnKpa1500PowerOn = New ClassRemoteControlV2RigButton()
        Me.btnKpa1500PowerOff = New ClassRemoteControlV2RigButton()
        Me.tabUltrabeam = New TabPage()
        Me.cardUbStatus = New ClassRemoteControlV2CardPanel()
        Me.lblUbTitle = New Label()
        Me.lblUbFreq = New Label()
        Me.lblUbBand = New Label()
        Me.lblUbOrientation = New Label()
        Me.lblUbMotorStatus = New Label()
        Me.lblUbCommandedFreq = New Label()
        Me.lblUbFault = New Label()
        Me.cardUbControl = New ClassRemoteControlV2CardPanel()
        Me.lblUbControlTitle = New Label()
        Me.btnUbOriNormal = New ClassRemoteControlV2RigButton()
        Me.btnUbOri180 = New ClassRemoteControlV2RigButton()
        Me.btnUbOriBidir = New ClassRemoteControlV2RigButton()
        Me.btnUbRetract = New ClassRemoteControlV2RigButton()
        Me.tabRf2ks = New TabPage()
        Me.cardRf2ksAmp = New ClassRemoteControlV2CardPanel()
        Me.lblRf2ksAmpTitle = New Label()
        Me.barRf2ksPwr = New ClassRemoteControlV2AmpBargraph()
        Me.barRf2ksSwr = New ClassRemoteControlV2AmpBargraph()
        Me.lblRf2ksBand = New Label()
        Me.lblRf2ksStatus = New Label()
        Me.lblRf2ksFault = New Label()
        Me.lblRf2ksTemp = New Label()
        Me.btnRf2ksOperate = New ClassRemoteControlV2RigButton()
        Me.btnRf2ksStandby = New ClassRemoteControlV2RigButton()
        Me.btnRf2ksAnt1 = New ClassRemoteControlV2RigButton()
        Me.btnRf2ksAnt2 = New ClassRemoteControlV2RigButton()
        Me.btnRf2ksAnt3 = New ClassRemoteControlV2RigButton()
        Me.btnRf2ksErrorReset = New ClassRemoteControlV2RigButton()
        Me.cardRf2ksTuner = New ClassRemoteControlV2CardPanel()
        Me.lblRf2ksTunerTitle = New Label()
        Me.lblRf2ksTunerSwr = New Label()
        Me.lblRf2ksTunerAnt = New Label()
        Me.lblRf2ksBypass = New Label()
        Me.lblRf2ksInTune = New Label()
        Me.tabJuma = New TabPage()
        Me.cardJumaAmp = New ClassRemoteControlV2CardPanel()
        Me.lblJumaAmpTitle = New Label()
        Me.barJumaPwr = New ClassRemoteControlV2AmpBargraph()
        Me.barJumaSwr = New ClassRemoteControlV2AmpBargraph()
        Me.lblJumaBand = New Label()
        Me.lblJumaTemp = New Label()
        Me.lblJumaFault = New Label()
        Me.lblJumaStatus = New Label()
        Me.lblJumaGain = New Label()
        Me.lblJumaVoltCurrent = New Label()
        Me.btnJumaOperate = New ClassRemoteControlV2RigButton()
        Me.btnJumaStandby = New ClassRemoteControlV2RigButton()
        Me.btnJumaGainUp = New ClassRemoteControlV2RigButton()
        Me.btnJumaGainDn = New ClassRemoteControlV2RigButton()
        Me.btnJumaAuto = New ClassRemoteControlV2RigButton()
        Me.tabOmPower = New TabPage()
        Me.cardOmPowerAmp = New ClassRemoteControlV2CardPanel()
        Me.barOmPowerPwr = New ClassRemoteControlV2AmpBargraph()
        Me.barOmPowerSwr = New ClassRemoteControlV2AmpBargraph()
        Me.lblOmPowerBand = New Label()
        Me.lblOmPowerFreq = New Label()
        Me.lblOmPowerTemp = New Label()
        Me.lblOmPowerFault = New Label()
        Me.lblOmPowerStatus = New Label()
        Me.lblOmPowerAnt = New Label()
        Me.lblOmPowerVoltCurrent = New Label()
        Me.btnOmPowerPower = New ClassRemoteControlV2RigButton()
        Me.btnOmPowerOperate = New ClassRemoteControlV2RigButton()
        Me.btnOmPowerStandby = New ClassRemoteControlV2RigButton()
        Me.btnOmPowerReset = New ClassRemoteControlV2RigButton()
        Me.btnOmPowerAntDn = New ClassRemoteControlV2RigButton()
        Me.btnOmPowerAntUp = New ClassRemoteControlV2RigButton()
        Me.tabAcom = New TabPage()
        Me.cardAcomAmp = New ClassRemoteControlV2CardPanel()
        Me.barAcomPwr = New ClassRemoteControlV2AmpBargraph()
        Me.barAcomSwr = New ClassRemoteControlV2AmpBargraph()
        Me.lblAcomBand = New Label()
        Me.lblAcomFreq = New Label()
        Me.lblAcomTemp = New Label()
        Me.lblAcomFault = New Label()
        Me.lblAcomStatus = New Label()
        Me.lblAcomAnt = New Label()
        Me.lblAcomVoltCurrent = New Label()
        Me.btnAcomPower = New ClassRemoteControlV2RigButton()
        Me.btnAcomOperate = New ClassRemoteControlV2RigButton()
        Me.btnAcomStandby = New ClassRemoteControlV2RigButton()
        Me.btnAcomTune = New ClassRemoteControlV2RigButton()
        Me.btnAcomReset = New ClassRemoteControlV2RigButton()
        Me.btnAcomAntDn = New ClassRemoteControlV2RigButton()
        Me.btnAcomAntUp = New ClassRemoteControlV2RigButton()
        Me.tabDu4000 = New TabPage()
        Me.cardDuStatus = New ClassRemoteControlV2CardPanel()
        Me.lblDuTitle = New Label()
        Me.lblDuPower = New Label()
        Me.lblDuFrequency = New Label()
        Me.lblDuSwr = New Label()
        Me.lblDuMeter = New Label()
        Me.lblDuTemperature = New Label()
        Me.lblDuAntenna = New Label()
        Me.lblDuCat = New Label()
        Me.lblDuFan = New Label()
        Me.lblDuFault = New Label()
        Me.cardDuControl = New ClassRemoteControlV2CardPanel()
        Me.btnDuPowerOn = New ClassRemoteControlV2RigButton()
        Me.btnDuPowerOff = New ClassRemoteControlV2RigButton()
        Me.btnDuCatActive = New ClassRemoteControlV2RigButton()
        Me.btnDuCatPassive = New ClassRemoteControlV2RigButton()
        Me.cardDuAntenna = New ClassRemoteControlV2CardPanel()
        Me.lblDuTuned = New Label()
        Me.lblDuDirect = New Label()
        Me.btnDuPos1 = New ClassRemoteControlV2RigButton()
        Me.btnDuPos2 = New ClassRemoteControlV2RigButton()
        Me.btnDuPos3 = New ClassRemoteControlV2RigButton()
        Me.btnDuPos4 = New ClassRemoteControlV2RigButton()
        Me.btnDuPos5 = New ClassRemoteControlV2RigButton()
        Me.btnDuPos6 = New ClassRemoteControlV2RigButton()
        Me.btnDuPos7 = New ClassRemoteControlV2RigButton()
        Me.btnDuPos8 = New ClassRemoteControlV2RigButton()
        Me.btnDuPos9 = New ClassRemoteControlV2RigButton()
        Me.tabStackMax = New TabPage()
        Me.cardStackStatus = New ClassRemoteControlV2CardPanel()
        Me.lblStackTitle = New Label()
        Me.lblStackSelection = New Label()
        Me.lblStackInfo = New Label()
        Me.cardStackAntennas = New ClassRemoteControlV2CardPanel()
        Me.lblStackAntTitle = New Label()
        Me.btnStackAnt1 = New ClassRemoteControlV2RigButton()
        Me.btnStackAnt2 = New ClassRemoteControlV2RigButton()
        Me.btnStackAnt3 = New ClassRemoteControlV2RigButton()
        Me.btnStackAnt4 = New ClassRemoteControlV2RigButton()
        Me.btnStackAll = New ClassRemoteControlV2RigButton()
        Me.cardStackOptions = New ClassRemoteControlV2CardPanel()
        Me.lblStackOptTitle = New Label()
        Me.btnStackSplit = New ClassRemoteControlV2RigButton()
        Me.btnStackBop1 = New ClassRemoteControlV2RigButton()
        Me.btnStackBop2 = New ClassRemoteControlV2RigButton()
        Me.btnStackAux = New ClassRemoteControlV2RigButton()
        Me.btnStackMem1 = New ClassRemoteControlV2RigButton()
        Me.btnStackMem2 = New ClassRemoteControlV2RigButton()
        Me.btnStackMem3 = New ClassRemoteControlV2RigButton()
        Me.btnStackMem4 = New ClassRemoteControlV2RigButton()
        Me.cardBandPanel = New ClassRemoteControlV2CardPanel()
        Me.lblBandPanelFreq = New Label()
        Me.cardLinkFault = New ClassRemoteControlV2CardPanel()
        Me.lblLinkFault = New Label()
        Me.btnBandFreqDown = New ClassRemoteControlV2RigButton()
        Me.btnBandFreqUp = New ClassRemoteControlV2RigButton()
        Me.btnBandTrack = New ClassRemoteControlV2RigButton()
        Me.btnBand160 = New ClassRemoteControlV2RigButton()
        Me.btnBand80 = New ClassRemoteControlV2RigButton()
        Me.btnBand60 = New ClassRemoteControlV2RigButton()
        Me.btnBand40 = New ClassRemoteControlV2RigButton()
        Me.btnBand30 = New ClassRemoteControlV2RigButton()
        Me.btnBand20 = New ClassRemoteControlV2RigButton()
        Me.btnBand17 = New ClassRemoteControlV2RigButton()
        Me.btnBand15 = New ClassRemoteControlV2RigButton()
        Me.btnBand12 = New ClassRemoteControlV2RigButton()
        Me.btnBand10 = New ClassRemoteControlV2RigButton()
        Me.btnBand6 = New ClassRemoteControlV2RigButton()
        Me.tabControl1.SuspendLayout()
        Me.tabSpeExpert.SuspendLayout()
        Me.cardSpeAmp.SuspendLayout()
        Me.cardSpeTuner.SuspendLayout()
        Me.tabKpaKat.SuspendLayout()
        Me.cardKpaKatAmp.SuspendLayout()
        Me.cardKpaKatTuner.SuspendLayout()
        Me.tabKpaOnly.SuspendLayout()
        Me.cardKpaOnly.SuspendLayout()
        Me.tabKatOnly.SuspendLayout()
        Me.cardKatOnly.SuspendLayout()
        Me.tabKpa1500.SuspendLayout()
        Me.cardKpa1500Amp.SuspendLayout()
        Me.cardKpa1500Tuner.SuspendLayout()
        Me.tabUltrabeam.SuspendLayout()
        Me.cardUbStatus.SuspendLayout()
        Me.cardUbControl.SuspendLayout()
        Me.tabRf2ks.SuspendLayout()
        Me.cardRf2ksAmp.SuspendLayout()
        Me.cardRf2ksTuner.SuspendLayout()
        Me.tabJuma.SuspendLayout()
        Me.cardJumaAmp.SuspendLayout()
        Me.tabOmPower.SuspendLayout()
        Me.cardOmPowerAmp.SuspendLayout()
        Me.tabAcom.SuspendLayout()
        Me.cardAcomAmp.SuspendLayout()
        Me.tabDu4000.SuspendLayout()
        Me.cardDuStatus.SuspendLayout()
        Me.cardDuControl.SuspendLayout()
        Me.cardDuAntenna.SuspendLayout()
        Me.tabStackMax.SuspendLayout()
        Me.cardStackStatus.SuspendLayout()
        Me.cardStackAntennas.SuspendLayout()
        Me.cardStackOptions.SuspendLayout()
        Me.cardBandPanel.SuspendLayout()
        Me.cardLinkFault.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabControl1
        '
        Me.tabControl1.Controls.Add(Me.tabSpeExpert)
        Me.tabControl1.Controls.Add(Me.tabKpaKat)
        Me.tabControl1.Controls.Add(Me.tabKpaOnly)
        Me.tabControl1.Controls.Add(Me.tabKatOnly)
        Me.tabControl1.Controls.Add(Me.tabKpa1500)
        Me.tabControl1.Controls.Add(Me.tabUltrabeam)
        Me.tabControl1.Controls.Add(Me.tabRf2ks)
        Me.tabControl1.Controls.Add(Me.tabJuma)
        Me.tabControl1.Controls.Add(Me.tabOmPower)
        Me.tabControl1.Controls.Add(Me.tabAcom)
        Me.tabControl1.Controls.Add(Me.tabDu4000)
        Me.tabControl1.Controls.Add(Me.tabStackMax)
        Me.tabControl1.Dock = DockStyle.Fill
        Me.tabControl1.Location = New Point(3, 48)
        Me.tabControl1.Margin = New Padding(3, 2, 3, 2)
        Me.tabControl1.Name = "tabControl1"
        Me.tabControl1.SelectedIndex = 0
        Me.tabControl1.Size = New Size(466, 401)
        Me.tabControl1.TabIndex = 0
        '
        'tabSpeExpert
        '
        Me.tabSpeExpert.Controls.Add(Me.cardSpeAmp)
        Me.tabSpeExpert.Controls.Add(Me.cardSpeTuner)
        Me.tabSpeExpert.Location = New Point(4, 24)
        Me.tabSpeExpert.Margin = New Padding(3, 2, 3, 2)
        Me.tabSpeExpert.Name = "tabSpeExpert"
        Me.tabSpeExpert.Size = New Size(458, 333)
        Me.tabSpeExpert.TabIndex = 0
        Me.tabSpeExpert.Text = "SPE Expert"
        '
        'cardSpeAmp
        '
        Me.cardSpeAmp.Controls.Add(Me.lblSpeAmpTitle)
        Me.cardSpeAmp.Controls.Add(Me.barSpePwr)
        Me.cardSpeAmp.Controls.Add(Me.barSpeSwr)
        Me.cardSpeAmp.Controls.Add(Me.lblSpeBand)
        Me.cardSpeAmp.Controls.Add(Me.lblSpeStatus)
        Me.cardSpeAmp.Controls.Add(Me.lblSpeFault)
        Me.cardSpeAmp.Controls.Add(Me.lblSpeTemp)
        Me.cardSpeAmp.Controls.Add(Me.lblSpeRxTx)
        Me.cardSpeAmp.Controls.Add(Me.lblSpeInput)
        Me.cardSpeAmp.Controls.Add(Me.btnSpeOperate)
        Me.cardSpeAmp.Controls.Add(Me.btnSpeStandby)
        Me.cardSpeAmp.Controls.Add(Me.lblSpePwrLevel)
        Me.cardSpeAmp.Controls.Add(Me.btnSpePwrCycle)
        Me.cardSpeAmp.Controls.Add(Me.btnSpeInput)
        Me.cardSpeAmp.Controls.Add(Me.btnSpePowerOn)
        Me.cardSpeAmp.Location = New Point(4, 3)
        Me.cardSpeAmp.Margin = New Padding(4, 3, 4, 3)
        Me.cardSpeAmp.Name = "cardSpeAmp"
        Me.cardSpeAmp.Size = New Size(452, 183)
        Me.cardSpeAmp.TabIndex = 0
        '
        'lblSpeAmpTitle
        '
        Me.lblSpeAmpTitle.AutoSize = True
        Me.lblSpeAmpTitle.Font = New Font("Segoe UI", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblSpeAmpTitle.Location = New Point(12, 6)
        Me.lblSpeAmpTitle.Name = "lblSpeAmpTitle"
        Me.lblSpeAmpTitle.Size = New Size(65, LinkFaultLineHeight)
        Me.lblSpeAmpTitle.TabIndex = 0
        Me.lblSpeAmpTitle.Text = "Amplifier"
        '
        'barSpePwr
        '
        Me.barSpePwr.Location = New Point(12, 27)
        Me.barSpePwr.Name = "barSpePwr"
        Me.barSpePwr.Size = New Size(428, 31)
        Me.barSpePwr.TabIndex = 1
        Me.barSpePwr.TabStop = False
        '
        'barSpeSwr
        '
        Me.barSpeSwr.Kind = AmpBargraphKind.Swr
        Me.barSpeSwr.Location = New Point(12, 60)
        Me.barSpeSwr.Name = "barSpeSwr"
        Me.barSpeSwr.Size = New Size(428, 31)
        Me.barSpeSwr.TabIndex = 2
        Me.barSpeSwr.TabStop = False
        '
        'lblSpeBand
        '
        Me.lblSpeBand.AutoSize = True
        Me.lblSpeBand.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblSpeBand.Location = New Point(213, 95)
        Me.lblSpeBand.Name = "lblSpeBand"
        Me.lblSpeBand.Size = New Size(58, LinkFaultLineHeight)
        Me.lblSpeBand.TabIndex = 3
        Me.lblSpeBand.Text = "Band: ---"
        '
        'lblSpeStatus
        '
        Me.lblSpeStatus.AutoSize = True
        Me.lblSpeStatus.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblSpeStatus.Location = New Point(12, 95)
        Me.lblSpeStatus.Name = "lblSpeStatus"
        Me.lblSpeStatus.Size = New Size(73, LinkFaultLineHeight)
        Me.lblSpeStatus.TabIndex = 4
        Me.lblSpeStatus.Text = "STANDBY"
        '
        'lblSpeFault
        '
        Me.lblSpeFault.AutoSize = True
        Me.lblSpeFault.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblSpeFault.Location = New Point(213, 114)
        Me.lblSpeFault.Name = "lblSpeFault"
        Me.lblSpeFault.Size = New Size(66, LinkFaultLineHeight)
        Me.lblSpeFault.TabIndex = 5
        Me.lblSpeFault.Text = "Fault: OK"
        '
        'lblSpeTemp
        '
        Me.lblSpeTemp.AutoSize = True
        Me.lblSpeTemp.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblSpeTemp.Location = New Point(12, 114)
        Me.lblSpeTemp.Name = "lblSpeTemp"
        Me.lblSpeTemp.Size = New Size(62, LinkFaultLineHeight)
        Me.lblSpeTemp.TabIndex = 6
        Me.lblSpeTemp.Text = "Temp: ---"
        '
        'lblSpeRxTx
        '
        Me.lblSpeRxTx.AutoSize = True
        Me.lblSpeRxTx.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblSpeRxTx.Location = New Point(122, 95)
        Me.lblSpeRxTx.Name = "lblSpeRxTx"
        Me.lblSpeRxTx.Size = New Size(42, LinkFaultLineHeight)
        Me.lblSpeRxTx.TabIndex = 11
        Me.lblSpeRxTx.Text = "RX"
        '
        'lblSpeInput
        '
        Me.lblSpeInput.AutoSize = True
        Me.lblSpeInput.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblSpeInput.Location = New Point(122, 114)
        Me.lblSpeInput.Name = "lblSpeInput"
        Me.lblSpeInput.Size = New Size(65, LinkFaultLineHeight)
        Me.lblSpeInput.TabIndex = 12
        Me.lblSpeInput.Text = "Input: ---"
        '
        'btnSpeOperate
        '
        Me.btnSpeOperate.Location = New Point(12, 137)
        Me.btnSpeOperate.Margin = New Padding(4)
        Me.btnSpeOperate.Name = "btnSpeOperate"
        Me.btnSpeOperate.Size = New Size(85, 36)
        Me.btnSpeOperate.TabIndex = 7
        Me.btnSpeOperate.Caption = "Operate"
        '
        'btnSpeStandby
        '
        Me.btnSpeStandby.Location = New Point(105, 137)
        Me.btnSpeStandby.Margin = New Padding(4)
        Me.btnSpeStandby.Name = "btnSpeStandby"
        Me.btnSpeStandby.Size = New Size(87, 36)
        Me.btnSpeStandby.TabIndex = 8
        Me.btnSpeStandby.Caption = "Standby"
        '
        'lblSpePwrLevel
        '
        Me.lblSpePwrLevel.AutoSize = True
        Me.lblSpePwrLevel.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblSpePwrLevel.Location = New Point(316, 95)
        Me.lblSpePwrLevel.Name = "lblSpePwrLevel"
        Me.lblSpePwrLevel.Size = New Size(58, LinkFaultLineHeight)
        Me.lblSpePwrLevel.TabIndex = 9
        Me.lblSpePwrLevel.Text = "Level: ---"
        '
        'btnSpePwrCycle
        '
        Me.btnSpePwrCycle.Location = New Point(281, 137)
        Me.btnSpePwrCycle.Margin = New Padding(4)
        Me.btnSpePwrCycle.Name = "btnSpePwrCycle"
        Me.btnSpePwrCycle.Size = New Size(71, 36)
        Me.btnSpePwrCycle.TabIndex = 10
        Me.btnSpePwrCycle.Caption = "Level"
        '
        'btnSpeInput
        '
        Me.btnSpeInput.Location = New Point(200, 137)
        Me.btnSpeInput.Margin = New Padding(4)
        Me.btnSpeInput.Name = "btnSpeInput"
        Me.btnSpeInput.Size = New Size(73, 36)
        Me.btnSpeInput.TabIndex = 13
        Me.btnSpeInput.Caption = "Input"
        '
        'cardSpeTuner
        '
        Me.cardSpeTuner.Controls.Add(Me.lblSpeTunerTitle)
        Me.cardSpeTuner.Controls.Add(Me.lblSpeTunerSwr)
        Me.cardSpeTuner.Controls.Add(Me.lblSpeTunerAnt)
        Me.cardSpeTuner.Controls.Add(Me.lblSpeBypass)
        Me.cardSpeTuner.Controls.Add(Me.lblSpeInTune)
        Me.cardSpeTuner.Controls.Add(Me.btnSpeTune)
        Me.cardSpeTuner.Controls.Add(Me.btnSpeAntNext)
        Me.cardSpeTuner.Location = New Point(4, 199)
        Me.cardSpeTuner.Margin = New Padding(4, 3, 4, 3)
        Me.cardSpeTuner.Name = "cardSpeTuner"
        Me.cardSpeTuner.Size = New Size(452, 96)
        Me.cardSpeTuner.TabIndex = 11
        '
        'lblSpeTunerTitle
        '
        Me.lblSpeTunerTitle.AutoSize = True
        Me.lblSpeTunerTitle.Font = New Font("Segoe UI", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblSpeTunerTitle.Location = New Point(12, 6)
        Me.lblSpeTunerTitle.Name = "lblSpeTunerTitle"
        Me.lblSpeTunerTitle.Size = New Size(42, LinkFaultLineHeight)
        Me.lblSpeTunerTitle.TabIndex = 0
        Me.lblSpeTunerTitle.Text = "Tuner"
        '
        'lblSpeTunerSwr
        '
        Me.lblSpeTunerSwr.AutoSize = True
        Me.lblSpeTunerSwr.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblSpeTunerSwr.Location = New Point(12, 25)
        Me.lblSpeTunerSwr.Name = "lblSpeTunerSwr"
        Me.lblSpeTunerSwr.Size = New Size(55, LinkFaultLineHeight)
        Me.lblSpeTunerSwr.TabIndex = 1
        Me.lblSpeTunerSwr.Text = "SWR: ---"
        '
        'lblSpeTunerAnt
        '
        Me.lblSpeTunerAnt.AutoSize = True
        Me.lblSpeTunerAnt.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblSpeTunerAnt.Location = New Point(122, 25)
        Me.lblSpeTunerAnt.Name = "lblSpeTunerAnt"
        Me.lblSpeTunerAnt.Size = New Size(45, LinkFaultLineHeight)
        Me.lblSpeTunerAnt.TabIndex = 2
        Me.lblSpeTunerAnt.Text = "Ant: ---"
        '
        'lblSpeBypass
        '
        Me.lblSpeBypass.AutoSize = True
        Me.lblSpeBypass.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblSpeBypass.ForeColor = Color.FromArgb(CByte(255), CByte(185), CByte(50))
        Me.lblSpeBypass.Location = New Point(236, 25)
        Me.lblSpeBypass.Name = "lblSpeBypass"
        Me.lblSpeBypass.Size = New Size(61, LinkFaultLineHeight)
        Me.lblSpeBypass.TabIndex = 3
        Me.lblSpeBypass.Text = "BYPASS"
        Me.lblSpeBypass.Visible = False
        '
        'lblSpeInTune
        '
        Me.lblSpeInTune.AutoSize = True
        Me.lblSpeInTune.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblSpeInTune.ForeColor = Color.FromArgb(CByte(100), CByte(245), CByte(130))
        Me.lblSpeInTune.Location = New Point(306, 25)
        Me.lblSpeInTune.Name = "lblSpeInTune"
        Me.lblSpeInTune.Size = New Size(58, LinkFaultLineHeight)
        Me.lblSpeInTune.TabIndex = 4
        Me.lblSpeInTune.Text = "TUNING"
        Me.lblSpeInTune.Visible = False
        '
        'btnSpeTune
        '
        Me.btnSpeTune.Location = New Point(12, 46)
        Me.btnSpeTune.Margin = New Padding(4)
        Me.btnSpeTune.Name = "btnSpeTune"
        Me.btnSpeTune.Size = New Size(64, 36)
        Me.btnSpeTune.TabIndex = 5
        Me.btnSpeTune.Caption = "Tune"
        '
        'btnSpeAntNext
        '
        Me.btnSpeAntNext.Location = New Point(105, 46)
        Me.btnSpeAntNext.Margin = New Padding(4)
        Me.btnSpeAntNext.Name = "btnSpeAntNext"
        Me.btnSpeAntNext.Size = New Size(91, 36)
        Me.btnSpeAntNext.TabIndex = 6
        Me.btnSpeAntNext.Caption = "Ant Next"
        '
        'btnSpePowerOn
        '
        Me.btnSpePowerOn.Location = New Point(360, 137)
        Me.btnSpePowerOn.Margin = New Padding(4)
        Me.btnSpePowerOn.Name = "btnSpePowerOn"
        Me.btnSpePowerOn.Size = New Size(80, 36)
        Me.btnSpePowerOn.TabIndex = 9
        Me.btnSpePowerOn.Caption = "Power"
        Me.btnSpePowerOn.Visible = True
        '
        'tabKpaKat
        '
        Me.tabKpaKat.Controls.Add(Me.cardKpaKatAmp)
        Me.tabKpaKat.Controls.Add(Me.cardKpaKatTuner)
        Me.cardKpaKatAmp.Controls.Add(Me.btnKpaKatPowerOn)
        Me.tabKpaKat.Controls.Add(Me.btnKpaKatPowerOff)
        Me.tabKpaKat.Location = New Point(4, 24)
        Me.tabKpaKat.Margin = New Padding(3, 2, 3, 2)
        Me.tabKpaKat.Name = "tabKpaKat"
        Me.tabKpaKat.Size = New Size(458, 333)
        Me.tabKpaKat.TabIndex = 1
        Me.tabKpaKat.Text = "KPA + KAT"
        '
        'cardKpaKatAmp
        '
        Me.cardKpaKatAmp.Controls.Add(Me.lblKpaKatAmpTitle)
        Me.cardKpaKatAmp.Controls.Add(Me.barKpaKatPwr)
        Me.cardKpaKatAmp.Controls.Add(Me.barKpaKatSwr)
        Me.cardKpaKatAmp.Controls.Add(Me.lblKpaKatBand)
        Me.cardKpaKatAmp.Controls.Add(Me.lblKpaKatStatus)
        Me.cardKpaKatAmp.Controls.Add(Me.lblKpaKatFault)
        Me.cardKpaKatAmp.Controls.Add(Me.lblKpaKatTemp)
        Me.cardKpaKatAmp.Controls.Add(Me.btnKpaKatOperate)
        Me.cardKpaKatAmp.Controls.Add(Me.btnKpaKatStandby)
        Me.cardKpaKatAmp.Location = New Point(4, 3)
        Me.cardKpaKatAmp.Margin = New Padding(4, 3, 4, 3)
        Me.cardKpaKatAmp.Name = "cardKpaKatAmp"
        Me.cardKpaKatAmp.Size = New Size(452, 183)
        Me.cardKpaKatAmp.TabIndex = 0
        '
        'lblKpaKatAmpTitle
        '
        Me.lblKpaKatAmpTitle.AutoSize = True
        Me.lblKpaKatAmpTitle.Font = New Font("Segoe UI", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpaKatAmpTitle.Location = New Point(12, 6)
        Me.lblKpaKatAmpTitle.Name = "lblKpaKatAmpTitle"
        Me.lblKpaKatAmpTitle.Size = New Size(65, LinkFaultLineHeight)
        Me.lblKpaKatAmpTitle.TabIndex = 0
        Me.lblKpaKatAmpTitle.Text = "Amplifier"
        '
        'barKpaKatPwr
        '
        Me.barKpaKatPwr.Location = New Point(12, 27)
        Me.barKpaKatPwr.Name = "barKpaKatPwr"
        Me.barKpaKatPwr.Size = New Size(428, 31)
        Me.barKpaKatPwr.TabIndex = 1
        Me.barKpaKatPwr.TabStop = False
        '
        'barKpaKatSwr
        '
        Me.barKpaKatSwr.Kind = AmpBargraphKind.Swr
        Me.barKpaKatSwr.Location = New Point(12, 60)
        Me.barKpaKatSwr.Name = "barKpaKatSwr"
        Me.barKpaKatSwr.Size = New Size(428, 31)
        Me.barKpaKatSwr.TabIndex = 2
        Me.barKpaKatSwr.TabStop = False
        '
        'lblKpaKatBand
        '
        Me.lblKpaKatBand.AutoSize = True
        Me.lblKpaKatBand.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpaKatBand.Location = New Point(122, 95)
        Me.lblKpaKatBand.Name = "lblKpaKatBand"
        Me.lblKpaKatBand.Size = New Size(58, LinkFaultLineHeight)
        Me.lblKpaKatBand.TabIndex = 3
        Me.lblKpaKatBand.Text = "Band: ---"
        '
        'lblKpaKatStatus
        '
        Me.lblKpaKatStatus.AutoSize = True
        Me.lblKpaKatStatus.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpaKatStatus.Location = New Point(12, 95)
        Me.lblKpaKatStatus.Name = "lblKpaKatStatus"
        Me.lblKpaKatStatus.Size = New Size(73, LinkFaultLineHeight)
        Me.lblKpaKatStatus.TabIndex = 4
        Me.lblKpaKatStatus.Text = "STANDBY"
        '
        'lblKpaKatFault
        '
        Me.lblKpaKatFault.AutoSize = True
        Me.lblKpaKatFault.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpaKatFault.Location = New Point(12, 114)
        Me.lblKpaKatFault.Name = "lblKpaKatFault"
        Me.lblKpaKatFault.Size = New Size(66, LinkFaultLineHeight)
        Me.lblKpaKatFault.TabIndex = 5
        Me.lblKpaKatFault.Text = "Fault: OK"
        '
        'lblKpaKatTemp
        '
        Me.lblKpaKatTemp.AutoSize = True
        Me.lblKpaKatTemp.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpaKatTemp.Location = New Point(236, 95)
        Me.lblKpaKatTemp.Name = "lblKpaKatTemp"
        Me.lblKpaKatTemp.Size = New Size(62, LinkFaultLineHeight)
        Me.lblKpaKatTemp.TabIndex = 6
        Me.lblKpaKatTemp.Text = "Temp: ---"
        '
        'btnKpaKatOperate
        '
        Me.btnKpaKatOperate.Location = New Point(12, 137)
        Me.btnKpaKatOperate.Margin = New Padding(4)
        Me.btnKpaKatOperate.Name = "btnKpaKatOperate"
        Me.btnKpaKatOperate.Size = New Size(85, 36)
        Me.btnKpaKatOperate.TabIndex = 7
        Me.btnKpaKatOperate.Caption = "Operate"
        '
        'btnKpaKatStandby
        '
        Me.btnKpaKatStandby.Location = New Point(105, 137)
        Me.btnKpaKatStandby.Margin = New Padding(4)
        Me.btnKpaKatStandby.Name = "btnKpaKatStandby"
        Me.btnKpaKatStandby.Size = New Size(87, 36)
        Me.btnKpaKatStandby.TabIndex = 8
        Me.btnKpaKatStandby.Caption = "Standby"
        '
        'cardKpaKatTuner
        '
        Me.cardKpaKatTuner.Controls.Add(Me.lblKpaKatTunerTitle)
        Me.cardKpaKatTuner.Controls.Add(Me.lblKpaKatTunerSwr)
        Me.cardKpaKatTuner.Controls.Add(Me.lblKpaKatTunerAnt)
        Me.cardKpaKatTuner.Controls.Add(Me.lblKpaKatBypass)
        Me.cardKpaKatTuner.Controls.Add(Me.lblKpaKatInTune)
        Me.cardKpaKatTuner.Controls.Add(Me.btnKpaKatTune)
        Me.cardKpaKatTuner.Controls.Add(Me.btnKpaKatAnt1)
        Me.cardKpaKatTuner.Controls.Add(Me.btnKpaKatAnt2)
        Me.cardKpaKatTuner.Controls.Add(Me.btnKpaKatAnt3)
        Me.cardKpaKatTuner.Controls.Add(Me.btnKpaKatModeAuto)
        Me.cardKpaKatTuner.Controls.Add(Me.btnKpaKatModeMan)
        Me.cardKpaKatTuner.Controls.Add(Me.btnKpaKatModeByp)
        Me.cardKpaKatTuner.Controls.Add(Me.btnKpaKatTunerPower)
        Me.cardKpaKatTuner.Location = New Point(2, 190)
        Me.cardKpaKatTuner.Margin = New Padding(4, 3, 4, 3)
        Me.cardKpaKatTuner.Name = "cardKpaKatTuner"
        Me.cardKpaKatTuner.Size = New Size(452, 136)
        Me.cardKpaKatTuner.TabIndex = 11
        '
        'lblKpaKatTunerTitle
        '
        Me.lblKpaKatTunerTitle.AutoSize = True
        Me.lblKpaKatTunerTitle.Font = New Font("Segoe UI", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpaKatTunerTitle.Location = New Point(12, 6)
        Me.lblKpaKatTunerTitle.Name = "lblKpaKatTunerTitle"
        Me.lblKpaKatTunerTitle.Size = New Size(42, LinkFaultLineHeight)
        Me.lblKpaKatTunerTitle.TabIndex = 0
        Me.lblKpaKatTunerTitle.Text = "Tuner"
        '
        'lblKpaKatTunerSwr
        '
        Me.lblKpaKatTunerSwr.AutoSize = True
        Me.lblKpaKatTunerSwr.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpaKatTunerSwr.Location = New Point(12, 25)
        Me.lblKpaKatTunerSwr.Name = "lblKpaKatTunerSwr"
        Me.lblKpaKatTunerSwr.Size = New Size(55, LinkFaultLineHeight)
        Me.lblKpaKatTunerSwr.TabIndex = 1
        Me.lblKpaKatTunerSwr.Text = "SWR: ---"
        '
        'lblKpaKatTunerAnt
        '
        Me.lblKpaKatTunerAnt.AutoSize = True
        Me.lblKpaKatTunerAnt.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpaKatTunerAnt.Location = New Point(122, 25)
        Me.lblKpaKatTunerAnt.Name = "lblKpaKatTunerAnt"
        Me.lblKpaKatTunerAnt.Size = New Size(45, LinkFaultLineHeight)
        Me.lblKpaKatTunerAnt.TabIndex = 2
        Me.lblKpaKatTunerAnt.Text = "Ant: ---"
        '
        'lblKpaKatBypass
        '
        Me.lblKpaKatBypass.AutoSize = True
        Me.lblKpaKatBypass.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpaKatBypass.ForeColor = Color.FromArgb(CByte(255), CByte(185), CByte(50))
        Me.lblKpaKatBypass.Location = New Point(236, 25)
        Me.lblKpaKatBypass.Name = "lblKpaKatBypass"
        Me.lblKpaKatBypass.Size = New Size(61, LinkFaultLineHeight)
        Me.lblKpaKatBypass.TabIndex = 3
        Me.lblKpaKatBypass.Text = "BYPASS"
        Me.lblKpaKatBypass.Visible = False
        '
        'lblKpaKatInTune
        '
        Me.lblKpaKatInTune.AutoSize = True
        Me.lblKpaKatInTune.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpaKatInTune.ForeColor = Color.FromArgb(CByte(100), CByte(245), CByte(130))
        Me.lblKpaKatInTune.Location = New Point(306, 25)
        Me.lblKpaKatInTune.Name = "lblKpaKatInTune"
        Me.lblKpaKatInTune.Size = New Size(58, LinkFaultLineHeight)
        Me.lblKpaKatInTune.TabIndex = 4
        Me.lblKpaKatInTune.Text = "TUNING"
        Me.lblKpaKatInTune.Visible = False
        '
        'btnKpaKatTune
        '
        Me.btnKpaKatTune.Location = New Point(12, 46)
        Me.btnKpaKatTune.Margin = New Padding(4)
        Me.btnKpaKatTune.Name = "btnKpaKatTune"
        Me.btnKpaKatTune.Size = New Size(64, 36)
        Me.btnKpaKatTune.TabIndex = 5
        Me.btnKpaKatTune.Caption = "Tune"
        '
        'btnKpaKatAnt1
        '
        Me.btnKpaKatAnt1.Location = New Point(88, 46)
        Me.btnKpaKatAnt1.Margin = New Padding(4)
        Me.btnKpaKatAnt1.Name = "btnKpaKatAnt1"
        Me.btnKpaKatAnt1.Size = New Size(64, 36)
        Me.btnKpaKatAnt1.TabIndex = 6
        Me.btnKpaKatAnt1.Caption = "Ant1"


        Me.btnKpaKatAnt2.Location = New Point(154, 46)
        Me.btnKpaKatAnt2.Margin = New Padding(4)
        Me.btnKpaKatAnt2.Name = "btnKpaKatAnt2"
        Me.btnKpaKatAnt2.Size = New Size(64, 36)
        Me.btnKpaKatAnt2.TabIndex = 7
        Me.btnKpaKatAnt2.Caption = "Ant2"


        Me.btnKpaKatAnt3.Location = New Point(220, 46)
        Me.btnKpaKatAnt3.Margin = New Padding(4)
        Me.btnKpaKatAnt3.Name = "btnKpaKatAnt3"
        Me.btnKpaKatAnt3.Size = New Size(64, 36)
        Me.btnKpaKatAnt3.TabIndex = 8
        Me.btnKpaKatAnt3.Caption = "Ant3"
        '
        'btnKpaKatModeAuto
        '
        Me.btnKpaKatModeAuto.Location = New Point(12, 90)
        Me.btnKpaKatModeAuto.Margin = New Padding(4)
        Me.btnKpaKatModeAuto.Name = "btnKpaKatModeAuto"
        Me.btnKpaKatModeAuto.Size = New Size(64, 36)
        Me.btnKpaKatModeAuto.TabIndex = 9
        Me.btnKpaKatModeAuto.Caption = "Auto"
        '
        'btnKpaKatModeMan
        '
        Me.btnKpaKatModeMan.Location = New Point(80, 90)
        Me.btnKpaKatModeMan.Margin = New Padding(4)
        Me.btnKpaKatModeMan.Name = "btnKpaKatModeMan"
        Me.btnKpaKatModeMan.Size = New Size(75, 36)
        Me.btnKpaKatModeMan.TabIndex = 10
        Me.btnKpaKatModeMan.Caption = "Manual"
        '
        'btnKpaKatModeByp
        '
        Me.btnKpaKatModeByp.Location = New Point(159, 90)
        Me.btnKpaKatModeByp.Margin = New Padding(4)
        Me.btnKpaKatModeByp.Name = "btnKpaKatModeByp"
        Me.btnKpaKatModeByp.Size = New Size(75, 36)
        Me.btnKpaKatModeByp.TabIndex = 13
        Me.btnKpaKatModeByp.Caption = "Bypass"
        '
        'btnKpaKatTunerPower
        '
        Me.btnKpaKatTunerPower.Location = New Point(348, 90)
        Me.btnKpaKatTunerPower.Margin = New Padding(4)
        Me.btnKpaKatTunerPower.Name = "btnKpaKatTunerPower"
        Me.btnKpaKatTunerPower.Size = New Size(96, 36)
        Me.btnKpaKatTunerPower.TabIndex = 14
        Me.btnKpaKatTunerPower.Caption = "Power"
        '
        'btnKpaKatPowerOn
        '
        Me.btnKpaKatPowerOn.Location = New Point(346, 137)
        Me.btnKpaKatPowerOn.Margin = New Padding(4)
        Me.btnKpaKatPowerOn.Name = "btnKpaKatPowerOn"
        Me.btnKpaKatPowerOn.Size = New Size(96, 36)
        Me.btnKpaKatPowerOn.TabIndex = 9
        Me.btnKpaKatPowerOn.Caption = "Power"
        Me.btnKpaKatPowerOn.Visible = True
        '
        'btnKpaKatPowerOff
        '
        Me.btnKpaKatPowerOff.Location = New Point(298, 188)
        Me.btnKpaKatPowerOff.Margin = New Padding(4)
        Me.btnKpaKatPowerOff.Name = "btnKpaKatPowerOff"
        Me.btnKpaKatPowerOff.Size = New Size(102, 36)
        Me.btnKpaKatPowerOff.TabIndex = 10
        Me.btnKpaKatPowerOff.Caption = "Power Off"
        Me.btnKpaKatPowerOff.Visible = False
        '
        'tabKpaOnly
        '
        Me.tabKpaOnly.Controls.Add(Me.cardKpaOnly)
        Me.cardKpaOnly.Controls.Add(Me.btnKpaOnlyPowerOn)
        Me.tabKpaOnly.Controls.Add(Me.btnKpaOnlyPowerOff)
        Me.tabKpaOnly.Location = New Point(4, 24)
        Me.tabKpaOnly.Margin = New Padding(3, 2, 3, 2)
        Me.tabKpaOnly.Name = "tabKpaOnly"
        Me.tabKpaOnly.Size = New Size(458, 333)
        Me.tabKpaOnly.TabIndex = 2
        Me.tabKpaOnly.Text = "KPA Only"
        '
        'cardKpaOnly
        '
        Me.cardKpaOnly.Controls.Add(Me.lblKpaOnlyTitle)
        Me.cardKpaOnly.Controls.Add(Me.barKpaOnlyPwr)
        Me.cardKpaOnly.Controls.Add(Me.barKpaOnlySwr)
        Me.cardKpaOnly.Controls.Add(Me.lblKpaOnlyBand)
        Me.cardKpaOnly.Controls.Add(Me.lblKpaOnlyStatus)
        Me.cardKpaOnly.Controls.Add(Me.lblKpaOnlyFault)
        Me.cardKpaOnly.Controls.Add(Me.lblKpaOnlyTemp)
        Me.cardKpaOnly.Controls.Add(Me.btnKpaOnlyOperate)
        Me.cardKpaOnly.Controls.Add(Me.btnKpaOnlyStandby)
        Me.cardKpaOnly.Location = New Point(6, 3)
        Me.cardKpaOnly.Margin = New Padding(4, 3, 4, 3)
        Me.cardKpaOnly.Name = "cardKpaOnly"
        Me.cardKpaOnly.Size = New Size(452, 185)
        Me.cardKpaOnly.TabIndex = 0
        '
        'lblKpaOnlyTitle
        '
        Me.lblKpaOnlyTitle.AutoSize = True
        Me.lblKpaOnlyTitle.Font = New Font("Segoe UI", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpaOnlyTitle.Location = New Point(12, 6)
        Me.lblKpaOnlyTitle.Name = "lblKpaOnlyTitle"
        Me.lblKpaOnlyTitle.Size = New Size(65, LinkFaultLineHeight)
        Me.lblKpaOnlyTitle.TabIndex = 0
        Me.lblKpaOnlyTitle.Text = "Amplifier"
        '
        'barKpaOnlyPwr
        '
        Me.barKpaOnlyPwr.Location = New Point(12, 27)
        Me.barKpaOnlyPwr.Name = "barKpaOnlyPwr"
        Me.barKpaOnlyPwr.Size = New Size(428, 31)
        Me.barKpaOnlyPwr.TabIndex = 1
        Me.barKpaOnlyPwr.TabStop = False
        '
        'barKpaOnlySwr
        '
        Me.barKpaOnlySwr.Kind = AmpBargraphKind.Swr
        Me.barKpaOnlySwr.Location = New Point(12, 60)
        Me.barKpaOnlySwr.Name = "barKpaOnlySwr"
        Me.barKpaOnlySwr.Size = New Size(428, 31)
        Me.barKpaOnlySwr.TabIndex = 2
        Me.barKpaOnlySwr.TabStop = False
        '
        'lblKpaOnlyBand
        '
        Me.lblKpaOnlyBand.AutoSize = True
        Me.lblKpaOnlyBand.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpaOnlyBand.Location = New Point(122, 95)
        Me.lblKpaOnlyBand.Name = "lblKpaOnlyBand"
        Me.lblKpaOnlyBand.Size = New Size(58, LinkFaultLineHeight)
        Me.lblKpaOnlyBand.TabIndex = 3
        Me.lblKpaOnlyBand.Text = "Band: ---"
        '
        'lblKpaOnlyStatus
        '
        Me.lblKpaOnlyStatus.AutoSize = True
        Me.lblKpaOnlyStatus.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpaOnlyStatus.Location = New Point(12, 95)
        Me.lblKpaOnlyStatus.Name = "lblKpaOnlyStatus"
        Me.lblKpaOnlyStatus.Size = New Size(73, LinkFaultLineHeight)
        Me.lblKpaOnlyStatus.TabIndex = 4
        Me.lblKpaOnlyStatus.Text = "STANDBY"
        '
        'lblKpaOnlyFault
        '
        Me.lblKpaOnlyFault.AutoSize = True
        Me.lblKpaOnlyFault.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpaOnlyFault.Location = New Point(12, 114)
        Me.lblKpaOnlyFault.Name = "lblKpaOnlyFault"
        Me.lblKpaOnlyFault.Size = New Size(66, LinkFaultLineHeight)
        Me.lblKpaOnlyFault.TabIndex = 5
        Me.lblKpaOnlyFault.Text = "Fault: OK"
        '
        'lblKpaOnlyTemp
        '
        Me.lblKpaOnlyTemp.AutoSize = True
        Me.lblKpaOnlyTemp.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpaOnlyTemp.Location = New Point(236, 95)
        Me.lblKpaOnlyTemp.Name = "lblKpaOnlyTemp"
        Me.lblKpaOnlyTemp.Size = New Size(62, LinkFaultLineHeight)
        Me.lblKpaOnlyTemp.TabIndex = 6
        Me.lblKpaOnlyTemp.Text = "Temp: ---"
        '
        'btnKpaOnlyOperate
        '
        Me.btnKpaOnlyOperate.Location = New Point(12, 137)
        Me.btnKpaOnlyOperate.Margin = New Padding(4)
        Me.btnKpaOnlyOperate.Name = "btnKpaOnlyOperate"
        Me.btnKpaOnlyOperate.Size = New Size(85, 36)
        Me.btnKpaOnlyOperate.TabIndex = 7
        Me.btnKpaOnlyOperate.Caption = "Operate"
        '
        'btnKpaOnlyStandby
        '
        Me.btnKpaOnlyStandby.Location = New Point(105, 137)
        Me.btnKpaOnlyStandby.Margin = New Padding(4)
        Me.btnKpaOnlyStandby.Name = "btnKpaOnlyStandby"
        Me.btnKpaOnlyStandby.Size = New Size(87, 36)
        Me.btnKpaOnlyStandby.TabIndex = 8
        Me.btnKpaOnlyStandby.Caption = "Standby"
        '
        'btnKpaOnlyPowerOn
        '
        Me.btnKpaOnlyPowerOn.Location = New Point(346, 137)
        Me.btnKpaOnlyPowerOn.Margin = New Padding(4)
        Me.btnKpaOnlyPowerOn.Name = "btnKpaOnlyPowerOn"
        Me.btnKpaOnlyPowerOn.Size = New Size(96, 36)
        Me.btnKpaOnlyPowerOn.TabIndex = 9
        Me.btnKpaOnlyPowerOn.Caption = "Power"
        Me.btnKpaOnlyPowerOn.Visible = True
        '
        'btnKpaOnlyPowerOff
        '
        Me.btnKpaOnlyPowerOff.Location = New Point(298, 188)
        Me.btnKpaOnlyPowerOff.Margin = New Padding(4)
        Me.btnKpaOnlyPowerOff.Name = "btnKpaOnlyPowerOff"
        Me.btnKpaOnlyPowerOff.Size = New Size(102, 36)
        Me.btnKpaOnlyPowerOff.TabIndex = 10
        Me.btnKpaOnlyPowerOff.Caption = "Power Off"
        Me.btnKpaOnlyPowerOff.Visible = False
        '
        'tabKatOnly
        '
        Me.tabKatOnly.Controls.Add(Me.cardKatOnly)
        Me.tabKatOnly.Controls.Add(Me.btnKatOnlyPowerOn)
        Me.tabKatOnly.Controls.Add(Me.btnKatOnlyPowerOff)
        Me.tabKatOnly.Location = New Point(4, 24)
        Me.tabKatOnly.Margin = New Padding(3, 2, 3, 2)
        Me.tabKatOnly.Name = "tabKatOnly"
        Me.tabKatOnly.Size = New Size(458, 333)
        Me.tabKatOnly.TabIndex = 3
        Me.tabKatOnly.Text = "KAT Only"
        '
        'cardKatOnly
        '
        Me.cardKatOnly.Controls.Add(Me.lblKatOnlyTitle)
        Me.cardKatOnly.Controls.Add(Me.lblKatOnlySwr)
        Me.cardKatOnly.Controls.Add(Me.lblKatOnlyAnt)
        Me.cardKatOnly.Controls.Add(Me.lblKatOnlyBypass)
        Me.cardKatOnly.Controls.Add(Me.lblKatOnlyInTune)
        Me.cardKatOnly.Controls.Add(Me.btnKatOnlyTune)
        Me.cardKatOnly.Controls.Add(Me.btnKatOnlyAnt1)
        Me.cardKatOnly.Controls.Add(Me.btnKatOnlyAnt2)
        Me.cardKatOnly.Controls.Add(Me.btnKatOnlyAnt3)
        Me.cardKatOnly.Controls.Add(Me.btnKatOnlyModeAuto)
        Me.cardKatOnly.Controls.Add(Me.btnKatOnlyModeMan)
        Me.cardKatOnly.Controls.Add(Me.btnKatOnlyModeByp)
        Me.cardKatOnly.Location = New Point(4, 2)
        Me.cardKatOnly.Margin = New Padding(4, 3, 4, 3)
        Me.cardKatOnly.Name = "cardKatOnly"
        Me.cardKatOnly.Size = New Size(452, 151)
        Me.cardKatOnly.TabIndex = 0
        '
        'lblKatOnlyTitle
        '
        Me.lblKatOnlyTitle.AutoSize = True
        Me.lblKatOnlyTitle.Font = New Font("Segoe UI", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKatOnlyTitle.Location = New Point(12, 6)
        Me.lblKatOnlyTitle.Name = "lblKatOnlyTitle"
        Me.lblKatOnlyTitle.Size = New Size(42, LinkFaultLineHeight)
        Me.lblKatOnlyTitle.TabIndex = 0
        Me.lblKatOnlyTitle.Text = "Tuner"
        '
        'lblKatOnlySwr
        '
        Me.lblKatOnlySwr.AutoSize = True
        Me.lblKatOnlySwr.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKatOnlySwr.Location = New Point(12, 25)
        Me.lblKatOnlySwr.Name = "lblKatOnlySwr"
        Me.lblKatOnlySwr.Size = New Size(55, LinkFaultLineHeight)
        Me.lblKatOnlySwr.TabIndex = 1
        Me.lblKatOnlySwr.Text = "SWR: ---"
        '
        'lblKatOnlyAnt
        '
        Me.lblKatOnlyAnt.AutoSize = True
        Me.lblKatOnlyAnt.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKatOnlyAnt.Location = New Point(122, 25)
        Me.lblKatOnlyAnt.Name = "lblKatOnlyAnt"
        Me.lblKatOnlyAnt.Size = New Size(45, LinkFaultLineHeight)
        Me.lblKatOnlyAnt.TabIndex = 2
        Me.lblKatOnlyAnt.Text = "Ant: ---"
        '
        'lblKatOnlyBypass
        '
        Me.lblKatOnlyBypass.AutoSize = True
        Me.lblKatOnlyBypass.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKatOnlyBypass.ForeColor = Color.FromArgb(CByte(255), CByte(185), CByte(50))
        Me.lblKatOnlyBypass.Location = New Point(236, 25)
        Me.lblKatOnlyBypass.Name = "lblKatOnlyBypass"
        Me.lblKatOnlyBypass.Size = New Size(61, LinkFaultLineHeight)
        Me.lblKatOnlyBypass.TabIndex = 3
        Me.lblKatOnlyBypass.Text = "BYPASS"
        Me.lblKatOnlyBypass.Visible = False
        '
        'lblKatOnlyInTune
        '
        Me.lblKatOnlyInTune.AutoSize = True
        Me.lblKatOnlyInTune.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKatOnlyInTune.ForeColor = Color.FromArgb(CByte(100), CByte(245), CByte(130))
        Me.lblKatOnlyInTune.Location = New Point(306, 25)
        Me.lblKatOnlyInTune.Name = "lblKatOnlyInTune"
        Me.lblKatOnlyInTune.Size = New Size(58, LinkFaultLineHeight)
        Me.lblKatOnlyInTune.TabIndex = 4
        Me.lblKatOnlyInTune.Text = "TUNING"
        Me.lblKatOnlyInTune.Visible = False
        '
        'btnKatOnlyTune
        '
        Me.btnKatOnlyTune.Location = New Point(12, 46)
        Me.btnKatOnlyTune.Margin = New Padding(4)
        Me.btnKatOnlyTune.Name = "btnKatOnlyTune"
        Me.btnKatOnlyTune.Size = New Size(64, 36)
        Me.btnKatOnlyTune.TabIndex = 5
        Me.btnKatOnlyTune.Caption = "Tune"
        '
        'btnKatOnlyAnt1
        '
        Me.btnKatOnlyAnt1.Location = New Point(88, 46)
        Me.btnKatOnlyAnt1.Margin = New Padding(4)
        Me.btnKatOnlyAnt1.Name = "btnKatOnlyAnt1"
        Me.btnKatOnlyAnt1.Size = New Size(64, 36)
        Me.btnKatOnlyAnt1.TabIndex = 6
        Me.btnKatOnlyAnt1.Caption = "Ant1"


        Me.btnKatOnlyAnt2.Location = New Point(154, 46)
        Me.btnKatOnlyAnt2.Margin = New Padding(4)
        Me.btnKatOnlyAnt2.Name = "btnKatOnlyAnt2"
        Me.btnKatOnlyAnt2.Size = New Size(64, 36)
        Me.btnKatOnlyAnt2.TabIndex = 7
        Me.btnKatOnlyAnt2.Caption = "Ant2"


        Me.btnKatOnlyAnt3.Location = New Point(220, 46)
        Me.btnKatOnlyAnt3.Margin = New Padding(4)
        Me.btnKatOnlyAnt3.Name = "btnKatOnlyAnt3"
        Me.btnKatOnlyAnt3.Size = New Size(64, 36)
        Me.btnKatOnlyAnt3.TabIndex = 8
        Me.btnKatOnlyAnt3.Caption = "Ant3"
        '
        'btnKatOnlyModeAuto
        '
        Me.btnKatOnlyModeAuto.Location = New Point(12, 90)
        Me.btnKatOnlyModeAuto.Margin = New Padding(4)
        Me.btnKatOnlyModeAuto.Name = "btnKatOnlyModeAuto"
        Me.btnKatOnlyModeAuto.Size = New Size(64, 36)
        Me.btnKatOnlyModeAuto.TabIndex = 9
        Me.btnKatOnlyModeAuto.Caption = "Auto"
        '
        'btnKatOnlyModeMan
        '
        Me.btnKatOnlyModeMan.Location = New Point(80, 90)
        Me.btnKatOnlyModeMan.Margin = New Padding(4)
        Me.btnKatOnlyModeMan.Name = "btnKatOnlyModeMan"
        Me.btnKatOnlyModeMan.Size = New Size(75, 36)
        Me.btnKatOnlyModeMan.TabIndex = 10
        Me.btnKatOnlyModeMan.Caption = "Manual"
        '
        'btnKatOnlyModeByp
        '
        Me.btnKatOnlyModeByp.Location = New Point(159, 90)
        Me.btnKatOnlyModeByp.Margin = New Padding(4)
        Me.btnKatOnlyModeByp.Name = "btnKatOnlyModeByp"
        Me.btnKatOnlyModeByp.Size = New Size(75, 36)
        Me.btnKatOnlyModeByp.TabIndex = 13
        Me.btnKatOnlyModeByp.Caption = "Bypass"
        '
        'btnKatOnlyPowerOn
        '
        Me.btnKatOnlyPowerOn.Location = New Point(201, 188)
        Me.btnKatOnlyPowerOn.Margin = New Padding(4)
        Me.btnKatOnlyPowerOn.Name = "btnKatOnlyPowerOn"
        Me.btnKatOnlyPowerOn.Size = New Size(96, 36)
        Me.btnKatOnlyPowerOn.TabIndex = 11
        Me.btnKatOnlyPowerOn.Caption = "Power On"
        Me.btnKatOnlyPowerOn.Visible = False
        '
        'btnKatOnlyPowerOff
        '
        Me.btnKatOnlyPowerOff.Location = New Point(298, 188)
        Me.btnKatOnlyPowerOff.Margin = New Padding(4)
        Me.btnKatOnlyPowerOff.Name = "btnKatOnlyPowerOff"
        Me.btnKatOnlyPowerOff.Size = New Size(102, 36)
        Me.btnKatOnlyPowerOff.TabIndex = 12
        Me.btnKatOnlyPowerOff.Caption = "Power Off"
        Me.btnKatOnlyPowerOff.Visible = False
        '
        'tabKpa1500
        '
        Me.tabKpa1500.Controls.Add(Me.cardKpa1500Amp)
        Me.tabKpa1500.Controls.Add(Me.cardKpa1500Tuner)
        Me.cardKpa1500Amp.Controls.Add(Me.btnKpa1500PowerOn)
        Me.tabKpa1500.Controls.Add(Me.btnKpa1500PowerOff)
        Me.tabKpa1500.Location = New Point(4, 24)
        Me.tabKpa1500.Margin = New Padding(3, 2, 3, 2)
        Me.tabKpa1500.Name = "tabKpa1500"
        Me.tabKpa1500.Size = New Size(458, 373)
        Me.tabKpa1500.TabIndex = 7
        Me.tabKpa1500.Text = "KPA1500"
        '
        'cardKpa1500Amp
        '
        Me.cardKpa1500Amp.Controls.Add(Me.lblKpa1500AmpTitle)
        Me.cardKpa1500Amp.Controls.Add(Me.barKpa1500Pwr)
        Me.cardKpa1500Amp.Controls.Add(Me.barKpa1500Swr)
        Me.cardKpa1500Amp.Controls.Add(Me.lblKpa1500Band)
        Me.cardKpa1500Amp.Controls.Add(Me.lblKpa1500Status)
        Me.cardKpa1500Amp.Controls.Add(Me.lblKpa1500Fault)
        Me.cardKpa1500Amp.Controls.Add(Me.lblKpa1500Temp)
        Me.cardKpa1500Amp.Controls.Add(Me.lblKpa1500VoltCurrent)
        Me.cardKpa1500Amp.Controls.Add(Me.btnKpa1500Operate)
        Me.cardKpa1500Amp.Controls.Add(Me.btnKpa1500Standby)
        Me.cardKpa1500Amp.Location = New Point(4, 3)
        Me.cardKpa1500Amp.Margin = New Padding(4, 3, 4, 3)
        Me.cardKpa1500Amp.Name = "cardKpa1500Amp"
        Me.cardKpa1500Amp.Size = New Size(452, 182)
        Me.cardKpa1500Amp.TabIndex = 0
        '
        'lblKpa1500AmpTitle
        '
        Me.lblKpa1500AmpTitle.AutoSize = True
        Me.lblKpa1500AmpTitle.Font = New Font("Segoe UI", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpa1500AmpTitle.Location = New Point(12, 6)
        Me.lblKpa1500AmpTitle.Name = "lblKpa1500AmpTitle"
        Me.lblKpa1500AmpTitle.Size = New Size(65, LinkFaultLineHeight)
        Me.lblKpa1500AmpTitle.TabIndex = 0
        Me.lblKpa1500AmpTitle.Text = "Amplifier"
        '
        'barKpa1500Pwr
        '
        Me.barKpa1500Pwr.Location = New Point(12, 27)
        Me.barKpa1500Pwr.Name = "barKpa1500Pwr"
        Me.barKpa1500Pwr.Size = New Size(428, 31)
        Me.barKpa1500Pwr.TabIndex = 1
        Me.barKpa1500Pwr.TabStop = False
        '
        'barKpa1500Swr
        '
        Me.barKpa1500Swr.Kind = AmpBargraphKind.Swr
        Me.barKpa1500Swr.Location = New Point(12, 60)
        Me.barKpa1500Swr.Name = "barKpa1500Swr"
        Me.barKpa1500Swr.Size = New Size(428, 31)
        Me.barKpa1500Swr.TabIndex = 2
        Me.barKpa1500Swr.TabStop = False
        '
        'lblKpa1500Band
        '
        Me.lblKpa1500Band.AutoSize = True
        Me.lblKpa1500Band.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpa1500Band.Location = New Point(122, 95)
        Me.lblKpa1500Band.Name = "lblKpa1500Band"
        Me.lblKpa1500Band.Size = New Size(58, LinkFaultLineHeight)
        Me.lblKpa1500Band.TabIndex = 3
        Me.lblKpa1500Band.Text = "Band: ---"
        '
        'lblKpa1500Status
        '
        Me.lblKpa1500Status.AutoSize = True
        Me.lblKpa1500Status.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpa1500Status.Location = New Point(12, 95)
        Me.lblKpa1500Status.Name = "lblKpa1500Status"
        Me.lblKpa1500Status.Size = New Size(73, LinkFaultLineHeight)
        Me.lblKpa1500Status.TabIndex = 4
        Me.lblKpa1500Status.Text = "STANDBY"
        '
        'lblKpa1500Fault
        '
        Me.lblKpa1500Fault.AutoSize = True
        Me.lblKpa1500Fault.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpa1500Fault.Location = New Point(122, 114)
        Me.lblKpa1500Fault.Name = "lblKpa1500Fault"
        Me.lblKpa1500Fault.Size = New Size(66, LinkFaultLineHeight)
        Me.lblKpa1500Fault.TabIndex = 5
        Me.lblKpa1500Fault.Text = "Fault: OK"
        '
        'lblKpa1500Temp
        '
        Me.lblKpa1500Temp.AutoSize = True
        Me.lblKpa1500Temp.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpa1500Temp.Location = New Point(236, 95)
        Me.lblKpa1500Temp.Name = "lblKpa1500Temp"
        Me.lblKpa1500Temp.Size = New Size(62, LinkFaultLineHeight)
        Me.lblKpa1500Temp.TabIndex = 6
        Me.lblKpa1500Temp.Text = "Temp: ---"
        '
        'lblKpa1500VoltCurrent
        '
        Me.lblKpa1500VoltCurrent.AutoSize = True
        Me.lblKpa1500VoltCurrent.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpa1500VoltCurrent.Location = New Point(12, 114)
        Me.lblKpa1500VoltCurrent.Name = "lblKpa1500VoltCurrent"
        Me.lblKpa1500VoltCurrent.Size = New Size(88, LinkFaultLineHeight)
        Me.lblKpa1500VoltCurrent.TabIndex = 7
        Me.lblKpa1500VoltCurrent.Text = "0.0 V / 0.0 A"
        '
        'btnKpa1500Operate
        '
        Me.btnKpa1500Operate.Location = New Point(12, 137)
        Me.btnKpa1500Operate.Margin = New Padding(4)
        Me.btnKpa1500Operate.Name = "btnKpa1500Operate"
        Me.btnKpa1500Operate.Size = New Size(85, 36)
        Me.btnKpa1500Operate.TabIndex = 8
        Me.btnKpa1500Operate.Caption = "Operate"
        '
        'btnKpa1500Standby
        '
        Me.btnKpa1500Standby.Location = New Point(105, 137)
        Me.btnKpa1500Standby.Margin = New Padding(4)
        Me.btnKpa1500Standby.Name = "btnKpa1500Standby"
        Me.btnKpa1500Standby.Size = New Size(87, 36)
        Me.btnKpa1500Standby.TabIndex = 9
        Me.btnKpa1500Standby.Caption = "Standby"
        '
        'cardKpa1500Tuner
        '
        Me.cardKpa1500Tuner.Controls.Add(Me.lblKpa1500TunerTitle)
        Me.cardKpa1500Tuner.Controls.Add(Me.lblKpa1500TunerSwr)
        Me.cardKpa1500Tuner.Controls.Add(Me.lblKpa1500TunerAnt)
        Me.cardKpa1500Tuner.Controls.Add(Me.lblKpa1500Bypass)
        Me.cardKpa1500Tuner.Controls.Add(Me.lblKpa1500InTune)
        Me.cardKpa1500Tuner.Controls.Add(Me.btnKpa1500Tune)
        Me.cardKpa1500Tuner.Controls.Add(Me.btnKpa1500Ant1)
        Me.cardKpa1500Tuner.Controls.Add(Me.btnKpa1500Ant2)
        Me.cardKpa1500Tuner.Controls.Add(Me.btnKpa1500BypOn)
        Me.cardKpa1500Tuner.Controls.Add(Me.btnKpa1500BypOff)
        Me.cardKpa1500Tuner.Location = New Point(2, 189)
        Me.cardKpa1500Tuner.Margin = New Padding(4, 3, 4, 3)
        Me.cardKpa1500Tuner.Name = "cardKpa1500Tuner"
        Me.cardKpa1500Tuner.Size = New Size(452, 132)
        Me.cardKpa1500Tuner.TabIndex = 10
        '
        'lblKpa1500TunerTitle
        '
        Me.lblKpa1500TunerTitle.AutoSize = True
        Me.lblKpa1500TunerTitle.Font = New Font("Segoe UI", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpa1500TunerTitle.Location = New Point(12, 6)
        Me.lblKpa1500TunerTitle.Name = "lblKpa1500TunerTitle"
        Me.lblKpa1500TunerTitle.Size = New Size(42, LinkFaultLineHeight)
        Me.lblKpa1500TunerTitle.TabIndex = 0
        Me.lblKpa1500TunerTitle.Text = "Tuner"
        '
        'lblKpa1500TunerSwr
        '
        Me.lblKpa1500TunerSwr.AutoSize = True
        Me.lblKpa1500TunerSwr.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpa1500TunerSwr.Location = New Point(12, 25)
        Me.lblKpa1500TunerSwr.Name = "lblKpa1500TunerSwr"
        Me.lblKpa1500TunerSwr.Size = New Size(55, LinkFaultLineHeight)
        Me.lblKpa1500TunerSwr.TabIndex = 1
        Me.lblKpa1500TunerSwr.Text = "SWR: ---"
        '
        'lblKpa1500TunerAnt
        '
        Me.lblKpa1500TunerAnt.AutoSize = True
        Me.lblKpa1500TunerAnt.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpa1500TunerAnt.Location = New Point(122, 25)
        Me.lblKpa1500TunerAnt.Name = "lblKpa1500TunerAnt"
        Me.lblKpa1500TunerAnt.Size = New Size(45, LinkFaultLineHeight)
        Me.lblKpa1500TunerAnt.TabIndex = 2
        Me.lblKpa1500TunerAnt.Text = "Ant: ---"
        '
        'lblKpa1500Bypass
        '
        Me.lblKpa1500Bypass.AutoSize = True
        Me.lblKpa1500Bypass.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpa1500Bypass.ForeColor = Color.FromArgb(CByte(255), CByte(185), CByte(50))
        Me.lblKpa1500Bypass.Location = New Point(236, 25)
        Me.lblKpa1500Bypass.Name = "lblKpa1500Bypass"
        Me.lblKpa1500Bypass.Size = New Size(61, LinkFaultLineHeight)
        Me.lblKpa1500Bypass.TabIndex = 3
        Me.lblKpa1500Bypass.Text = "BYPASS"
        Me.lblKpa1500Bypass.Visible = False
        '
        'lblKpa1500InTune
        '
        Me.lblKpa1500InTune.AutoSize = True
        Me.lblKpa1500InTune.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblKpa1500InTune.ForeColor = Color.FromArgb(CByte(100), CByte(245), CByte(130))
        Me.lblKpa1500InTune.Location = New Point(306, 25)
        Me.lblKpa1500InTune.Name = "lblKpa1500InTune"
        Me.lblKpa1500InTune.Size = New Size(58, LinkFaultLineHeight)
        Me.lblKpa1500InTune.TabIndex = 4
        Me.lblKpa1500InTune.Text = "TUNING"
        Me.lblKpa1500InTune.Visible = False
        '
        'btnKpa1500Tune
        '
        Me.btnKpa1500Tune.Location = New Point(12, 46)
        Me.btnKpa1500Tune.Margin = New Padding(4)
        Me.btnKpa1500Tune.Name = "btnKpa1500Tune"
        Me.btnKpa1500Tune.Size = New Size(64, 36)
        Me.btnKpa1500Tune.TabIndex = 5
        Me.btnKpa1500Tune.Caption = "Tune"
        '
        'btnKpa1500Ant1
        '
        Me.btnKpa1500Ant1.Location = New Point(88, 46)
        Me.btnKpa1500Ant1.Margin = New Padding(4)
        Me.btnKpa1500Ant1.Name = "btnKpa1500Ant1"
        Me.btnKpa1500Ant1.Size = New Size(64, 36)
        Me.btnKpa1500Ant1.TabIndex = 6
        Me.btnKpa1500Ant1.Caption = "Ant 1"


        Me.btnKpa1500Ant2.Location = New Point(160, 46)
        Me.btnKpa1500Ant2.Margin = New Padding(4)
        Me.btnKpa1500Ant2.Name = "btnKpa1500Ant2"
        Me.btnKpa1500Ant2.Size = New Size(64, 36)
        Me.btnKpa1500Ant2.TabIndex = 7
        Me.btnKpa1500Ant2.Caption = "Ant 2"
        '
        'btnKpa1500BypOn
        '
        Me.btnKpa1500BypOn.Location = New Point(12, 86)
        Me.btnKpa1500BypOn.Margin = New Padding(4)
        Me.btnKpa1500BypOn.Name = "btnKpa1500BypOn"
        Me.btnKpa1500BypOn.Size = New Size(73, 36)
        Me.btnKpa1500BypOn.TabIndex = 8
        Me.btnKpa1500BypOn.Caption = "Byp On"
        '
        'btnKpa1500BypOff
        '
        Me.btnKpa1500BypOff.Location = New Point(97, 86)
        Me.btnKpa1500BypOff.Margin = New Padding(4)
        Me.btnKpa1500BypOff.Name = "btnKpa1500BypOff"
        Me.btnKpa1500BypOff.Size = New Size(79, 36)
        Me.btnKpa1500BypOff.TabIndex = 9
        Me.btnKpa1500BypOff.Caption = "Byp Off"
        '
        'btnKpa1500PowerOn
        '
        Me.btnKpa1500PowerOn.Location = New Point(346, 137)
        Me.btnKpa1500PowerOn.Margin = New Padding(4)
        Me.btnKpa1500PowerOn.Name = "btnKpa1500PowerOn"
        Me.btnKpa1500PowerOn.Size = New Size(96, 36)
        Me.btnKpa1500PowerOn.TabIndex = 11
        Me.btnKpa1500PowerOn.Caption = "Power"
        Me.btnKpa1500PowerOn.Visible = True
        '
        'btnKpa1500PowerOff
        '
        Me.btnKpa1500PowerOff.Location = New Point(298, 188)
        Me.btnKpa1500PowerOff.Margin = New Padding(4)
        Me.btnKpa1500PowerOff.Name = "btnKpa1500PowerOff"
        Me.btnKpa1500PowerOff.Size = New Size(102, 36)
        Me.btnKpa1500PowerOff.TabIndex = 12
        Me.btnKpa1500PowerOff.Caption = "Power Off"
        Me.btnKpa1500PowerOff.Visible = False
        '
        'tabUltrabeam
        '
        Me.tabUltrabeam.Controls.Add(Me.cardUbStatus)
        Me.tabUltrabeam.Controls.Add(Me.cardUbControl)
        Me.tabUltrabeam.Location = New Point(4, 24)
        Me.tabUltrabeam.Margin = New Padding(3, 2, 3, 2)
        Me.tabUltrabeam.Name = "tabUltrabeam"
        Me.tabUltrabeam.Size = New Size(458, 333)
        Me.tabUltrabeam.TabIndex = 4
        Me.tabUltrabeam.Text = "Ultrabeam"
        '
        'cardUbStatus
        '
        Me.cardUbStatus.Controls.Add(Me.lblUbTitle)
        Me.cardUbStatus.Controls.Add(Me.lblUbFreq)
        Me.cardUbStatus.Controls.Add(Me.lblUbBand)
        Me.cardUbStatus.Controls.Add(Me.lblUbOrientation)
        Me.cardUbStatus.Controls.Add(Me.lblUbMotorStatus)
        Me.cardUbStatus.Controls.Add(Me.lblUbCommandedFreq)
        Me.cardUbStatus.Controls.Add(Me.lblUbFault)
        Me.cardUbStatus.Location = New Point(4, 3)
        Me.cardUbStatus.Margin = New Padding(4, 3, 4, 3)
        Me.cardUbStatus.Name = "cardUbStatus"
        Me.cardUbStatus.Size = New Size(452, 80)
        Me.cardUbStatus.TabIndex = 0
        '
        'lblUbTitle
        '
        Me.lblUbTitle.AutoSize = True
        Me.lblUbTitle.Font = New Font("Segoe UI", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblUbTitle.Location = New Point(12, 6)
        Me.lblUbTitle.Name = "lblUbTitle"
        Me.lblUbTitle.Size = New Size(74, LinkFaultLineHeight)
        Me.lblUbTitle.TabIndex = 0
        Me.lblUbTitle.Text = "Ultrabeam"
        '
        'lblUbFreq
        '
        Me.lblUbFreq.AutoSize = True
        Me.lblUbFreq.Font = New Font("Segoe UI Semibold", 20F, FontStyle.Bold, GraphicsUnit.Pixel)
        Me.lblUbFreq.Location = New Point(12, 28)
        Me.lblUbFreq.Name = "lblUbFreq"
        Me.lblUbFreq.Size = New Size(61, 24)
        Me.lblUbFreq.TabIndex = 1
        Me.lblUbFreq.Text = "--- kHz"
        '
        'lblUbBand
        '
        Me.lblUbBand.AutoSize = True
        Me.lblUbBand.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblUbBand.Location = New Point(200, 6)
        Me.lblUbBand.Name = "lblUbBand"
        Me.lblUbBand.Size = New Size(58, LinkFaultLineHeight)
        Me.lblUbBand.TabIndex = 2
        Me.lblUbBand.Text = "Band: ---"
        '
        'lblUbOrientation
        '
        Me.lblUbOrientation.AutoSize = True
        Me.lblUbOrientation.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblUbOrientation.Location = New Point(320, 6)
        Me.lblUbOrientation.Name = "lblUbOrientation"
        Me.lblUbOrientation.Size = New Size(41, LinkFaultLineHeight)
        Me.lblUbOrientation.TabIndex = 3
        Me.lblUbOrientation.Text = "Dir: ---"
        '
        'lblUbMotorStatus
        '
        Me.lblUbMotorStatus.AutoSize = True
        Me.lblUbMotorStatus.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblUbMotorStatus.Location = New Point(200, 30)
        Me.lblUbMotorStatus.Name = "lblUbMotorStatus"
        Me.lblUbMotorStatus.Size = New Size(13, LinkFaultLineHeight)
        Me.lblUbMotorStatus.TabIndex = 4
        Me.lblUbMotorStatus.Text = "---"
        '
        'lblUbCommandedFreq
        '
        Me.lblUbCommandedFreq.AutoSize = True
        Me.lblUbCommandedFreq.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblUbCommandedFreq.ForeColor = Color.FromArgb(CByte(110), CByte(110), CByte(StackOptionsHeightWithMemories))
        Me.lblUbCommandedFreq.Location = New Point(12, 55)
        Me.lblUbCommandedFreq.Name = "lblUbCommandedFreq"
        Me.lblUbCommandedFreq.Size = New Size(1, 0)
        Me.lblUbCommandedFreq.TabIndex = 5
        '
        'lblUbFault
        '
        Me.lblUbFault.AutoEllipsis = True
        Me.lblUbFault.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblUbFault.ForeColor = Color.FromArgb(CByte(255), CByte(90), CByte(70))
        Me.lblUbFault.Location = New Point(12, 57)
        Me.lblUbFault.Name = "lblUbFault"
        Me.lblUbFault.Size = New Size(428, LinkFaultLineHeight)
        Me.lblUbFault.TabIndex = 6
        Me.lblUbFault.Visible = False
        '
        'cardUbControl
        '
        Me.cardUbControl.Controls.Add(Me.lblUbControlTitle)
        Me.cardUbControl.Controls.Add(Me.btnUbOriNormal)
        Me.cardUbControl.Controls.Add(Me.btnUbOri180)
        Me.cardUbControl.Controls.Add(Me.btnUbOriBidir)
        Me.cardUbControl.Controls.Add(Me.btnUbRetract)
        Me.cardUbControl.Location = New Point(4, 86)
        Me.cardUbControl.Margin = New Padding(4, 3, 4, 3)
        Me.cardUbControl.Name = "cardUbControl"
        Me.cardUbControl.Size = New Size(452, StackOptionsHeightNoMemories)
        Me.cardUbControl.TabIndex = 1
        '
        'lblUbControlTitle
        '
        Me.lblUbControlTitle.AutoSize = True
        Me.lblUbControlTitle.Font = New Font("Segoe UI", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblUbControlTitle.Location = New Point(12, 6)
        Me.lblUbControlTitle.Name = "lblUbControlTitle"
        Me.lblUbControlTitle.Size = New Size(52, LinkFaultLineHeight)
        Me.lblUbControlTitle.TabIndex = 0
        Me.lblUbControlTitle.Text = "Control"
        '
        'btnUbOriNormal
        '
        Me.btnUbOriNormal.Location = New Point(12, 28)
        Me.btnUbOriNormal.Margin = New Padding(3, 2, 3, 2)
        Me.btnUbOriNormal.Name = "btnUbOriNormal"
        Me.btnUbOriNormal.Size = New Size(64, 36)
        Me.btnUbOriNormal.TabIndex = 11
        Me.btnUbOriNormal.Caption = "Norm"
        '
        'btnUbOri180
        '
        Me.btnUbOri180.Location = New Point(80, 28)
        Me.btnUbOri180.Margin = New Padding(3, 2, 3, 2)
        Me.btnUbOri180.Name = "btnUbOri180"
        Me.btnUbOri180.Size = New Size(64, 36)
        Me.btnUbOri180.TabIndex = 12
        Me.btnUbOri180.Caption = "180°"
        '
        'btnUbOriBidir
        '
        Me.btnUbOriBidir.Location = New Point(148, 28)
        Me.btnUbOriBidir.Margin = New Padding(3, 2, 3, 2)
        Me.btnUbOriBidir.Name = "btnUbOriBidir"
        Me.btnUbOriBidir.Size = New Size(64, 36)
        Me.btnUbOriBidir.TabIndex = 13
        Me.btnUbOriBidir.Caption = "Bidir"
        '
        'btnUbRetract
        '
        Me.btnUbRetract.Location = New Point(226, 28)
        Me.btnUbRetract.Margin = New Padding(3, 2, 3, 2)
        Me.btnUbRetract.Name = "btnUbRetract"
        Me.btnUbRetract.Size = New Size(85, 36)
        Me.btnUbRetract.TabIndex = 14
        Me.btnUbRetract.Caption = "Retract"
        '
        'tabRf2ks
        '
        Me.tabRf2ks.Controls.Add(Me.cardRf2ksAmp)
        Me.tabRf2ks.Controls.Add(Me.cardRf2ksTuner)
        Me.tabRf2ks.Location = New Point(4, 24)
        Me.tabRf2ks.Margin = New Padding(3, 2, 3, 2)
        Me.tabRf2ks.Name = "tabRf2ks"
        Me.tabRf2ks.Size = New Size(458, 333)
        Me.tabRf2ks.TabIndex = 5
        Me.tabRf2ks.Text = "RF2K S"
        '
        'cardRf2ksAmp
        '
        Me.cardRf2ksAmp.Controls.Add(Me.lblRf2ksAmpTitle)
        Me.cardRf2ksAmp.Controls.Add(Me.barRf2ksPwr)
        Me.cardRf2ksAmp.Controls.Add(Me.barRf2ksSwr)
        Me.cardRf2ksAmp.Controls.Add(Me.lblRf2ksBand)
        Me.cardRf2ksAmp.Controls.Add(Me.lblRf2ksStatus)
        Me.cardRf2ksAmp.Controls.Add(Me.lblRf2ksFault)
        Me.cardRf2ksAmp.Controls.Add(Me.lblRf2ksTemp)
        Me.cardRf2ksAmp.Controls.Add(Me.btnRf2ksOperate)
        Me.cardRf2ksAmp.Controls.Add(Me.btnRf2ksStandby)
        Me.cardRf2ksAmp.Controls.Add(Me.btnRf2ksAnt1)
        Me.cardRf2ksAmp.Controls.Add(Me.btnRf2ksAnt2)
        Me.cardRf2ksAmp.Controls.Add(Me.btnRf2ksAnt3)
        Me.cardRf2ksAmp.Controls.Add(Me.btnRf2ksErrorReset)
        Me.cardRf2ksAmp.Location = New Point(4, 3)
        Me.cardRf2ksAmp.Margin = New Padding(4, 3, 4, 3)
        Me.cardRf2ksAmp.Name = "cardRf2ksAmp"
        Me.cardRf2ksAmp.Size = New Size(452, 225)
        Me.cardRf2ksAmp.TabIndex = 0
        '
        'lblRf2ksAmpTitle
        '
        Me.lblRf2ksAmpTitle.AutoSize = True
        Me.lblRf2ksAmpTitle.Font = New Font("Segoe UI", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblRf2ksAmpTitle.Location = New Point(12, 6)
        Me.lblRf2ksAmpTitle.Name = "lblRf2ksAmpTitle"
        Me.lblRf2ksAmpTitle.Size = New Size(65, LinkFaultLineHeight)
        Me.lblRf2ksAmpTitle.TabIndex = 0
        Me.lblRf2ksAmpTitle.Text = "Amplifier"
        '
        'barRf2ksPwr
        '
        Me.barRf2ksPwr.Location = New Point(12, 27)
        Me.barRf2ksPwr.Name = "barRf2ksPwr"
        Me.barRf2ksPwr.Size = New Size(428, 31)
        Me.barRf2ksPwr.TabIndex = 1
        Me.barRf2ksPwr.TabStop = False
        '
        'barRf2ksSwr
        '
        Me.barRf2ksSwr.Kind = AmpBargraphKind.Swr
        Me.barRf2ksSwr.Location = New Point(12, 60)
        Me.barRf2ksSwr.Name = "barRf2ksSwr"
        Me.barRf2ksSwr.Size = New Size(428, 31)
        Me.barRf2ksSwr.TabIndex = 2
        Me.barRf2ksSwr.TabStop = False
        '
        'lblRf2ksBand
        '
        Me.lblRf2ksBand.AutoSize = True
        Me.lblRf2ksBand.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblRf2ksBand.Location = New Point(122, 95)
        Me.lblRf2ksBand.Name = "lblRf2ksBand"
        Me.lblRf2ksBand.Size = New Size(58, LinkFaultLineHeight)
        Me.lblRf2ksBand.TabIndex = 3
        Me.lblRf2ksBand.Text = "Band: ---"
        '
        'lblRf2ksStatus
        '
        Me.lblRf2ksStatus.AutoSize = True
        Me.lblRf2ksStatus.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblRf2ksStatus.Location = New Point(12, 95)
        Me.lblRf2ksStatus.Name = "lblRf2ksStatus"
        Me.lblRf2ksStatus.Size = New Size(73, LinkFaultLineHeight)
        Me.lblRf2ksStatus.TabIndex = 4
        Me.lblRf2ksStatus.Text = "STANDBY"
        '
        'lblRf2ksFault
        '
        Me.lblRf2ksFault.AutoSize = True
        Me.lblRf2ksFault.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblRf2ksFault.Location = New Point(12, 114)
        Me.lblRf2ksFault.Name = "lblRf2ksFault"
        Me.lblRf2ksFault.Size = New Size(66, LinkFaultLineHeight)
        Me.lblRf2ksFault.TabIndex = 5
        Me.lblRf2ksFault.Text = "Fault: OK"
        '
        'lblRf2ksTemp
        '
        Me.lblRf2ksTemp.AutoSize = True
        Me.lblRf2ksTemp.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblRf2ksTemp.Location = New Point(213, 95)
        Me.lblRf2ksTemp.Name = "lblRf2ksTemp"
        Me.lblRf2ksTemp.Size = New Size(62, LinkFaultLineHeight)
        Me.lblRf2ksTemp.TabIndex = 6
        Me.lblRf2ksTemp.Text = "Temp: ---"
        '
        'btnRf2ksOperate
        '
        Me.btnRf2ksOperate.Location = New Point(12, 137)
        Me.btnRf2ksOperate.Margin = New Padding(4)
        Me.btnRf2ksOperate.Name = "btnRf2ksOperate"
        Me.btnRf2ksOperate.Size = New Size(85, 36)
        Me.btnRf2ksOperate.TabIndex = 7
        Me.btnRf2ksOperate.Caption = "Operate"
        '
        'btnRf2ksStandby
        '
        Me.btnRf2ksStandby.Location = New Point(105, 137)
        Me.btnRf2ksStandby.Margin = New Padding(4)
        Me.btnRf2ksStandby.Name = "btnRf2ksStandby"
        Me.btnRf2ksStandby.Size = New Size(87, 36)
        Me.btnRf2ksStandby.TabIndex = 8
        Me.btnRf2ksStandby.Caption = "Standby"
        '
        'btnRf2ksAnt1
        '
        Me.btnRf2ksAnt1.Location = New Point(220, 137)
        Me.btnRf2ksAnt1.Margin = New Padding(4)
        Me.btnRf2ksAnt1.Name = "btnRf2ksAnt1"
        Me.btnRf2ksAnt1.Size = New Size(64, 36)
        Me.btnRf2ksAnt1.TabIndex = 9
        Me.btnRf2ksAnt1.Caption = "Ant1"


        Me.btnRf2ksAnt2.Location = New Point(286, 137)
        Me.btnRf2ksAnt2.Margin = New Padding(4)
        Me.btnRf2ksAnt2.Name = "btnRf2ksAnt2"
        Me.btnRf2ksAnt2.Size = New Size(64, 36)
        Me.btnRf2ksAnt2.TabIndex = 10
        Me.btnRf2ksAnt2.Caption = "Ant2"


        Me.btnRf2ksAnt3.Location = New Point(352, 137)
        Me.btnRf2ksAnt3.Margin = New Padding(4)
        Me.btnRf2ksAnt3.Name = "btnRf2ksAnt3"
        Me.btnRf2ksAnt3.Size = New Size(64, 36)
        Me.btnRf2ksAnt3.TabIndex = 11
        Me.btnRf2ksAnt3.Caption = "Ant3"
        '
        'btnRf2ksErrorReset
        '
        Me.btnRf2ksErrorReset.Location = New Point(12, 179)
        Me.btnRf2ksErrorReset.Margin = New Padding(4)
        Me.btnRf2ksErrorReset.Name = "btnRf2ksErrorReset"
        Me.btnRf2ksErrorReset.Size = New Size(115, 36)
        Me.btnRf2ksErrorReset.TabIndex = 12
        Me.btnRf2ksErrorReset.Caption = "Error Reset"
        '
        'cardRf2ksTuner
        '
        Me.cardRf2ksTuner.Controls.Add(Me.lblRf2ksTunerTitle)
        Me.cardRf2ksTuner.Controls.Add(Me.lblRf2ksTunerSwr)
        Me.cardRf2ksTuner.Controls.Add(Me.lblRf2ksTunerAnt)
        Me.cardRf2ksTuner.Controls.Add(Me.lblRf2ksBypass)
        Me.cardRf2ksTuner.Controls.Add(Me.lblRf2ksInTune)
        Me.cardRf2ksTuner.Location = New Point(4, 234)
        Me.cardRf2ksTuner.Margin = New Padding(4, 3, 4, 3)
        Me.cardRf2ksTuner.Name = "cardRf2ksTuner"
        Me.cardRf2ksTuner.Size = New Size(452, 50)
        Me.cardRf2ksTuner.TabIndex = 13
        '
        'lblRf2ksTunerTitle
        '
        Me.lblRf2ksTunerTitle.AutoSize = True
        Me.lblRf2ksTunerTitle.Font = New Font("Segoe UI", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblRf2ksTunerTitle.Location = New Point(12, 6)
        Me.lblRf2ksTunerTitle.Name = "lblRf2ksTunerTitle"
        Me.lblRf2ksTunerTitle.Size = New Size(42, LinkFaultLineHeight)
        Me.lblRf2ksTunerTitle.TabIndex = 0
        Me.lblRf2ksTunerTitle.Text = "Tuner"
        '
        'lblRf2ksTunerSwr
        '
        Me.lblRf2ksTunerSwr.AutoSize = True
        Me.lblRf2ksTunerSwr.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblRf2ksTunerSwr.Location = New Point(12, 25)
        Me.lblRf2ksTunerSwr.Name = "lblRf2ksTunerSwr"
        Me.lblRf2ksTunerSwr.Size = New Size(55, LinkFaultLineHeight)
        Me.lblRf2ksTunerSwr.TabIndex = 1
        Me.lblRf2ksTunerSwr.Text = "SWR: ---"
        '
        'lblRf2ksTunerAnt
        '
        Me.lblRf2ksTunerAnt.AutoSize = True
        Me.lblRf2ksTunerAnt.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblRf2ksTunerAnt.Location = New Point(122, 25)
        Me.lblRf2ksTunerAnt.Name = "lblRf2ksTunerAnt"
        Me.lblRf2ksTunerAnt.Size = New Size(45, LinkFaultLineHeight)
        Me.lblRf2ksTunerAnt.TabIndex = 2
        Me.lblRf2ksTunerAnt.Text = "Ant: ---"
        '
        'lblRf2ksBypass
        '
        Me.lblRf2ksBypass.AutoSize = True
        Me.lblRf2ksBypass.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblRf2ksBypass.ForeColor = Color.FromArgb(CByte(255), CByte(185), CByte(50))
        Me.lblRf2ksBypass.Location = New Point(236, 25)
        Me.lblRf2ksBypass.Name = "lblRf2ksBypass"
        Me.lblRf2ksBypass.Size = New Size(61, LinkFaultLineHeight)
        Me.lblRf2ksBypass.TabIndex = 3
        Me.lblRf2ksBypass.Text = "BYPASS"
        Me.lblRf2ksBypass.Visible = False
        '
        'lblRf2ksInTune
        '
        Me.lblRf2ksInTune.AutoSize = True
        Me.lblRf2ksInTune.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblRf2ksInTune.ForeColor = Color.FromArgb(CByte(100), CByte(245), CByte(130))
        Me.lblRf2ksInTune.Location = New Point(306, 25)
        Me.lblRf2ksInTune.Name = "lblRf2ksInTune"
        Me.lblRf2ksInTune.Size = New Size(60, LinkFaultLineHeight)
        Me.lblRf2ksInTune.TabIndex = 4
        Me.lblRf2ksInTune.Text = "IN TUNE"
        Me.lblRf2ksInTune.Visible = False
        '
        'tabJuma
        '
        Me.tabJuma.Controls.Add(Me.cardJumaAmp)
        Me.tabJuma.Location = New Point(4, 24)
        Me.tabJuma.Margin = New Padding(3, 2, 3, 2)
        Me.tabJuma.Name = "tabJuma"
        Me.tabJuma.Size = New Size(458, 333)
        Me.tabJuma.TabIndex = 6
        Me.tabJuma.Text = "JUMA PA"
        '
        'cardJumaAmp
        '
        Me.cardJumaAmp.Controls.Add(Me.lblJumaAmpTitle)
        Me.cardJumaAmp.Controls.Add(Me.barJumaPwr)
        Me.cardJumaAmp.Controls.Add(Me.barJumaSwr)
        Me.cardJumaAmp.Controls.Add(Me.lblJumaBand)
        Me.cardJumaAmp.Controls.Add(Me.lblJumaTemp)
        Me.cardJumaAmp.Controls.Add(Me.lblJumaFault)
        Me.cardJumaAmp.Controls.Add(Me.lblJumaStatus)
        Me.cardJumaAmp.Controls.Add(Me.lblJumaGain)
        Me.cardJumaAmp.Controls.Add(Me.lblJumaVoltCurrent)
        Me.cardJumaAmp.Controls.Add(Me.btnJumaOperate)
        Me.cardJumaAmp.Controls.Add(Me.btnJumaStandby)
        Me.cardJumaAmp.Controls.Add(Me.btnJumaGainUp)
        Me.cardJumaAmp.Controls.Add(Me.btnJumaGainDn)
        Me.cardJumaAmp.Controls.Add(Me.btnJumaAuto)
        Me.cardJumaAmp.Location = New Point(4, 3)
        Me.cardJumaAmp.Margin = New Padding(4, 3, 4, 3)
        Me.cardJumaAmp.Name = "cardJumaAmp"
        Me.cardJumaAmp.Size = New Size(452, 182)
        Me.cardJumaAmp.TabIndex = 0
        '
        'lblJumaAmpTitle
        '
        Me.lblJumaAmpTitle.AutoSize = True
        Me.lblJumaAmpTitle.Font = New Font("Segoe UI", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblJumaAmpTitle.Location = New Point(12, 6)
        Me.lblJumaAmpTitle.Name = "lblJumaAmpTitle"
        Me.lblJumaAmpTitle.Size = New Size(65, LinkFaultLineHeight)
        Me.lblJumaAmpTitle.TabIndex = 0
        Me.lblJumaAmpTitle.Text = "Amplifier"
        '
        'barJumaPwr
        '
        Me.barJumaPwr.Location = New Point(14, 27)
        Me.barJumaPwr.Name = "barJumaPwr"
        Me.barJumaPwr.Size = New Size(426, 31)
        Me.barJumaPwr.TabIndex = 1
        Me.barJumaPwr.TabStop = False
        '
        'barJumaSwr
        '
        Me.barJumaSwr.Kind = AmpBargraphKind.Swr
        Me.barJumaSwr.Location = New Point(14, 60)
        Me.barJumaSwr.Name = "barJumaSwr"
        Me.barJumaSwr.Size = New Size(426, 31)
        Me.barJumaSwr.TabIndex = 2
        Me.barJumaSwr.TabStop = False
        '
        'lblJumaBand
        '
        Me.lblJumaBand.AutoSize = True
        Me.lblJumaBand.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblJumaBand.Location = New Point(117, 95)
        Me.lblJumaBand.Name = "lblJumaBand"
        Me.lblJumaBand.Size = New Size(58, LinkFaultLineHeight)
        Me.lblJumaBand.TabIndex = 3
        Me.lblJumaBand.Text = "Band: ---"
        '
        'lblJumaTemp
        '
        Me.lblJumaTemp.AutoSize = True
        Me.lblJumaTemp.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblJumaTemp.Location = New Point(213, 95)
        Me.lblJumaTemp.Name = "lblJumaTemp"
        Me.lblJumaTemp.Size = New Size(62, LinkFaultLineHeight)
        Me.lblJumaTemp.TabIndex = 4
        Me.lblJumaTemp.Text = "Temp: ---"
        '
        'lblJumaFault
        '
        Me.lblJumaFault.AutoSize = True
        Me.lblJumaFault.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblJumaFault.Location = New Point(136, 6)
        Me.lblJumaFault.Name = "lblJumaFault"
        Me.lblJumaFault.Size = New Size(66, LinkFaultLineHeight)
        Me.lblJumaFault.TabIndex = 5
        Me.lblJumaFault.Text = "Fault: OK"
        '
        'lblJumaStatus
        '
        Me.lblJumaStatus.AutoSize = True
        Me.lblJumaStatus.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblJumaStatus.Location = New Point(14, 95)
        Me.lblJumaStatus.Name = "lblJumaStatus"
        Me.lblJumaStatus.Size = New Size(73, LinkFaultLineHeight)
        Me.lblJumaStatus.TabIndex = 6
        Me.lblJumaStatus.Text = "STANDBY"
        '
        'lblJumaGain
        '
        Me.lblJumaGain.AutoSize = True
        Me.lblJumaGain.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblJumaGain.Location = New Point(320, 95)
        Me.lblJumaGain.Name = "lblJumaGain"
        Me.lblJumaGain.Size = New Size(54, LinkFaultLineHeight)
        Me.lblJumaGain.TabIndex = 7
        Me.lblJumaGain.Text = "Gain: ---"
        '
        'lblJumaVoltCurrent
        '
        Me.lblJumaVoltCurrent.AutoSize = True
        Me.lblJumaVoltCurrent.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblJumaVoltCurrent.Location = New Point(14, 114)
        Me.lblJumaVoltCurrent.Name = "lblJumaVoltCurrent"
        Me.lblJumaVoltCurrent.Size = New Size(68, LinkFaultLineHeight)
        Me.lblJumaVoltCurrent.TabIndex = 8
        Me.lblJumaVoltCurrent.Text = "--- V / --- A"
        '
        'btnJumaOperate
        '
        Me.btnJumaOperate.Location = New Point(12, 137)
        Me.btnJumaOperate.Margin = New Padding(3, 2, 3, 2)
        Me.btnJumaOperate.Name = "btnJumaOperate"
        Me.btnJumaOperate.Size = New Size(85, 36)
        Me.btnJumaOperate.TabIndex = 9
        Me.btnJumaOperate.Caption = "Operate"
        '
        'btnJumaStandby
        '
        Me.btnJumaStandby.Location = New Point(103, 137)
        Me.btnJumaStandby.Margin = New Padding(3, 2, 3, 2)
        Me.btnJumaStandby.Name = "btnJumaStandby"
        Me.btnJumaStandby.Size = New Size(87, 36)
        Me.btnJumaStandby.TabIndex = 10
        Me.btnJumaStandby.Caption = "Standby"
        '
        'btnJumaGainUp
        '
        Me.btnJumaGainUp.Location = New Point(197, 137)
        Me.btnJumaGainUp.Margin = New Padding(3, 2, 3, 2)
        Me.btnJumaGainUp.Name = "btnJumaGainUp"
        Me.btnJumaGainUp.Size = New Size(64, 36)
        Me.btnJumaGainUp.TabIndex = 11
        Me.btnJumaGainUp.Caption = "G+"
        '
        'btnJumaGainDn
        '
        Me.btnJumaGainDn.Location = New Point(267, 137)
        Me.btnJumaGainDn.Margin = New Padding(3, 2, 3, 2)
        Me.btnJumaGainDn.Name = "btnJumaGainDn"
        Me.btnJumaGainDn.Size = New Size(64, 36)
        Me.btnJumaGainDn.TabIndex = 12
        Me.btnJumaGainDn.Caption = "G-"
        '
        'btnJumaAuto
        '
        Me.btnJumaAuto.Location = New Point(337, 137)
        Me.btnJumaAuto.Margin = New Padding(3, 2, 3, 2)
        Me.btnJumaAuto.Name = "btnJumaAuto"
        Me.btnJumaAuto.Size = New Size(64, 36)
        Me.btnJumaAuto.TabIndex = 13
        Me.btnJumaAuto.Caption = "Auto"
        '
        'tabOmPower
        '
        Me.tabOmPower.Controls.Add(Me.cardOmPowerAmp)
        Me.tabOmPower.Location = New Point(4, 24)
        Me.tabOmPower.Margin = New Padding(3, 2, 3, 2)
        Me.tabOmPower.Name = "tabOmPower"
        Me.tabOmPower.Size = New Size(458, 333)
        Me.tabOmPower.TabIndex = 7
        Me.tabOmPower.Text = "OM Power"
        '
        'cardOmPowerAmp
        '
        Me.cardOmPowerAmp.Controls.Add(Me.barOmPowerPwr)
        Me.cardOmPowerAmp.Controls.Add(Me.barOmPowerSwr)
        Me.cardOmPowerAmp.Controls.Add(Me.lblOmPowerBand)
        Me.cardOmPowerAmp.Controls.Add(Me.lblOmPowerFreq)
        Me.cardOmPowerAmp.Controls.Add(Me.lblOmPowerTemp)
        Me.cardOmPowerAmp.Controls.Add(Me.lblOmPowerFault)
        Me.cardOmPowerAmp.Controls.Add(Me.lblOmPowerStatus)
        Me.cardOmPowerAmp.Controls.Add(Me.lblOmPowerAnt)
        Me.cardOmPowerAmp.Controls.Add(Me.lblOmPowerVoltCurrent)
        Me.cardOmPowerAmp.Controls.Add(Me.btnOmPowerPower)
        Me.cardOmPowerAmp.Controls.Add(Me.btnOmPowerOperate)
        Me.cardOmPowerAmp.Controls.Add(Me.btnOmPowerStandby)
        Me.cardOmPowerAmp.Controls.Add(Me.btnOmPowerReset)
        Me.cardOmPowerAmp.Controls.Add(Me.btnOmPowerAntDn)
        Me.cardOmPowerAmp.Controls.Add(Me.btnOmPowerAntUp)
        Me.cardOmPowerAmp.Location = New Point(4, 3)
        Me.cardOmPowerAmp.Margin = New Padding(4, 3, 4, 3)
        Me.cardOmPowerAmp.Name = "cardOmPowerAmp"
        Me.cardOmPowerAmp.Size = New Size(452, 221)
        Me.cardOmPowerAmp.TabIndex = 0
        '
        'barOmPowerPwr
        '
        Me.barOmPowerPwr.Location = New Point(14, 27)
        Me.barOmPowerPwr.Name = "barOmPowerPwr"
        Me.barOmPowerPwr.Size = New Size(426, 31)
        Me.barOmPowerPwr.TabIndex = 1
        Me.barOmPowerPwr.TabStop = False
        '
        'barOmPowerSwr
        '
        Me.barOmPowerSwr.Kind = AmpBargraphKind.Swr
        Me.barOmPowerSwr.Location = New Point(14, 60)
        Me.barOmPowerSwr.Name = "barOmPowerSwr"
        Me.barOmPowerSwr.Size = New Size(426, 31)
        Me.barOmPowerSwr.TabIndex = 2
        Me.barOmPowerSwr.TabStop = False
        '
        'lblOmPowerBand
        '
        Me.lblOmPowerBand.AutoSize = True
        Me.lblOmPowerBand.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblOmPowerBand.Location = New Point(117, 95)
        Me.lblOmPowerBand.Name = "lblOmPowerBand"
        Me.lblOmPowerBand.Size = New Size(58, LinkFaultLineHeight)
        Me.lblOmPowerBand.TabIndex = 3
        Me.lblOmPowerBand.Text = "Band: ---"
        '
        'lblOmPowerFreq
        '
        Me.lblOmPowerFreq.AutoSize = True
        Me.lblOmPowerFreq.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblOmPowerFreq.Location = New Point(296, 6)
        Me.lblOmPowerFreq.Name = "lblOmPowerFreq"
        Me.lblOmPowerFreq.Size = New Size(120, LinkFaultLineHeight)
        Me.lblOmPowerFreq.TabIndex = 15
        Me.lblOmPowerFreq.Text = "Frequency: ---"
        '
        'lblOmPowerTemp
        '
        Me.lblOmPowerTemp.AutoSize = True
        Me.lblOmPowerTemp.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblOmPowerTemp.Location = New Point(213, 95)
        Me.lblOmPowerTemp.Name = "lblOmPowerTemp"
        Me.lblOmPowerTemp.Size = New Size(62, LinkFaultLineHeight)
        Me.lblOmPowerTemp.TabIndex = 4
        Me.lblOmPowerTemp.Text = "Temp: ---"
        '
        'lblOmPowerFault
        '
        Me.lblOmPowerFault.AutoSize = True
        Me.lblOmPowerFault.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblOmPowerFault.Location = New Point(14, 6)
        Me.lblOmPowerFault.Name = "lblOmPowerFault"
        Me.lblOmPowerFault.Size = New Size(66, LinkFaultLineHeight)
        Me.lblOmPowerFault.TabIndex = 5
        Me.lblOmPowerFault.Text = "Fault: OK"
        '
        'lblOmPowerStatus
        '
        Me.lblOmPowerStatus.AutoSize = True
        Me.lblOmPowerStatus.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblOmPowerStatus.Location = New Point(14, 95)
        Me.lblOmPowerStatus.Name = "lblOmPowerStatus"
        Me.lblOmPowerStatus.Size = New Size(73, LinkFaultLineHeight)
        Me.lblOmPowerStatus.TabIndex = 6
        Me.lblOmPowerStatus.Text = "STANDBY"
        '
        'lblOmPowerAnt
        '
        Me.lblOmPowerAnt.AutoSize = True
        Me.lblOmPowerAnt.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblOmPowerAnt.Location = New Point(14, 114)
        Me.lblOmPowerAnt.Name = "lblOmPowerAnt"
        Me.lblOmPowerAnt.Size = New Size(80, LinkFaultLineHeight)
        Me.lblOmPowerAnt.TabIndex = 7
        Me.lblOmPowerAnt.Text = "Antenna: ---"
        '
        'lblOmPowerVoltCurrent
        '
        Me.lblOmPowerVoltCurrent.AutoSize = True
        Me.lblOmPowerVoltCurrent.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblOmPowerVoltCurrent.Location = New Point(320, 95)
        Me.lblOmPowerVoltCurrent.Name = "lblOmPowerVoltCurrent"
        Me.lblOmPowerVoltCurrent.Size = New Size(68, LinkFaultLineHeight)
        Me.lblOmPowerVoltCurrent.TabIndex = 8
        Me.lblOmPowerVoltCurrent.Text = "--- V / --- A"
        '
        'btnOmPowerPower
        '
        Me.btnOmPowerPower.Location = New Point(12, 137)
        Me.btnOmPowerPower.Margin = New Padding(3, 2, 3, 2)
        Me.btnOmPowerPower.Name = "btnOmPowerPower"
        Me.btnOmPowerPower.Size = New Size(100, 36)
        Me.btnOmPowerPower.TabIndex = 9
        Me.btnOmPowerPower.Caption = "Power"
        '
        'btnOmPowerOperate
        '
        Me.btnOmPowerOperate.Location = New Point(StackOptionsHeightWithMemories, 137)
        Me.btnOmPowerOperate.Margin = New Padding(3, 2, 3, 2)
        Me.btnOmPowerOperate.Name = "btnOmPowerOperate"
        Me.btnOmPowerOperate.Size = New Size(85, 36)
        Me.btnOmPowerOperate.TabIndex = 10
        Me.btnOmPowerOperate.Caption = "Operate"
        '
        'btnOmPowerStandby
        '
        Me.btnOmPowerStandby.Location = New Point(209, 137)
        Me.btnOmPowerStandby.Margin = New Padding(3, 2, 3, 2)
        Me.btnOmPowerStandby.Name = "btnOmPowerStandby"
        Me.btnOmPowerStandby.Size = New Size(87, 36)
        Me.btnOmPowerStandby.TabIndex = 11
        Me.btnOmPowerStandby.Caption = "Standby"
        '
        'btnOmPowerReset
        '
        Me.btnOmPowerReset.Location = New Point(302, 137)
        Me.btnOmPowerReset.Margin = New Padding(3, 2, 3, 2)
        Me.btnOmPowerReset.Name = "btnOmPowerReset"
        Me.btnOmPowerReset.Size = New Size(95, 36)
        Me.btnOmPowerReset.TabIndex = 12
        Me.btnOmPowerReset.Caption = "Reset Fault"
        '
        'btnOmPowerAntDn
        '
        Me.btnOmPowerAntDn.Location = New Point(12, 177)
        Me.btnOmPowerAntDn.Margin = New Padding(3, 2, 3, 2)
        Me.btnOmPowerAntDn.Name = "btnOmPowerAntDn"
        Me.btnOmPowerAntDn.Size = New Size(64, 36)
        Me.btnOmPowerAntDn.TabIndex = 13
        Me.btnOmPowerAntDn.Caption = "Ant -"


        Me.btnOmPowerAntUp.Location = New Point(82, 177)
        Me.btnOmPowerAntUp.Margin = New Padding(3, 2, 3, 2)
        Me.btnOmPowerAntUp.Name = "btnOmPowerAntUp"
        Me.btnOmPowerAntUp.Size = New Size(64, 36)
        Me.btnOmPowerAntUp.TabIndex = 14
        Me.btnOmPowerAntUp.Caption = "Ant +"
        '
        'tabAcom
        '
        Me.tabAcom.Controls.Add(Me.cardAcomAmp)
        Me.tabAcom.Location = New Point(4, 24)
        Me.tabAcom.Margin = New Padding(3, 2, 3, 2)
        Me.tabAcom.Name = "tabAcom"
        Me.tabAcom.Size = New Size(458, 333)
        Me.tabAcom.TabIndex = 10
        Me.tabAcom.Text = "ACOM"
        '
        'cardAcomAmp
        '
        Me.cardAcomAmp.Controls.Add(Me.barAcomPwr)
        Me.cardAcomAmp.Controls.Add(Me.barAcomSwr)
        Me.cardAcomAmp.Controls.Add(Me.lblAcomBand)
        Me.cardAcomAmp.Controls.Add(Me.lblAcomFreq)
        Me.cardAcomAmp.Controls.Add(Me.lblAcomTemp)
        Me.cardAcomAmp.Controls.Add(Me.lblAcomFault)
        Me.cardAcomAmp.Controls.Add(Me.lblAcomStatus)
        Me.cardAcomAmp.Controls.Add(Me.lblAcomAnt)
        Me.cardAcomAmp.Controls.Add(Me.lblAcomVoltCurrent)
        Me.cardAcomAmp.Controls.Add(Me.btnAcomPower)
        Me.cardAcomAmp.Controls.Add(Me.btnAcomOperate)
        Me.cardAcomAmp.Controls.Add(Me.btnAcomStandby)
        Me.cardAcomAmp.Controls.Add(Me.btnAcomTune)
        Me.cardAcomAmp.Controls.Add(Me.btnAcomReset)
        Me.cardAcomAmp.Controls.Add(Me.btnAcomAntDn)
        Me.cardAcomAmp.Controls.Add(Me.btnAcomAntUp)
        Me.cardAcomAmp.Location = New Point(4, 3)
        Me.cardAcomAmp.Margin = New Padding(4, 3, 4, 3)
        Me.cardAcomAmp.Name = "cardAcomAmp"
        Me.cardAcomAmp.Size = New Size(452, 222)
        Me.cardAcomAmp.TabIndex = 0
        '
        'barAcomPwr
        '
        Me.barAcomPwr.Location = New Point(14, 27)
        Me.barAcomPwr.Name = "barAcomPwr"
        Me.barAcomPwr.Size = New Size(426, 31)
        Me.barAcomPwr.TabIndex = 1
        Me.barAcomPwr.TabStop = False
        '
        'barAcomSwr
        '
        Me.barAcomSwr.Kind = AmpBargraphKind.Swr
        Me.barAcomSwr.Location = New Point(14, 60)
        Me.barAcomSwr.Name = "barAcomSwr"
        Me.barAcomSwr.Size = New Size(426, 31)
        Me.barAcomSwr.TabIndex = 2
        Me.barAcomSwr.TabStop = False
        '
        'lblAcomBand
        '
        Me.lblAcomBand.AutoSize = True
        Me.lblAcomBand.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblAcomBand.Location = New Point(117, 95)
        Me.lblAcomBand.Name = "lblAcomBand"
        Me.lblAcomBand.Size = New Size(58, LinkFaultLineHeight)
        Me.lblAcomBand.TabIndex = 3
        Me.lblAcomBand.Text = "Band: ---"
        '
        'lblAcomFreq
        '
        Me.lblAcomFreq.AutoSize = True
        Me.lblAcomFreq.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblAcomFreq.Location = New Point(340, 95)
        Me.lblAcomFreq.Name = "lblAcomFreq"
        Me.lblAcomFreq.Size = New Size(58, LinkFaultLineHeight)
        Me.lblAcomFreq.TabIndex = 15
        Me.lblAcomFreq.Text = "--- kHz"
        '
        'lblAcomTemp
        '
        Me.lblAcomTemp.AutoSize = True
        Me.lblAcomTemp.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblAcomTemp.Location = New Point(213, 95)
        Me.lblAcomTemp.Name = "lblAcomTemp"
        Me.lblAcomTemp.Size = New Size(62, LinkFaultLineHeight)
        Me.lblAcomTemp.TabIndex = 4
        Me.lblAcomTemp.Text = "Temp: ---"
        '
        'lblAcomFault
        '
        Me.lblAcomFault.AutoEllipsis = True
        Me.lblAcomFault.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblAcomFault.Location = New Point(14, 6)
        Me.lblAcomFault.Name = "lblAcomFault"
        Me.lblAcomFault.Size = New Size(428, 20)
        Me.lblAcomFault.TabIndex = 5
        Me.lblAcomFault.Text = "OFF"
        '
        'lblAcomStatus
        '
        Me.lblAcomStatus.AutoSize = True
        Me.lblAcomStatus.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblAcomStatus.Location = New Point(14, 95)
        Me.lblAcomStatus.Name = "lblAcomStatus"
        Me.lblAcomStatus.Size = New Size(73, LinkFaultLineHeight)
        Me.lblAcomStatus.TabIndex = 6
        Me.lblAcomStatus.Text = "STANDBY"
        '
        'lblAcomAnt
        '
        Me.lblAcomAnt.AutoSize = True
        Me.lblAcomAnt.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblAcomAnt.Location = New Point(117, 114)
        Me.lblAcomAnt.Name = "lblAcomAnt"
        Me.lblAcomAnt.Size = New Size(80, LinkFaultLineHeight)
        Me.lblAcomAnt.TabIndex = 7
        Me.lblAcomAnt.Text = "Antenna: ---"
        '
        'lblAcomVoltCurrent
        '
        Me.lblAcomVoltCurrent.AutoSize = True
        Me.lblAcomVoltCurrent.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblAcomVoltCurrent.Location = New Point(14, 114)
        Me.lblAcomVoltCurrent.Name = "lblAcomVoltCurrent"
        Me.lblAcomVoltCurrent.Size = New Size(68, LinkFaultLineHeight)
        Me.lblAcomVoltCurrent.TabIndex = 8
        Me.lblAcomVoltCurrent.Text = "--- V / --- A"
        '
        'btnAcomPower
        '
        Me.btnAcomPower.Location = New Point(12, 138)
        Me.btnAcomPower.Margin = New Padding(3, 2, 3, 2)
        Me.btnAcomPower.Name = "btnAcomPower"
        Me.btnAcomPower.Size = New Size(100, 36)
        Me.btnAcomPower.TabIndex = 9
        Me.btnAcomPower.Caption = "Power"
        '
        'btnAcomOperate
        '
        Me.btnAcomOperate.Location = New Point(StackOptionsHeightWithMemories, 138)
        Me.btnAcomOperate.Margin = New Padding(3, 2, 3, 2)
        Me.btnAcomOperate.Name = "btnAcomOperate"
        Me.btnAcomOperate.Size = New Size(85, 36)
        Me.btnAcomOperate.TabIndex = 10
        Me.btnAcomOperate.Caption = "Operate"
        '
        'btnAcomStandby
        '
        Me.btnAcomStandby.Location = New Point(209, 138)
        Me.btnAcomStandby.Margin = New Padding(3, 2, 3, 2)
        Me.btnAcomStandby.Name = "btnAcomStandby"
        Me.btnAcomStandby.Size = New Size(87, 36)
        Me.btnAcomStandby.TabIndex = 11
        Me.btnAcomStandby.Caption = "Standby"
        '
        'btnAcomTune
        '
        Me.btnAcomTune.Location = New Point(302, 138)
        Me.btnAcomTune.Margin = New Padding(3, 2, 3, 2)
        Me.btnAcomTune.Name = "btnAcomTune"
        Me.btnAcomTune.Size = New Size(70, 36)
        Me.btnAcomTune.TabIndex = 12
        Me.btnAcomTune.Caption = "Tune"
        '
        'btnAcomReset
        '
        Me.btnAcomReset.Location = New Point(378, 138)
        Me.btnAcomReset.Margin = New Padding(3, 2, 3, 2)
        Me.btnAcomReset.Name = "btnAcomReset"
        Me.btnAcomReset.Size = New Size(64, 36)
        Me.btnAcomReset.TabIndex = 13
        Me.btnAcomReset.Caption = "Reset"
        '
        'btnAcomAntDn
        '
        Me.btnAcomAntDn.Location = New Point(12, 178)
        Me.btnAcomAntDn.Margin = New Padding(3, 2, 3, 2)
        Me.btnAcomAntDn.Name = "btnAcomAntDn"
        Me.btnAcomAntDn.Size = New Size(64, 36)
        Me.btnAcomAntDn.TabIndex = 14
        Me.btnAcomAntDn.Caption = "Ant -"


        Me.btnAcomAntUp.Location = New Point(82, 178)
        Me.btnAcomAntUp.Margin = New Padding(3, 2, 3, 2)
        Me.btnAcomAntUp.Name = "btnAcomAntUp"
        Me.btnAcomAntUp.Size = New Size(64, 36)
        Me.btnAcomAntUp.TabIndex = 16
        Me.btnAcomAntUp.Caption = "Ant +"
        '
        'tabDu4000
        '
        Me.tabDu4000.Controls.Add(Me.cardDuStatus)
        Me.tabDu4000.Controls.Add(Me.cardDuControl)
        Me.tabDu4000.Controls.Add(Me.cardDuAntenna)
        Me.tabDu4000.Location = New Point(4, 24)
        Me.tabDu4000.Name = "tabDu4000"
        Me.tabDu4000.Size = New Size(458, 333)
        Me.tabDu4000.TabIndex = 9
        Me.tabDu4000.Text = "DU4000AL"
        '
        'cardDuStatus
        '
        Me.cardDuStatus.Controls.Add(Me.lblDuTitle)
        Me.cardDuStatus.Controls.Add(Me.lblDuPower)
        Me.cardDuStatus.Controls.Add(Me.lblDuFrequency)
        Me.cardDuStatus.Controls.Add(Me.lblDuSwr)
        Me.cardDuStatus.Controls.Add(Me.lblDuMeter)
        Me.cardDuStatus.Controls.Add(Me.lblDuTemperature)
        Me.cardDuStatus.Controls.Add(Me.lblDuAntenna)
        Me.cardDuStatus.Controls.Add(Me.lblDuCat)
        Me.cardDuStatus.Controls.Add(Me.lblDuFan)
        Me.cardDuStatus.Controls.Add(Me.lblDuFault)
        Me.cardDuStatus.Location = New Point(4, 3)
        Me.cardDuStatus.Name = "cardDuStatus"
        Me.cardDuStatus.Size = New Size(452, 98)
        Me.cardDuStatus.TabIndex = 0
        '
        'lblDuTitle
        '
        Me.lblDuTitle.AutoSize = True
        Me.lblDuTitle.Font = New Font("Segoe UI", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblDuTitle.Location = New Point(12, 6)
        Me.lblDuTitle.Name = "lblDuTitle"
        Me.lblDuTitle.Text = "DU4000AL"
        '
        'lblDuPower
        '
        Me.lblDuPower.AutoSize = True
        Me.lblDuPower.Location = New Point(12, 29)
        Me.lblDuPower.Name = "lblDuPower"
        Me.lblDuPower.Text = "Power: ---"
        '
        'lblDuFrequency
        '
        Me.lblDuFrequency.AutoSize = True
        Me.lblDuFrequency.Location = New Point(112, 29)
        Me.lblDuFrequency.Name = "lblDuFrequency"
        Me.lblDuFrequency.Text = "Frequency: ---"
        '
        'lblDuSwr
        '
        Me.lblDuSwr.AutoSize = True
        Me.lblDuSwr.Location = New Point(276, 29)
        Me.lblDuSwr.Name = "lblDuSwr"
        Me.lblDuSwr.Text = "SWR: ---"
        '
        'lblDuMeter
        '
        Me.lblDuMeter.AutoSize = True
        Me.lblDuMeter.Location = New Point(12, 49)
        Me.lblDuMeter.Name = "lblDuMeter"
        Me.lblDuMeter.Text = "Fwd / Ref: --- / ---"
        '
        'lblDuTemperature
        '
        Me.lblDuTemperature.AutoSize = True
        Me.lblDuTemperature.Location = New Point(180, 49)
        Me.lblDuTemperature.Name = "lblDuTemperature"
        Me.lblDuTemperature.Text = "Temp: ---"
        '
        'lblDuAntenna
        '
        Me.lblDuAntenna.AutoSize = True
        Me.lblDuAntenna.Location = New Point(276, 49)
        Me.lblDuAntenna.Name = "lblDuAntenna"
        Me.lblDuAntenna.Text = "Antenna: ---"
        '
        'lblDuCat
        '
        Me.lblDuCat.AutoSize = True
        Me.lblDuCat.Location = New Point(12, 69)
        Me.lblDuCat.Name = "lblDuCat"
        Me.lblDuCat.Text = "CAT: ---"
        '
        'lblDuFan
        '
        Me.lblDuFan.AutoSize = True
        Me.lblDuFan.Location = New Point(112, 69)
        Me.lblDuFan.Name = "lblDuFan"
        Me.lblDuFan.Text = "Fan: ---"
        '
        'lblDuFault
        '
        Me.lblDuFault.AutoSize = True
        Me.lblDuFault.Location = New Point(276, 69)
        Me.lblDuFault.Name = "lblDuFault"
        Me.lblDuFault.Text = "Status: ---"
        '
        'cardDuControl
        '
        Me.cardDuControl.Controls.Add(Me.btnDuPowerOn)
        Me.cardDuControl.Controls.Add(Me.btnDuPowerOff)
        Me.cardDuControl.Controls.Add(Me.btnDuCatActive)
        Me.cardDuControl.Controls.Add(Me.btnDuCatPassive)
        Me.cardDuControl.Location = New Point(4, 107)
        Me.cardDuControl.Name = "cardDuControl"
        Me.cardDuControl.Size = New Size(452, 52)
        Me.cardDuControl.TabIndex = 1
        '
        'btnDuPowerOn
        '
        Me.btnDuPowerOn.Location = New Point(12, 8)
        Me.btnDuPowerOn.Name = "btnDuPowerOn"
        Me.btnDuPowerOn.Size = New Size(82, 36)
        Me.btnDuPowerOn.Caption = "Power On"
        '
        'btnDuPowerOff
        '
        Me.btnDuPowerOff.Location = New Point(100, 8)
        Me.btnDuPowerOff.Name = "btnDuPowerOff"
        Me.btnDuPowerOff.Size = New Size(82, 36)
        Me.btnDuPowerOff.Caption = "Power Off"
        '
        'btnDuCatActive
        '
        Me.btnDuCatActive.Location = New Point(252, 8)
        Me.btnDuCatActive.Name = "btnDuCatActive"
        Me.btnDuCatActive.Size = New Size(88, 36)
        Me.btnDuCatActive.Caption = "CAT Active"
        '
        'btnDuCatPassive
        '
        Me.btnDuCatPassive.Location = New Point(346, 8)
        Me.btnDuCatPassive.Name = "btnDuCatPassive"
        Me.btnDuCatPassive.Size = New Size(94, 36)
        Me.btnDuCatPassive.Caption = "CAT Passive"
        '
        'cardDuAntenna
        '
        Me.cardDuAntenna.Controls.Add(Me.lblDuTuned)
        Me.cardDuAntenna.Controls.Add(Me.lblDuDirect)
        Me.cardDuAntenna.Controls.Add(Me.btnDuPos1)
        Me.cardDuAntenna.Controls.Add(Me.btnDuPos2)
        Me.cardDuAntenna.Controls.Add(Me.btnDuPos3)
        Me.cardDuAntenna.Controls.Add(Me.btnDuPos4)
        Me.cardDuAntenna.Controls.Add(Me.btnDuPos5)
        Me.cardDuAntenna.Controls.Add(Me.btnDuPos6)
        Me.cardDuAntenna.Controls.Add(Me.btnDuPos7)
        Me.cardDuAntenna.Controls.Add(Me.btnDuPos8)
        Me.cardDuAntenna.Controls.Add(Me.btnDuPos9)
        Me.cardDuAntenna.Location = New Point(4, 165)
        Me.cardDuAntenna.Name = "cardDuAntenna"
        Me.cardDuAntenna.Size = New Size(452, 116)
        Me.cardDuAntenna.TabIndex = 2
        '
        'lblDuTuned
        '
        Me.lblDuTuned.AutoSize = True
        Me.lblDuTuned.Location = New Point(12, 18)
        Me.lblDuTuned.Name = "lblDuTuned"
        Me.lblDuTuned.Text = "Tuned"
        '
        'lblDuDirect
        '
        Me.lblDuDirect.AutoSize = True
        Me.lblDuDirect.Location = New Point(12, 72)
        Me.lblDuDirect.Name = "lblDuDirect"
        Me.lblDuDirect.Text = "Direct"
        '
        'btnDuPos1
        '
        Me.btnDuPos1.Location = New Point(70, 6)
        Me.btnDuPos1.Name = "btnDuPos1"
        Me.btnDuPos1.Size = New Size(62, 36)
        Me.btnDuPos1.Caption = "Ant 1"


        Me.btnDuPos2.Location = New Point(138, 6)
        Me.btnDuPos2.Name = "btnDuPos2"
        Me.btnDuPos2.Size = New Size(62, 36)
        Me.btnDuPos2.Caption = "Ant 2"


        Me.btnDuPos3.Location = New Point(206, 6)
        Me.btnDuPos3.Name = "btnDuPos3"
        Me.btnDuPos3.Size = New Size(62, 36)
        Me.btnDuPos3.Caption = "Ant 3"


        Me.btnDuPos4.Location = New Point(274, 6)
        Me.btnDuPos4.Name = "btnDuPos4"
        Me.btnDuPos4.Size = New Size(62, 36)
        Me.btnDuPos4.Caption = "Ant 4"


        Me.btnDuPos5.Location = New Point(342, 6)
        Me.btnDuPos5.Name = "btnDuPos5"
        Me.btnDuPos5.Size = New Size(98, 36)
        Me.btnDuPos5.Caption = "Dummy"


        Me.btnDuPos6.Location = New Point(70, 60)
        Me.btnDuPos6.Name = "btnDuPos6"
        Me.btnDuPos6.Size = New Size(78, 36)
        Me.btnDuPos6.Caption = "Ant 1"


        Me.btnDuPos7.Location = New Point(154, 60)
        Me.btnDuPos7.Name = "btnDuPos7"
        Me.btnDuPos7.Size = New Size(78, 36)
        Me.btnDuPos7.Caption = "Ant 2"


        Me.btnDuPos8.Location = New Point(238, 60)
        Me.btnDuPos8.Name = "btnDuPos8"
        Me.btnDuPos8.Size = New Size(78, 36)
        Me.btnDuPos8.Caption = "Ant 3"


        Me.btnDuPos9.Location = New Point(322, 60)
        Me.btnDuPos9.Name = "btnDuPos9"
        Me.btnDuPos9.Size = New Size(78, 36)
        Me.btnDuPos9.Caption = "Ant 4"
        '
        'tabStackMax
        '
        Me.tabStackMax.Controls.Add(Me.cardStackStatus)
        Me.tabStackMax.Controls.Add(Me.cardStackAntennas)
        Me.tabStackMax.Controls.Add(Me.cardStackOptions)
        Me.tabStackMax.Location = New Point(4, 24)
        Me.tabStackMax.Name = "tabStackMax"
        Me.tabStackMax.Size = New Size(458, 333)
        Me.tabStackMax.TabIndex = 11
        Me.tabStackMax.Text = "STACK MAX"
        '
        'cardStackStatus
        '
        Me.cardStackStatus.Controls.Add(Me.lblStackTitle)
        Me.cardStackStatus.Controls.Add(Me.lblStackSelection)
        Me.cardStackStatus.Controls.Add(Me.lblStackInfo)
        Me.cardStackStatus.Location = New Point(4, 3)
        Me.cardStackStatus.Name = "cardStackStatus"
        Me.cardStackStatus.Size = New Size(452, 82)
        Me.cardStackStatus.TabIndex = 0
        '
        'lblStackTitle
        '
        Me.lblStackTitle.AutoSize = True
        Me.lblStackTitle.Font = New Font("Segoe UI", 16F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblStackTitle.Location = New Point(12, 6)
        Me.lblStackTitle.Name = "lblStackTitle"
        Me.lblStackTitle.Text = "micro STACK MAX"
        '
        'lblStackSelection
        '
        Me.lblStackSelection.AutoEllipsis = True
        Me.lblStackSelection.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblStackSelection.Location = New Point(12, 34)
        Me.lblStackSelection.Name = "lblStackSelection"
        Me.lblStackSelection.Size = New Size(428, 20)
        Me.lblStackSelection.Text = "Antennas: ---"
        '
        'lblStackInfo
        '
        Me.lblStackInfo.AutoEllipsis = True
        Me.lblStackInfo.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblStackInfo.Location = New Point(12, 56)
        Me.lblStackInfo.Name = "lblStackInfo"
        Me.lblStackInfo.Size = New Size(428, 20)
        Me.lblStackInfo.Text = "Waiting for the controller"
        '
        'cardStackAntennas
        '
        Me.cardStackAntennas.Controls.Add(Me.lblStackAntTitle)
        Me.cardStackAntennas.Controls.Add(Me.btnStackAnt1)
        Me.cardStackAntennas.Controls.Add(Me.btnStackAnt2)
        Me.cardStackAntennas.Controls.Add(Me.btnStackAnt3)
        Me.cardStackAntennas.Controls.Add(Me.btnStackAnt4)
        Me.cardStackAntennas.Controls.Add(Me.btnStackAll)
        Me.cardStackAntennas.Location = New Point(4, 91)
        Me.cardStackAntennas.Name = "cardStackAntennas"
        Me.cardStackAntennas.Size = New Size(452, StackOptionsHeightNoMemories)
        Me.cardStackAntennas.TabIndex = 1
        '
        'lblStackAntTitle
        '
        Me.lblStackAntTitle.AutoSize = True
        Me.lblStackAntTitle.Location = New Point(12, 6)
        Me.lblStackAntTitle.Name = "lblStackAntTitle"
        Me.lblStackAntTitle.Text = "Antennas"
        '
        'btnStackAnt1
        '
        Me.btnStackAnt1.Location = New Point(12, 30)
        Me.btnStackAnt1.Name = "btnStackAnt1"
        Me.btnStackAnt1.Size = New Size(80, 36)
        Me.btnStackAnt1.Caption = "1"


        Me.btnStackAnt2.Location = New Point(100, 30)
        Me.btnStackAnt2.Name = "btnStackAnt2"
        Me.btnStackAnt2.Size = New Size(80, 36)
        Me.btnStackAnt2.Caption = "2"


        Me.btnStackAnt3.Location = New Point(188, 30)
        Me.btnStackAnt3.Name = "btnStackAnt3"
        Me.btnStackAnt3.Size = New Size(80, 36)
        Me.btnStackAnt3.Caption = "3"


        Me.btnStackAnt4.Location = New Point(276, 30)
        Me.btnStackAnt4.Name = "btnStackAnt4"
        Me.btnStackAnt4.Size = New Size(80, 36)
        Me.btnStackAnt4.Caption = "4"


        Me.btnStackAll.Location = New Point(364, 30)
        Me.btnStackAll.Name = "btnStackAll"
        Me.btnStackAll.Size = New Size(80, 36)
        Me.btnStackAll.Caption = "ALL"
        '
        'cardStackOptions
        '
        Me.cardStackOptions.Controls.Add(Me.lblStackOptTitle)
        Me.cardStackOptions.Controls.Add(Me.btnStackSplit)
        Me.cardStackOptions.Controls.Add(Me.btnStackBop1)
        Me.cardStackOptions.Controls.Add(Me.btnStackBop2)
        Me.cardStackOptions.Controls.Add(Me.btnStackAux)
        Me.cardStackOptions.Controls.Add(Me.btnStackMem1)
        Me.cardStackOptions.Controls.Add(Me.btnStackMem2)
        Me.cardStackOptions.Controls.Add(Me.btnStackMem3)
        Me.cardStackOptions.Controls.Add(Me.btnStackMem4)
        Me.cardStackOptions.Location = New Point(4, 173)
        Me.cardStackOptions.Name = "cardStackOptions"
        Me.cardStackOptions.Size = New Size(452, StackOptionsHeightWithMemories)
        Me.cardStackOptions.TabIndex = 2
        '
        'lblStackOptTitle
        '
        Me.lblStackOptTitle.AutoSize = True
        Me.lblStackOptTitle.Location = New Point(12, 6)
        Me.lblStackOptTitle.Name = "lblStackOptTitle"
        Me.lblStackOptTitle.Text = "Options"
        '
        'btnStackSplit
        '
        Me.btnStackSplit.Location = New Point(12, 30)
        Me.btnStackSplit.Name = "btnStackSplit"
        Me.btnStackSplit.Size = New Size(100, 36)
        Me.btnStackSplit.Caption = "T/R split"


        Me.btnStackBop1.Location = New Point(120, 30)
        Me.btnStackBop1.Name = "btnStackBop1"
        Me.btnStackBop1.Size = New Size(100, 36)
        Me.btnStackBop1.Caption = "BOP 1/2"


        Me.btnStackBop2.Location = New Point(228, 30)
        Me.btnStackBop2.Name = "btnStackBop2"
        Me.btnStackBop2.Size = New Size(100, 36)
        Me.btnStackBop2.Caption = "BOP 2/3"


        Me.btnStackAux.Location = New Point(336, 30)
        Me.btnStackAux.Name = "btnStackAux"
        Me.btnStackAux.Size = New Size(108, 36)
        Me.btnStackAux.Caption = "AUX"
        '
        'btnStackMem1
        '
        Me.btnStackMem1.Location = New Point(12, 72)
        Me.btnStackMem1.Name = "btnStackMem1"
        Me.btnStackMem1.Size = New Size(102, 36)
        Me.btnStackMem1.Caption = "M1"


        Me.btnStackMem2.Location = New Point(122, 72)
        Me.btnStackMem2.Name = "btnStackMem2"
        Me.btnStackMem2.Size = New Size(102, 36)
        Me.btnStackMem2.Caption = "M2"


        Me.btnStackMem3.Location = New Point(232, 72)
        Me.btnStackMem3.Name = "btnStackMem3"
        Me.btnStackMem3.Size = New Size(102, 36)
        Me.btnStackMem3.Caption = "M3"


        Me.btnStackMem4.Location = New Point(342, 72)
        Me.btnStackMem4.Name = "btnStackMem4"
        Me.btnStackMem4.Size = New Size(102, 36)
        Me.btnStackMem4.Caption = "M4"
        '
        'cardBandPanel
        '
        Me.cardBandPanel.Controls.Add(Me.lblBandPanelFreq)
        Me.cardBandPanel.Controls.Add(Me.btnBandFreqDown)
        Me.cardBandPanel.Controls.Add(Me.btnBandFreqUp)
        Me.cardBandPanel.Controls.Add(Me.btnBandTrack)
        Me.cardBandPanel.Controls.Add(Me.btnBand160)
        Me.cardBandPanel.Controls.Add(Me.btnBand80)
        Me.cardBandPanel.Controls.Add(Me.btnBand60)
        Me.cardBandPanel.Controls.Add(Me.btnBand40)
        Me.cardBandPanel.Controls.Add(Me.btnBand30)
        Me.cardBandPanel.Controls.Add(Me.btnBand20)
        Me.cardBandPanel.Controls.Add(Me.btnBand17)
        Me.cardBandPanel.Controls.Add(Me.btnBand15)
        Me.cardBandPanel.Controls.Add(Me.btnBand12)
        Me.cardBandPanel.Controls.Add(Me.btnBand10)
        Me.cardBandPanel.Controls.Add(Me.btnBand6)
        Me.cardBandPanel.Location = New Point(11, 400)
        Me.cardBandPanel.Margin = New Padding(4, 3, 4, 3)
        Me.cardBandPanel.Name = "cardBandPanel"
        Me.cardBandPanel.Size = New Size(452, BandPanelHeight)
        Me.cardBandPanel.TabIndex = 1
        '
        'lblBandPanelFreq
        '
        Me.lblBandPanelFreq.AutoSize = True
        Me.lblBandPanelFreq.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblBandPanelFreq.Location = New Point(14, 12)
        Me.lblBandPanelFreq.Name = "lblBandPanelFreq"
        Me.lblBandPanelFreq.Size = New Size(58, LinkFaultLineHeight)
        Me.lblBandPanelFreq.TabIndex = 0
        Me.lblBandPanelFreq.Text = "Band: ---"
        '
        'cardLinkFault
        '
        Me.cardLinkFault.Controls.Add(Me.lblLinkFault)
        Me.cardLinkFault.Location = New Point(11, 360)
        Me.cardLinkFault.Margin = New Padding(4, 3, 4, 3)
        Me.cardLinkFault.Name = "cardLinkFault"
        Me.cardLinkFault.Size = New Size(452, 35)
        Me.cardLinkFault.TabIndex = 2
        Me.cardLinkFault.Visible = False
        '
        'lblLinkFault
        '
        Me.lblLinkFault.AutoEllipsis = True
        Me.lblLinkFault.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Pixel)
        Me.lblLinkFault.ForeColor = Color.FromArgb(CByte(255), CByte(90), CByte(70))
        Me.lblLinkFault.Location = New Point(12, 8)
        Me.lblLinkFault.Name = "lblLinkFault"
        Me.lblLinkFault.Size = New Size(428, LinkFaultLineHeight)
        Me.lblLinkFault.TabIndex = 0
        '
        'btnBandFreqDown
        '
        Me.btnBandFreqDown.Location = New Point(194, 8)
        Me.btnBandFreqDown.Margin = New Padding(2)
        Me.btnBandFreqDown.Name = "btnBandFreqDown"
        Me.btnBandFreqDown.Size = New Size(64, 36)
        Me.btnBandFreqDown.TabIndex = 13
        Me.btnBandFreqDown.Caption = "- 25"
        Me.btnBandFreqDown.Visible = False


        Me.btnBandFreqUp.Location = New Point(262, 8)
        Me.btnBandFreqUp.Margin = New Padding(2)
        Me.btnBandFreqUp.Name = "btnBandFreqUp"
        Me.btnBandFreqUp.Size = New Size(64, 36)
        Me.btnBandFreqUp.TabIndex = 14
        Me.btnBandFreqUp.Caption = "+ 25"
        Me.btnBandFreqUp.Visible = False
        '
        'btnBandTrack
        '
        Me.btnBandTrack.Location = New Point(347, 8)
        Me.btnBandTrack.Margin = New Padding(2)
        Me.btnBandTrack.Name = "btnBandTrack"
        Me.btnBandTrack.Size = New Size(79, 36)
        Me.btnBandTrack.TabIndex = 1
        Me.btnBandTrack.Caption = "Remote"
        '
        'btnBand160
        '
        Me.btnBand160.AutoSize = False
        Me.btnBand160.Location = New Point(14, 48)
        Me.btnBand160.Margin = New Padding(2)
        Me.btnBand160.Name = "btnBand160"
        Me.btnBand160.Size = New Size(32, 32)
        Me.btnBand160.TabIndex = 2
        Me.btnBand160.Caption = "160"


        Me.btnBand80.AutoSize = False
        Me.btnBand80.Location = New Point(52, 48)
        Me.btnBand80.Margin = New Padding(2)
        Me.btnBand80.Name = "btnBand80"
        Me.btnBand80.Size = New Size(32, 32)
        Me.btnBand80.TabIndex = 3
        Me.btnBand80.Caption = "80"


        Me.btnBand60.AutoSize = False
        Me.btnBand60.Location = New Point(90, 48)
        Me.btnBand60.Margin = New Padding(2)
        Me.btnBand60.Name = "btnBand60"
        Me.btnBand60.Size = New Size(32, 32)
        Me.btnBand60.TabIndex = 4
        Me.btnBand60.Caption = "60"


        Me.btnBand40.AutoSize = False
        Me.btnBand40.Location = New Point(128, 48)
        Me.btnBand40.Margin = New Padding(2)
        Me.btnBand40.Name = "btnBand40"
        Me.btnBand40.Size = New Size(32, 32)
        Me.btnBand40.TabIndex = 5
        Me.btnBand40.Caption = "40"


        Me.btnBand30.AutoSize = False
        Me.btnBand30.Location = New Point(166, 48)
        Me.btnBand30.Margin = New Padding(2)
        Me.btnBand30.Name = "btnBand30"
        Me.btnBand30.Size = New Size(32, 32)
        Me.btnBand30.TabIndex = 6
        Me.btnBand30.Caption = "30"


        Me.btnBand20.AutoSize = False
        Me.btnBand20.Location = New Point(204, 48)
        Me.btnBand20.Margin = New Padding(2)
        Me.btnBand20.Name = "btnBand20"
        Me.btnBand20.Size = New Size(32, 32)
        Me.btnBand20.TabIndex = 7
        Me.btnBand20.Caption = "20"


        Me.btnBand17.AutoSize = False
        Me.btnBand17.Location = New Point(242, 48)
        Me.btnBand17.Margin = New Padding(2)
        Me.btnBand17.Name = "btnBand17"
        Me.btnBand17.Size = New Size(32, 32)
        Me.btnBand17.TabIndex = 8
        Me.btnBand17.Caption = "17"


        Me.btnBand15.AutoSize = False
        Me.btnBand15.Location = New Point(280, 48)
        Me.btnBand15.Margin = New Padding(2)
        Me.btnBand15.Name = "btnBand15"
        Me.btnBand15.Size = New Size(32, 32)
        Me.btnBand15.TabIndex = 9
        Me.btnBand15.Caption = "15"


        Me.btnBand12.AutoSize = False
        Me.btnBand12.Location = New Point(318, 48)
        Me.btnBand12.Margin = New Padding(2)
        Me.btnBand12.Name = "btnBand12"
        Me.btnBand12.Size = New Size(32, 32)
        Me.btnBand12.TabIndex = 10
        Me.btnBand12.Caption = "12"


        Me.btnBand10.AutoSize = False
        Me.btnBand10.Location = New Point(356, 48)
        Me.btnBand10.Margin = New Padding(2)
        Me.btnBand10.Name = "btnBand10"
        Me.btnBand10.Size = New Size(32, 32)
        Me.btnBand10.TabIndex = 11
        Me.btnBand10.Caption = "10"


        Me.btnBand6.AutoSize = False
        Me.btnBand6.Location = New Point(394, 48)
        Me.btnBand6.Margin = New Padding(2)
        Me.btnBand6.Name = "btnBand6"
        Me.btnBand6.Size = New Size(32, 32)
        Me.btnBand6.TabIndex = 12
        Me.btnBand6.Caption = "6"
        '
        'FormRemoteConnectAuxDevice
        '
        Me.AutoScaleDimensions = New SizeF(7F, 15F)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(472, 502)
        Me.Controls.Add(Me.cardLinkFault)
        Me.Controls.Add(Me.cardBandPanel)
        Me.Controls.Add(Me.tabControl1)
        Me.FormBorderStyle = FormBorderStyle.None
        Me.BackColor = Color.FromArgb(CByte(28), CByte(31), CByte(38))
        Me.DoubleBuffered = True
        Me.Margin = New Padding(3, 2, 3, 2)
        Me.MaximizeBox = False
        Me.Name = "FormRemoteConnectAuxDevice"
        Me.Padding = New Padding(3, 46, 3, 2)
        Me.Text = "Aux Devices"
        Me.tabControl1.ResumeLayout(False)
        Me.tabSpeExpert.ResumeLayout(False)
        Me.tabSpeExpert.PerformLayout()
        Me.cardSpeAmp.ResumeLayout(False)
        Me.cardSpeAmp.PerformLayout()
        Me.cardSpeTuner.ResumeLayout(False)
        Me.cardSpeTuner.PerformLayout()
        Me.tabKpaKat.ResumeLayout(False)
        Me.tabKpaKat.PerformLayout()
        Me.cardKpaKatAmp.ResumeLayout(False)
        Me.cardKpaKatAmp.PerformLayout()
        Me.cardKpaKatTuner.ResumeLayout(False)
        Me.cardKpaKatTuner.PerformLayout()
        Me.tabKpaOnly.ResumeLayout(False)
        Me.tabKpaOnly.PerformLayout()
        Me.cardKpaOnly.ResumeLayout(False)
        Me.cardKpaOnly.PerformLayout()
        Me.tabKatOnly.ResumeLayout(False)
        Me.tabKatOnly.PerformLayout()
        Me.cardKatOnly.ResumeLayout(False)
        Me.cardKatOnly.PerformLayout()
        Me.tabKpa1500.ResumeLayout(False)
        Me.tabKpa1500.PerformLayout()
        Me.cardKpa1500Amp.ResumeLayout(False)
        Me.cardKpa1500Amp.PerformLayout()
        Me.cardKpa1500Tuner.ResumeLayout(False)
        Me.cardKpa1500Tuner.PerformLayout()
        Me.tabUltrabeam.ResumeLayout(False)
        Me.cardUbStatus.ResumeLayout(False)
        Me.cardUbStatus.PerformLayout()
        Me.cardUbControl.ResumeLayout(False)
        Me.cardUbControl.PerformLayout()
        Me.tabRf2ks.ResumeLayout(False)
        Me.cardRf2ksAmp.ResumeLayout(False)
        Me.cardRf2ksAmp.PerformLayout()
        Me.cardRf2ksTuner.ResumeLayout(False)
        Me.cardRf2ksTuner.PerformLayout()
        Me.tabJuma.ResumeLayout(False)
        Me.cardJumaAmp.ResumeLayout(False)
        Me.cardJumaAmp.PerformLayout()
        Me.tabOmPower.ResumeLayout(False)
        Me.cardOmPowerAmp.ResumeLayout(False)
        Me.cardOmPowerAmp.PerformLayout()
        Me.tabAcom.ResumeLayout(False)
        Me.cardAcomAmp.ResumeLayout(False)
        Me.cardAcomAmp.PerformLayout()
        Me.tabDu4000.ResumeLayout(False)
        Me.cardDuStatus.ResumeLayout(False)
        Me.cardDuStatus.PerformLayout()
        Me.cardDuControl.ResumeLayout(False)
        Me.cardDuAntenna.ResumeLayout(False)
        Me.cardDuAntenna.PerformLayout()
        Me.tabStackMax.ResumeLayout(False)
        Me.cardStackStatus.ResumeLayout(False)
        Me.cardStackStatus.PerformLayout()
        Me.cardStackAntennas.ResumeLayout(False)
        Me.cardStackAntennas.PerformLayout()
        Me.cardStackOptions.ResumeLayout(False)
        Me.cardStackOptions.PerformLayout()
        Me.cardBandPanel.ResumeLayout(False)
        Me.cardBandPanel.PerformLayout()
        Me.cardLinkFault.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
