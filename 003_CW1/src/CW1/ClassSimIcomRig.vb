Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Channels

Namespace CW1
''' <summary>
''' A pure in-memory model of the rig this base station talks to: a DEMODULATED
''' 25 kHz segment — the IC-7760 pointed at a Virtual Audio Cable. The base
''' station drives it through the normal ClassCatControl / ClassRigctldControl
''' clients, over ordinary loopback TCP links stood up by this class, so the
''' client objects are byte-for-byte the ones used for a real rig. Only the serial
''' port and the IP are simulated.
''' </summary>
Public NotInheritable Class ClassSimIcomRig
    Implements IDisposable

#Region "Constants"

    Public Const CivAddress As Byte = &HB2
    Private Const ControllerAddress As Byte = &HE0
    Private Const Preamble As Byte = &HFE
    Private Const FrameEnd As Byte = &HFD
    Private Const Ok As Byte = &HFB
    Private Const Ng As Byte = &HFA

    Public Const ModeLsb As Byte = &H0
    Public Const ModeUsb As Byte = &H1
    Public Const ModeAm As Byte = &H2
    Public Const ModeCw As Byte = &H3
    Public Const ModeRtty As Byte = &H4
    Public Const ModeFm As Byte = &H5
    Public Const ModeCwR As Byte = &H7
    Public Const ModeRttyR As Byte = &H8
    Public Const ScopeCenter As Byte = &H0
    Public Const ScopeFixed As Byte = &H1
    Public Const EdgesPerBand As Integer = 4
    ' The virtual band carries a DEMODULATED 25 kHz segment (IC-7760 pointed at a Virtual
    ' Audio Cable), not a 48 kHz band window.
    Public Const DemoSpanHz As Long = 25000

#End Region


#Region "Coverage"

    ''' <summary>
    ''' The sim covers exactly the band plan — every allocation in the table and nothing
    ''' else: its own start through its allocation top (allocations never touch and never
    ''' overlap). It makes no footprint or dial-unit assumptions.
    ''' </summary>
    Public Shared ReadOnly Coverage As (Band As ClassArenaBandPlan.BandEntry, Lo As Long, Hi As Long)() =
        ClassArenaBandPlan.Bands _
            .Select(Function(b) (Band:=b, Lo:=b.StartHz, Hi:=ClassArenaBandPlan.AllocationTopHz(b.Meters))).ToArray()

    ''' <summary>
    ''' The band a VFO frequency lies in, as the rig's own BANDS table (via
    ''' ClassArenaBandPlan.DialBand), so the scope never reports a band the
    ''' simulated rig leaves.
    ''' </summary>
    Public Shared Function BandAt(hz As Long) As ClassArenaBandPlan.BandEntry
        Return ClassArenaBandPlan.DialBand(hz)
    End Function

    ''' <summary>
    ''' The nearest in-coverage frequency — the single definition of "in band",
    ''' everywhere the model is entered.
    ''' </summary>
    Public Shared Function ClampToBands(hz As Long) As Long
        ' Coverage must not be empty. An in-band frequency returns unchanged at distance 0.
        ' Otherwise the nearest edge of the nearest allocation wins, and a tie keeps the earlier
        ' entry.
        Dim bestFrom As Long = Coverage(0).Lo
        Dim bestDist As Long = Long.MaxValue
        For Each b In Coverage
            Dim f = Math.Max(b.Lo, Math.Min(b.Hi, hz))
            Dim d = Math.Abs(f - hz)
            If d < bestDist Then bestFrom = f : bestDist = d
        Next
        Return bestFrom
    End Function

    ''' <summary>
    ''' Fixed-scope edge <paramref name="index"/> (0-based, clamped) of a band:
    ''' EdgesPerBand DemoSpanHz windows laid end to end from the band start.
    ''' </summary>
    Public Shared Function FixedEdge(band As ClassArenaBandPlan.BandEntry, index As Integer) _
                        As (Lo As Long, Hi As Long)
        Dim b = If(band, ClassArenaBandPlan.Band20)
        ' The index is clamped to 0..EdgesPerBand-1, and a null band falls back to 20 m. For
        ' example, index 2 gives StartHz+50,000..StartHz+75,000.
        Dim lo = b.StartHz + Math.Max(0, Math.Min(EdgesPerBand - 1, index)) * DemoSpanHz
        Return (lo, lo + DemoSpanHz)
    End Function

    ''' <summary>
    ''' The demod segment the simulated rig's scope shows for a dial: the 25 kHz
    ''' window containing <paramref name="hz"/>, aligned to the band grid.
    ''' </summary>
    Public Shared Function DialSegment(hz As Long) As (Lo As Long, Hi As Long)
        Dim f = ClampToBands(hz)
        ' After ClampToBands the frequency always lies inside some entry, so First does not throw.
        Dim b = Coverage.First(Function(x) f >= x.Lo AndAlso f <= x.Hi)
        ' The segment is aligned to the band start, and the last one is pulled down so that Hi
        ' stays at or below the band top. For a band starting at 14,000,000, a dial of 14,060,000
        ' gives 14,050,000..14,075,000.
        Dim lo = b.Lo + ((f - b.Lo) \ DemoSpanHz) * DemoSpanHz
        lo = Math.Max(b.Lo, Math.Min(lo, b.Hi - DemoSpanHz))
        Return (lo, lo + DemoSpanHz)
    End Function

    ''' <summary>The demod segment index (0..EdgesPerBand-1) containing a frequency — everywhere <see cref="DialSegment"/> is.</summary>
    Public Shared Function DemoSegmentIndex(hz As Long) As Integer
        Dim f = ClampToBands(hz)
        Dim b = Coverage.First(Function(x) f >= x.Lo AndAlso f <= x.Hi)
        ' This caps the index at the last whole or partial segment and at EdgesPerBand-1. For
        ' example, a 100 kHz allocation gives (99,999 \ 25,000) = 3.
        Dim maxIndex = Math.Min(EdgesPerBand - 1, (b.Hi - b.Lo - 1) \ DemoSpanHz)
        Return CInt(Math.Max(0L, Math.Min(maxIndex, (f - b.Lo) \ DemoSpanHz)))
    End Function

#End Region

#Region "State"

    Private ReadOnly _stateLock As New Object
    Private _freqHz As Long = ClassArenaBandPlan.Band20.RunStartHz
    Private _freqBHz As Long = ClassArenaBandPlan.Band20.SplitTxHz
    Private _mode As Byte = ModeCw
    Private _dataMode As Byte = 0
    Private _dataFilter As Byte = 0
    Private _filter As Byte = 1            ' sim: one filter per mode (FIL1..FIL3)
    Private _modeB As Byte = ModeCw
    Private _filterB As Byte = 1
    Private _dataModeB As Byte = 0
    Private _filterCode As Integer = 9     ' the model's filter byte, 0..40
    Private _ritHz As Integer = 0
    Private _ritOn As Boolean = False
    Private _split As Boolean = False
    Private _ptt As Boolean = False
    Private _scopeOn As Boolean = False
    Private _scopeDataOut As Boolean = False
    Private _scopeMode As Byte = ScopeFixed
    Private _scopeSpanHz As Long = DemoSpanHz
    Private ReadOnly _levels As New Dictionary(Of Byte, Integer)
    Private ReadOnly _functions As New Dictionary(Of Byte, Integer)

    Public Sub New()
        For Each code As Byte In New Byte() {&H1, &H2, &H3, &H6, &H7, &H8, &H9, &HA, &HB, &HC, &HD, &HE, &HF, &H12, &H15, &H16, &H17, &H18, &H19}
            ' Every listed level starts at 128. The assignments below override individual codes
            ' after the loop.
            _levels(code) = 128
        Next
        _levels(&H3) = 0
        _levels(&HA) = 255
        _levels(&HC) = 90
        _levels(&H9) = 128
    End Sub

#End Region

#Region "Networking"

    Private _rigctldListener As TcpListener
    Private _catListener As TcpListener
    Private ReadOnly _links As New List(Of Link)
    Private _cts As CancellationTokenSource
    Private _disposed As Boolean

    Private NotInheritable Class Link
        Public Client As TcpClient
        Public Stream As NetworkStream
        Public ReadOnly WriteLock As New Object
        Public IsCat As Boolean
        Public Name As String
    End Class

#End Region
    Public Property SMeterSource As Func(Of Integer)

    Public Event FrequencyChanged(hz As Long)
    Public Event FilterWidthChanged(hz As Integer)
    Public Event RitChanged(hz As Integer)
    Public Event ModeChanged(mode As Byte)
    Public Event Log(text As String)

#Region "Accessors"

    Public ReadOnly Property FrequencyHz As Long
        Get
            SyncLock _stateLock
                Return _freqHz
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Mode As Byte
        Get
            SyncLock _stateLock
                Return _mode
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property FilterWidthHz As Integer
        Get
            SyncLock _stateLock
                Return WidthForCode(_filterCode)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property EffectiveRitHz As Integer
        Get
            SyncLock _stateLock
                Return If(_ritOn, _ritHz, 0)
            End SyncLock
        End Get
    End Property

    ''' The scope's transport leg: the rig is on and a CAT link asked for the stream.
    Public ReadOnly Property ScopeStreaming As Boolean
        Get
            ' The two locks are taken one after the other and never nested, which keeps the lock
            ' order with PushToCat and Stop simple.
            SyncLock _stateLock
                If Not _scopeOn OrElse Not _scopeDataOut Then Return False
            End SyncLock
            SyncLock _links
                Return _links.Any(Function(l) l.IsCat)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' The scope's CONTENT: the frame the sim rig is currently showing, exactly
    ''' as its own model describes it — the 25 kHz window holding the VFO,
    ''' centred, Fixed span. This is what the sim rig believes its scope shows,
    ''' so it is the truth a ScopeShadow over it starts from.
    ''' </summary>
    Public Function GetScopeView() As (Mode As Byte, RefLowHz As Long, RefHighHz As Long, CenterHz As Long, SpanHz As Long)
        SyncLock _stateLock
            Dim seg = DialSegment(_freqHz)
            ' The view is always Fixed, and the centre is the midpoint. For example,
            ' 14,050,000..14,075,000 gives a centre of 14,062,500 and a span of 25,000.
            Return (ScopeFixed, seg.Lo, seg.Hi, (seg.Lo + seg.Hi) \ 2, seg.Hi - seg.Lo)
        End SyncLock
    End Function

    Public Sub SetFrequencyFromEngine(hz As Long)
        Dim f = ClampToBands(hz)
        SyncLock _stateLock
            If _freqHz <> f Then _freqHz = f Else Return
        End SyncLock
        ' Engine-driven changes only announce on the CAT links. They raise neither
        ' FrequencyChanged nor Log, so the engine is not told about its own change.
        BroadcastTransceiveFrequency(f)
    End Sub


#End Region

#Region "Lifecycle"

    Public Sub Start(rigctldPort As Integer, catPort As Integer)
        If _disposed Then Throw New ObjectDisposedException(NameOf(ClassSimIcomRig))
        ' Stopping first releases the previous listeners and links, so Start can be called again.
        [Stop]()
        _cts = New CancellationTokenSource()
        _rigctldListener = New TcpListener(IPAddress.Loopback, rigctldPort)
        _rigctldListener.Start()
        _catListener = New TcpListener(IPAddress.Loopback, catPort)
        _catListener.Start()
        Dim ct = _cts.Token
        Dim rl = _rigctldListener, cl = _catListener
        Task.Run(Function() AcceptLoopAsync(rl, False, ct))
        Task.Run(Function() AcceptLoopAsync(cl, True, ct))
        RaiseEvent Log($"Virtual IC-7760 listening: rigctld link 127.0.0.1:{rigctldPort}, CAT link 127.0.0.1:{catPort}.")
    End Sub

    Public Sub [Stop]()
        ' _cts is cleared before cancelling so that a later Start gets a fresh token. Cancelling
        ' ends the accept loops and every read loop.
        Dim c = _cts
        _cts = Nothing
        Try
            c?.Cancel()
        Catch
            Debug.Print("ClassSimIcomRig.Stop.c?.Cancel()")
        End Try
        Try : _rigctldListener?.Stop() : Catch
            Debug.Print("ClassSimIcomRig.Stop._rigctldListener.Stop()")
        End Try
        Try : _catListener?.Stop() : Catch
            Debug.Print("ClassSimIcomRig.Stop._catListener.Stop()")
        End Try
        _rigctldListener = Nothing
        _catListener = Nothing

        Dim links() As Link
        SyncLock _links
            ' The links are closed outside the lock. Their read loops also remove and close them,
            ' and CloseLink tolerates being run twice.
            links = _links.ToArray()
            _links.Clear()
        End SyncLock
        For Each l In links
            CloseLink(l)
        Next
        ' The rig is off now — the scope shows nothing until it comes back,
        ' where it resumes the frame it had been showing.
        SyncLock _stateLock
            ' Both flags must be set again by a CAT link before ScopeStreaming turns true.
            _scopeOn = False
            _scopeDataOut = False
        End SyncLock
        c?.Dispose()
    End Sub

    Private Shared Sub CloseLink(link As Link)
        Try : link.Stream?.Dispose() : Catch
            Debug.Print("ClassSimIcomRig.CloseLink.link.Stream?.Dispose()")
        End Try
        Try : link.Client?.Close() : Catch
            Debug.Print("ClassSimIcomRig.CloseLink.link.Client?.Close()")
        End Try
    End Sub

    Private Sub Write(link As Link, bytes() As Byte)
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return
        Try
            ' Replies from read loops and PushToCat from other threads can hit the same link at
            ' once. The lock keeps their frames from interleaving.
            SyncLock link.WriteLock
                link.Stream.Write(bytes, 0, bytes.Length)
            End SyncLock
        Catch
            Debug.Print($"ClassSimIcomRig.Write link {link.Name}")
            ' A dead link is reaped by its own read loop.
        End Try
    End Sub

    ''' Push a frame out on the CAT links, the only path the rig speaks to the
    ''' base station over — the scope stream rides there too.
    Public Sub PushToCat(frame() As Byte)
        If frame Is Nothing OrElse frame.Length = 0 Then Return
        Dim links() As Link
        SyncLock _links
            links = _links.Where(Function(l) l.IsCat).ToArray()
        End SyncLock
        For Each link In links
            Write(link, frame)
        Next
    End Sub

    ''' A Transceive broadcast, satisfying a client's background click-tune so the
    ''' engine never commands it — the IC-7760 does this over its CAT link.
    Private Sub BroadcastTransceiveFrequency(hz As Long)
        ' FE FE 00 B2 00 <5 BCD bytes> FD: sent to address 0 from this rig, with command 00. Byte
        ' 3 is this rig's address, so HandleFrame ignores it if it is looped back.
        Dim f = New List(Of Byte) From {Preamble, Preamble, CByte(0), CivAddress, &H0}
        f.AddRange(FreqToBcd5(hz))
        f.Add(FrameEnd)
        PushToCat(f.ToArray())
    End Sub

    ''' Input framing: a scope data frame a real rig pushes in (never echoed),
    ''' or an addressed command — execute it and answer on the same link.
    Private Sub HandleFrame(link As Link, frame() As Byte)
        If frame.Length < 6 Then Return
        Dim tgt = frame(3)
        ' The rig is alone on its link, so it answers whatever address byte 2 names. Frames whose
        ' byte 3 is this rig's own address are dropped. That drops the rig's own transceive
        ' broadcasts and scope pushes if they come back in. The reply is addressed to byte 3.
        If tgt = CivAddress Then Return

        ' The payload runs from the command byte up to, but not including, FD. For example, FE FE
        ' B2 E0 03 FD (length 6) gives p = {03}. The length check above guarantees p(0) exists.
        Dim p(frame.Length - 6) As Byte
        Array.Copy(frame, 4, p, 0, p.Length)
        Dim r = Handle(link, p)
        If r Is Nothing Then Return
        Dim out As New List(Of Byte)(r.Length + 5) From {Preamble, Preamble, tgt, CivAddress}
        out.AddRange(r)
        out.Add(FrameEnd)
        Write(link, out.ToArray())
    End Sub

#End Region

#Region "Command Handling"

    Private Function Handle(link As Link, p() As Byte) As Byte()
        Dim cn = p(0)
        Dim n = p.Length
        ' dc is -1 when the frame carries only a command byte, and every sub-command case checks
        ' it before use.
        Dim dc As Integer = If(n > 1, CInt(p(1)), -1)
        Select Case cn
            Case &H0
                ' Commands 00 and 01 get no reply at all. Their acknowledged forms are 05 and 06.
                If n >= 6 Then ApplyFrequency(Bcd5ToFreq(p, 1), link)
                Return Nothing
            Case &H1
                If n >= 2 Then ApplyMode(p(1), If(n >= 3, p(2), _filter), link)
                Return Nothing
            Case &H3
                Return Concat({cn}, FreqToBcd5(FrequencyHz))
            Case &H4
                SyncLock _stateLock : Return {cn, _mode, _filter} : End SyncLock
            Case &H5
                If n < 6 Then Return {Ng}
                ApplyFrequency(Bcd5ToFreq(p, 1), link)
                Return {Ok}
            Case &H6
                If n < 2 Then Return {Ng}
                ApplyMode(p(1), If(n >= 3, p(2), _filter), link)
                Return {Ok}
            Case &H7
                Return {Ok}
            Case &HE
                Return {Ok}
            Case &HF
                If n = 1 Then
                    SyncLock _stateLock : Return {cn, If(_split, CByte(1), CByte(0))} : End SyncLock
                Else
                    SyncLock _stateLock : _split = p(1) <> 0 : End SyncLock
                    Return {Ok}
                End If
            Case &H10
                Return If(n = 1, New Byte() {cn, 0}, {Ok})
            Case &H11
                Return If(n = 1, New Byte() {cn, 0}, {Ok})
            Case &H12
                Return If(n <= 2, New Byte() {cn, 0, 0}, {Ok})
            Case &H13
                Return {Ok}
            Case &H14
                If dc < 0 Then Return {Ng}
                If n = 2 Then
                    Dim v As Integer
                    SyncLock _stateLock
                        If Not _levels.TryGetValue(CByte(dc), v) Then v = 0
                    End SyncLock
                    Return Concat({cn, CByte(dc)}, ToBcd2(v))
                Else
                    ' A level write shorter than two BCD bytes is acknowledged without changing
                    ' anything.
                    If n >= 4 Then
                        ' Levels are stored as decimal values 0..9999 decoded from BCD.
                        SyncLock _stateLock : _levels(CByte(dc)) = FromBcd2(p(2), p(3)) : End SyncLock
                    End If
                    Return {Ok}
                End If
            Case &H15
                If dc < 0 Then Return {Ng}
                Dim v As Integer = 0
                If dc = &H2 Then
                    Try
                        Dim sm = SMeterSource
                        ' The source is clamped to 0..255. If it throws or is absent, the reading
                        ' is 0.
                        If sm IsNot Nothing Then v = Math.Max(0, Math.Min(255, sm()))
                    Catch
                        Debug.Print($"ClassSimIcomRig.HandleSimRig SMeterSource")
                    End Try
                ElseIf dc = &H15 Then
                    ' &HC8 is 200, which is sent as BCD 02 00.
                    v = &HC8 ' squelch read — open, like the real rig in a clear channel
                End If
                Return Concat({cn, CByte(dc)}, ToBcd2(v))
            Case &H16
                If dc < 0 Then Return {Ng}
                If n = 2 Then
                    Dim v As Integer
                    SyncLock _stateLock
                        ' Function 12 reads as 1 until it is first written. Every other function
                        ' reads as 0.
                        If Not _functions.TryGetValue(CByte(dc), v) Then v = If(dc = &H12, 1, 0)
                    End SyncLock
                    Return {cn, CByte(dc), CByte(v And &HFF)}
                Else
                    SyncLock _stateLock : _functions(CByte(dc)) = CInt(p(2)) : End SyncLock
                    Return {Ok}
                End If
            Case &H17
                Return {Ok}
            Case &H18
                Return If(n = 1, New Byte() {cn, 1}, {Ok})
            Case &H19
                Return {cn, 0, CivAddress}
            Case &H1A
                Return HandleSettings(link, p)
            Case &H1C
                If dc = 0 Then
                    If n = 2 Then
                        SyncLock _stateLock : Return {cn, &H0, If(_ptt, CByte(1), CByte(0))} : End SyncLock
                    Else
                        SyncLock _stateLock : _ptt = p(2) <> 0 : End SyncLock
                        Return {Ok}
                    End If
                ElseIf dc = 1 Then
                    Return If(n = 2, New Byte() {cn, &H1, &H0}, {Ok})
                Else
                    Return {Ng}
                End If
            Case &H21
                Return HandleRit(link, p)
            Case &H25
                If dc < 0 Then Return {Ng}
                If n = 2 Then
                    SyncLock _stateLock : Return Concat({cn, CByte(dc)}, FreqToBcd5(If(dc = 0, _freqHz, _freqBHz))) : End SyncLock
                Else
                    If n < 7 Then Return {Ng}
                    Dim f = Bcd5ToFreq(p, 2)
                    If dc = 0 Then
                        ApplyFrequency(f, link)
                    Else
                        ' VFO B is clamped like A, but it neither broadcasts nor raises an event.
                        SyncLock _stateLock : _freqBHz = ClampToBands(f) : End SyncLock
                    End If
                    Return {Ok}
                End If
            Case &H26
                If dc < 0 Then Return {Ng}
                If n = 2 Then
                    SyncLock _stateLock
                        ' Selector 0 is VFO A. Any other value reads VFO B.
                        If dc = 0 Then Return {cn, CByte(dc), _mode, _dataMode, _filter} _
                        Else Return {cn, CByte(dc), _modeB, _dataModeB, _filterB}
                    End SyncLock
                Else
                    If n < 3 Then Return {Ng}
                    If dc = 0 Then
                        ' ApplyMode runs first because it clears the data mode for CW/RTTY. The
                        ' explicit data byte is then applied, but only for modes that can carry
                        ' data.
                        ApplyMode(p(2), If(n >= 5, p(4), _filter), link)
                        If n >= 4 Then
                            SyncLock _stateLock : _dataMode = If(IsDataCapable(p(2)), p(3), CByte(0)) : End SyncLock
                        End If
                    Else
                        ApplyModeB(p(2), If(n >= 5, p(4), _filterB), link)
                        If n >= 4 Then
                            SyncLock _stateLock : _dataModeB = If(IsDataCapable(p(2)), p(3), CByte(0)) : End SyncLock
                        End If
                    End If
                    Return {Ok}
                End If
            Case &H27
                Return HandleScope(link, p)
            Case Else
                Return {Ng}
        End Select
    End Function

    ' Settings read/write (CN &H1A): 1A 06 = data mode, 1A 03 = filter width,
    ' 1A 04 = AGC, 1A 05 = per-mode option registers (memory recall).
    Private Function HandleSettings(link As Link, p() As Byte) As Byte()
        Dim n = p.Length
        If n < 2 Then Return {Ng}
        Select Case p(1)
            Case &H3
                Dim code, width As Integer
                If n = 2 Then
                    SyncLock _stateLock : Return {&H1A, &H3, ToBcd1(_filterCode)} : End SyncLock
                End If
                code = FromBcd1(p(2))
                SyncLock _stateLock
                    ' The code arrives as a single BCD byte and is clamped to 0..40, so 99 becomes
                    ' 40.
                    _filterCode = Math.Max(0, Math.Min(40, code))
                    width = WidthForCode(_filterCode)
                End SyncLock
                RaiseEvent Log($"{link.Name}: filter width {width} Hz.")
                RaiseEvent FilterWidthChanged(width)
                Return {Ok}
            Case &H4
                Return If(n = 2, New Byte() {&H1A, &H4, &H2}, {Ok})
            Case &H5
                Return If(n = 4, New Byte() {&H1A, &H5, p(2), p(3), &H0}, {Ok})
            Case &H6
                SyncLock _stateLock
                    If n = 2 Then Return {&H1A, &H6, _dataMode, _dataFilter}
                    ' Unlike 26, this sets the data mode whatever the current mode is.
                    _dataMode = p(2)
                    If n >= 4 Then _dataFilter = p(3)
                End SyncLock
                RaiseEvent Log($"{link.Name}: data mode {If(p(2) = 0, "off", "D" & p(2).ToString)}.")
                Return {Ok}
            Case Else
                Return {Ng}
        End Select
    End Function

    ' 21 — Incremental tuning (RIT). Sub 00: offset, whose negative flag is the
    ' polarity.
    Private Function HandleRit(link As Link, p() As Byte) As Byte()
        Dim n = p.Length
        If n < 2 Then Return {Ng}
        Select Case p(1)
            Case &H0
                If n = 2 Then
                    SyncLock _stateLock
                        Dim f = ToBcd2(Math.Min(9999, Math.Abs(_ritHz)))
                        ' The offset goes out with its low digit pair first, followed by a sign
                        ' byte. For example, -150 Hz is sent as 50 01 01. The write below decodes
                        ' the same layout.
                        Return {&H21, &H0, f(1), f(0), If(_ritHz < 0, CByte(1), CByte(0))}
                    End SyncLock
                End If
                If n < 5 Then Return {Ng}
                Dim hz = FromBcd2(p(3), p(2)) * If(p(4) <> 0, -1, 1)
                Dim eff As Integer
                SyncLock _stateLock : _ritHz = hz : eff = If(_ritOn, _ritHz, 0) : End SyncLock
                RaiseEvent RitChanged(eff)
                Return {Ok}
            Case &H1
                If n = 2 Then
                    SyncLock _stateLock : Return {&H21, &H1, If(_ritOn, CByte(1), CByte(0))} : End SyncLock
                End If
                Dim eff As Integer
                SyncLock _stateLock : _ritOn = p(2) <> 0 : eff = If(_ritOn, _ritHz, 0) : End SyncLock
                RaiseEvent RitChanged(eff)
                Return {Ok}
            Case &H2
                Return If(n = 2, New Byte() {&H21, &H2, &H0}, {Ok})
            Case Else
                Return {Ng}
        End Select
    End Function

    ' Scope configuration (CN &H27). The received-signal stream pointed at the
    ' Virtual Audio Cable — a freq/mode demodulation like an ordinary SSB trace —
    ' is fixed in this sim: a 25 kHz fixed segment. The set commands
    ' (mode/span/edge) stay as dormant demo plumbing this rig answers but never
    ' moves. Unknown subs are refused with NG.
    Private Function HandleScope(link As Link, p() As Byte) As Byte()
        Dim n = p.Length
        If n < 2 Then Return {Ng}
        Select Case p(1)
            Case &H10
                ' Scope ON/OFF. Turning it on resumes whatever frame was being shown.
                If n = 2 Then
                    SyncLock _stateLock : Return {&H27, p(1), If(_scopeOn, CByte(1), CByte(0))} : End SyncLock
                Else
                    SyncLock _stateLock : _scopeOn = p(2) <> 0 : End SyncLock
                    RaiseEvent Log($"{link.Name}: scope {If(p(2) <> 0, "on", "off")}.")
                    Return {Ok}
                End If
            Case &H11
                ' Scope (waterfall) data output ON/OFF.
                If n = 2 Then
                    SyncLock _stateLock : Return {&H27, p(1), If(_scopeDataOut, CByte(1), CByte(0))} : End SyncLock
                Else
                    SyncLock _stateLock : _scopeDataOut = p(2) <> 0 : End SyncLock
                    RaiseEvent Log($"{link.Name}: scope data output {If(p(2) <> 0, "on", "off")}.")
                    Return {Ok}
                End If
            Case &H12, &H13, &H17, &H19, &H1A
                ' Main/sub, dual-mode, hold, out-of-band-carrier, dot-cursor.
                Return If(n <= 3, New Byte() {&H27, p(1), If(n >= 3, p(2), CByte(0)), &H0}, {Ok})
            Case &H14
                If n = 3 Then
                    SyncLock _stateLock : Return {&H27, p(1), p(2), _scopeMode} : End SyncLock
                ElseIf n >= 4 Then
                    ' Mode writes are acknowledged, but _scopeMode never changes.
                    RaiseEvent Log($"{link.Name}: scope mode {If(p(3) = &H0 OrElse p(3) = &H2, "center", "fixed")} requested — the demo band keeps Fixed, {DemoSpanHz \ 1000L} kHz segments.")
                    Return {Ok}
                Else
                    Return {Ng}
                End If
            Case &H15
                If n = 3 Then
                    SyncLock _stateLock
                        Return Concat({&H27, p(1), p(2)}, FreqToBcd5(_scopeSpanHz))
                    End SyncLock
                ElseIf n >= 8 Then
                    ' Span writes are acknowledged, but _scopeSpanHz never changes.
                    Return {Ok}
                Else
                    Return {Ng}
                End If
            Case &H16
                If n = 3 Then
                    ' Read: the demo band sweeps segment edges 1..EdgesPerBand.
                    SyncLock _stateLock : Return {&H27, p(1), p(2), CByte(DemoSegmentIndex(_freqHz) + 1)} : End SyncLock
                ElseIf n >= 4 Then
                    RaiseEvent Log($"{link.Name}: scope edge {p(3)} requested — ignored, the demo band's segment follows the dial.")
                    Return {Ok}
                Else
                    Return {Ng}
                End If
            Case &H18
                Return If(n = 3, New Byte() {&H27, p(1), p(2), &H0, &H0, &H0}, {Ok})
            Case &H1E
                If n = 4 Then
                    Dim seg As (Lo As Long, Hi As Long)
                    SyncLock _stateLock
                        ' The demo band sweeps the dial's segment grid: EdgesPerBand windows
                        ' laid end to end from the band start.
                        seg = FixedEdge(BandAt(_freqHz), p(3) - 1)
                    End SyncLock
                    Return Concat({&H27, p(1), p(2), p(3)}, FreqToBcd5(seg.Lo), FreqToBcd5(seg.Hi))
                Else
                    Return {Ok}
                End If
            Case Else
                Return {Ng}
        End Select
    End Function

#End Region

#Region "Rig State Change"
    Private Sub ApplyFrequency(hz As Long, link As Link)

        Dim f = ClampToBands(hz)
        ' The state changes under the lock, but logging, the broadcast and the event run after it
        ' is released. This keeps _stateLock out of network writes and event handlers. _links is
        ' never taken while _stateLock is held.
        SyncLock _stateLock
            If _freqHz <> f Then _freqHz = f Else Return
        End SyncLock
        RaiseEvent Log($"{link.Name}: frequency {ClassArenaVfo.Format(f)}.")
        BroadcastTransceiveFrequency(f)
        RaiseEvent FrequencyChanged(f)
    End Sub

    Private Sub ApplyMode(mode As Byte, filter As Byte, link As Link)

        SyncLock _stateLock
            If _mode = mode AndAlso _filter = filter Then Return
            _mode = mode
            ' A filter outside 1..3 is stored as 1. The log line below shows the value as
            ' requested.
            _filter = If(filter >= 1 AndAlso filter <= 3, filter, CByte(1))
            Select Case mode
                Case ModeCw, ModeCwR, ModeRtty, ModeRttyR
                    ' CW and RTTY are not demodulable, so leaving them drops the DATA mode.
                    _dataMode = 0
            End Select
        End SyncLock
        RaiseEvent Log($"{link.Name}: mode {ModeName(mode)} filter {filter}.")
        RaiseEvent ModeChanged(mode)
    End Sub

    Private Sub ApplyModeB(mode As Byte, filter As Byte, link As Link)
        SyncLock _stateLock
            If _modeB = mode AndAlso _filterB = filter Then Return
            _modeB = mode
            _filterB = If(filter >= 1 AndAlso filter <= 3, filter, CByte(1))
        End SyncLock
        RaiseEvent Log($"{link.Name}: VFO B mode {ModeName(mode)} filter {filter}.")
    End Sub

    Private Shared Function IsDataCapable(mode As Byte) As Boolean
        Return mode = ModeUsb OrElse mode = ModeLsb OrElse mode = ModeAm OrElse mode = ModeFm
    End Function

    Public Shared Function ModeName(mode As Byte) As String
        Select Case mode
            Case ModeLsb : Return "LSB"
            Case ModeUsb : Return "USB"
            Case ModeAm : Return "AM"
            Case ModeCw : Return "CW"
            Case ModeRtty : Return "RTTY"
            Case ModeFm : Return "FM"
            Case ModeCwR : Return "CWR"
            Case ModeRttyR : Return "RTTYR"
            Case Else : Return $"mode {mode}"
        End Select
    End Function

#End Region
#Region "Filters"

    ' The IC-7760 filter width: a 0..40 level — 50 Hz steps in the first ten
    ' (WidthForCode = (code + 1) * 50 Hz), then 100 Hz steps up to 3.6 kHz.
    Public Shared Function WidthForCode(code As Integer) As Integer
        Dim c = Math.Max(0, Math.Min(40, code))
        ' For example, code 0 gives 50 Hz, 9 gives 500 Hz, 10 gives 600 Hz and 40 gives 3,600 Hz.
        If c > 9 Then Return 500 + (c - 9) * 100
        Return (c + 1) * 50
    End Function

    Public Shared Function CodeForWidth(hz As Integer) As Integer
        ' This is the inverse of WidthForCode, rounded with CInt's banker's rounding. For example,
        ' 2,400 Hz gives 28, which maps back to 2,400. Widths at or below 0 give 0, and widths
        ' above 3,600 give 40.
        If hz <= 500 Then Return Math.Max(0, CInt(hz / 50.0) - 1)
        Return Math.Min(40, 9 + CInt((hz - 500) / 100.0))
    End Function
#End Region

#Region "BCD Helpers"

    Public Shared Function FreqToBcd5(hz As Long) As Byte()
        ' The value is written as ten decimal digits, and each byte holds one digit pair, least
        ' significant pair first. For example, 14,025,000 Hz becomes "0014025000", which gives the
        ' bytes 00 50 02 14 00. Negative input is sent as 0.
        Dim d = Math.Max(0L, hz).ToString("0000000000")
        Dim b(4) As Byte
        For i = 0 To 4
            Dim pair = d.Substring(8 - 2 * i, 2)
            b(i) = CByte((AscW(pair(0)) - 48) << 4 Or (AscW(pair(1)) - 48))
        Next
        Return b
    End Function

    Public Shared Function Bcd5ToFreq(p() As Byte, offset As Integer) As Long
        ' This is the inverse of FreqToBcd5. It reads p(offset) to p(offset+4), so callers must
        ' check the length first. Nibbles are not checked for 0..9.
        Dim hz As Long = 0, m As Long = 1
        For i = 0 To 4
            Dim b = p(offset + i)
            hz += ((b And &HF) + ((b >> 4) * 10)) * m
            m *= 100
        Next
        Return hz
    End Function

    Public Shared Function ToBcd2(value As Integer) As Byte()
        Dim v = Math.Max(0, Math.Min(9999, value))
        ' Four decimal digits, most significant pair first. For example, 128 becomes {01, 28}.
        ' Input is clamped to 0..9999.
        Return {CByte((v \ 1000) << 4 Or ((v \ 100) Mod 10)), CByte(((v \ 10) Mod 10) << 4 Or (v Mod 10))}
    End Function

    Public Shared Function FromBcd2(hi As Byte, lo As Byte) As Integer
        Return CInt((hi >> 4)) * 1000 + CInt((hi And &HF)) * 100 + CInt((lo >> 4)) * 10 + CInt((lo And &HF))
    End Function

    Private Shared Function ToBcd1(value As Integer) As Byte
        Dim v = Math.Max(0, Math.Min(99, value))
        Return CByte((v \ 10) << 4 Or (v Mod 10))
    End Function

    Private Shared Function FromBcd1(b As Byte) As Integer
        Return CInt((b >> 4)) * 10 + CInt((b And &HF))
    End Function

    Private Shared Function Concat(ParamArray parts As Byte()()) As Byte()
        Dim r(parts.Sum(Function(x) x.Length) - 1) As Byte
        Dim pos = 0
        For Each part In parts
            Array.Copy(part, 0, r, pos, part.Length)
            pos += part.Length
        Next
        Return r
    End Function

#End Region

#Region "IDisposable"

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposal is idempotent, and after it Start throws.
        If _disposed Then Return
        _disposed = True
        [Stop]()
    End Sub

#End Region

#Region "Loops"

#Region "Accept Loop"
    Private Async Function AcceptLoopAsync(listener As TcpListener, isCat As Boolean,
                                           ct As Threading.CancellationToken) As Task
        While Not ct.IsCancellationRequested
            Dim client As TcpClient = Nothing
            Try
                client = Await listener.AcceptTcpClientAsync(ct).ConfigureAwait(False)
            Catch
                Debug.Print("ClassSimIcomRir.listener.AcceptTcpClientAsync(ct)")
                ' The listener was stopped.
                Exit While
            End Try
            If client IsNot Nothing Then
                ' Frames are small, so Nagle batching is turned off. SendTimeout bounds each
                ' synchronous Write at 1 s.
                client.NoDelay = True
                client.SendTimeout = 1000
                Dim link As New Link With {.Client = client, .Stream = client.GetStream(),
                                           .IsCat = isCat, .Name = If(isCat, "CAT", "rigctld")}
                SyncLock _links : _links.Add(link) : End SyncLock
                RaiseEvent Log($"{link.Name} link connected from {client.Client.RemoteEndPoint}.")
                ' Each link gets its own read loop, sharing the listener's token. Events from its
                ' commands are raised on that thread-pool thread.
                Task.Run(Function() ReadLoopAsync(link, ct))
            End If
        End While
    End Function

#End Region
#Region "Read Loop"

    ' Reads bytes off one link and frames them into 254…253 messages.
    Private Async Function ReadLoopAsync(link As Link, ct As Threading.CancellationToken) As Task
        Dim buf(4095) As Byte
        Dim frame As New List(Of Byte)(64)
        Try
            While Not ct.IsCancellationRequested
                Dim n As Integer
                Try
                    n = Await link.Stream.ReadAsync(buf, 0, buf.Length, ct).ConfigureAwait(False)
                Catch
                    Debug.Print(" ClassSimIcomRig.ReadLoopAsync")
                    Exit While
                End Try
                If n <= 0 Then Exit While
                For i = 0 To n - 1
                    Dim b = buf(i)
                    ' Bytes before a preamble are skipped. A frame ends at the first FD, and
                    ' anything over 1024 bytes without one is discarded.
                    If frame.Count = 0 AndAlso b <> Preamble Then Continue For
                    frame.Add(b)
                    If b = FrameEnd Then
                        Dim complete = frame.ToArray()
                        frame.Clear()
                        HandleFrame(link, complete)
                    ElseIf frame.Count > 1024 Then
                        frame.Clear() ' runaway garbage
                    End If
                Next
            End While
        Finally
            SyncLock _links : _links.Remove(link) : End SyncLock
            CloseLink(link)
            ' After a Stop the closing is expected, so it is not logged.
            If Not ct.IsCancellationRequested Then RaiseEvent Log($"{link.Name} link closed.")
        End Try
    End Function

#End Region

#End Region

End Class
End Namespace
