Imports NAudio.CoreAudioApi
Imports NAudio.Wave

Namespace CW1
Partial Public Class FormKeyer

    Private Const VoicePttMaxSeconds As Integer = 60

    ''' <summary>True while the owner (e.g. CW Link) manages the Box connection for this window.</summary>
    Public Property ConnectionManagedExternally As Boolean
        Get
            Return _ConnectionManagedExternally
        End Get
        Set(value As Boolean)
            _ConnectionManagedExternally = value
        End Set
    End Property

#Region "Form"

    Private Sub FormKeyer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub
        _suppressValueEvents = True
        Try
            FillVoiceDevices()
        Finally
            _suppressValueEvents = False
        End Try
        _sidetoneMorsePlayer = New ClassMorsePlayer With {.Volume = CSng(NumSidetoneGain.Value / 100D)}
        _immediateSendTimer = New Timer With {.Interval = ImmediateSendDelayMs}
        AddHandler _immediateSendTimer.Tick, AddressOf ImmediateSendTimer_Tick
        _voicePttTimer = New Timer With {.Interval = 1000}
        AddHandler _voicePttTimer.Tick, AddressOf VoicePttTimer_Tick
        _voiceRecordLimitTimer = New Timer With {.Interval = 250}
        AddHandler _voiceRecordLimitTimer.Tick, AddressOf VoiceRecordLimitTimer_Tick
        _voicePttTimeoutSeconds = VoicePttMaxSeconds
        UpdateVoicePttUi()
        If SwCommandListener.Checked Then StartCommandListener()
        _isUiInitialized = True
        UpdateConnectionStatus()
    End Sub

    Private Sub FormKeyer_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        TxtSend.Focus()
    End Sub

    Private Sub FormKeyer_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        If _isUiInitialized Then UpdateConnectionStatus()
    End Sub

    Private Sub FormKeyer_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub
        StopCommandListener()
        StopCw()
        StopVoiceRecording()
        StopVoicePlayback()
        SetVoicePtt(False)
        _immediateSendTimer?.Stop()
        _voicePttTimer?.Stop()
        _voiceRecordLimitTimer?.Stop()
    End Sub

    ''' <summary>F1-F10 send a memory (CW page) or record/play a voice slot (Voice page); ESC stops.</summary>
    Private Sub FormKeyer_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode >= Keys.F1 AndAlso e.KeyCode <= Keys.F10 Then
            Dim slot As Integer = e.KeyCode - Keys.F1 + 1
            If TabMain.SelectedTab Is TabVoice Then VoiceSlot(slot) Else SendMacro(slot)
            e.Handled = True
            e.SuppressKeyPress = True
        ElseIf e.KeyCode = Keys.Escape Then
            StopCw()
            StopVoiceRecording()
            StopVoicePlayback()
            SetVoicePtt(False)
            e.Handled = True
        ElseIf e.KeyCode = Keys.Space AndAlso TabMain.SelectedTab Is TabVoice AndAlso Not TypeOf ActiveControl Is TextBox Then
            If Not _voicePttSpaceKeyLatched Then
                _voicePttSpaceKeyLatched = True
                SetVoicePtt(If(SwVoicePttToggle.Checked, Not _voicePttIsOn, True))
            End If
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub FormKeyer_KeyUp(sender As Object, e As KeyEventArgs) Handles MyBase.KeyUp
        If e.KeyCode <> Keys.Space OrElse Not _voicePttSpaceKeyLatched Then Exit Sub
        _voicePttSpaceKeyLatched = False
        ' Hold mode: PTT lasts as long as SPACE is held.
        If Not SwVoicePttToggle.Checked Then SetVoicePtt(False)
    End Sub

    Private Sub TabMain_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabMain.SelectedIndexChanged
        If TabMain.SelectedTab IsNot TabVoice Then
            StopVoiceRecording()
            SetVoicePtt(False)
        End If
        If TabMain.SelectedTab Is TabCw Then TxtSend.Focus()
    End Sub

    Private Function MacroBox(slot As Integer) As TextBox
        Return {TxtMacro1, TxtMacro2, TxtMacro3, TxtMacro4, TxtMacro5, TxtMacro6, TxtMacro7, TxtMacro8, TxtMacro9, TxtMacro10}(slot - 1)
    End Function

    Private Sub Log(message As String)
        If IsDisposed Then Exit Sub
        If InvokeRequired Then
            BeginInvoke(Sub() Log(message))
            Exit Sub
        End If
        TxtLog.AppendText(Date.Now.ToString("HH:mm:ss") & "  " & message & vbCrLf)
    End Sub

#End Region

#Region "Connection"

    Private Async Sub BtnConnect_Click(sender As Object, e As EventArgs) Handles BtnConnect.Click
        If BoxService.IsConnected Then
            If Not ConnectionManagedExternally Then BoxService.Disconnect()
            Log("Box disconnected")
        ElseIf Await BoxService.EnsureConnectedAsync() Then
            Log("Box connected")
        Else
            Log("No OpenShack Box answered on the configured port (OpenShack Box Settings)")
        End If
        UpdateConnectionStatus()
    End Sub

    ''' <summary>Turns the CW route on: the Box when it answers, else the PC sidetone.</summary>
    Private Async Sub BtnEnableCwRoute_Click(sender As Object, e As EventArgs) Handles BtnEnableCwRoute.Click
        If Not BoxService.IsConnected Then Await BoxService.EnsureConnectedAsync()
        UpdateConnectionStatus()
    End Sub

    Private Sub UpdateConnectionStatus()
        Dim boxUp As Boolean = BoxService.IsConnected
        LblConnectionStatus.Text = If(boxUp, "Connected", "Not connected")
        BtnConnect.Text = If(boxUp, "Disconnect", "Connect")
        LblCwRouteHint.Text = If(boxUp, "CW route: OpenShack Box",
                                 If(GetDecoderRelay() IsNot Nothing, "CW route: TX Decoder's Box", "CW route: PC sidetone"))
    End Sub

#End Region

#Region "CW"

    Private Sub BtnSend_Click(sender As Object, e As EventArgs) Handles BtnSend.Click
        Dim text As String = TxtSend.Text
        If ChkImmediateSend.Checked Then text = text.Substring(Math.Min(_immediateSentLength, text.Length))
        SendCwAsync(text)
        _immediateSendTimer?.Stop()
        TxtSend.Clear()
        _immediateSentLength = 0
    End Sub

    Private Sub TxtSend_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtSend.KeyDown
        If e.KeyCode = Keys.Enter Then
            BtnSend.PerformClick()
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>Immediate Send: what is typed goes out after a short pause, a word at a time.</summary>
    Private Sub TxtSend_TextChanged(sender As Object, e As EventArgs) Handles TxtSend.TextChanged
        If Not ChkImmediateSend.Checked OrElse _immediateSendTimer Is Nothing Then Exit Sub
        If TxtSend.TextLength < _immediateSentLength Then _immediateSentLength = TxtSend.TextLength
        _immediateSendTimer.Stop()
        _immediateSendTimer.Start()
    End Sub

    Private Sub ImmediateSendTimer_Tick(sender As Object, e As EventArgs)
        _immediateSendTimer.Stop()
        If TxtSend.TextLength <= _immediateSentLength Then Exit Sub
        SendCwAsync(TxtSend.Text.Substring(_immediateSentLength))
        _immediateSentLength = TxtSend.TextLength
    End Sub

    Private Sub ChkImmediateSend_CheckedChanged(sender As Object, e As EventArgs) Handles ChkImmediateSend.CheckedChanged
        _immediateSentLength = TxtSend.TextLength
    End Sub

    Private Sub BtnCwStop_Click(sender As Object, e As EventArgs) Handles BtnCwStop.Click
        StopCw()
    End Sub

    Private Sub BtnMacro_Click(sender As Object, e As EventArgs) Handles BtnMacro1.Click, BtnMacro2.Click,
        BtnMacro3.Click, BtnMacro4.Click, BtnMacro5.Click, BtnMacro6.Click, BtnMacro7.Click, BtnMacro8.Click,
        BtnMacro9.Click, BtnMacro10.Click
        Dim buttons = {BtnMacro1, BtnMacro2, BtnMacro3, BtnMacro4, BtnMacro5, BtnMacro6, BtnMacro7, BtnMacro8, BtnMacro9, BtnMacro10}
        SendMacro(Array.IndexOf(buttons, sender) + 1)
    End Sub

    Private Sub SendMacro(slot As Integer)
        SendCwAsync(MacroBox(slot).Text)
    End Sub

    Private Sub BtnWpmMinus_Click(sender As Object, e As EventArgs) Handles BtnWpmMinus.Click
        NumWpm.Value = Math.Max(NumWpm.Minimum, NumWpm.Value - 1)
    End Sub

    Private Sub BtnWpmPlus_Click(sender As Object, e As EventArgs) Handles BtnWpmPlus.Click
        NumWpm.Value = Math.Min(NumWpm.Maximum, NumWpm.Value + 1)
    End Sub

    Private Sub BtnGainMinus_Click(sender As Object, e As EventArgs) Handles BtnGainMinus.Click
        NumSidetoneGain.Value = Math.Max(NumSidetoneGain.Minimum, NumSidetoneGain.Value - 5)
    End Sub

    Private Sub BtnGainPlus_Click(sender As Object, e As EventArgs) Handles BtnGainPlus.Click
        NumSidetoneGain.Value = Math.Min(NumSidetoneGain.Maximum, NumSidetoneGain.Value + 5)
    End Sub

    Private Async Sub NumWpm_ValueChanged(sender As Object, e As EventArgs) Handles NumWpm.ValueChanged
        If _suppressValueEvents OrElse Not _isUiInitialized Then Exit Sub
        If BoxService.IsConnected Then Await BoxService.SendCommandAsync("KEYER:WPM:" & CInt(NumWpm.Value))
    End Sub

    Private Async Sub NumSidetoneGain_ValueChanged(sender As Object, e As EventArgs) Handles NumSidetoneGain.ValueChanged
        If _sidetoneMorsePlayer IsNot Nothing Then _sidetoneMorsePlayer.Volume = CSng(NumSidetoneGain.Value / 100D)
        If _suppressValueEvents OrElse Not _isUiInitialized Then Exit Sub
        If BoxService.IsConnected Then Await BoxService.SendCommandAsync("SIDETONE:GAIN:" & CInt(NumSidetoneGain.Value))
    End Sub

    ''' <summary>
    ''' Sends CW on the first route that takes it: the Box, the TX Decoder's Box, else the PC
    ''' sidetone.
    ''' </summary>
    Private Async Sub SendCwAsync(text As String)
        Dim cw As String = If(text, "").Replace(vbCr, " ").Replace(vbLf, " ").Trim().ToUpperInvariant()
        If cw = "" Then Exit Sub
        Dim wpm As Integer = CInt(NumWpm.Value)
        If BoxService.IsConnected AndAlso Await BoxService.QueueMorseTextAsync(cw, False, wpm, 0, 0) Then
            Log("Box: " & cw)
            Exit Sub
        End If
        Dim relay As FormDecoding = GetDecoderRelay()
        If relay IsNot Nothing Then
            Await relay.SendCommandAsync($"SENDWPM:{wpm}:{cw}")
            Log("TX Decoder's Box: " & cw)
            Exit Sub
        End If
        SyncLock _mode3CwLock
            _mode3CwQueue.Enqueue(New Mode3CwSend With {.Text = cw, .Wpm = wpm})
            If _mode3CwDraining Then Exit Sub
            _mode3CwDraining = True
            _mode3CwCts = New Threading.CancellationTokenSource()
        End SyncLock
        Log("PC sidetone: " & cw)
        Await DrainMode3CwAsync(_mode3CwCts.Token)
    End Sub

    ''' <summary>Plays the PC-sidetone queue in order until it is empty or stopped.</summary>
    Private Async Function DrainMode3CwAsync(token As Threading.CancellationToken) As Task
        Try
            Do
                Dim item As Mode3CwSend
                SyncLock _mode3CwLock
                    If token.IsCancellationRequested OrElse _mode3CwQueue.Count = 0 Then Exit Do
                    item = _mode3CwQueue.Dequeue()
                End SyncLock
                Await _sidetoneMorsePlayer.PlayTextAsync(item.Text, item.Wpm, -1, False)
            Loop
        Catch ex As Exception
            Log("PC sidetone: " & ex.Message)
        Finally
            SyncLock _mode3CwLock
                _mode3CwDraining = False
            End SyncLock
        End Try
    End Function

    Private Sub StopCw()
        SyncLock _mode3CwLock
            _mode3CwQueue.Clear()
            _mode3CwCts?.Cancel()
        End SyncLock
        _sidetoneMorsePlayer?.StopPlayback()
        If BoxService.IsConnected Then BoxService.AbortAllAsync()
        GetDecoderRelay()?.SendCommandAsync("STOP:ALL")
    End Sub

#End Region

#Region "Command receiver"

    Private Sub SwCommandListener_CheckedChanged(sender As Object, e As EventArgs) Handles SwCommandListener.CheckedChanged
        If _suppressValueEvents Then Exit Sub
        If SwCommandListener.Checked Then StartCommandListener() Else StopCommandListener()
    End Sub

    Private Sub StartCommandListener()
        If _commandListener Is Nothing Then
            _commandListener = New ClassRemoteConnectCommandListener()
            AddHandler _commandListener.CommandReceived, AddressOf CommandListener_CommandReceived
        End If
        Dim problem As String = _commandListener.Start(ClassRemoteConnectCommandListener.DefaultPort)
        LblCmdListenerPort.Text = If(problem = "", "UDP :" & ClassRemoteConnectCommandListener.DefaultPort, problem)
        Log(If(problem = "", "Command receiver listening on UDP " & ClassRemoteConnectCommandListener.DefaultPort, problem))
    End Sub

    Private Sub StopCommandListener()
        If _commandListener Is Nothing Then Exit Sub
        _commandListener.StopListening()
        LblCmdListenerPort.Text = "UDP :" & ClassRemoteConnectCommandListener.DefaultPort
    End Sub

    Private Sub CommandListener_CommandReceived(command As String)
        If IsDisposed Then Exit Sub
        BeginInvoke(Sub() ExecuteCommand(command))
    End Sub

    ''' <summary>A received command line: "CW text" sends text, "STOP" stops the CW.</summary>
    Friend Sub ExecuteCommand(command As String)
        Dim line As String = If(command, "").Trim()
        Log("Command: " & line)
        Dim space As Integer = line.IndexOf(" "c)
        Dim verb As String = If(space < 0, line, line.Substring(0, space)).ToUpperInvariant()
        Select Case verb
            Case "CW"
                If space > 0 Then SendCwAsync(line.Substring(space + 1))
            Case "STOP"
                StopCw()
        End Select
    End Sub

#End Region

#Region "Voice"

    Private Sub FillVoiceDevices()
        _voiceCaptureDevices.Clear()
        _voiceRenderDevices.Clear()
        Try
            Using enumerator As New MMDeviceEnumerator()
                For Each device In enumerator.EnumerateAudioEndPoints(DataFlow.All, DeviceState.Active)
                    Dim entry As New ClassRemoteAudioDevice(device.ID, device.FriendlyName, device.DataFlow)
                    If device.DataFlow = DataFlow.Capture Then _voiceCaptureDevices.Add(entry) Else _voiceRenderDevices.Add(entry)
                Next
            End Using
        Catch ex As Exception
            ' No Windows Core Audio here: the WinMM devices; without a sound card the lists stay empty.
            _voiceWinMm = True
            Try
                For i = 0 To WaveInEvent.DeviceCount - 1
                    _voiceCaptureDevices.Add(New ClassRemoteAudioDevice(CStr(i), WaveInEvent.GetCapabilities(i).ProductName, DataFlow.Capture))
                Next
                For i = 0 To WaveInterop.waveOutGetNumDevs() - 1
                    Dim caps As WaveOutCapabilities
                    NAudio.MmException.Try(WaveInterop.waveOutGetDevCaps(New IntPtr(i), caps, Runtime.InteropServices.Marshal.SizeOf(caps)), "waveOutGetDevCaps")
                    _voiceRenderDevices.Add(New ClassRemoteAudioDevice(CStr(i), caps.ProductName, DataFlow.Render))
                Next
            Catch noSoundCard As Exception When TypeOf noSoundCard Is DllNotFoundException OrElse TypeOf noSoundCard Is NAudio.MmException
            End Try
        End Try
        CmbVoiceSource.Items.Clear()
        CmbVoiceSource.Items.AddRange(_voiceCaptureDevices.ToArray())
        CmbVoiceTarget.Items.Clear()
        CmbVoiceTarget.Items.AddRange(_voiceRenderDevices.ToArray())
        CmbVoiceSource.SelectedIndex = If(_voiceCaptureDevices.Count > 0, 0, -1)
        CmbVoiceTarget.SelectedIndex = If(_voiceRenderDevices.Count > 0, 0, -1)
    End Sub

    ''' <summary>A recording or playback running on the device left behind stops.</summary>
    Private Sub CmbVoiceSource_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbVoiceSource.SelectedIndexChanged
        If _voiceRecordingSlot > 0 Then StopVoiceRecording()
    End Sub

    Private Sub CmbVoiceTarget_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbVoiceTarget.SelectedIndexChanged
        StopVoicePlayback()
    End Sub

    Private Sub SliderVoiceMonitor_ValueChanged(sender As Object, e As EventArgs) Handles SliderVoiceMonitor.ValueChanged
        If _voiceMonitorReader IsNot Nothing Then _voiceMonitorReader.Volume = SliderVoiceMonitor.Value / CSng(SliderVoiceMonitor.Maximum)
    End Sub

    Private Sub BtnVoiceRecordMode_Click(sender As Object, e As EventArgs) Handles BtnVoiceRecordMode.Click
        _voiceRecordMode = Not _voiceRecordMode
        If Not _voiceRecordMode Then StopVoiceRecording()
        BtnVoiceRecordMode.Text = If(_voiceRecordMode, "Record Mode: ON", "Record Mode: OFF")
    End Sub

    Private Sub BtnVoice_Click(sender As Object, e As EventArgs) Handles BtnVoice1.Click, BtnVoice2.Click,
        BtnVoice3.Click, BtnVoice4.Click, BtnVoice5.Click, BtnVoice6.Click, BtnVoice7.Click, BtnVoice8.Click,
        BtnVoice9.Click, BtnVoice10.Click
        Dim buttons = {BtnVoice1, BtnVoice2, BtnVoice3, BtnVoice4, BtnVoice5, BtnVoice6, BtnVoice7, BtnVoice8, BtnVoice9, BtnVoice10}
        VoiceSlot(Array.IndexOf(buttons, sender) + 1)
    End Sub

    ''' <summary>Record mode: starts/stops recording the slot; otherwise plays it with PTT.</summary>
    Private Sub VoiceSlot(slot As Integer)
        If _voiceRecordMode Then
            If _voiceRecordingSlot = slot Then StopVoiceRecording() Else StartVoiceRecording(slot)
        Else
            PlayVoiceSlot(slot)
        End If
    End Sub

    Private Function VoiceSlotFile(slot As Integer) As String
        Return IO.Path.Combine(ClassAppDataPaths.GetRoot(), "Keyer", $"voice{slot}.wav")
    End Function

    Private Sub StartVoiceRecording(slot As Integer)
        StopVoiceRecording()
        Dim device = TryCast(CmbVoiceSource.SelectedItem, ClassRemoteAudioDevice)
        Try
            Dim file As String = VoiceSlotFile(slot)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
            If _voiceWinMm Then
                _voiceCapture = New WaveInEvent With {.DeviceNumber = If(device Is Nothing, 0, CInt(device.Id)), .WaveFormat = New WaveFormat(44100, 16, 1)}
            Else
                Using enumerator As New MMDeviceEnumerator()
                    _voiceCapture = New WasapiCapture(If(device Is Nothing, enumerator.GetDefaultAudioEndpoint(DataFlow.Capture, Role.Communications), enumerator.GetDevice(device.Id)))
                End Using
            End If
            _voiceWriter = New WaveFileWriter(file, _voiceCapture.WaveFormat)
            AddHandler _voiceCapture.DataAvailable, Sub(s, a) _voiceWriter?.Write(a.Buffer, 0, a.BytesRecorded)
            _voiceCapture.StartRecording()
            _voiceRecordingSlot = slot
            _voiceRecordingEndsUtc = Date.UtcNow.AddSeconds(VoiceRecordingMaxSeconds)
            _voiceRecordLimitTimer.Start()
            Log($"Recording F{slot} (up to {VoiceRecordingMaxSeconds} s)")
        Catch ex As Exception
            StopVoiceRecording()
            Log("Recording failed: " & ex.Message)
        End Try
    End Sub

    Private Sub StopVoiceRecording()
        _voiceRecordLimitTimer?.Stop()
        _voiceRecordingEndsUtc = Nothing
        Try : _voiceCapture?.StopRecording() : Catch : End Try
        Try : _voiceCapture?.Dispose() : Catch : End Try
        _voiceCapture = Nothing
        ' Disposing the writer writes the WAV lengths.
        Try : _voiceWriter?.Dispose() : Catch : End Try
        _voiceWriter = Nothing
        If _voiceRecordingSlot > 0 Then Log($"F{_voiceRecordingSlot} recorded")
        _voiceRecordingSlot = 0
    End Sub

    Private Sub VoiceRecordLimitTimer_Tick(sender As Object, e As EventArgs)
        If _voiceRecordingEndsUtc.HasValue AndAlso Date.UtcNow >= _voiceRecordingEndsUtc.Value Then StopVoiceRecording()
    End Sub

    Private Sub PlayVoiceSlot(slot As Integer)
        Dim file As String = VoiceSlotFile(slot)
        If Not IO.File.Exists(file) Then
            Log($"F{slot}: nothing recorded")
            Exit Sub
        End If
        If Threading.Interlocked.Exchange(_voiceKeyerOverInProgress, 1) = 1 Then StopVoicePlayback()
        Try
            Dim device = TryCast(CmbVoiceTarget.SelectedItem, ClassRemoteAudioDevice)
            SetVoicePtt(True)
            If _voiceWinMm Then
                _voicePlayback = New WaveOutEvent With {.DeviceNumber = If(device Is Nothing, 0, CInt(device.Id))}
            Else
                Using enumerator As New MMDeviceEnumerator()
                    _voicePlayback = New WasapiOut(If(device Is Nothing, enumerator.GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia), enumerator.GetDevice(device.Id)), AudioClientShareMode.Shared, True, 100)
                End Using
            End If
            _voicePlaybackReader = New AudioFileReader(file)
            _voicePlayback.Init(_voicePlaybackReader)
            AddHandler _voicePlayback.PlaybackStopped, Sub(s, a) BeginInvoke(Sub() StopVoicePlayback())
            _voicePlayback.Play()
            If SliderVoiceMonitor.Value > 0 Then
                _voiceMonitor = If(_voiceWinMm, New WaveOutEvent(), DirectCast(New WasapiOut(), IWavePlayer))
                _voiceMonitorReader = New AudioFileReader(file) With {.Volume = SliderVoiceMonitor.Value / CSng(SliderVoiceMonitor.Maximum)}
                _voiceMonitor.Init(_voiceMonitorReader)
                _voiceMonitor.Play()
            End If
            Log($"Voice F{slot}")
        Catch ex As Exception
            Log("Voice playback failed: " & ex.Message)
            StopVoicePlayback()
        End Try
    End Sub

    Private Sub StopVoicePlayback()
        For Each output As IWavePlayer In {_voicePlayback, _voiceMonitor}
            Try : output?.Stop() : Catch : End Try
            Try : output?.Dispose() : Catch : End Try
        Next
        For Each reader As AudioFileReader In {_voicePlaybackReader, _voiceMonitorReader}
            Try : reader?.Dispose() : Catch : End Try
        Next
        _voicePlayback = Nothing : _voiceMonitor = Nothing
        _voicePlaybackReader = Nothing : _voiceMonitorReader = Nothing
        If Threading.Interlocked.Exchange(_voiceKeyerOverInProgress, 0) = 1 Then SetVoicePtt(False)
    End Sub

    Private Sub BtnVoicePtt_Click(sender As Object, e As EventArgs) Handles BtnVoicePtt.Click
        SetVoicePtt(Not _voicePttIsOn)
    End Sub

    Private Sub SwVoicePttToggle_CheckedChanged(sender As Object, e As EventArgs) Handles SwVoicePttToggle.CheckedChanged
        UpdateVoicePttUi()
    End Sub

    ''' <summary>Keys PTT on the Box; the timeout drops it after <see cref="_voicePttTimeoutSeconds"/>.</summary>
    Private Async Sub SetVoicePtt(isOn As Boolean)
        If _voicePttIsOn = isOn Then Exit Sub
        _voicePttIsOn = isOn
        _voicePttRemainingSeconds = _voicePttTimeoutSeconds
        If isOn Then _voicePttTimer?.Start() Else _voicePttTimer?.Stop()
        UpdateVoicePttUi()
        If BoxService.IsConnected Then Await BoxService.SendCommandAsync(If(isOn, "PTT:SET:ON", "PTT:SET:OFF"))
    End Sub

    Private Sub VoicePttTimer_Tick(sender As Object, e As EventArgs)
        _voicePttRemainingSeconds -= 1
        If _voicePttRemainingSeconds <= 0 Then
            Log("PTT timeout")
            StopVoicePlayback()
            SetVoicePtt(False)
        End If
        UpdateVoicePttUi()
    End Sub

    Private Sub UpdateVoicePttUi()
        LblVoicePttMode.Text = If(SwVoicePttToggle.Checked, "Mode: Toggle SPACE", "Mode: Hold SPACE")
        LblVoicePttState.Text = If(_voicePttIsOn, "● TX", "● RX")
        LblVoicePttState.ForeColor = If(_voicePttIsOn, Color.Red, ClassRemoteControlV2Theme.EngravedLight)
        LblVoicePttCountdown.Text = $"PTT timeout: {If(_voicePttIsOn, _voicePttRemainingSeconds, _voicePttTimeoutSeconds)}s"
    End Sub

#End Region

End Class
End Namespace
