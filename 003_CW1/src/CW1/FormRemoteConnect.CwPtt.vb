Namespace CW1
Partial Public Class FormRemoteConnect

    ''' <summary>The Box of this side, relayed over the session's Box channel: the operator's Box lines go to the station's Box, its answers come back.</summary>
    Private ReadOnly _renredexService As New ClassRemoteRENREDEXService()
    Private _hostKeyingBox As ClassSerialKeyingBox
    ''' <summary>True when the session opened the desk's Box service; it closes it again when the session ends.</summary>
    Private _localBoxOpened As Boolean
    ''' <summary>The Audio Decoders open at the last poll; those in remote audio mode get the station's audio.</summary>
    Private _remoteAudioDecoders As FormAudioDecoder() = {}

    ' What the CW / PTT card and the receive mute go by.
    Private _isSignalingConnectedForUi As Boolean
    Private _isPeerConnected As Boolean
    Private _isDL2CCStarted As Boolean
    Private _boxPttOn As Boolean
    Private _isPttAsserted As Boolean
    Private _rxMuteApplied As Boolean
    Private _cwActiveUntilUtc As DateTime
    Private _pttAuthority As ClassRemotePttAuthority
    Private ReadOnly _relayLine As New System.Text.StringBuilder()
    Private ReadOnly _sessionLine As New System.Text.StringBuilder()

#Region "Box relay"

    ''' <summary>Relays the given Box through the session; True when the relay runs.</summary>
    Friend Function StartBoxRelay(device As IRenredexLocalInterface, name As String) As Boolean
        RemoveHandler _renredexService.BytesOutbound, AddressOf RENREDEXService_BytesOutbound
        RemoveHandler _renredexService.StatusChanged, AddressOf AppendLog
        AddHandler _renredexService.StatusChanged, AddressOf AppendLog
        EndBoxIdleAccess("CW&PTT starting")
        If Not _renredexService.StartClientVirtual(device, name) Then Return False
        AddHandler _renredexService.BytesOutbound, AddressOf RENREDEXService_BytesOutbound
        _isRENREDEXStarted = True
        _isRenredexStartedDeviceless = False
        _isRenredexStartedOnSerialKeying = TypeOf device Is ClassSerialKeyingBox
        _isRENREDEXError = False
        RefreshBoxQuickSettings("CW&PTT started", 0)
        Return True
    End Function

    ''' <summary>
    ''' The Box on this desk, the Box service of Keyer and CW Link, relayed through the session at its
    ''' start (a host with the simulator keys its virtual Box instead).
    ''' </summary>
    Private Async Function StartLocalBoxRelayAsync() As Task
        If _simulatorProfile IsNot Nothing OrElse Not ClassHardware.Instance.HasConfiguredTarget Then Return
        EndBoxIdleAccess("CW&PTT starting")
        Dim box = ClassRenredexBoxService.Instance
        _localBoxOpened = Not box.IsConnected
        If Await box.EnsureConnectedAsync() Then
            If _session IsNot Nothing Then StartBoxRelay(box, "OpenShack Box")
        Else
            AppendLog("The OpenShack Box does not answer: the session runs without it.")
        End If
    End Function

    Private Sub StopBoxRelay()
        RemoveHandler _renredexService.BytesOutbound, AddressOf RENREDEXService_BytesOutbound
        Dim wasStarted = _isRENREDEXStarted
        _renredexService.Stop()
        _hostKeyingBox?.Dispose()
        _hostKeyingBox = Nothing
        If _localBoxOpened Then ClassRenredexBoxService.Instance.Disconnect()
        _localBoxOpened = False
        _isRENREDEXStarted = False
        If wasStarted Then RefreshBoxQuickSettings("CW&PTT stopped", 0)
    End Sub

    ''' <summary>What the Box of this side sends (keying, text, PTT) goes to the other side's Box; its lines also drive the CW / PTT card.</summary>
    Private Sub RENREDEXService_BytesOutbound(data As Byte())
        Dim session = _session
        Dim lines = SplitBoxLines(_relayLine, data)
        If lines.Count = 0 Then Return
        ' The Box's own replies ("<KEYER ...>") stay on this side.
        Dim onward = String.Concat(lines.Where(Function(l) Not l.StartsWith("<")).Select(Function(l) l & vbLf))
        If onward.Length > 0 Then session?.SendDl2ccData(System.Text.Encoding.ASCII.GetBytes(onward))
        Dim apply As Action = Sub()
                                  For Each line In lines
                                      FeedSentTextDecoders(line)
                                      If IsBoxRelayReadable Then ApplyBoxLine(line)
                                      If session IsNot Nothing AndAlso Not session.IsHost Then NoteBoxLine(line)
                                  Next
                              End Sub
        If InvokeRequired Then BeginInvokeSafe(apply) Else apply()
    End Sub

    ''' <summary>
    ''' Host: the operator's Box lines (keying, SEND text, PTT, settings) go to the station's Box and
    ''' drive the CW / PTT card. Operator: the station Box's answers to a stats query.
    ''' </summary>
    Private Sub Session_DL2CCDataReceived(data As Byte())
        Dim session = _session
        If session Is Nothing Then Return
        If session.IsHost Then _renredexService.WriteToDevice(data)
        Dim lines = SplitBoxLines(_sessionLine, data)
        BeginInvokeSafe(Sub()
                            For Each line In lines
                                If session.IsHost Then
                                    NoteBoxLine(line)
                                ElseIf DateTime.UtcNow < _boxStatsUntilUtc Then
                                    txtBoxStats.AppendText(line & Environment.NewLine)
                                End If
                            Next
                        End Sub)
    End Sub

    ''' <summary>The whole lines in the bytes so far; a partial line waits in the buffer.</summary>
    Private Shared Function SplitBoxLines(buffer As System.Text.StringBuilder, data As Byte()) As List(Of String)
        SyncLock buffer
            buffer.Append(System.Text.Encoding.ASCII.GetString(data))
            Dim all = buffer.ToString()
            Dim cut = all.LastIndexOf(ControlChars.Lf)
            If cut < 0 Then Return New List(Of String)
            buffer.Remove(0, cut + 1)
            Return all.Substring(0, cut).Split(ControlChars.Lf).Select(Function(l) l.Trim()).Where(Function(l) l.Length > 0).ToList()
        End SyncLock
    End Function

    ''' <summary>Keying edges light the CW light, PTT lines key the over.</summary>
    Private Sub NoteBoxLine(line As String)
        Select Case line.ToUpperInvariant()
            Case "PTT:SET:ON" : DL2CCService_PttStateChanged(True)
            Case "PTT:SET:OFF" : DL2CCService_PttStateChanged(False)
            Case Else : NoteEmulatorKeyingActivity(line)
        End Select
    End Sub

    ''' <summary>Host without a Box: the serial keying of the settings keys the radio from the operator's Box lines.</summary>
    Private Sub StartHostSerialKeying()
        If _renredexService.IsRunning OrElse _simulatorProfile IsNot Nothing OrElse
           Not (_settings.HostSerialKeyingCwEnabled OrElse _settings.HostSerialKeyingPttEnabled) Then Return
        Dim box = OpenSerialKeyingBox()
        If box Is Nothing Then Return
        _hostKeyingBox = box
        StartBoxRelay(box, _settings.HostSerialKeyingComPort)
        BeginInvokeSafe(Sub() ShowHostSerialKeyingStatus(
            $"Ready: CW on {If(_settings.HostSerialKeyingCwEnabled, _settings.HostSerialKeyingCwLine, "off")}, PTT on {If(_settings.HostSerialKeyingPttEnabled, _settings.HostSerialKeyingPttLine, "off")} of {_settings.HostSerialKeyingComPort}.",
            HostSerialKeyingLevel.Running))
    End Sub

    ''' <summary>The keying box of the saved settings, started; Nothing (and the reason on the card) when the port does not open.</summary>
    Private Function OpenSerialKeyingBox() As ClassSerialKeyingBox
        Dim lineOf = Function(enabled As Boolean, name As String) As ClassSerialKeyingBox.KeyLine
                         If Not enabled Then Return ClassSerialKeyingBox.KeyLine.None
                         Return If(String.Equals(name, "RTS", StringComparison.OrdinalIgnoreCase), ClassSerialKeyingBox.KeyLine.Rts, ClassSerialKeyingBox.KeyLine.Dtr)
                     End Function
        Dim box As New ClassSerialKeyingBox(AddressOf AppendLog)
        Dim failure = ""
        AddHandler box.StatusChanged, Sub(text, isError)
                                          AppendLog("Serial keying: " & text)
                                          If isError Then failure = text
                                      End Sub
        If box.Start(_settings.HostSerialKeyingComPort,
                     lineOf(_settings.HostSerialKeyingCwEnabled, _settings.HostSerialKeyingCwLine),
                     lineOf(_settings.HostSerialKeyingPttEnabled, _settings.HostSerialKeyingPttLine), False, Nothing) Then Return box
        box.Dispose()
        BeginInvokeSafe(Sub() ShowHostSerialKeyingStatus(failure, HostSerialKeyingLevel.Fault))
        Return Nothing
    End Function

    ''' <summary>Keys the radio once from the card (a short CW text, or one second of PTT) while the station is free.</summary>
    Private Async Sub HostSerialKeyingTest_Click(sender As Object, e As EventArgs) Handles btnHostSerialKeyingTest.Click, btnHostSerialKeyingPttTest.Click
        Dim ptt = sender Is btnHostSerialKeyingPttTest
        If _session IsNot Nothing OrElse _hostKeyingBox IsNot Nothing Then
            ShowHostSerialKeyingStatus("A client is connected. Test when the station is free.", HostSerialKeyingLevel.Note)
            Return
        End If
        If Not If(ptt, cbHostSerialKeyingPtt, cbHostSerialKeyingCw).Checked Then
            ShowHostSerialKeyingStatus(If(ptt, "Tick ""PTT on"" first.", "Tick ""CW on"" first."), HostSerialKeyingLevel.Note)
            Return
        End If
        SaveControlsToSettings()
        Dim box = OpenSerialKeyingBox()
        If box Is Nothing Then Return
        ShowHostSerialKeyingStatus(If(ptt, "PTT on for one second.", "Keying TEST."), HostSerialKeyingLevel.Running)
        box.Write(System.Text.Encoding.ASCII.GetBytes(If(ptt, "PTT:SET:ON", "SENDWPM:20:TEST") & vbLf))
        Await Task.Delay(If(ptt, 1000, 3000))
        If ptt Then box.Write(System.Text.Encoding.ASCII.GetBytes("PTT:SET:OFF" & vbLf))
        Await Task.Delay(200)
        box.Dispose()
        RefreshHostSerialKeyingStatus()
    End Sub

    ''' <summary>Operator: the Box on the desk keys the own radio only while these are ticked.</summary>
    Private Sub LocalOutputs_CheckedChanged(sender As Object, e As EventArgs) Handles cbLocalKeyOut.CheckedChanged, cbLocalPttOut.CheckedChanged
        If Not _layoutReady Then Return
        If sender Is cbLocalKeyOut Then
            SendBoxCommand(If(cbLocalKeyOut.Checked, "KEYOUT:ON", "KEYOUT:OFF"))
        Else
            SendBoxCommand(If(cbLocalPttOut.Checked, "PTT:ON", "PTT:OFF"))
        End If
    End Sub

#End Region

#Region "CW / PTT card and receive mute"

    ''' <summary>Keying lines light the CW light for a moment; a release (STOP:ALL) puts it back at once. Keying is no PTT.</summary>
    Private Sub NoteEmulatorKeyingActivity(line As String)
        If line.StartsWith("TX:", StringComparison.OrdinalIgnoreCase) Then
            _cwActiveUntilUtc = DateTime.UtcNow.AddSeconds(1.5)
        ElseIf line.StartsWith("STOP:ALL", StringComparison.OrdinalIgnoreCase) Then
            _cwActiveUntilUtc = DateTime.MinValue
        End If
        UpdateCwTrafficLight()
    End Sub

    ''' <summary>The PTT line of the Box (the operator's, or the one the operator keys on the station).</summary>
    Private Sub DL2CCService_PttStateChanged(isOn As Boolean)
        _boxPttOn = isOn
        UpdatePttState()
    End Sub

    Private Sub PttAuthority_StateChanged(isKeyed As Boolean, source As PttSource)
        UpdatePttState()
    End Sub

    ''' <summary>The serial footswitch keys the over through the PTT authority.</summary>
    Private Sub BeginSerialFootswitchPtt()
        _pttAuthority?.HandleIntentOn(Nothing)
    End Sub

    Private Sub EndSerialFootswitchPtt(reason As String)
        AppendLog("Footswitch PTT off: " & reason)
        _pttAuthority?.HandleIntentOff(True)
    End Sub

    Private Sub UpdatePttState()
        _isPttAsserted = _boxPttOn OrElse (_pttAuthority IsNot Nothing AndAlso _pttAuthority.IsKeyed)
        ApplyRxMute()
        UpdatePttTrafficLight()
    End Sub

    Private Sub MuteRx_CheckedChanged(sender As Object, e As EventArgs) Handles cbMuteRx.CheckedChanged, cbMuteRxDuringTx.CheckedChanged
        If Not _layoutReady Then Return
        ApplyRxMute()
    End Sub

    ''' <summary>The receive audio goes quiet with Mute RX, or while keyed with Mute RX during TX.</summary>
    Private Sub ApplyRxMute()
        _rxMuteApplied = cbMuteRx.Checked OrElse (cbMuteRxDuringTx.Checked AndAlso _isPttAsserted)
    End Sub

    Private Function LinkLightText() As String
        If Not _isSignalingConnectedForUi Then Return "● Disconnected"
        If Not _isPeerConnected Then Return "● Waiting for other side"
        Return "● Ready"
    End Function

    Private Sub UpdateCwTrafficLight()
        Dim active = _isPeerConnected AndAlso DateTime.UtcNow < _cwActiveUntilUtc
        lblCwTrafficLight.Text = If(active, "● CW Active", LinkLightText())
        lblCwTrafficLight.ForeColor = If(active, Color.OrangeRed, ForeColor)
    End Sub

    Private Sub UpdatePttTrafficLight()
        lblPttTrafficLight.Text = If(Not _isPeerConnected, LinkLightText(), If(_isPttAsserted, "● PTT ON", "● PTT OFF"))
        lblPttTrafficLight.ForeColor = If(_isPttAsserted, Color.Red, ForeColor)
    End Sub

    ''' <summary>The session's state on the lights; the PTT authority lives as long as the peer connection.</summary>
    Private Sub NoteLinkState(signalingUp As Boolean, peerConnected As Boolean)
        _isSignalingConnectedForUi = signalingUp
        If peerConnected AndAlso Not _isPeerConnected Then
            Dim session = _session
            _pttAuthority = New ClassRemotePttAuthority(Function() session.IsHost, Nothing, Function() "", Function() _settings.HostAudioPttTimeoutSeconds,
                Function() CType(Math.Max(0, cmbMicPolicy.SelectedIndex), MicPolicy),
                Sub(keyed) _rigHub.SendCommand(RigConsumer, System.Text.Encoding.ASCII.GetBytes("T " & GetHostRigctldPttValue(keyed, cbHostPttDataInput.Checked) & vbLf)),
                Sub(gateOn)
                End Sub,
                Function() CType(_isPeerConnected, Boolean?),
                Sub(verb) session.SendDl2ccData(System.Text.Encoding.ASCII.GetBytes(If(verb = "PTT:ON", "PTT:SET:ON", "PTT:SET:OFF") & vbLf)),
                Sub(category, message) AppendLog(category & ": " & message))
            AddHandler _pttAuthority.AuthorityStateChanged, Sub(keyed, source) BeginInvokeSafe(Sub() PttAuthority_StateChanged(keyed, source))
        ElseIf Not peerConnected AndAlso _pttAuthority IsNot Nothing Then
            _pttAuthority.ForceReleaseAll("the session ended")
            _pttAuthority = Nothing
            _boxPttOn = False
        End If
        _isPeerConnected = peerConnected
        _isDL2CCStarted = peerConnected AndAlso _renredexService.IsRunning
        UpdatePttState()
        UpdateCwTrafficLight()
    End Sub

#End Region

    ''' <summary>The Box's lines of this side (its keying, its keyer reports) go to the Audio Decoders that decode the remote audio's sent text.</summary>
    Private Sub FeedSentTextDecoders(line As String)
        For Each decoder In _remoteAudioDecoders.Where(Function(d) Not d.IsDisposed AndAlso d.IsRemoteAudioMode)
            decoder.InjectRemoteBoxBytes(System.Text.Encoding.ASCII.GetBytes(line & vbLf))
        Next
    End Sub

    ''' <summary>Operator: the station's receive audio also goes to the Audio Decoders that listen to the remote audio.</summary>
    Private Sub FeedRemoteAudioDecoders(pcm16 As Byte(), validByteCount As Integer, sampleRate As Integer, channels As Integer)
        Dim listening = _remoteAudioDecoders.Where(Function(d) Not d.IsDisposed AndAlso d.IsRemoteAudioMode).ToList()
        If listening.Count = 0 Then Return
        Dim pcm = If(validByteCount = pcm16.Length, pcm16, pcm16.Take(validByteCount).ToArray())
        For Each decoder In listening
            decoder.InjectRemotePcmAudio(pcm, sampleRate, channels)
        Next
    End Sub

End Class
End Namespace
