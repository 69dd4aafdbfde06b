Option Strict On

Imports System.Threading
Imports CW1

Namespace CW1
''' <summary>
''' The host-simulator end of a running <see cref="FormRemoteConnect"/>
''' (<see cref="FormRemoteConnect"/>.AttachHostSimulator): a hidden Arena
''' contest Pile-Up run as the remote operator's world, at his callsign and in
''' the active contest. The bandscope is rendered from that world and served
''' over the rig's CAT/rigctld ports, the Arena spot snapshot and the contest
''' menu are sent on the scope sweep data channel, and the headless Arena audio
''' is streamed to the remote. The virtual rig's frequency, filter and RIT
''' follow the operator's tuning, his PTT mutes the receiver and drives the
''' echo test, and the virtual Box's transmissions are decoded by a hidden
''' decoder. Holds the simulator settings, the session state and the counters
''' for the status.
''' </summary>
Public NotInheritable Class ClassSimHostController
    Implements IDisposable

    Public Const ScopeFramesPerSecond As Integer = 12
    Public Const DefaultContestId As String = "cqww"

    ''' <summary>
    ''' The contests the simulator can run, for the operator's contest menu:
    ''' id + display name, with the exchange noted in the hint.
    ''' </summary>
    Public Structure DemoContest
        Public Id As String
        Public Name As String
        Public Hint As String

        Public Sub New(id As String, name As String, hint As String)
            Me.Id = id
            Me.Name = name
            Me.Hint = hint
        End Sub
    End Structure

    Public Shared ReadOnly DemoContests As DemoContest() = {
        New DemoContest("cqww", "CQ WW", "RST + CQ zone"),
        New DemoContest("wpx", "CQ WPX", "RST + serial"),
        New DemoContest("iaru", "IARU HF", "RST + ITU zone"),
        New DemoContest("dxped", "Pile-Up 5NN", "RST only"),
        New DemoContest("wag", "WAG", "RST + serial (DL: DOK)"),
        New DemoContest("rdxc", "Russian DX", "RST + serial (R: oblast)"),
        New DemoContest("arrldx", "ARRL DX", "RST + power (W/VE: state)")
    }

    ''' <summary>Resolves a demo menu id to its contest definition.</summary>
    Public Shared Function ResolveDemoContest(contestId As String) As ClassContestDefinition
        ' Nothing is treated as an empty id. "dxped" comes from Dxpedition rather than BuiltIns.
        ' Any other id not in BuiltIns gives Nothing.
        Dim id As String = If(contestId, "").Trim.ToLowerInvariant
        If id = "dxped" Then Return ClassContestDefinition.Dxpedition()
        Return ClassContestDefinition.BuiltIns.FirstOrDefault(Function(d) d.Id = id)
    End Function

    Private ReadOnly _settings As SimHostSettings
    Private ReadOnly _rig As New ClassSimIcomRig
    Private ReadOnly _renderer As New ClassSimScopeRenderer
    Private ReadOnly _echo As ClassSimEchoTest
    Private ReadOnly _engine As New ClassContestArenaEngine

    Private _form As FormRemoteConnect
    Private _audio As ClassSimAudioSource
    Private _box As ClassSimBox
    ''' <summary>
    ''' The hidden decode pipeline: a hidden <see cref="FormDecoding"/> in
    ''' passive mode, handed to the engine's session config, into which the
    ''' Box's own transmitted lines are injected.
    ''' </summary>
    Private _decoder As FormDecoding
    Private _scopeTimer As System.Threading.Timer
    Private _scopeBusy As Integer
    Private _spotsTimer As System.Threading.Timer
    Private _spotsBusy As Integer
    Private _lastSpotsArray As ArenaDxSpot()
    Private _lastSpotsSentUtc As Date = Date.MinValue
    Private _spotsSent As Long
    Private _spotsLastCount As Integer
    ''' <summary>
    ''' This starts True, so the menu goes out on the first tick with a peer.
    ''' </summary>
    Private _menuDirty As Boolean = True
    Private _lastMenuSentUtc As Date = Date.MinValue
    Private _attached As Boolean
    Private _disposed As Boolean

    ' Operator world.
    Private _operatorCall As String = ""
    Private _contestId As String = DefaultContestId
    Private _peerConnected As Boolean
    Private _sessionVfo As ClassArenaVfo
    ''' <summary>
    ''' Whether the rig sits on the home frequency set by
    ''' <see cref="ReturnRigHome"/> rather than on a dial the operator tuned
    ''' himself. A home dial does not pin the session to its band.
    ''' </summary>
    Private _rigAtHome As Boolean = True
    Private ReadOnly _sessionLock As New Object
    Private _sessionCount As Integer
    Private _qsoCount As Integer
    Private _sessionWpm As Integer
    Private _lastLine As String = ""
    ''' <summary>The Sun preset forwarded to the engine's band conditions,
    ''' read when a session starts.</summary>
    Friend Property SunSetting As ClassArenaSolarService.SunSetting = ClassArenaSolarService.SunSetting.Live

    Public Event StatusChanged()

    Public Sub New(settings As SimHostSettings)
        ' Nothing gives default settings, and both cases are normalized before use.
        _settings = If(settings, New SimHostSettings)
        _settings.Normalize()
        _sessionWpm = _settings.Wpm

        _echo = New ClassSimEchoTest(AddressOf Log)

        AddHandler _engine.QsoLogged, AddressOf Engine_QsoLogged
        AddHandler _engine.ConversationAppend, AddressOf Engine_ConversationAppend
        AddHandler _engine.SessionStateChanged, AddressOf Engine_SessionStateChanged
        AddHandler _engine.OwnWpmAdopted, AddressOf Engine_OwnWpmAdopted

        AddHandler _rig.Log, AddressOf Rig_Log
        AddHandler _rig.FrequencyChanged, AddressOf Rig_FrequencyChanged
        AddHandler _rig.FilterWidthChanged, AddressOf Rig_FilterWidthChanged
        AddHandler _rig.RitChanged, AddressOf Rig_RitChanged

        _rig.SMeterSource = AddressOf ReadSMeter
    End Sub

    Public ReadOnly Property IsAttached As Boolean
        Get
            Return _attached
        End Get
    End Property

    Public ReadOnly Property Settings As SimHostSettings
        Get
            Return _settings
        End Get
    End Property

    Public ReadOnly Property OperatorCallsign As String
        Get
            Return _operatorCall
        End Get
    End Property

    Public ReadOnly Property EngineRunning As Boolean
        Get
            Return _engine.IsRunning
        End Get
    End Property

    Public ReadOnly Property ActiveContestId As String
        Get
            Return _contestId
        End Get
    End Property

    Public ReadOnly Property ActiveContestName As String
        Get
            Dim id As String = _contestId
            Dim hit As DemoContest = DemoContests.FirstOrDefault(Function(c) c.Id = id)
            ' A missed lookup returns a default DemoContest whose Id is Nothing. In that case the
            ' raw id is shown.
            Return If(hit.Id IsNot Nothing, hit.Name, id)
        End Get
    End Property

    Public ReadOnly Property SessionCount As Integer
        Get
            Return _sessionCount
        End Get
    End Property

    Public ReadOnly Property QsoCount As Integer
        Get
            Return _qsoCount
        End Get
    End Property

    Public ReadOnly Property LastLine As String
        Get
            Return _lastLine
        End Get
    End Property

    Public ReadOnly Property FrequencyHz As Long
        Get
            Return _rig.FrequencyHz
        End Get
    End Property

    Public ReadOnly Property AudioRunning As Boolean
        Get
            Return _audio IsNot Nothing AndAlso _audio.IsRunning
        End Get
    End Property

    Public ReadOnly Property AudioFramesSent As Long
        Get
            Return If(_audio Is Nothing, 0, _audio.FramesSent)
        End Get
    End Property

    Public ReadOnly Property ScopeStreaming As Boolean
        Get
            Return _rig.ScopeStreaming
        End Get
    End Property

    ''' <summary>The virtual Box; Nothing when the simulator is not attached.</summary>
    Public ReadOnly Property VirtualBox As IRenredexLocalInterface
        Get
            Return _box
        End Get
    End Property

    Public ReadOnly Property SessionWpm As Integer
        Get
            Return _sessionWpm
        End Get
    End Property

    ''' <summary>The virtual Box's line figures (<see cref="ClassSimBox"/>),
    ''' for the session status.</summary>
    Public ReadOnly Property EdgesReceived As Long
        Get
            Return If(_box Is Nothing, 0L, _box.EdgesReceived)
        End Get
    End Property

    Public ReadOnly Property EdgesKeyed As Long
        Get
            Return If(_box Is Nothing, 0L, _box.EdgesKeyed)
        End Get
    End Property

    Public ReadOnly Property TextsKeyed As Long
        Get
            Return If(_box Is Nothing, 0L, _box.TextsKeyed)
        End Get
    End Property

    Public ReadOnly Property LastRttMs As Integer
        Get
            Return If(_box Is Nothing, 0, _box.LastRttMs)
        End Get
    End Property

    ''' <summary>Spot snapshots sent to the remote operator so far.</summary>
    Public ReadOnly Property SpotSnapshotsSent As Long
        Get
            Return Interlocked.Read(_spotsSent)
        End Get
    End Property

    ''' <summary>The latest spot snapshot's number of spots.</summary>
    Public ReadOnly Property SpotsOnCluster As Integer
        Get
            Return Volatile.Read(_spotsLastCount)
        End Get
    End Property

    ''' <summary>The host simulator profile handed to the form on attach.</summary>
    Public Function BuildProfile() As SimulatorHostProfile
        Return New SimulatorHostProfile() With {
            .StationId = _settings.StationId,
            .Secret = _settings.Secret,
            .ReadOnlySecret = _settings.ReadOnlySecret,
            .OperatorNote = _settings.OperatorNote,
            .CivRigctldPort = _settings.CivRigctldPort,
            .CivCatPort = _settings.CivCatPort,
            .RigctldPort = _settings.RigctldPort
        }
    End Function

    Public Sub Attach(form As FormRemoteConnect)
        If _disposed Then Throw New ObjectDisposedException(NameOf(ClassSimHostController))
        If _attached Then Exit Sub

        _form = form
        _rig.Start(_settings.CivRigctldPort, _settings.CivCatPort)

        '   The rig starts on the home frequency.
        ReturnRigHome()

        _audio = New ClassSimAudioSource(
            Function() _engine.HeadlessBandOutput,
            Sub(pcm, units) form.SimulatorSendAudioFrame(pcm, units),
            Function() form.SimulatorAudioChannels(),
            AddressOf Log,
            AddressOf MixHostAudio)

        ' The hidden decode pipeline first: it exists before any session starts.
        CreateHiddenDecoder()

        _box = New ClassSimBox(Function() _sessionWpm, AddressOf Log)
        AddHandler _box.DecoderLine, AddressOf Box_DecoderLine
        AddHandler _box.ContestRequested, AddressOf Box_ContestRequested
        ' By this point the rig, the audio source, the decoder and the Box all exist.
        form.AttachHostSimulator(Me, BuildProfile())

        'Scope frames about ScopeFramesPerSecond times a second; the contest
        'menu and spot snapshots are checked once a second.
        _scopeTimer = New Threading.Timer(AddressOf ScopeTick, Nothing, 83, 83)
        _spotsTimer = New Threading.Timer(AddressOf SpotsTick, Nothing, 1000, 1000)

        _attached = True
        Log("Simulator attached: DX Arena engine idle until an operator connects.")
        RaiseEvent StatusChanged()
    End Sub

    Public Sub Detach()
        If Not _attached Then Exit Sub
        ' This is cleared first, so a second Detach returns at once.
        _attached = False

        Try
            _scopeTimer?.Dispose()
            _spotsTimer?.Dispose()
        Catch
        End Try
        _scopeTimer = Nothing
        _spotsTimer = Nothing

        ' The session is stopped before the audio source and the rig go away.
        StopSessionCore("simulator detached")

        Try
            _audio?.Dispose()
        Catch
        End Try
        _audio = Nothing

        _rig.Stop()

        Try
            _form?.DetachHostSimulator()
        Catch ex As Exception
        End Try

        If _box IsNot Nothing Then
            RemoveHandler _box.DecoderLine, AddressOf Box_DecoderLine
            RemoveHandler _box.ContestRequested, AddressOf Box_ContestRequested
            _box.Dispose()
            _box = Nothing
        End If

        CloseHiddenDecoder()

        Log("Simulator detached.")
        _form = Nothing
        RaiseEvent StatusChanged()
    End Sub

#Region " Hidden decode pipeline "

    ''' <summary>Creates the hidden passive decoder, once. The window is
    ''' pushed off screen, minimized, with zero opacity and no taskbar
    ''' button.</summary>
    Private Sub CreateHiddenDecoder()
        ' This runs once. A decoder that was disposed is replaced.
        If _decoder IsNot Nothing AndAlso Not _decoder.IsDisposed Then Exit Sub
        Dim f As New FormDecoding()
        f.PassiveMode = True
        f.PassiveModeLabel = "Host simulator (virtual Box)"
        f.AllowClose = True
        f.StartPosition = FormStartPosition.Manual
        f.Location = New Point(-6000, -6000)   'well off every screen
        f.ShowInTaskbar = False
        f.Opacity = 0
        f.WindowState = FormWindowState.Minimized
        f.Show()
        _decoder = f
    End Sub

    Private Sub CloseHiddenDecoder()
        Dim f = _decoder
        ' The field is cleared before closing, so Box_DecoderLine sees Nothing instead of a
        ' closing form.
        _decoder = Nothing
        If f Is Nothing OrElse f.IsDisposed Then Exit Sub
        Try
            f.AllowClose = True
            f.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>A line from the Box's own transmission, injected raw into
    ''' the hidden decoder.</summary>
    Private Sub Box_DecoderLine(line As String)
        ' A local copy, so a close running at the same time cannot null the field between the
        ' check and the call.
        Dim dec = _decoder
        If dec Is Nothing OrElse dec.IsDisposed Then Exit Sub
        Try
            ' Each line is terminated with CR LF.
            dec.InjectRawData(line & vbCrLf)
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region " Peer lifecycle "

    ''' <summary>
    ''' The remote operator's identity: the session starts as soon as he has
    ''' named himself, provided the peer is already connected (otherwise
    ''' OnPeerConnected starts it).
    ''' </summary>
    Public Sub OnPeerIdentity(callsign As String)
        Dim newCall = ClassRemoteAudioChannelHelper.SanitizeStationId(If(callsign, ""))
        ' A call that sanitizes to empty is ignored and the previous identity is kept.
        If newCall.Length = 0 Then Exit Sub
        _operatorCall = newCall
        ' The session starts on whichever comes second, the identity or OnPeerConnected.
        If _peerConnected AndAlso Not _engine.IsRunning Then StartSessionFor(newCall)
        RaiseEvent StatusChanged()
    End Sub

    Public Sub OnScopeChannelOpen()
        ' Date.MinValue makes the time since the last send far above 30 s, so the next tick sends
        ' spots whether or not they changed.
        _lastSpotsSentUtc = Date.MinValue
        _menuDirty = True
        Log("Scope channel open: contest menu and spots go out with the next tick.")
    End Sub

    Public Sub OnPeerConnected()
        _peerConnected = True
        ' This forces spots and the menu out on the first tick after the peer connects. It works
        ' the same way as in OnScopeChannelOpen.
        _lastSpotsSentUtc = Date.MinValue
        _menuDirty = True
        If _operatorCall.Length > 0 AndAlso Not _engine.IsRunning Then StartSessionFor(_operatorCall)

        RaiseEvent StatusChanged()
    End Sub

    Public Sub OnPeerGone(reason As String)
        _peerConnected = False
        StopSessionCore(reason)
        '   Drop-outs keep the identity and the contest; a peer that left
        '   clears them.
        If If(reason, "").StartsWith("peer left", StringComparison.OrdinalIgnoreCase) Then
            _operatorCall = ""
            _contestId = DefaultContestId
            _menuDirty = True
            ' Without an operator the rig goes back to the home frequency.
            ReturnRigHome()
        End If
        RaiseEvent StatusChanged()
    End Sub

    ''' <summary>The remote operator's PTT. Non-blocking: this runs directly
    ''' on a rigctld read thread. The receiver is muted in
    ''' <see cref="MixHostAudio"/> while he transmits.</summary>
    Public Sub OnOperatorPtt(isOn As Boolean)
        ' Exchange returns the old state. It is used below to log only real PTT transitions.
        Dim previous = Interlocked.Exchange(_operatorAudioTx, If(isOn, 1, 0))

        Dim mode = _rig.Mode
        Dim audioMode = IsAudioMode(mode)

        'The echo test records between key-down and key-up in voice modes.
        _echo.SetPtt(isOn, audioMode)

        If previous = If(isOn, 1, 0) Then Exit Sub

        If isOn Then
            Log($"Operator PTT on ({ClassSimIcomRig.ModeName(mode)}): receiver muted{If(audioMode, ", recording for the echo test", ", no echo in this mode")}.")
        Else
            Log("Operator PTT off: receiver back.")
        End If
    End Sub

    Private _operatorAudioTx As Integer

    Private Const VoiceMaxAudioHz As Double = 3000.0R
    Private Const VoiceDbOffset As Double = 90.0R
    Private Const VoiceDbPerSUnit As Double = 4.0R

    ''' <summary>Mutes the received audio while the operator transmits and
    ''' mixes in the echo test's playback, before the audio is sent to the
    ''' remote.</summary>
    Private Sub MixHostAudio(buffer As Single(), offset As Integer, count As Integer)
        ' Volatile is used because the flag is written on the rigctld thread and read here on the
        ' audio thread.
        If Volatile.Read(_operatorAudioTx) = 1 Then
            Array.Clear(buffer, offset, count)
        End If
        _echo.Mix(buffer, offset, count)
    End Sub

    ''' <summary>The operator's own transmit audio from his return channel,
    ''' for the echo test.</summary>
    Public Sub PushOperatorTxAudio(pcm16 As Byte(), validByteCount As Integer,
                                   sampleRate As Integer, channels As Integer)
        _echo.PushTxAudio(pcm16, validByteCount, sampleRate, channels)
    End Sub

    ''' <summary>Whether the echo test applies to a rig mode.</summary>
    Private Shared Function IsAudioMode(mode As Byte) As Boolean
        Select Case mode
            Case 0, 1, 2, 4, 5, 8
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>Starts the RX audio pump. Returns False when the simulator
    ''' is not attached.</summary>
    Public Function StartAudioPump() As Boolean
        If _audio Is Nothing Then Return False
        _audio.Start()
        RaiseEvent StatusChanged()
        Return True
    End Function

    Public Sub StopAudioPump()
        _audio?.Stop()
        RaiseEvent StatusChanged()
    End Sub

#End Region

#Region " Operator world (engine) "

    Private Sub StartSessionFor(callsign As String)
        'Session starts and stops never interleave.
        SyncLock _sessionLock
            StartSessionCore(callsign)
        End SyncLock
    End Sub

    Private Sub StartSessionCore(callsign As String)
        Dim demoId = _contestId
        Dim def = ResolveDemoContest(demoId)
        ' Without a definition, the engine stays stopped and the counters stay untouched.
        If def Is Nothing Then Log($"No '{demoId}' contest definition found; the engine cannot start.") : Exit Sub

        Dim cfg As New ContestArenaSessionConfig() With {
            .MyCall = callsign,
            .Contest = def,
            .Style = QsoStyleDefinition.FromContest(def),
            .Mode = ContestArenaMode.PileUp,
            .DurationMinutes = 0,
            .BandEnabled = True,
            .BandsEnabled = True,
            .Activity = _settings.Activity,
            .Crowd = _settings.Activity,
            .MaxVoices = _settings.MaxVoices,
            .NoiseEnabled = _settings.NoiseEnabled,
            .QrnEnabled = _settings.QrnEnabled,
            .QrmEnabled = _settings.QrmEnabled,
            .QsbEnabled = _settings.QsbEnabled,
            .FlutterEnabled = _settings.FlutterEnabled,
            .LidsEnabled = _settings.LidsEnabled,
            .Wpm = _settings.Wpm,
            .SunSetting = SunSetting,
            .HeadlessAudio = True,
            .DecodingForm = _decoder
        }

        Dim allowed = ClassContestArenaEngine.AllowedBands(cfg)
        Dim rigHz = _rig.FrequencyHz
        Dim rigBand = ClassSimIcomRig.BandAt(rigHz)

        '   Unless the operator has parked his dial on an allowed band, the
        '   busiest band under the simulated conditions is looked up.
        Dim busiest As Integer? = Nothing
        ' The busiest band is only looked up when the rig's band cannot win. Otherwise busiest
        ' stays Nothing and bandReason cannot name it.
        If _rigAtHome OrElse rigBand Is Nothing OrElse Not allowed.Contains(rigBand.Meters) Then
            busiest = BusiestBandFor(callsign, def, allowed, SunSetting)
        End If
        Dim band = SessionBandFor(rigHz, _rigAtHome, allowed, busiest)
        '   Same band, parked dial: the session runs where the operator was.
        Dim inPlace = Not _rigAtHome AndAlso Object.ReferenceEquals(rigBand, band)
        cfg.BandMeters = band.Meters
        cfg.VfoStartHz = SessionStartHzFor(band, _settings.StartHz)
        ' These checks are in order of precedence: parked dial, busiest band, the rig's band
        ' reached from the home frequency, and finally the 20 m or first-band fallback.
        Dim bandReason =
            If(inPlace, "the rig's dial",
            If(busiest.HasValue AndAlso busiest.Value = band.Meters, "the busiest band",
            If(Object.ReferenceEquals(rigBand, band), "the start frequency",
               "a band of the contest")))

        '   The settings of this run for the run log.
        cfg.RunLogSettings = {
            $"Host simulator : Station-ID {_settings.StationId}, operator {callsign}, contest {def.Id}",
            $"Preset : activity {_settings.Activity}, voices {_settings.MaxVoices}, WPM {_settings.Wpm}, start {ClassArenaVfo.Format(_settings.StartHz)}",
            $"Band : {band.Label} from {bandReason}, rig {ClassArenaVfo.Format(rigHz)}{If(_rigAtHome, " (home)", "")}"}

        FillExchangeFromCall(cfg, def, callsign)

        Try
            _engine.StartSession(cfg)
        Catch ex As Exception
            Log("Engine start failed: " & ex.Message) : Exit Sub
        End Try
        _engine.AutoLogEnabled = True

        ' The counters and Box speed are reset only after StartSession succeeded. A failed start
        ' keeps the previous session's figures.
        _sessionCount += 1
        _qsoCount = 0
        _sessionWpm = _settings.Wpm
        _box?.ResetForSession(_sessionWpm)

        _sessionVfo = _engine.Vfo
        ' The handler is attached per session and removed in StopSessionCore. The field keeps the
        ' exact VFO instance so the right one is unhooked.
        If _sessionVfo IsNot Nothing Then AddHandler _sessionVfo.Changed, AddressOf Vfo_Changed

        '   A parked dial stays where it is and tunes the engine; otherwise
        '   the rig follows the engine's start frequency.
        If inPlace Then
            ' This runs inside the _sessionLock taken by StartSessionFor. ApplyRigFrequency takes
            ' the same lock again, which SyncLock allows on the same thread.
            ApplyRigFrequency(rigHz)
        Else
            _rig.SetFrequencyFromEngine(_engine.VfoHz)
        End If

        _engine.RxBandwidthHz = Math.Max(100, Math.Min(1000, _rig.FilterWidthHz))
        ' The RIT is clamped to ±500 Hz here as in Rig_RitChanged. For example, a rig RIT of 800
        ' Hz reaches the engine as 500.
        _engine.RitHz = Math.Max(-500, Math.Min(500, _rig.EffectiveRitHz))

        Log($"Session {_sessionCount} started for {callsign} ({ActiveContestName}, zone {cfg.MyZone}) on {band.Label} {ClassArenaVfo.Format(_engine.VfoHz)} ({bandReason}).")
        RaiseEvent StatusChanged()
    End Sub

    ''' <summary>
    ''' The band the session starts on, decided from the rig's dial and the
    ''' contest's allowed bands. The rig's band wins while the operator has
    ''' parked it there (not at home) and it is allowed; otherwise the
    ''' busiest allowed band, then the rig's allowed band, then 20 metres if
    ''' allowed, else the first allowed band.
    ''' </summary>
    Friend Shared Function SessionBandFor(rigHz As Long, rigAtHome As Boolean,
            allowed As IReadOnlyCollection(Of Integer),
            busiestMeters As Integer?) As ClassArenaBandPlan.BandEntry

        ' With no allowed bands, 20 m is used.
        If allowed Is Nothing OrElse allowed.Count = 0 Then Return ClassArenaBandPlan.Band20
        Dim rigBand = ClassSimIcomRig.BandAt(rigHz)
        Dim rigAllowed = rigBand IsNot Nothing AndAlso allowed.Contains(rigBand.Meters)
        If rigAllowed AndAlso Not rigAtHome Then Return rigBand
        If busiestMeters.HasValue AndAlso allowed.Contains(busiestMeters.Value) Then Return ClassArenaBandPlan.ByMeters(busiestMeters.Value)
        If rigAllowed Then Return rigBand
        ' ByMeters may return Nothing, in which case Band20 is used.
        Return If(ClassArenaBandPlan.ByMeters(If(allowed.Contains(20), 20, allowed.First)),
            ClassArenaBandPlan.Band20)
    End Function

    ''' <summary>
    ''' The frequency the session starts with: the configured start when it
    ''' lies in the band, the band's own run start otherwise.
    ''' </summary>
    Friend Shared Function SessionStartHzFor(band As ClassArenaBandPlan.BandEntry,
            presetStartHz As Long) As Long

        ' For example, a preset of 14,025,000 Hz inside the chosen band is kept. On any other
        ' band, that band's RunStartHz is used.
        Return If(band.Contains(presetStartHz), presetStartHz, band.RunStartHz)
    End Function

    ''' <summary>
    ''' The contest's busiest band under the simulated conditions for the
    ''' operator's location; Nothing when the conditions cannot be judged.
    ''' </summary>
    Private Shared Function BusiestBandFor(callsign As String, def As ClassContestDefinition,
            allowed As Integer(), sun As ClassArenaSolarService.SunSetting) As Integer?
        Try
            Dim user = ClassArenaBandConditions.UserPoint(callsign, "", False)
            ' If the callsign gives no location, there is no busiest band and Nothing is returned.
            If Not user.Item1 Then Return Nothing
            Dim conditions As New ClassArenaBandConditions(
                user.Item2, user.Item3, New ClassArenaClock(Nothing, Nothing, Nothing), ClassArenaSolarService.Current(sun), True)
            Return conditions.BusiestBand(allowed, Not def.IsPileUp)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parks the rig on the configured start frequency (the home frequency).
    ''' </summary>
    Private Sub ReturnRigHome()
        _rig.SetFrequencyFromEngine(_settings.StartHz)
        ' The flag is set after the call, so it stays True even if the rig reports the change
        ' through FrequencyChanged, which clears it.
        _rigAtHome = True
    End Sub

    Private Sub StopSessionCore(reason As String)
        _echo.Reset()
        ' This clears the PTT state, so the receive audio is not left muted by MixHostAudio after
        ' a session that ended while the operator was keyed.
        Volatile.Write(_operatorAudioTx, 0)

        'The vfo watcher is detached under the same lock as the session
        'teardown, so a restart never interleaves with it.
        SyncLock _sessionLock
            If _sessionVfo IsNot Nothing Then
                ' The handler is removed even when the engine is no longer running, so a failed or
                ' ended session never leaves a stale watcher.
                RemoveHandler _sessionVfo.Changed, AddressOf Vfo_Changed
                _sessionVfo = Nothing
            End If
            If Not _engine.IsRunning Then Exit Sub

            Log($"Session ends ({reason}) after {_qsoCount} QSOs.")
            '   Abort any text the Box is still sending.
            _box?.AbortText()
            Try : _engine.StopSession() : Catch ex As Exception : End Try
        End SyncLock
    End Sub

#End Region

#Region " Contest change "

    ''' <summary>
    ''' A contest change from the operator. Unknown ids and the active
    ''' contest are ignored. A change mid-session stops the running world and,
    ''' with the operator still connected, starts it anew in the new contest.
    ''' </summary>
    Public Sub SelectContest(contestId As String)
        Dim id As String = If(contestId, "").Trim.ToLowerInvariant
        ' Ids are trimmed and lower-cased first. Anything not in DemoContests is logged and
        ' dropped.
        If Not DemoContests.Any(Function(c) c.Id = id) Then Log($"Contest '{id}' is not on the menu; ignored.") : Exit Sub
        If id = _contestId Then Exit Sub

        _contestId = id
        _menuDirty = True
        Log($"Contest switched to {ActiveContestName} by the operator.")

        If _engine.IsRunning Then
            StopSessionCore("contest change")
            ' The restart needs both a connected peer and a known call. Otherwise the world stays
            ' stopped until OnPeerIdentity or OnPeerConnected starts it.
            If _peerConnected AndAlso _operatorCall.Length > 0 Then StartSessionFor(_operatorCall)
        End If
        RaiseEvent StatusChanged()
    End Sub

    ''' <summary>
    ''' A contest requested through the Box, relayed to the form's thread and
    ''' applied like <see cref="SelectContest"/>.
    ''' </summary>
    Private Sub Box_ContestRequested(contestId As String)
        Dim form = _form
        ' BeginInvoke needs a live window handle. Without one, the request is dropped.
        If form Is Nothing OrElse form.IsDisposed OrElse Not form.IsHandleCreated Then Exit Sub
        Dim id As String = contestId
        ' BeginInvoke runs SelectContest on the form's thread. The id is copied to a local before
        ' it is captured.
        Try : form.BeginInvoke(Sub() SelectContest(id)) : Catch ex As Exception : End Try
    End Sub

#End Region

#Region " Exchange from the callsign "

    ''' <summary>Fills the operator's exchange from the callsign: the CQ and
    ''' ITU zones from cty.dat, the DOK for contests that use it, the oblast
    ''' for RDXC and the state or power for ARRL DX. Unknown calls leave the
    ''' config as it is.</summary>
    Private Shared Sub FillExchangeFromCall(cfg As ContestArenaSessionConfig, def As ClassContestDefinition, callsign As String)
        Try
            Dim match = ClassCtyDat.Instance.Resolve(callsign)
            If match IsNot Nothing Then
                ' Zones of zero or less leave the config's defaults.
                If match.CqZone > 0 Then cfg.MyZone = match.CqZone.ToString
                If match.ItuZone > 0 Then cfg.MyItu = match.ItuZone.ToString
            End If

            If def.UsesDok AndAlso ClassDarcDokService.IsGermanCall(callsign) Then
                Dim dok As String = ""
                If ClassDarcDokService.TryGetDok(callsign, dok) Then cfg.MyDok = dok
            End If

            If def.Kind = ContestExchangeKind.Rdxc AndAlso ClassRdxcService.IsRussianCall(callsign) Then
                Dim oblast As String = ""
                If ClassRdxcService.TryGetOblast(callsign, oblast) Then cfg.MyOblast = oblast
            End If

            If def.Kind = ContestExchangeKind.ArrlDx Then
                Dim exch As String = ""
                Dim wve = ClassArrlDxService.IsWveCall(callsign)
                ' A W/VE call only takes the exchange if it is one of the state codes, and it goes
                ' to MyState. Any other call only takes it if it is not a state code, and it goes
                ' to MyPower.
                If ClassArrlDxService.TryGetExchange(callsign, exch) AndAlso
                    ClassArrlDxService.StateCodes.Contains(exch) = wve Then
                    If wve Then cfg.MyState = exch Else cfg.MyPower = exch
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region " Engine events "

    Private Sub Engine_OwnWpmAdopted(wpm As Integer)
        _sessionWpm = wpm
        _box?.SeedSpeed(wpm)
        Log($"Operator speed adopted: {wpm} WPM.")
        RaiseEvent StatusChanged()
    End Sub

#End Region

#Region " Virtual rig (engine tracking) "

    Private Sub Rig_FrequencyChanged(hz As Long)
        _rigAtHome = False   'the operator (or his CAT driver) tunes the rig
        ApplyRigFrequency(hz)
    End Sub

    ''' <summary>
    ''' Tunes the engine from the virtual rig's frequency
    ''' (<see cref="ClassContestArenaEngine.TuneFromRig"/>) and logs a band
    ''' change or a refused band.
    ''' </summary>
    Private Sub ApplyRigFrequency(hz As Long)
        SyncLock _sessionLock
            If Not _engine.IsRunning Then Exit Sub
            Dim tune = _engine.TuneFromRig(hz, 0)
            If tune.BandChangedTo IsNot Nothing Then
                Log($"Band change with the rig: {tune.BandChangedTo.Label} at {ClassArenaVfo.Format(hz)}.")
            ElseIf tune.RefusedBand IsNot Nothing Then
                Log($"The rig is on {tune.RefusedBand.Label}, not a band of {ActiveContestName}: the band stays on {_engine.CurrentBandPlan.Label}, its voices muted.")
            End If
        End SyncLock
        RaiseEvent StatusChanged()
    End Sub

    Private Sub Rig_FilterWidthChanged(hz As Integer)
        ' The filter width is clamped to 100–1000 Hz before it reaches the engine.
        If _engine.IsRunning Then _engine.RxBandwidthHz = Math.Max(100, Math.Min(1000, hz))
    End Sub

    ''' <summary>The rig's RIT drives the engine's receive offset, limited
    ''' to +/-500 Hz.</summary>
    Private Sub Rig_RitChanged(hz As Integer)
        If _engine.IsRunning Then
            _engine.RitHz = Math.Max(-500, Math.Min(500, hz))
            _engine.LogDiagnostic($"RIT -> {_engine.RitHz} Hz (rig {hz} Hz)")
        End If
    End Sub

    Private Sub Vfo_Changed()
        ' While the engine is applying a tune from the rig, or the rig is outside the segment, the
        ' engine's VFO is not written back to the rig. This keeps a rig-driven tune from bouncing
        ' back.
        If _engine.ApplyingRigTune OrElse _engine.RigOutsideSegment OrElse Not _engine.IsRunning Then Exit Sub
        _rig.SetFrequencyFromEngine(_engine.VfoHz)
        RaiseEvent StatusChanged()
    End Sub

    ''' <summary>The rig's S-meter reading (0-255) from the engine's signal
    ''' level and the echo test's level: S0-S9 map to 0-120, above S9 two
    ''' steps per unit.</summary>
    Private Function ReadSMeter() As Integer
        If Not _engine.IsRunning Then Return 0

        Dim amplitude As Double
        Try
            amplitude = _engine.TakeSignalMeterAmplitude()
        Catch
            Return 0
        End Try

        ' The stronger of the band signal and the echo test's level drives the meter.
        Dim smv As Double = Math.Max(ClassQsoContentGenerator.MeterSUnits(amplitude), _echo.MeterSUnits)
        ' S9 maps to 120, and each S-unit above that adds 2. For example, S5 gives about 66.7,
        ' which rounds to 67, and smv 19 gives 140. The 255 cap is reached at about smv 76.5.
        Dim level As Double = If(smv <= 9.0R, 120.0R * smv / 9.0R, 120.0R + (smv - 9.0R) * 2.0R)
        Return Math.Max(0, Math.Min(255, CInt(level)))
    End Function

#End Region

#Region " Scope / spot snapshot timers "

    ''' <summary>Renders a scope frame and pushes it to the rig's CAT
    ''' stream.</summary>
    Private Sub ScopeTick(state As Object)
        ' Timer callbacks run on pool threads and can overlap when a render takes longer than the
        ' 83 ms period. This flag drops the overlapping tick instead of queuing it, so at most one
        ' frame is rendered at a time.
        If Interlocked.CompareExchange(_scopeBusy, 1, 0) <> 0 Then Exit Sub
        Try
            If Not _rig.ScopeStreaming Then Exit Sub
            Dim scopeView = _rig.GetScopeView()

            Dim band As ClassArenaBand = Nothing
            Dim callers As IEnumerable(Of (Hz As Long, Amplitude As Double)) = Nothing
            Dim noise = True
            '   The operator's own TX frequency, only while he is keyed.
            Dim txHz As Long = 0
            If _engine.IsRunning Then
                band = _engine.Band
                Dim pool As ClassContestCallerPool = _engine.Pool
                If pool IsNot Nothing Then callers = pool.SoundingCallers()
                noise = _engine.NoiseFloorOn
                ' With no VFO, TxHz is 0, so no TX marker is drawn.
                If _engine.OperatorKeyDown Then txHz = If(_engine.Vfo?.TxHz, 0L)
            End If
            Dim frame = _renderer.Render(band, callers, noise, Date.UtcNow,
                scopeView.Item1, scopeView.Item2, scopeView.Item3, scopeView.Item4, scopeView.Item5, txHz, BuildVoiceOverlay())
            _rig.PushToCat(frame)
        Catch ex As Exception
        Finally
            ' This is reset in Finally, so a failed render or push cannot leave the flag at 1 and
            ' stop the scope for good.
            Volatile.Write(_scopeBusy, 0)
        End Try
    End Sub

    ''' <summary>
    ''' The echo test's voice spectrum as a scope overlay: for a frequency
    ''' range, the level in S-units of the audio that the current mode puts
    ''' there relative to the tuned frequency, or -1 where there is none.
    ''' Nothing when the echo test has no signal.
    ''' </summary>
    Private Function BuildVoiceOverlay() As Func(Of Double, Double, Single)
        Dim mode As Byte
        Dim tunedHz As Double
        Dim binHz As Double
        Dim kind As ClassSimEchoTest.SignalKind
        Dim table = _echo.Spectrum(VoiceMaxAudioHz, binHz, kind)
        ' With no echo signal, there is no overlay at all.
        If table Is Nothing OrElse kind = ClassSimEchoTest.SignalKind.None Then Return Nothing
        tunedHz = _rig.FrequencyHz
        mode = _rig.Mode
        ' The mode and tuned frequency are captured once, so every range in one frame is measured
        ' against the same dial.
        Return Function(fromHz, toHz)
                   Dim offLow As Double, offHigh As Double
                   Select Case mode
                       ' Modes 0 and 4 put audio below the tuned frequency, so the offsets are
                       ' measured downward. Modes 1 and 8 put it above. Any other mode folds both
                       ' sides onto one distance from the tuned frequency.
                       Case 0, 4 : offLow = tunedHz - toHz : offHigh = tunedHz - fromHz
                       Case 1, 8 : offLow = fromHz - tunedHz : offHigh = toHz - tunedHz
                       Case Else
                           If fromHz <= tunedHz AndAlso toHz >= tunedHz Then
                               offLow = 0 : offHigh = Math.Max(tunedHz - fromHz, toHz - tunedHz)
                           Else
                               offLow = Math.Min(Math.Abs(fromHz - tunedHz), Math.Abs(toHz - tunedHz))
                               offHigh = Math.Max(Math.Abs(fromHz - tunedHz), Math.Abs(toHz - tunedHz))
                           End If
                   End Select
                   ' An offset range entirely below 100 Hz or above 3000 Hz has no voice audio. -1
                   ' marks "no overlay" for that range.
                   If offHigh < 100.0R OrElse offLow > VoiceMaxAudioHz Then Return CSng(-1)
                   ' For example, tuned at 14,200,000 Hz in mode 1, the range
                   ' 14,200,500–14,200,600 Hz gives offsets 500–600 Hz. With 50 Hz bins, that
                   ' covers bins 10 to 12.
                   Dim firstBin = Math.Max(0, CInt(Math.Floor(Math.Max(offLow, 100.0R) / binHz)))
                   Dim lastBin = Math.Min(table.Length - 1, CInt(Math.Ceiling(Math.Min(offHigh, VoiceMaxAudioHz) / binHz)))
                   Dim peak As Single = Single.MinValue
                   For i = firstBin To lastBin
                       If table(i) > peak Then peak = table(i)
                   Next
                   ' This is still MinValue only when no bin was scanned, i.e. firstBin is greater
                   ' than lastBin.
                   If peak = Single.MinValue Then Return CSng(-1)
                   ' Decibels become S-units as (peak + 90) / 4, so -54 dB gives S9 and anything
                   ' at or below -90 dB gives S0.
                   Return CSng(Math.Max(0, (peak + VoiceDbOffset) / VoiceDbPerSUnit))
               End Function
    End Function

    ''' <summary>Sends the contest menu (when changed, else every 30 s) and
    ''' the spot snapshot (when changed, at most every 2 s, else every 30 s)
    ''' on the scope sweep data channel while a peer is connected.</summary>
    Private Sub SpotsTick(state As Object)
        ' This is the same single-flight guard as the scope tick. A tick that finds the previous
        ' one still sending is skipped.
        If Interlocked.CompareExchange(_spotsBusy, 1, 0) <> 0 Then Exit Sub
        Try
            If Not _peerConnected Then Exit Sub

            Dim now = Date.UtcNow

            '   Contest menu.
            If _menuDirty OrElse (now - _lastMenuSentUtc).TotalSeconds >= 30.0 Then
                Dim entries As New List(Of (String, String, String))(DemoContests.Length)
                For Each c In DemoContests : entries.Add((c.Id, c.Name, c.Hint)) : Next
                _form?.SimulatorSendScopeSweepData(ClassScopeSweepFrame.PackDemoMenu(_contestId, entries))
                _menuDirty = False
                _lastMenuSentUtc = now
            End If

            ' Spots come from the engine only while it runs. Otherwise an empty snapshot is sent.
            Dim spots = If(_engine.IsRunning, _engine.Spots?.Spots, Nothing)
            ' Array.Empty returns the same instance every time. So after one empty snapshot is
            ' sent, an idle engine only resends every 30 s.
            If spots Is Nothing Then spots = Array.Empty(Of ArenaDxSpot)()
            ' A change means a different array instance, not different content. A new array with
            ' the same spots counts as changed, and an array changed in place does not.
            Dim changed = Not Object.ReferenceEquals(spots, _lastSpotsArray)
            Dim sinceLast = (now - _lastSpotsSentUtc).TotalSeconds
            ' Spots are sent when a different array has appeared and at least 2 s have passed, or
            ' after 30 s regardless. For example, a change 1.5 s after a send waits for the next
            ' tick at 2 s or later, while an unchanged list is resent at 30 s.
            If Not (changed AndAlso sinceLast >= 2.0) AndAlso Not sinceLast >= 30.0 Then Exit Sub

            Dim list As New List(Of (String, Long, Integer, Integer))(spots.Length)
            For Each s In ClassArenaClusterServer.ReportsFrom(_engine, spots)
                list.Add((s.Callsign, s.Hz, s.SnrDb, s.Wpm))
            Next
            _form?.SimulatorSendScopeSweepData(ClassScopeSweepFrame.PackSpots(_settings.StationId, list))
            _lastSpotsArray = spots
            _lastSpotsSentUtc = now
            Interlocked.Increment(_spotsSent)
            Volatile.Write(_spotsLastCount, list.Count)
        Catch ex As Exception
        Finally
            Volatile.Write(_spotsBusy, 0)
        End Try
    End Sub

#End Region

#Region " Status events "

    Private Sub Engine_QsoLogged(entry As QsoLogEntry)
        _qsoCount += 1
        RaiseEvent StatusChanged()
    End Sub

    Private Sub Engine_ConversationAppend(kind As QsoConversationKind, text As String)
        Dim t = If(text, "").Trim
        If t.Length = 0 Then Exit Sub
        ' Long lines are cut to 120 characters plus an ellipsis. For example, a 200-character line
        ' becomes 121 characters.
        _lastLine = If(t.Length > 120, t.Substring(0, 120) & "…", t)
        RaiseEvent StatusChanged()
    End Sub

    Private Sub Engine_SessionStateChanged()
        RaiseEvent StatusChanged()
    End Sub

    Private Sub Rig_Log(text As String)
        Log(text)
    End Sub

    Private Sub Log(text As String)
        Try : _form?.SimulatorLog(text) : Catch ex As Exception : End Try
    End Sub

#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Exit Sub
        ' Detach runs while _disposed is still False. The engine handlers and the rig are released
        ' after it.
        Detach()
        _disposed = True

        RemoveHandler _engine.QsoLogged, AddressOf Engine_QsoLogged
        RemoveHandler _engine.ConversationAppend, AddressOf Engine_ConversationAppend
        RemoveHandler _engine.SessionStateChanged, AddressOf Engine_SessionStateChanged
        RemoveHandler _engine.OwnWpmAdopted, AddressOf Engine_OwnWpmAdopted

        _rig.Dispose()
    End Sub

End Class
End Namespace
