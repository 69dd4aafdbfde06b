Namespace CW1

''' <summary>What DX Arena's window sets and reads on the running session: the band conditions as
''' its switches change them, the own messages' spacing and cut numbers, and the finished run.</summary>
Partial Public Class ClassContestArenaEngine

    Private _cutStyle As New QsoCutNumberStyle()
    Private _macroSpacingUnits As Double = 7

    ''' <summary>The kind of session that runs (or ran last).</summary>
    Public ReadOnly Property SessionMode As ContestArenaMode
        Get
            Return If(_cfg Is Nothing, ContestArenaMode.SingleCalls, _cfg.Mode)
        End Get
    End Property

    ''' <summary>The last finished contest run, for the leaderboard; Nothing before one ends or after a QSO-style session.</summary>
    Public Property LastRunEntry As PersonalBestEntry

    ''' <summary>The own messages go out through the Box (not the PC sidetone).</summary>
    Public ReadOnly Property OwnTxSinkIsBox As Boolean
        Get
            Return _router IsNot Nothing AndAlso _router.Sink = QsoAudioSink.Box
        End Get
    End Property

    ''' <summary>The gap between words of the own messages, in dot units (7 is the standard gap).</summary>
    Public Sub SetMacroSpacingUnits(units As Double)
        _macroSpacingUnits = units
    End Sub

    ''' <summary>The pause between two messages keyed in one over: the macro spacing at the own speed.</summary>
    Private ReadOnly Property MacroGapMs As Integer
        Get
            Return CInt(Math.Round(_macroSpacingUnits * 1200.0 / Math.Max(5, If(_cfg?.Wpm, 20))))
        End Get
    End Property

    ''' <summary>How the own messages cut the digits of numbers (T for 0, N for 9 ...).</summary>
    Public Sub SetCutNumberStyle(style As QsoCutNumberStyle)
        _cutStyle = If(style, New QsoCutNumberStyle())
    End Sub

    ''' <summary>AUTO LOG: the call the operator typed or picked into the CALL box ("" for a call the
    ''' engine filled itself). It outranks the call keyed before it; a call keyed after it clears it.</summary>
    Public Property AutoLogEntryCall As String = ""

    ' The station AUTO LOG logged last, and every station of the pile the log graded a QSO against.
    Private _autoLoggedCaller As ClassContestCaller
    Private ReadOnly _loggedCallers As New HashSet(Of ClassContestCaller)

    ''' <summary>Whether the session logged a QSO with this station already.</summary>
    Private Function IsLoggedCaller(caller As ClassContestCaller) As Boolean
        SyncLock _loggedCallers
            Return caller IsNot Nothing AndAlso (caller Is _autoLoggedCaller OrElse _loggedCallers.Contains(caller))
        End SyncLock
    End Function

    Private Sub MarkLoggedCaller(caller As ClassContestCaller)
        SyncLock _loggedCallers
            _loggedCallers.Add(caller)
        End SyncLock
    End Sub

    ''' <summary>AUTO LOG at the end of a QSO: the station that completed it is logged under the CALL
    ''' box's call, else the keyed one, with the report and exchange it sent; a partial call (with
    ''' '?') or none logs nothing.</summary>
    Private Sub AutoLogCompletedQso()
        Dim completed = _pool?.LastCompletedCaller
        Dim station = SentPersona(completed)
        Dim boxCall = If(AutoLogEntryCall, "").Trim().ToUpperInvariant()
        Dim callsign = If(boxCall.Length > 0, boxCall, If(_autoCall, "").Trim().ToUpperInvariant())
        AutoLogEntryCall = ""
        SetAutoCall("", "LOGGED")
        ' A station logged already (by hand, or by AUTO LOG before) is not logged twice.
        If station Is Nothing OrElse IsLoggedCaller(completed) OrElse callsign.Length = 0 OrElse callsign.Contains("?"c) Then Return
        Dim contest = If(_cfg?.Contest, ClassContestDefinition.Dxpedition())
        LogQso(New QsoEntryFieldsSnapshot With {
            .Callsign = callsign, .RstRcvd = station.RstGiven.ToString(),
            .OpName = If(IsQsoStyleSession, station.OpName, contest.ExpectedField1(station)),
            .Qth = If(IsQsoStyleSession, station.QthText, contest.ExpectedField2(station))})
        _autoLoggedCaller = completed
    End Sub

    Public Sub SetQrn(enabled As Boolean, heavy As Boolean)
        If _cfg Is Nothing Then Return
        _cfg.QrnEnabled = enabled : _cfg.QrnHeavy = heavy
    End Sub

    Public Sub SetQrm(enabled As Boolean, heavy As Boolean)
        If _cfg Is Nothing Then Return
        _cfg.QrmEnabled = enabled : _cfg.QrmHeavy = heavy
        RestartNoise()
        ApplyLevelsToPile()
    End Sub

    Public Sub SetQsb(enabled As Boolean, heavy As Boolean)
        If _cfg Is Nothing Then Return
        _cfg.QsbEnabled = enabled : _cfg.QsbHeavy = heavy
        RestartNoise()
        ApplyLevelsToPile()
    End Sub

    Public Sub SetFlutter(enabled As Boolean, heavy As Boolean)
        If _cfg Is Nothing Then Return
        _cfg.FlutterEnabled = enabled : _cfg.FlutterHeavy = heavy
        RestartNoise()
        ApplyLevelsToPile()
    End Sub

    Public Sub SetLids(enabled As Boolean, heavy As Boolean)
        If _cfg Is Nothing Then Return
        _cfg.LidsEnabled = enabled : _cfg.LidsHeavy = heavy
        ApplyLevelsToPile()
    End Sub

    Public Sub SetNoiseFloor(enabled As Boolean, heavy As Boolean)
        If _cfg Is Nothing Then Return
        _cfg.NoiseEnabled = enabled : _cfg.NoiseHeavy = heavy
        RestartNoise()
        ApplyLevelsToPile()
    End Sub

    ''' <summary>How busy the band is (1 to 9): read live by the callers' pacing.</summary>
    Public Sub SetActivity(activity As Integer)
        If _cfg IsNot Nothing Then _cfg.Activity = activity
    End Sub

    ''' <summary>How many callers may call at once.</summary>
    Public Sub SetMaxVoices(maxVoices As Integer)
        If _cfg IsNot Nothing Then _cfg.MaxVoices = maxVoices
    End Sub

    ''' <summary>A running session takes the changed noise, QRM and fading at once.</summary>
    Private Sub RestartNoise()
        If Not IsRunning OrElse _cfg.HeadlessAudio Then Return
        _bandAudio.StartNoise(_cfg.NoiseHeavy, _cfg.Volume, _cfg.QrmEnabled, _cfg.NoiseEnabled,
                              _cfg.QsbEnabled, _cfg.FlutterEnabled, True)
    End Sub

End Class

End Namespace
