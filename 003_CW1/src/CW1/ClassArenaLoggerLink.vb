Imports System.IO.Ports

Namespace CW1
''' <summary>
''' The contestant's own logger joins the arena. The logger's CAT commands are
''' answered on a virtual COM port as a TS-2000, its WinKey bytes are keyed into the
''' arena (directly, or through the Box), the arena's spots are served to it as a
''' DX Cluster, and contacts it sends by UDP are reconciled into the engine. Auto log
''' is requested on at run start and turned off when the first contact arrives from
''' the logger, so the log is never written twice.
''' </summary>
Public NotInheritable Class ClassArenaLoggerLink
    Implements IDisposable

    Public Event Note(text As String)
    Public Event StatusChanged()
    ''' <summary>A contact the contestant's logger sent was reconciled against the
    ''' engine.</summary>
    Public Event ContactApplied(contact As N1mmContact, result As ClassArenaContactReconciler.ContactResult)
    ''' <summary>Auto log's standing order for the engine — requested True at run
    ''' start, False when the first contact arrives from the contestant's logger
    ''' during a run.</summary>
    Public Event AutoLogRequested(enabled As Boolean)
    Public Event Diagnostic(message As String)

    Public Const CatBaudRate As Integer = 57600

    Private ReadOnly _engine As ClassContestArenaEngine
    Private ReadOnly _post As Action(Of Action)
    Private ReadOnly _rig As ClassArenaRigAdapter
    Private ReadOnly _cat As ClassTs2000CatResponder
    Private ReadOnly _winkey As New ClassArenaWinkeyEndpoint()
    Private ReadOnly _cluster As New ClassArenaClusterServer()
    Private ReadOnly _reconciler As New ClassArenaContactReconciler()
    Private _contacts As ClassN1mmContactListener
    Private _catPort As SerialPort
    Private _box As FormDecoding
    Private _spotTimer As Threading.Timer
    Private _active As Boolean
    Private _contactsWriteLog As Boolean
    Private _contestId As String = ""
    Private _lastPollCount As Long
    Private _lastPollUtc As Date = Date.UtcNow
    Private _pollsPerSecond As Double
    Private _lastOver As String = ""
    Private _disposed As Boolean

    Public Sub New(engine As ClassContestArenaEngine, post As Action(Of Action))
        _engine = engine
        _post = If(post, Sub(a As Action) a())
        _rig = New ClassArenaRigAdapter(engine, _post)
        _cat = New ClassTs2000CatResponder(_rig)
        AddHandler _rig.Note, Sub(text) RaiseEvent Note(text)
        AddHandler _winkey.StatusChanged, Sub(m) RaiseEvent Diagnostic(m)
        AddHandler _winkey.KeyingChanged, AddressOf Winkey_KeyingChanged
        AddHandler _winkey.KeySegment, AddressOf Winkey_KeySegment
        AddHandler _winkey.SoundFlushed, AddressOf Winkey_SoundFlushed
        AddHandler _winkey.OverKeyed, AddressOf Winkey_OverKeyed
        AddHandler _cluster.StatusChanged, Sub(m) RaiseEvent Diagnostic(m)
    End Sub

    Public ReadOnly Property IsActive As Boolean
        Get
            Return _active
        End Get
    End Property

    Friend ReadOnly Property Cat As ClassTs2000CatResponder
        Get
            Return _cat
        End Get
    End Property

    Friend ReadOnly Property Winkey As ClassArenaWinkeyEndpoint
        Get
            Return _winkey
        End Get
    End Property

    Friend ReadOnly Property Cluster As ClassArenaClusterServer
        Get
            Return _cluster
        End Get
    End Property

    Friend ReadOnly Property Rig As ClassArenaRigAdapter
        Get
            Return _rig
        End Get
    End Property

    ''' <summary>The installer's COM port assignments for the TRX emulator (CAT) and
    ''' the Winkey proxy/emulator, both for a PC run and for the external (box-path)
    ''' ports.</summary>
    Public Shared Function InstallerPorts() As (CatRenredex As String, WinkeyRenredex As String,
                                                CatExternal As String, WinkeyExternal As String)
        Dim ports = ClassInstallerVirtualComPorts.Load()
        Return (ports.LookupRenredexPort("TRX Emulator / TSEMU"),
                ports.LookupRenredexPort("Winkey Proxy/Emulator"),
                ports.LookupExternalPort("TRX Emulator / TSEMU"),
                ports.LookupExternalPort("Winkey Proxy/Emulator"))
    End Function

    Public ReadOnly Property BoxVariant As Boolean
        Get
            Return _box IsNot Nothing
        End Get
    End Property

    ''' <summary>Problems with a CAT/WinKey port choice against the virtual COM port
    ''' pairs. Empty is clean. Each port must be one end of a com0com pair, and the
    ''' two ports must be on different pairs.</summary>
    Public Shared Function PortPairProblems(catPort As String, winkeyPort As String,
                                            pairs As ClassCom0comPairs) As List(Of String)
        Dim problems As New List(Of String)
        If pairs Is Nothing OrElse pairs.Ends.Count = 0 Then
            problems.Add("No virtual COM port pairs (com0com) on this PC — run the " &
                         "BrateNia installer's COM port setup. LOGGER opens no other ports.")
            Return problems
        End If
        For Each roleAndPort In {("CAT", If(catPort, "").Trim()), ("WinKey", If(winkeyPort, "").Trim())}
            If roleAndPort.Item2.Length = 0 Then
                problems.Add($"No {roleAndPort.Item1} port — choose one of the virtual COM port pairs.")
            ElseIf pairs.PartnerOf(roleAndPort.Item2).Length = 0 Then
                problems.Add(
                    $"{roleAndPort.Item2.ToUpperInvariant()} is not a virtual COM port pair " &
                    "(com0com) — LOGGER opens only those; a radio's port could key the transmitter.")
            End If
        Next
        ' Checked only once both ports are known pair ends; comparing pairs of an unknown port
        ' would be meaningless.
        If problems.Count = 0 AndAlso pairs.PairOf(catPort) = pairs.PairOf(winkeyPort) Then
            problems.Add(
                $"CAT and WinKey are on the same pair " &
                $"({catPort.Trim().ToUpperInvariant()}, {winkeyPort.Trim().ToUpperInvariant()}) — choose two different pairs.")
        End If
        Return problems
    End Function

    ''' <summary>Open the CAT port and WinKey endpoint and the arena DX Cluster
    ''' server. Returns the problems; nothing opened when the list is non-empty.</summary>
    Public Function Start(catPort As String, winkeyPort As String, clusterPort As Integer) As List(Of String)
        ' With no box the only Await in StartAsync is skipped, so the task is already complete
        ' here and GetResult does not wait on any context.
        Return StartAsync(catPort, winkeyPort, clusterPort, Nothing).GetAwaiter().GetResult()
    End Function

    ''' <summary>A named reason an arena port would not open.</summary>
    Private Shared Function BusyText(port As String, owner As String,
                                     ex As Exception, Optional detail As String = "") As String
        ' With no exception the caller's detail text is classified instead, as for the WinKey open
        ' reason.
        Dim text As String = If(ex?.Message, detail)
        ' Access-denied is tested before IOException, so a denied port reads as in use rather than
        ' not found.
        If TypeOf ex Is UnauthorizedAccessException OrElse
           text.IndexOf("denied", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return $"{port} is in use — close Remote Connect's {owner} (or the program holding it) first."
        End If
        If TypeOf ex Is IO.IOException OrElse
           text.IndexOf("does not exist", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return $"{port} was not found — set up the installer's com0com pairs or choose another port."
        End If
        Return $"{port} could not be opened: {text}"
    End Function

    Public Sub [Stop]()
        ' Captured before clearing, so a Stop from StartAsync or Dispose while already off raises
        ' no events.
        Dim wasActive = _active
        _active = False
        _spotTimer?.Dispose()
        _spotTimer = Nothing
        Dim port = _catPort
        _catPort = Nothing
        If port IsNot Nothing Then
            ' Unhooked before Close so no further reads are dispatched to a port being torn down.
            RemoveHandler port.DataReceived, AddressOf CatPort_DataReceived
            Try
                port.Close()
            Catch
            End Try
            port.Dispose()
        End If
        ' Clears any half-received CAT command so the next start does not prepend an old fragment.
        _cat.ResetInput()
        Try
            ' Bounded wait: Stop can block the caller for up to 6 seconds on a stuck WinKey close.
            _winkey.CloseAsync().Wait(6000)
        Catch
        End Try
        Dim box = _box
        _box = Nothing
        If box IsNot Nothing Then
            RemoveHandler box.WinkeyLoggerBytes, AddressOf Box_WinkeyLoggerBytes
            ' Restores the paddle that StartAsync silenced for a box run.
            _engine.IgnorePaddleDuringExternalKeying = False
            ' Not awaited; the proxy stops in the background.
            box.StopLoggerWinkeyProxyAsync()
        End If
        _cluster.Stop()
        If _contacts IsNot Nothing Then
            RemoveHandler _contacts.ContactReceived, AddressOf Contacts_ContactReceived
            _contacts.Dispose()
            _contacts = Nothing
        End If
        If wasActive Then
            RaiseEvent Diagnostic("LOGGER LINK off: ports and cluster closed.")
            RaiseEvent StatusChanged()
        End If
    End Sub

    ''' <summary>A box run plays its audio on the PC; the session's band and VFO start
    ''' follow the frequency the logger's rig idles at, when the band plan allows it.</summary>
    Public Sub ApplyToSessionConfig(cfg As ContestArenaSessionConfig)
        ' A box run always plays on the PC, even when no band change follows.
        If cfg IsNot Nothing AndAlso _box IsNot Nothing Then cfg.AudioSource = QsoAudioSink.Pc
        Dim idle = _rig.IdleFrequencyHz
        ' With no idle frequency reported, band and VFO start are left as configured.
        If cfg Is Nothing OrElse idle <= 0 OrElse Not cfg.BandEnabled Then Return
        Dim entry = ClassArenaBandPlan.DialBand(idle)
        If entry IsNot Nothing AndAlso cfg.BandsEnabled AndAlso
           ClassContestArenaEngine.AllowedBands(cfg).Contains(entry.Meters) Then
            cfg.BandMeters = entry.Meters
        End If
        If cfg.BandPlanEntry IsNot Nothing AndAlso cfg.BandPlanEntry.Contains(idle) Then
            cfg.VfoStartHz = idle
        End If
    End Sub

    Public Sub OnRunStarted(myCall As String, contestId As String)
        _contestId = If(contestId, "")
        _reconciler.Reset()
        ' Cleared each run, so the first logger contact of every run turns auto log off again.
        _contactsWriteLog = False
        _lastOver = ""
        ' For example " k1abc " gives "K1ABC-#"; a blank call gives "ARENA-#".
        _cluster.Spotter = If(String.IsNullOrWhiteSpace(myCall), "ARENA",
                              myCall.Trim().ToUpperInvariant()) & "-#"
        _rig.OnRunStateChanged()
        RaiseEvent AutoLogRequested(True)
        RaiseEvent StatusChanged()
    End Sub

    ''' <summary>Nothing keys once the run stops.</summary>
    Public Sub OnRunEnded()
        _rig.OnRunStateChanged()
        _winkey.Abort()
        RaiseEvent StatusChanged()
    End Sub

    ''' <summary>Abort our keyer, and send the Winkey ABORT (0x0A) to the box's
    ''' command port when keying goes through the Box.</summary>
    Public Sub AbortKeying()
        _winkey.Abort()
        ' Not awaited; the local keyer is already aborted whether or not the box command arrives.
        _box?.SendCommandAsync("WINKEY:BYTES:0A")
    End Sub

    ''' <summary>One-line status for the Contestant Panel: is anything arriving.</summary>
    Public Function StatusText() As String
        If Not _active Then Return "LOGGER off"
        Dim nowUtc = Date.UtcNow
        Dim polls = _rig.CommandCount
        Dim secs = (nowUtc - _lastPollUtc).TotalSeconds
        ' The rate is recomputed only after at least 2 seconds; in between the last rate is shown.
        ' For example 120 commands over 2.4 s gives 50/s.
        If secs >= 2 Then
            _pollsPerSecond = (polls - _lastPollCount) / secs
            _lastPollCount = polls
            _lastPollUtc = nowUtc
        End If
        Dim endpoint = If(_box IsNot Nothing, "through the Box", _winkey.PortName)
        Dim catText = If(polls > 0,
                         $"CAT {_catPort?.PortName} polled {_pollsPerSecond:0.#}/s",
                         $"CAT {_catPort?.PortName} (no logger yet)")
        Dim winkeyText = If(_winkey.BytesFromLogger > 0,
                            $"WinKey {endpoint}",
                            $"WinKey {endpoint} (no logger yet)")
        Dim clients = _cluster.ClientCount
        Dim clusterText =
            $"DX Cluster: localhost:{_cluster.Port} ({clients} client{If(clients = 1, "", "s")})"
        Return $"LOGGER: {winkeyText}, {catText}, {clusterText}" &
               If(_lastOver.Length > 0, $", last over {_lastOver}", "")
    End Function

    Private Sub CatPort_DataReceived(sender As Object, e As SerialDataReceivedEventArgs)
        Dim port = TryCast(sender, SerialPort)
        ' DataReceived runs on a worker thread and can race Stop closing the port.
        If port Is Nothing OrElse Not port.IsOpen Then Return
        Try
            Dim count = port.BytesToRead
            If count <= 0 Then Return
            ' Sized from a snapshot of BytesToRead; Read may return fewer, hence the read count
            ' below.
            Dim bytes(count - 1) As Byte
            Dim read = port.Read(bytes, 0, bytes.Length)
            If read <= 0 Then Return
            ' The responder may receive partial or several commands per event; replies go back on
            ' the same port from this thread.
            _cat.Feed(Text.Encoding.ASCII.GetString(bytes, 0, read),
                      Sub(reply)
                          Dim replyBytes = Text.Encoding.ASCII.GetBytes(reply)
                          port.Write(replyBytes, 0, replyBytes.Length)
                      End Sub)
        Catch ex As Exception
            RaiseEvent Diagnostic("LOGGER CAT: " & ex.Message)
        End Try
    End Sub

    Private Sub PollCatPort(port As SerialPort)
        Try
            While ReferenceEquals(_catPort, port) AndAlso port.IsOpen
                If port.BytesToRead > 0 Then CatPort_DataReceived(port, Nothing) Else Threading.Thread.Sleep(5)
            End While
        Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IO.IOException
        End Try
    End Sub

    Private Sub Winkey_KeyingChanged(active As Boolean)
        _post(Sub() _engine.SetExternalKeying(active))
    End Sub

    Private Sub Winkey_KeySegment(keyDown As Boolean, durationMs As Double)
        ' Through the Box the keying is not played from these segments; only the direct path
        ' sounds them.
        If _box Is Nothing Then _engine.PlayExternalKeySegment(keyDown, durationMs)
    End Sub

    Private Sub Winkey_SoundFlushed()
        If _box Is Nothing Then _engine.FlushExternalKeySound()
    End Sub

    ''' <summary>A whole over keyed by the contestant's logger goes to the engine as a
    ''' transmission.</summary>
    Private Sub Winkey_OverKeyed(text As String, wpm As Integer, cutShort As Boolean)
        ' Set before the submission, so the status shows the over even if the engine rejects it.
        _lastOver = (If(text, "")).Trim()
        _post(Async Sub()
                  Try
                      ' Caught inside the async lambda because _post cannot observe an Async Sub's
                      ' exception.
                      Await _engine.SubmitKeyedOverAsync(text, wpm, cutShort)
                  Catch ex As Exception
                      RaiseEvent Diagnostic("LOGGER over failed: " & ex.Message)
                  End Try
              End Sub)
        RaiseEvent StatusChanged()
    End Sub

    Private Sub Contacts_ContactReceived(contact As N1mmContact)
        _post(Sub() ApplyContact(contact))
    End Sub

    Friend Sub ApplyContact(contact As N1mmContact)
        ' Contacts arriving after Stop, or null ones, are dropped.
        If Not _active OrElse contact Is Nothing Then Return
        ' Only a contact during a running run switches auto log off; between runs contacts are
        ' still reconciled.
        If _engine.IsRunning AndAlso Not _contactsWriteLog Then
            _contactsWriteLog = True
            RaiseEvent AutoLogRequested(False)
            RaiseEvent Note("THE LOGGER'S CONTACTS WRITE THE LOG NOW — AUTO LOG OFF FOR THIS RUN")
        End If
        RaiseEvent ContactApplied(contact, _reconciler.Apply(contact, _engine, _contestId))
    End Sub

    Private Sub SpotTick(state As Object)
        Try
            ' Runs on a timer thread; any failure is swallowed so the next tick, one second later,
            ' simply retries.
            _cluster.Publish(ClassArenaClusterServer.ReportsFrom(_engine, Nothing), DateTime.UtcNow)
            RaiseEvent StatusChanged()
        Catch ex As Exception
        End Try
    End Sub

#Region "Connect"

    ''' <summary>Turn the link on: close anything open, check the ports against the
    ''' virtual COM port pairs, open CAT and WinKey (through the Box when one is
    ''' given), start the arena DX Cluster server and listen for the logger's
    ''' contacts. Returns the problems; nothing stays open when the list is
    ''' non-empty.</summary>
    Public Async Function StartAsync(catPort As String, winkeyPort As String,
                                     clusterPort As Integer, box As FormDecoding) As Task(Of List(Of String))
        Dim problems As New List(Of String)
        ' Closes whatever a previous start left open so ports are never opened twice.
        [Stop]()
        ' Normalised once so diagnostics and the pair lookups see the same names.
        catPort = If(catPort, "").Trim().ToUpperInvariant()
        winkeyPort = If(winkeyPort, "").Trim().ToUpperInvariant()
        ' Refuse anything not on a verified com0com pair, and the same pair for both
        ' roles: a port named like a COM port could still be a radio's serial port,
        ' and two ends of the same pair make the logger answer itself.
        problems.AddRange(PortPairProblems(catPort, winkeyPort, ClassCom0comPairs.Load()))
        If problems.Count > 0 Then
            RaiseEvent Diagnostic(
                $"LOGGER: ports refused before opening anything (CAT '{catPort}', " &
                $"WinKey '{winkeyPort}'): " & String.Join(" | ", problems))
            Return problems
        End If
        Try
            Dim port As New SerialPort(catPort, CatBaudRate, Parity.None, 8, StopBits.One) With {
                .Handshake = Handshake.None, .DtrEnable = True, .RtsEnable = True,
                .ReadTimeout = 100, .WriteTimeout = 500}
            ' Hooked before Open so bytes arriving immediately are not missed.
            AddHandler port.DataReceived, AddressOf CatPort_DataReceived
            port.Open()
            ' Kept only after Open succeeds, so a failed open leaves no port for Stop to close.
            _catPort = port
            ' Mono's SerialPort never raises DataReceived: there the port is polled instead.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then Task.Run(Sub() PollCatPort(port))
        Catch ex As Exception
            problems.Add(BusyText(catPort, "TRX Emulator", ex))
        End Try
        ' Filled by whichever of the WinKey open or cluster start fails.
        Dim reason = ""
        If problems.Count = 0 AndAlso box IsNot Nothing Then
            ' The logger's WinKey bytes go through the box's proxy and come back here
            ' through WinkeyLoggerBytes.
            Dim boxProblem = Await box.StartLoggerWinkeyProxyAsync(winkeyPort)
            If boxProblem.Length > 0 Then
                problems.Add(boxProblem)
            Else
                _box = box
                AddHandler box.WinkeyLoggerBytes, AddressOf Box_WinkeyLoggerBytes
                ' Detached: the endpoint decodes the logger's bytes but anything it would send
                ' back is discarded here.
                _winkey.StartDetached(Sub(b As Byte)
                                      End Sub)
                ' The engine's paddle is ignored while the logger keys through the Box; Stop turns
                ' this back off.
                _engine.IgnorePaddleDuringExternalKeying = True
            End If
        ElseIf problems.Count = 0 AndAlso Not _winkey.Open(winkeyPort, reason) Then
            problems.Add(BusyText(winkeyPort, "Winkey", Nothing, reason))
        End If
        If problems.Count = 0 AndAlso Not _cluster.Start(clusterPort, reason) Then
            problems.Add(reason)
        End If
        If problems.Count > 0 Then
            ' Undoes any partial opens; _active is still False, so no off events are raised.
            [Stop]()
            Return problems
        End If
        _contacts = New ClassN1mmContactListener()
        AddHandler _contacts.ContactReceived, AddressOf Contacts_ContactReceived
        ' A contacts port that will not open is not a failure of the link; the run falls back to
        ' auto log.
        Dim contactsProblem = _contacts.Start(ClassN1mmContactListener.DefaultPort)
        If contactsProblem.Length > 0 Then
            ' The contacts port could not be opened: the arena logs with auto log.
            RaiseEvent Note($"{contactsProblem} — DX ARENA LOGS WITH AUTO LOG, NOT FROM THE LOGGER'S CONTACTS")
            RemoveHandler _contacts.ContactReceived, AddressOf Contacts_ContactReceived
            _contacts.Dispose()
            _contacts = Nothing
        End If
        ' Set only after everything opened, so contacts and the status read the link as off until
        ' here.
        _active = True
        ' First spot publish after one second, then every second.
        _spotTimer = New Threading.Timer(AddressOf SpotTick, Nothing, 1000, 1000)
        RaiseEvent Diagnostic(
            $"LOGGER LINK on: CAT {catPort}, WinKey {winkeyPort}{If(_box IsNot Nothing, " (through the Box)", "")}, " &
            $"cluster 127.0.0.1:{_cluster.Port}.")
        RaiseEvent StatusChanged()
        Return problems
    End Function

#End Region

#Region "BoxNet"

    ''' <summary>The contestant logger's WinKey bytes, passed on by the Box, are fed
    ''' to our WinKey endpoint.</summary>
    Private Sub Box_WinkeyLoggerBytes(bytes As Byte())
        If bytes Is Nothing Then Return
        _winkey.Feed(bytes, bytes.Length)
    End Sub

#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second Dispose does nothing.
        If _disposed Then Return
        _disposed = True
        [Stop]()
        ' Stop leaves the WinKey endpoint reusable for a later start; only Dispose releases it.
        _winkey.Dispose()
    End Sub
End Class
End Namespace
