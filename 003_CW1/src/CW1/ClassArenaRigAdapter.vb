' Bridges a logger's two-VFO rig-control calls to the contest arena engine, keeping a local mirror
' of VFO A and B that the logger reads back. Setters update the mirror under _lock, then queue
' engine work through _runOnEngine. _pendingSets counts queued work that has not finished, so
' RefreshForRead does not overwrite values the logger just set with stale engine state. When the
' engine is not running, Tune parks the requested receive frequency in _idleHz instead of tuning.
' Settings the arena cannot honour raise a Note once per adapter instance.
Imports System.Threading

Namespace CW1
Public NotInheritable Class ClassArenaRigAdapter
    Implements ITs2000RigBackend

    ''' <summary>
    ''' SetRit clamps the effective offset to this range, plus or minus, before it reaches the
    ''' engine.
    ''' </summary>
    Public Const MaxRitHz As Integer = 500

    Public Event Note(text As String)

    Private ReadOnly _engine As ClassContestArenaEngine
    Private ReadOnly _runOnEngine As Action(Of Action)
    Private ReadOnly _lock As New Object
    ''' <summary>
    ''' Index 0 is VFO A and index 1 is VFO B; _rxVfo and _txVfo index into this array, so VFO
    ''' numbers outside 0..1 throw.
    ''' </summary>
    Private ReadOnly _vfoHz(1) As Long
    Private _rxVfo As Integer
    Private _txVfo As Integer
    Private _split As Integer
    ''' <summary>
    ''' SetMode raises its note only for codes other than "3" and "7".
    ''' </summary>
    Private _modeCode As String = "3"
    Private _ptt As Integer
    Private _ritHz As Integer
    Private _ritOn As Integer
    Private _xitHz As Integer
    Private _xitOn As Integer
    ''' <summary>
    ''' Raised before engine work is queued and lowered in that work's Finally, so it stays above
    ''' zero until the engine has applied the change.
    ''' </summary>
    Private _pendingSets As Integer
    ''' <summary>
    ''' The engine receive frequency after the last tune or refresh; 0 means unknown, which stops
    ''' RefreshForRead from treating the next reading as an inbound move.
    ''' </summary>
    Private _lastTunedRxHz As Long
    ' Frequentie in Standby; 0 voor de run gestart is.
    Private _idleHz As Long
    ''' <summary>
    ''' This flag and the next two each make their Note fire only the first time.
    ''' </summary>
    Private _ritClampNoted As Boolean
    Private _modeNoted As Boolean
    Private _xitNoted As Boolean
    Private _commands As Long

    Public Sub New(engine As ClassContestArenaEngine, runOnEngine As Action(Of Action))
        _engine = engine
        ' With no runner given, engine work runs inline on the calling thread.
        _runOnEngine = If(runOnEngine, Sub(a) a())
        Dim hz = engine.VfoHz
        _vfoHz(0) = hz
        _vfoHz(1) = hz
    End Sub

    Public ReadOnly Property CommandCount As Long
        Get
            Return Interlocked.Read(_commands)
        End Get
    End Property

    Public ReadOnly Property IdleFrequencyHz As Long
        Get
            SyncLock _lock
                Return _idleHz
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Clears the idle frequency and last tuned value, then resyncs the receive VFO to the engine,
    ''' and the other VFO too when split is off.
    ''' </summary>
    Public Sub OnRunStateChanged()
        SyncLock _lock
            _idleHz = 0
            _lastTunedRxHz = 0

            Dim hz = _engine.VfoHz
            _vfoHz(_rxVfo) = hz
            If _split = 0 Then _vfoHz(1 - _rxVfo) = hz
        End SyncLock
    End Sub

    Public ReadOnly Property VfoAHz As Long Implements ITs2000RigBackend.VfoAHz
        Get
            SyncLock _lock
                Return _vfoHz(0)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property VfoBHz As Long Implements ITs2000RigBackend.VfoBHz
        Get
            SyncLock _lock
                Return _vfoHz(1)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property ModeCode As String Implements ITs2000RigBackend.ModeCode
        Get
            Return _modeCode
        End Get
    End Property

    Public ReadOnly Property RxVfo As Integer Implements ITs2000RigBackend.RxVfo
        Get
            Return _rxVfo
        End Get
    End Property

    Public ReadOnly Property TxVfo As Integer Implements ITs2000RigBackend.TxVfo
        Get
            Return _txVfo
        End Get
    End Property

    Public ReadOnly Property SplitEnabled As Integer Implements ITs2000RigBackend.SplitEnabled
        Get
            Return _split
        End Get
    End Property

    Public ReadOnly Property Ptt As Integer Implements ITs2000RigBackend.Ptt
        Get
            Return _ptt
        End Get
    End Property

    Public ReadOnly Property RitOffsetHz As Integer Implements ITs2000RigBackend.RitOffsetHz
        Get
            Return _ritHz
        End Get
    End Property

    Public ReadOnly Property RitEnabled As Integer Implements ITs2000RigBackend.RitEnabled
        Get
            Return _ritOn
        End Get
    End Property

    Public ReadOnly Property XitOffsetHz As Integer Implements ITs2000RigBackend.XitOffsetHz
        Get
            Return _xitHz
        End Get
    End Property

    Public ReadOnly Property XitEnabled As Integer Implements ITs2000RigBackend.XitEnabled
        Get
            Return _xitOn
        End Get
    End Property

    ''' <summary>
    ''' Skips the refresh while engine work is pending. When stopped, it shows the idle frequency,
    ''' or the engine's own if none is parked. When running, "inbound" means the engine moved since
    ''' the last tune: for example, last 14025000 and now 14026500.
    ''' </summary>
    Public Sub RefreshForRead(waitForFrequency As Boolean) Implements ITs2000RigBackend.RefreshForRead
        Dim restoreHz As Long = 0

        SyncLock _lock
            If _pendingSets > 0 Then
                Return
            End If

            If Not _engine.IsRunning Then
                Dim hz = If(_idleHz > 0, _idleHz, _engine.VfoHz)
                _vfoHz(_rxVfo) = hz
                If _split = 0 Then _vfoHz(1 - _rxVfo) = hz
                Return
            End If

            Dim rig = _engine.Vfo
            Dim rxHz = _engine.VfoHz
            Dim inbound = _lastTunedRxHz <> 0 AndAlso rxHz <> _lastTunedRxHz

            ' Outside the segment, with no move since the last tune, the mirror keeps the logger's
            ' values.
            If _engine.RigOutsideSegment AndAlso Not inbound Then
                Return
            End If

            If _engine.RigOutsideSegment Then restoreHz = rxHz

            _vfoHz(_rxVfo) = rxHz
            ' In split on the DX side, the transmit VFO follows the engine rig's TxHz; in split
            ' otherwise it keeps the logger's value.
            If _split <> 0 AndAlso IsDxSide() AndAlso rig IsNot Nothing Then
                _vfoHz(_txVfo) = rig.TxHz
            ElseIf _split = 0 Then
                _vfoHz(1 - _rxVfo) = rxHz
            End If
            _lastTunedRxHz = rxHz
        End SyncLock

        ' Tune runs after the lock is released, because the queued work takes _lock itself.
        If restoreHz > 0 Then Tune(restoreHz, 0)
    End Sub

    ''' <summary>
    ''' Tunes only when the written VFO is the receive VFO, or the transmit VFO in split; a tx of 0
    ''' means no split. For example, with split on and rx on A, setting B to 14030000 gives Tune(A's
    ''' value, 14030000).
    ''' </summary>
    Public Sub SetFrequency(vfo As Integer, hz As Long) Implements ITs2000RigBackend.SetFrequency
        Dim rx As Long
        Dim tx As Long

        SyncLock _lock
            _vfoHz(vfo) = hz
            If vfo = _rxVfo Then
                rx = hz
                tx = If(_split <> 0, _vfoHz(_txVfo), 0)
            ElseIf _split <> 0 AndAlso vfo = _txVfo Then
                rx = _vfoHz(_rxVfo)
                tx = hz
            Else
                Return
            End If
        End SyncLock

        Tune(rx, tx)
    End Sub

    ''' <summary>
    ''' Only stores the code; the engine is never asked to change mode.
    ''' </summary>
    Public Sub SetMode(modeCode As String) Implements ITs2000RigBackend.SetMode
        _modeCode = modeCode
        If modeCode <> "3" AndAlso modeCode <> "7" AndAlso Not _modeNoted Then
            _modeNoted = True
            RaiseEvent Note(String.Format("THE LOGGER SET MODE {0} — DX ARENA STAYS CW", modeCode))
        End If
    End Sub

    Public Sub SetRxVfo(vfo As Integer) Implements ITs2000RigBackend.SetRxVfo
        Dim rx As Long
        Dim tx As Long

        SyncLock _lock
            ' Selecting the current receive VFO is a no-op, so no retune is queued.
            If _rxVfo = vfo Then Return
            _rxVfo = vfo
            rx = _vfoHz(vfo)
            tx = If(_split <> 0, _vfoHz(_txVfo), 0)
        End SyncLock

        Tune(rx, tx)
    End Sub

    Public Sub SetSplit(enabled As Integer) Implements ITs2000RigBackend.SetSplit
        Dim rx As Long
        Dim tx As Long

        SyncLock _lock
            ' The enable value doubles as the transmit VFO index: 1 puts TX on VFO B and 0 on VFO
            ' A.
            _txVfo = enabled
            _split = enabled
            rx = _vfoHz(_rxVfo)
            tx = If(enabled <> 0, _vfoHz(_txVfo), 0)
        End SyncLock

        ' Retunes only in split on the DX side with a nonzero transmit frequency.
        If tx > 0 AndAlso IsDxSide() Then
            Tune(rx, tx)
        End If
    End Sub

    ''' <summary>
    ''' The raw values are kept for reads back, and only the clamped value goes to the engine. The
    ''' offset counts only when enabled is exactly 1; for example, 800 gives a clamped 500 and a
    ''' one-time note.
    ''' </summary>
    Public Sub SetRit(enabled As Integer, offsetHz As Integer) Implements ITs2000RigBackend.SetRit
        _ritOn = enabled
        _ritHz = offsetHz
        Dim effective = If(enabled = 1, offsetHz, 0)
        Dim clamped = Math.Max(-MaxRitHz, Math.Min(MaxRitHz, effective))
        If clamped <> effective AndAlso Not _ritClampNoted Then
            _ritClampNoted = True
            RaiseEvent Note(String.Format("THE LOGGER'S RIT {0:+0;-0} HZ IS BEYOND DX ARENA'S ±{1} HZ — CLAMPED", effective, MaxRitHz))
        End If

        Interlocked.Increment(_pendingSets)
        _runOnEngine(Sub()
                         Try
                             _engine.RitHz = clamped
                         Finally
                             Interlocked.Decrement(_pendingSets)
                         End Try
                     End Sub)
    End Sub

    ''' <summary>
    ''' XIT is only stored and reported back; nothing is sent to the engine.
    ''' </summary>
    Public Sub SetXit(enabled As Integer, offsetHz As Integer) Implements ITs2000RigBackend.SetXit
        _xitOn = enabled
        _xitHz = offsetHz
        If enabled = 1 AndAlso Not _xitNoted Then
            _xitNoted = True
            RaiseEvent Note("THE LOGGER'S XIT IS STORED — DX ARENA TRANSMITS ON ITS TX FREQUENCY")
        End If
    End Sub

    Public Sub SetPtt(enabled As Integer) Implements ITs2000RigBackend.SetPtt
        _ptt = enabled
    End Sub

    Public Sub Trace(eventTag As String, detail As String) Implements ITs2000RigBackend.Trace
        ' Counts only "CAT-RX" events; Interlocked keeps CommandCount readable from another
        ' thread.
        If eventTag = "CAT-RX" Then Interlocked.Increment(_commands)
    End Sub

    Private Function IsDxSide() As Boolean
        Dim def = _engine.ActiveContestDefinition
        Return def IsNot Nothing AndAlso def.SplitDxSide
    End Function

    ''' <summary>
    ''' Queued engine work. With the engine stopped, the receive frequency becomes the idle
    ''' frequency that RefreshForRead and IdleFrequencyHz report.
    ''' </summary>
    Private Sub Tune(rxHz As Long, txHz As Long)
        Interlocked.Increment(_pendingSets)
        _runOnEngine(Sub()
                         Try
                             If Not _engine.IsRunning Then
                                 SyncLock _lock
                                     _idleHz = rxHz
                                 End SyncLock
                                 Return
                             End If
                             Dim result = _engine.TuneFromRig(rxHz, txHz)
                             SyncLock _lock
                                 ' Records what the engine actually tuned to, which may differ
                                 ' from rxHz, so the next refresh does not see its own tune as an
                                 ' inbound move.
                                 _lastTunedRxHz = _engine.VfoHz
                             End SyncLock
                             If result.BandChangedTo IsNot Nothing Then
                                 RaiseEvent Note(String.Format(
                                                 "BAND CHANGE FROM THE LOGGER: {0} AT {1}",
                                                 result.BandChangedTo.Label,
                                                 ClassArenaVfo.Format(rxHz)))
                             ElseIf result.RefusedBand IsNot Nothing Then
                                 RaiseEvent Note(String.Format(
                                                 "THE LOGGER IS ON {0}, NOT A BAND OF THIS RUN — THE BAND STAYS ON {1}, ITS STATIONS MUTED",
                                                 result.RefusedBand.Label,
                                                 _engine.CurrentBandPlan.Label))
                             End If
                         Catch ex As Exception
                         Finally
                             ' Runs even when the tune throws, so _pendingSets cannot stay raised
                             ' and block RefreshForRead.
                             Interlocked.Decrement(_pendingSets)
                         End Try
                     End Sub)
    End Sub

End Class
End Namespace
