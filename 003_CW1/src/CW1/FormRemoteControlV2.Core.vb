Imports System.Globalization
Imports System.Text

Namespace CW1
''' <summary>
''' The rig panel of Remote Station: VFO readouts, the VFO knob's chords, and the receiver's
''' stage selectors (preamp, attenuator, Icom antenna, DIGI-SEL, IP+, transverter, modulation
''' input). Commands go out through the send action (rigctld lines); the rig's extended replies
''' come back through <see cref="HandleRigDataReceived"/>, and the selectors light only what the
''' rig reports back.
''' </summary>
Partial Public Class FormRemoteControlV2
    Implements IVfoKnobListener
    Implements IRemoteControlForm
    Implements IMessageFilter

    Private Const StagePendingMs As Integer = 4000
    Private Const PollIntervalMs As Integer = 1000

    Private _sendCommand As Action(Of Byte())
    Private _hub As ClassRigctldCommandHub
    Private _currentMode As String = ""
    Private _vfoAHz As Long
    Private _vfoBHz As Long
    Private _splitOn As Boolean
    Private _ritOn As Boolean
    Private _xitOn As Boolean
    Private _preampStage As Integer = -1
    Private _attStage As Integer = -1
    Private _activeAntenna As Integer
    Private _changingAntenna As Boolean
    Private _readingAntenna As Boolean
    Private _changingDigiSel As Boolean
    Private _readingDigiSel As Boolean
    Private _digiSelConfirmed As (Enabled As Boolean, Shift As Integer)?
    Private _changingIpPlus As Boolean
    Private _readingIpPlus As Boolean
    Private _transverterEnabled As Boolean
    Private _suppressModInputEvent As Boolean
    Private ReadOnly _replyBuffer As New StringBuilder()

    Private ReadOnly _vfoAReadout As New ClassRemoteControlV2SegmentDisplay() With {.Size = New Size(300, 56), .DisplayText = "-.---.---"}
    Private ReadOnly _vfoBReadout As New ClassRemoteControlV2SegmentDisplay() With {.Size = New Size(300, 40), .DisplayText = "-.---.---"}
    Private ReadOnly _lblMode As New Label() With {.AutoSize = True, .ForeColor = Color.White, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
    Private ReadOnly _btnPreampOff As ClassRemoteControlV2RigButton = StageButton("P.AMP", "OFF", 0)
    Private ReadOnly _btnPreamp1 As ClassRemoteControlV2RigButton = StageButton("P.AMP", "1", 1)
    Private ReadOnly _btnPreamp2 As ClassRemoteControlV2RigButton = StageButton("P.AMP", "2", 2)
    Private ReadOnly _btnAttOff As ClassRemoteControlV2RigButton = StageButton("ATT", "OFF", 0)
    Private ReadOnly _btnAtt1 As ClassRemoteControlV2RigButton = StageButton("ATT", "1", 1)
    Private ReadOnly _btnAtt2 As ClassRemoteControlV2RigButton = StageButton("ATT", "2", 2)
    Private ReadOnly _btnAtt3 As ClassRemoteControlV2RigButton = StageButton("ATT", "3", 3)
    Private ReadOnly _btnAnt1 As ClassRemoteControlV2RigButton = StageButton("ANT", "1", 1)
    Private ReadOnly _btnAnt2 As ClassRemoteControlV2RigButton = StageButton("ANT", "2", 2)
    Private ReadOnly _btnRxAnt As ClassRemoteControlV2RigButton = StageButton("RX ANT", "", 0)
    Private ReadOnly _btnDigiSel As ClassRemoteControlV2RigButton = StageButton("DIGI-SEL", "", 0, 90)
    Private ReadOnly _sliderDigiSelShift As New ClassRemoteControlV2Slider() With {.Label = "DIGI SHIFT", .Minimum = 0, .Maximum = 255, .Size = New Size(180, 48)}
    Private ReadOnly _btnIpPlus As ClassRemoteControlV2RigButton = StageButton("IP+", "", 0)
    Private ReadOnly _btnTransverter As ClassRemoteControlV2RigButton = StageButton("XVTR", "", 0)
    Private ReadOnly _cboModInput As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 120}
    Private ReadOnly _stagePendingTimer As New Timer() With {.Interval = StagePendingMs}
    Private ReadOnly _pollTimer As New Timer() With {.Interval = PollIntervalMs}

    ''' <param name="sendCommand">Where the panel's rigctld command lines go (the rig hub of the session).</param>
    Public Sub New(sendCommand As Action(Of Byte()))
        _sendCommand = sendCommand
        Text = "Remote Control"
        ClientSize = New Size(720, 420)
        BackColor = ClassRemoteControlV2Theme.PanelBase
        ' The VFO column sits on the form; the rig's controls sit in tabs below it.
        Place(Me, _vfoAReadout, 12, 12)
        Place(Me, _lblMode, 330, 20)
        Place(Me, _vfoBReadout, 12, 76)
        Dim tabBody As New Panel() With {.Location = New Point(0, 164), .Size = New Size(720, 256), .BackColor = ClassRemoteControlV2Theme.PanelBase}
        Controls.Add(tabBody)
        Dim tabX = 12
        For Each tabName In {"MAIN", "AUDIO"}
            Dim page As New Panel() With {.Dock = DockStyle.Fill, .Visible = tabName = "MAIN", .BackColor = ClassRemoteControlV2Theme.PanelBase}
            tabBody.Controls.Add(page)
            _tabPanels(tabName) = page
            Dim tabButton As New ClassRemoteControlV2RigButton() With {.Caption = tabName, .Size = New Size(80, 28), .IsActive = tabName = "MAIN"}
            Place(Me, tabButton, tabX, 130)
            tabX += 86
            _tabButtons.Add(tabButton)
            AddHandler tabButton.Click, Sub(s, e) ShowTab(tabName)
        Next

        ' MAIN: the VFO operations, TUNE, the transverter, the modulation input and the IC-7610's antennas.
        Dim main = _tabPanels("MAIN")
        Place(main, _vfoAtoBButton, 12, 8)
        Place(main, _vfoBtoAButton, 72, 8)
        Place(main, _vfoSwapButton, 132, 8)
        Place(main, _splitButton, 198, 8)
        AddTuneControls(main, 12, 56)
        Place(main, _btnTransverter, 126, 56)
        Place(main, _cboModInput, 210, 68)
        Place(main, _btnAnt1, 12, 112)
        Place(main, _btnAnt2, 90, 112)
        Place(main, _btnRxAnt, 168, 112)

        ' AUDIO: gains, the receiver's stages (with DIGI-SEL and IP+ beside them), AGC, noise functions, passband.
        Dim audio = _tabPanels("AUDIO")
        Place(audio, _sliderAf, 8, 4)
        Place(audio, _sliderRf, 166, 4)
        Place(audio, _sliderSql, 324, 4)
        PlaceRow(audio, "PREAMP", 54, {_btnPreampOff, _btnPreamp1, _btnPreamp2})
        Place(audio, _btnDigiSel, _btnPreamp2.Right + 10, 54)
        Place(audio, _sliderDigiSelShift, _btnDigiSel.Right + 8, 54)
        PlaceRow(audio, "ATTENUATOR", 104, {_btnAttOff, _btnAtt1, _btnAtt2, _btnAtt3})
        Place(audio, _btnIpPlus, _btnAtt3.Right + 10, 104)
        PlaceRow(audio, "AGC", 154, {_btnAgcFast, _btnAgcMid, _btnAgcSlow})
        Place(audio, _btnNb, 356, 154)
        Place(audio, _btnNr, 434, 154)
        Place(audio, _btnAnf, 512, 154)
        Place(audio, _sliderPbtIn, 8, 204)
        Place(audio, _sliderPbtOut, 166, 204)
        AddNoiseBlankerControls(audio, 324, 204)
        WireTuneAndNoiseBlanker()
        WireVfoAndAudioControls()
        _cboModInput.Items.AddRange({"MIC", "ACC", "USB", "LAN"})
        For Each b In {_btnPreampOff, _btnPreamp1, _btnPreamp2}
            AddHandler b.Click, Sub(s, e) OnSetPreampFrom(CType(s, ClassRemoteControlV2RigButton))
        Next
        For Each b In {_btnAttOff, _btnAtt1, _btnAtt2, _btnAtt3}
            AddHandler b.Click, Sub(s, e) OnSetAttFrom(CType(s, ClassRemoteControlV2RigButton))
        Next
        AddHandler _btnAnt1.Click, Sub(s, e) UpdateIcomAntennaAsync(1)
        AddHandler _btnAnt2.Click, Sub(s, e) UpdateIcomAntennaAsync(2)
        AddHandler _btnRxAnt.Click, Sub(s, e) UpdateIcomAntennaAsync(0, True)
        AddHandler _btnDigiSel.Click, Sub(s, e) UpdateDigiSelAsync(toggle:=True)
        AddHandler _sliderDigiSelShift.MouseUp, Sub(s, e) UpdateDigiSelAsync(shift:=_sliderDigiSelShift.Value)
        AddHandler _btnIpPlus.Click, Sub(s, e) UpdateIpPlusAsync(toggle:=True)
        AddHandler _btnTransverter.Click, Sub(s, e) OnToggleTransverter()
        AddHandler _cboModInput.SelectedIndexChanged, Sub(s, e) OnModInputChanged()
        AddHandler _stagePendingTimer.Tick, AddressOf StagePendingTimer_Tick
        AddHandler _pollTimer.Tick, AddressOf PollTimer_Tick
        RefreshVendorControls()
    End Sub

    Private Shared Function StageButton(caption As String, subCaption As String, level As Integer, Optional width As Integer = 72) As ClassRemoteControlV2RigButton
        Return New ClassRemoteControlV2RigButton() With {.Caption = caption, .SubCaption = subCaption, .Tag = level, .ShowActiveLed = True, .Size = New Size(width, 48)}
    End Function

    ''' <summary>The session's rig hub: the vendor extension (Icom DIGI-SEL, IP+ ...) comes from it.</summary>
    Public Sub SetCommandHub(hub As ClassRigctldCommandHub)
        _hub = hub
        RefreshVendorControls()
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        _pollTimer.Start()
        SendSupportedQueries("f", "m", "l PREAMP", "l ATT")
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        _pollTimer.Stop()
        _stagePendingTimer.Stop()
        MyBase.OnFormClosed(e)
    End Sub

    Private Sub PollTimer_Tick(sender As Object, e As EventArgs)
        SendSupportedQueries("f", "m")
        If IcomIpPlusExtension() IsNot Nothing Then UpdateIpPlusAsync()
        If IcomDigiSelExtension() IsNot Nothing Then UpdateDigiSelAsync()
    End Sub

#Region "Commands"

    Private Sub SendRig(command As String)
        Dim send = _sendCommand
        If send Is Nothing Then Return
        send(Encoding.ASCII.GetBytes(command & vbLf))
    End Sub

    ''' <summary>Asks the rig with the extended form ("+f"), so each reply names what it answers.</summary>
    Private Sub SendSupportedQueries(ParamArray queries As String())
        For Each q In queries
            SendRig("+" & q)
        Next
    End Sub

    Private Sub RaiseDebug(text As String)
        Debug.WriteLine("RemoteControlV2: " & text)
    End Sub

    Private Shared Function TagAsInt(control As Control, fallback As Integer) As Integer
        Dim value As Integer
        Return If(control?.Tag IsNot Nothing AndAlso Integer.TryParse(Convert.ToString(control.Tag, CultureInfo.InvariantCulture), value), value, fallback)
    End Function

    ''' <summary>The rig's preamp levels (dump_caps), in stage order after OFF.</summary>
    Private Sub ApplyPreampLevels(levels As List(Of Integer))
        ApplyStageLevels({_btnPreamp1, _btnPreamp2}, levels, " dB")
    End Sub

    Private Sub ApplyAttenuatorLevels(levels As List(Of Integer))
        ApplyStageLevels({_btnAtt1, _btnAtt2, _btnAtt3}, levels, " dB")
    End Sub

    Private Shared Sub ApplyStageLevels(buttons As ClassRemoteControlV2RigButton(), levels As List(Of Integer), unit As String)
        For i = 0 To buttons.Length - 1
            Dim has = levels IsNot Nothing AndAlso i < levels.Count
            buttons(i).Visible = has
            If has Then
                buttons(i).Tag = levels(i)
                buttons(i).SubCaption = levels(i).ToString(CultureInfo.InvariantCulture) & unit
            End If
        Next
    End Sub

    ''' <summary>The pressed stage shows pushed in until the rig answers or the wait runs out.</summary>
    Private Sub MarkStagePending(pressed As ClassRemoteControlV2RigButton, group As ClassRemoteControlV2RigButton(), name As String)
        For Each b In group
            b.IsPending = b Is pressed
        Next
        _stagePendingTimer.Stop()
        _stagePendingTimer.Start()
    End Sub

    Private Sub StagePendingTimer_Tick(sender As Object, e As EventArgs)
        _stagePendingTimer.Stop()
        For Each b In {_btnPreampOff, _btnPreamp1, _btnPreamp2, _btnAttOff, _btnAtt1, _btnAtt2, _btnAtt3}
            b.IsPending = False
        Next
    End Sub

    Private Sub RefreshPreampButtons()
        RefreshStageRow({_btnPreampOff, _btnPreamp1, _btnPreamp2}, _preampStage)
    End Sub

    Private Sub RefreshAttButtons()
        RefreshStageRow({_btnAttOff, _btnAtt1, _btnAtt2, _btnAtt3}, _attStage)
    End Sub

    Private Shared Sub RefreshStageRow(buttons As ClassRemoteControlV2RigButton(), stage As Integer)
        For Each b In buttons
            b.IsActive = TagAsInt(b, -1) = stage
            b.IsPending = False
        Next
    End Sub

    Private Sub RefreshAntennaButtons()
        _btnAnt1.IsActive = _activeAntenna = 1
        _btnAnt2.IsActive = _activeAntenna = 2
    End Sub

#End Region

#Region "Replies"

    ''' <summary>Bytes from the rig (extended replies: "get_freq:", value lines, "RPRT n").</summary>
    Public Sub HandleRigDataReceived(data As Byte())
        If data Is Nothing Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() HandleRigDataReceived(data))
            Return
        End If
        _replyBuffer.Append(Encoding.ASCII.GetString(data))
        Dim text = _replyBuffer.ToString()
        Dim [end] = text.LastIndexOf("RPRT", StringComparison.Ordinal)
        If [end] < 0 Then Return
        Dim lineEnd = text.IndexOf(ChrW(10), [end])
        If lineEnd < 0 Then Return
        _replyBuffer.Remove(0, lineEnd + 1)
        Dim header = ""
        For Each raw In text.Substring(0, lineEnd).Split(ChrW(10))
            Dim line = raw.Trim()
            If line.Length = 0 OrElse line.StartsWith("RPRT") Then
                header = ""
            ElseIf line.Contains(":") AndAlso line.StartsWith("get_") Then
                header = line
            Else
                ApplyReplyLine(header, line)
            End If
        Next
    End Sub

    Private Sub ApplyReplyLine(header As String, line As String)
        Dim command = header.Split(":"c)(0)
        Dim value = line.Substring(line.IndexOf(":"c) + 1).Trim()
        Dim number As Long
        Select Case command
            Case "get_freq"
                If Long.TryParse(value, number) Then _vfoAHz = number : _vfoAReadout.DisplayText = FormatHz(number)
            Case "get_split_freq"
                If Long.TryParse(value, number) Then _vfoBHz = number : _vfoBReadout.DisplayText = FormatHz(number)
            Case "get_ptt"
                If Long.TryParse(value, number) Then _pttOn = number <> 0 : ObserveNativeTuneTx()
            Case "get_mode"
                If line.StartsWith("Mode:") OrElse Not line.Contains(":") Then
                    If Not Long.TryParse(value, number) Then _currentMode = value : _lblMode.Text = value
                End If
            Case "get_level"
                If Not Long.TryParse(value, number) Then Return
                Select Case ExtendedHeaderKeyword(header.Substring(header.IndexOf(":"c) + 1))
                    Case "PREAMP"
                        _preampStage = CInt(number)
                        RefreshPreampButtons()
                    Case "ATT"
                        _attStage = CInt(number)
                        RefreshAttButtons()
                End Select
        End Select
    End Sub

    ''' <summary>Hz with dots between the thousands, as the readouts show it: 7.012.000.</summary>
    Private Shared Function FormatHz(hz As Long) As String
        Return hz.ToString("#,0", New NumberFormatInfo With {.NumberGroupSeparator = "."})
    End Function

#End Region

#Region "Icom"

    Private Function IcomExtension() As ClassIcomVendorExtension
        Return TryCast(_hub?.GetVendorExtension(), ClassIcomVendorExtension)
    End Function

    Private Function IcomDigiSelExtension() As ClassIcomVendorExtension
        Dim ext = IcomExtension()
        Return If(ext IsNot Nothing AndAlso ext.SupportsDigiSel, ext, Nothing)
    End Function

    Private Function IcomIpPlusExtension() As ClassIcomVendorExtension
        Dim ext = IcomExtension()
        Return If(ext IsNot Nothing AndAlso ext.SupportsIpPlus, ext, Nothing)
    End Function

    ''' <summary>The IC-7610: DIGI-SEL without the IC-7760's VFO writes while transmitting.</summary>
    Private Function IsIcom7610() As Boolean
        Dim ext = IcomExtension()
        Return ext IsNot Nothing AndAlso ext.SupportsDigiSel AndAlso Not ext.WritesVfosWhileTransmitting
    End Function

    Private Sub ShowDigiSelState(state As (Enabled As Boolean, Shift As Integer)?)
        _digiSelConfirmed = state
        _btnDigiSel.Enabled = state.HasValue
        _sliderDigiSelShift.Enabled = state.HasValue
        _btnDigiSel.IsActive = state.HasValue AndAlso state.Value.Enabled
        If state.HasValue Then
            _sliderDigiSelShift.Value = state.Value.Shift
            _sliderDigiSelShift.ValueText = state.Value.Shift.ToString(CultureInfo.InvariantCulture)
        Else
            _sliderDigiSelShift.ValueText = "—"
        End If
    End Sub

    Private Sub ShowIpPlusState(state As Boolean?)
        _btnIpPlus.Enabled = state.HasValue
        _btnIpPlus.IsActive = state.HasValue AndAlso state.Value
    End Sub

    Private Sub RefreshVendorControls()
        Dim icom7610 = IsIcom7610()
        For Each b In {_btnAnt1, _btnAnt2, _btnRxAnt}
            b.Visible = icom7610
        Next
        _btnDigiSel.Visible = IcomDigiSelExtension() IsNot Nothing
        _sliderDigiSelShift.Visible = _btnDigiSel.Visible
        _btnIpPlus.Visible = IcomIpPlusExtension() IsNot Nothing
        Dim ext = _hub?.GetVendorExtension()
        _cboModInput.Visible = ext IsNot Nothing AndAlso ext.SupportsModInput
        _sliderNbDepth.Visible = ext IsNot Nothing AndAlso ext.SupportsNoiseBlankerShape
        _sliderNbWidth.Visible = _sliderNbDepth.Visible
        _btnTransverter.Visible = ext IsNot Nothing
    End Sub

#End Region

#Region "VFO knob"

    ''' <summary>
    ''' The knob's chords: 1/2 top knob -/+20 Hz, 3/4 pressed top knob -/+500 Hz on VFO A;
    ''' 5/6 lower knob -/+250 Hz on what it tunes (VFO B with SPLIT, then RIT, then XIT, else VFO A).
    ''' </summary>
    Public Sub OnVfoKnobChord(slot As Integer) Implements IVfoKnobListener.OnVfoKnobChord
        Select Case slot
            Case 1 : QSY(_vfoAHz - 20)
            Case 2 : QSY(_vfoAHz + 20)
            Case 3 : QSY(_vfoAHz - 500)
            Case 4 : QSY(_vfoAHz + 500)
            Case 5, 6
                Dim stepHz = If(slot = 5, -250, 250)
                Select Case KnobLowerTarget(_splitOn, _ritOn, _xitOn)
                    Case "VFOB" : SetSplitFrequency(_vfoBHz + stepHz)
                    Case "" : QSY(_vfoAHz + stepHz)
                    Case Else : RaiseDebug("lower knob on " & KnobLowerTarget(_splitOn, _ritOn, _xitOn) & " needs the rig's offset readback")
                End Select
        End Select
    End Sub

    Public Sub QSY(frequencyHz As Long)
        If frequencyHz <= 0 Then Return
        _vfoAHz = frequencyHz
        _vfoAReadout.DisplayText = FormatHz(frequencyHz)
        SendRig("F " & frequencyHz.ToString(CultureInfo.InvariantCulture))
    End Sub

    Public Sub SetSplitFrequency(frequencyHz As Long)
        If frequencyHz <= 0 Then Return
        _vfoBHz = frequencyHz
        _vfoBReadout.DisplayText = FormatHz(frequencyHz)
        SendRig("I " & frequencyHz.ToString(CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>No window message is taken over here; the knob's chords come through its hotkeys.</summary>
    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        Return False
    End Function

#End Region

End Class
End Namespace
