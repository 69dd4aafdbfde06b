Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Threading.Channels

Namespace CW1

    ''' <summary>LOGGER — a tiny DX-cluster (telnet) server the Arena's Skimmer
    ''' stations publish into, so OpenShack's own DX Cluster panel watches the
    ''' simulated band the way it watches a real DX cluster.</summary>
    ''' <remarks>
    ''' Listens on <c>LOOPBACK (127.0.0.1):&lt;port&gt;</c> — <b>local only; nothing is put
    ''' on the internet</b> — and speaks the DX-cluster telnet dialect: <c>DX de CALL:    7025.0  W6XYZ  CW
    ''' 22 dB 20 WPM  CQ  1642Z</c>. Each <see cref="Publish"/> call passes the current
    ''' skimmer roster; the server reports every <i>new</i> station or one whose dial
    ''' moved, and leaves a still call out of the stream for
    ''' <see cref="RespotInterval"/> — which keeps a long pile-up from hammering the cluster.
    ''' Dead links and clients that stop reading are dropped so the publisher never blocks.
    ''' </remarks>
    Public NotInheritable Class ClassArenaClusterServer
        Implements IDisposable

        ''' <summary>The conventional DX-cluster telnet port.</summary>
        Public Const DefaultPort As Integer = 7373

        ''' <summary>A still call is left out of the stream for this long before it may be
        ''' reported again.</summary>
        Public Shared ReadOnly RespotInterval As TimeSpan = TimeSpan.FromMinutes(10)

        ''' <summary>Raised (from the thread a message comes from) to narrate the server
        ''' with "LOGGER cluster: ..." lines.</summary>
        Public Event StatusChanged(message As String)

        ''' <summary>
        ''' Guards _clients, _announced and _current.
        ''' </summary>
        Private ReadOnly _lock As New Object()
        Private _listener As TcpListener
        Private _cts As CancellationTokenSource

        ''' <summary>The connected clients, each drained by its own writer task from a
        ''' bounded channel.</summary>
        Private ReadOnly _clients As New List(Of ClusterClient)()

        ''' <summary>Skimmer-call → (dial in Hz, UTC time) of the last report sent for it —
        ''' the re-spot law.</summary>
        Private ReadOnly _announced As New Dictionary(Of String, (Hz As Long, At As Date))(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The most recent roster, for clients that connect later.</summary>
        Private _current As SkimmerReport() = Array.Empty(Of SkimmerReport)()

        Private _linesSent As Long

        ''' <summary>The port actually bound (0 until <see cref="Start"/> succeeds).</summary>
        Private _port As Integer

        ''' <summary>
        ''' The callsign printed in the "de" column of every line — a synthetic spotter.
        ''' The default is "ARENA-#".
        ''' </summary>
        Public Property Spotter As String = "ARENA-#"

        ''' <summary>Outgoing lines buffered per client before that one client is dropped
        ''' as stalled — generous; a normal burst is a few dozen lines.</summary>
        Friend Property MaxQueuedLines As Integer = 2000

        ''' <summary>The TCP port the server listens on (0 when stopped).</summary>
        Public ReadOnly Property Port As Integer
            Get
                Return If(_listener IsNot Nothing, _port, 0)
            End Get
        End Property

        ''' <summary>The sessions currently connected.</summary>
        Public ReadOnly Property ClientCount As Integer
            Get
                SyncLock _lock
                    Return _clients.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>Report (skimmer) lines actually pushed to clients — the throttle's
        ''' observable effect.</summary>
        Public ReadOnly Property LinesSent As Long
            Get
                ' Interlocked.Read keeps the 64-bit read whole on 32-bit processes.
                Return Interlocked.Read(_linesSent)
            End Get
        End Property

        ''' <summary>
        ''' Bind <c>127.0.0.1:<paramref name="port"/></c> and start accepting. Returns True
        ''' at once when already listening.
        ''' </summary>
        ''' <returns>True when listening; False with <paramref name="failure"/> set.</returns>
        Public Function Start(port As Integer, ByRef failure As String) As Boolean
            failure = ""
            ' An already running server keeps its port even if a different one is passed.
            If _listener IsNot Nothing Then Return True
            Dim listener = New TcpListener(IPAddress.Loopback, port)
            Try
                listener.Start()
            Catch ex As SocketException
                failure = $"Port {port} is in use — choose another."
                RaiseEvent StatusChanged($"LOGGER cluster: cannot listen on 127.0.0.1:{port}: {ex.Message}")
                Return False
            End Try
            _listener = listener
            ' Port 0 binds any free port; the real one is read back from the endpoint.
            _port = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
            _cts = New CancellationTokenSource()
            Dim token = _cts.Token
            ' The loop gets its own listener and token, so a later Start cannot redirect it.
            Task.Run(Function() AcceptLoopAsync(listener, token))
            RaiseEvent StatusChanged($"LOGGER cluster: listening on 127.0.0.1:{_port}.")
            Return True
        End Function

        ''' <summary>Stop listening and drop every client. Idempotent.</summary>
        Public Sub [Stop]()
            Dim wasListening As TcpListener = _listener
            _listener = Nothing
            Try
                ' Cancel comes before closing sockets so the write and read loops see cancellation
                ' in their catch and skip calling drop while Stop closes every client itself.
                _cts?.Cancel()
            Catch
            End Try
            Try
                ' Stopping the listener makes the pending accept throw, which ends
                ' AcceptLoopAsync.
                wasListening?.Stop()
            Catch
            End Try
            Dim clients As List(Of ClusterClient)
            SyncLock _lock
                clients = _clients.ToList()
                _clients.Clear()
                ' After a restart every call counts as new.
                _announced.Clear()
                _current = Array.Empty(Of SkimmerReport)()
            End SyncLock
            For Each c In clients
                c.Close()
            Next
            ' Only a real stop is announced, so repeated Stop or Dispose calls stay quiet.
            If wasListening IsNot Nothing Then
                RaiseEvent StatusChanged("LOGGER cluster: stopped.")
            End If
        End Sub

        ''' <summary>One skimmer station's current report: <see cref="Hz"/> the carrier,
        ''' <see cref="SnrDb"/> the signal-to-noise in dB, <see cref="Wpm"/> its sending
        ''' speed, <see cref="Comment"/> the cluster's comment (e.g. "BEACON").
        ''' Built by <see cref="ReportsFrom"/> from the engine roster.</summary>
        Public Structure SkimmerReport
            Public Callsign As String
            Public Hz As Long
            Public SnrDb As Integer
            Public Wpm As Integer
            Public Comment As String
        End Structure

        ''' <summary>Publish the current skimmer roster. The re-spot law runs here: every
        ''' <i>new</i> station, plus any call whose dial moved or whose last report is at
        ''' least <see cref="RespotInterval"/> old, is broadcast as a telnet line; a still
        ''' call already reported stays off the stream. Calls that left the roster are
        ''' forgotten, so a band can refill and be reported afresh.</summary>
        Public Sub Publish(reports As IReadOnlyList(Of SkimmerReport), nowUtc As Date)
            Dim lines As New List(Of String)()
            SyncLock _lock
                Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim kept As New List(Of SkimmerReport)()
                For Each r In If(reports, Array.Empty(Of SkimmerReport)())
                    Dim key As String = If(r.Callsign, "").Trim.ToUpperInvariant()
                    ' Blank callsigns, a dial of zero or less, and repeats of a call within one
                    ' roster are skipped; the first entry for a call wins, compared
                    ' case-insensitively.
                    If key.Length = 0 OrElse r.Hz <= 0 OrElse Not seen.Add(key) Then Continue For
                    kept.Add(r)
                    Dim prior As (Hz As Long, At As Date)
                    ' The re-spot law: same dial and younger than RespotInterval means skip. For
                    ' example, a call sent at 16:42 on 7025000 Hz is skipped at 16:50, sent again
                    ' at 16:52, and sent at once if it moves to 7025100 Hz.
                    If _announced.TryGetValue(key, prior) AndAlso prior.Hz = r.Hz AndAlso (nowUtc - prior.At) < RespotInterval Then
                        Continue For   ' a quiet, still call — already reported
                    End If
                    ' Every send restarts that call's ten-minute clock.
                    _announced(key) = (r.Hz, nowUtc)
                    lines.Add(FormatSkimmerLine(Spotter, r.Hz, key, r.SnrDb, r.Wpm, r.Comment, nowUtc))
                Next
                ' Only calls in this roster survive, so a call that vanishes or drops to 0 Hz is
                ' reported afresh when it returns. ToList takes the keys before any removal.
                For Each gone In _announced.Keys.Where(Function(k) Not seen.Contains(k)).ToList()
                    _announced.Remove(gone)
                Next
                ' Every valid call is kept, quiet ones included, so a later client still sees the
                ' whole band.
                _current = kept.ToArray()
            End SyncLock
            ' Lines are built under the lock but sent after it, so drop events raised by Broadcast
            ' run with the lock released.
            If lines.Count > 0 Then Broadcast(lines)
        End Sub

        ''' <summary>One skimmer report in the DX-cluster telnet dialect —
        ''' <c>DX de SPOTTER:     7025.0  CALL            CW   22 dB 20 WPM  CQ      1642Z</c>.
        ''' <paramref name="snrDb"/> is the skimmer's measured signal-to-noise in dB and
        ''' <paramref name="wpm"/> its sending speed. The comment column reads "CQ",
        ''' followed by <paramref name="comment"/> when one is given.</summary>
        Public Shared Function FormatSkimmerLine(spotter As String, hz As Long, callsign As String,
                                                 snrDb As Integer, wpm As Integer,
                                                 comment As String, utc As Date) As String
            ' For example, 14025300 Hz becomes 14025.3, right-aligned in 10 characters.
            Dim khz As Double = hz / 1000.0   ' kHz, one decimal
            Dim com As String = If(String.IsNullOrWhiteSpace(comment), "CQ", "CQ " & comment.Trim())
            ' The invariant culture keeps the decimal point a "." in every locale. The call is
            ' padded to 13 characters, so a longer one shifts the later columns right.
            Return String.Format(Globalization.CultureInfo.InvariantCulture,
                "DX de {0}:{1,10:0.0}  {2,-13}CW {3,4} dB {4,3} WPM  {5,-7} {6:HHmm}Z",
                spotter, khz, callsign, snrDb, wpm, com, utc)
        End Function

        ''' <summary>Translate the engine roster into the cluster's report list. A spot with a
        ''' band station (and not the own QTH) reports the station's live level via
        ''' <see cref="SnrDbFor"/> and its persona's speed; otherwise a spot with a band or
        ''' the own QTH reports its own <see cref="ArenaDxSpot.ReportSnrDb"/> and
        ''' <see cref="ArenaDxSpot.ReportWpm"/>; any other spot reports 0 for both.
        ''' The comment comes from the spot.</summary>
        Friend Shared Function ReportsFrom(engine As ClassContestArenaEngine,
                                           Optional spots As ArenaDxSpot() = Nothing) As List(Of SkimmerReport)
            Dim empty As New List(Of SkimmerReport)()
            If engine Is Nothing OrElse Not engine.IsRunning Then Return empty
            ' Spots passed in take precedence over the engine's own list.
            If spots Is Nothing Then spots = engine.Spots?.Spots
            If spots Is Nothing Then Return empty
            Dim stations = engine.Band?.Stations
            Dim ordered As New List(Of SkimmerReport)
            For Each s In spots
                Dim snr As Integer = 0, wpm As Integer = 0
                Dim st As ClassArenaBandStation = If(stations IsNot Nothing,
                    stations.FirstOrDefault(Function(x) x.Persona IsNot Nothing AndAlso
                        String.Equals(x.Persona.Callsign, s.Callsign, StringComparison.OrdinalIgnoreCase)), Nothing)
                ' Own-QTH spots never use a band station's level, even when one matches the call.
                If st IsNot Nothing AndAlso Not s.IsOwn Then
                    snr = SnrDbFor(st.Amplitude)   ' a band station → its live level
                    wpm = st.Persona.Wpm
                ElseIf s.BandMeters > 0 OrElse s.IsOwn Then
                    snr = s.ReportSnrDb   ' no band station, or own QTH → the spot's own level
                    wpm = s.ReportWpm
                End If
                ' The cluster's comment column comes from the spot.
                ordered.Add(New SkimmerReport With {.Callsign = s.Callsign, .Hz = s.Hz, .SnrDb = snr, .Wpm = wpm, .Comment = s.Comment})
            Next
            Return ordered
        End Function

        ''' <summary>A station's report in dB from its board amplitude: the waterfall's peak
        ''' S-units, 8 dB plus 2 dB per unit up to S8, then 1 dB per unit above 24 dB.</summary>
        Friend Shared Function SnrDbFor(amplitude As Double) As Integer
            Dim raw As Double = ClassArenaWaterfallModel.PeakSUnits(amplitude)
            ' CInt rounds half to even. Raw 5 gives 18 dB, raw 8 gives 24 (both branches meet
            ' there), raw 10 gives 26, and raw 4.25 gives 16.5, which becomes 16.
            Return CInt(If(raw <= 8.0, 8.0 + raw * 2.0, 24.0 + (raw - 8.0)))
        End Function

        Private Sub Broadcast(lines As List(Of String))
            Dim targets As ClusterClient()
            SyncLock _lock
                targets = _clients.ToArray()
            End SyncLock
            For Each c In targets
                Dim alive As Boolean = True
                For Each ln In lines
                    If Not c.TryQueue(ln) Then
                        alive = False
                        Exit For
                    End If
                    ' One count per line per client: 3 lines to 2 clients adds 6.
                    Interlocked.Increment(_linesSent)
                Next
                If Not alive Then DropClient(c, "it stopped reading")
            Next
        End Sub

        Private Sub DropClient(client As ClusterClient, reason As String)
            Dim wasPresent As Boolean
            SyncLock _lock
                wasPresent = _clients.Remove(client)
            End SyncLock
            client.Close()
            If wasPresent Then
                RaiseEvent StatusChanged($"LOGGER cluster: client dropped ({reason}); {ClientCount} left.")
            End If
        End Sub

        Private Async Function AcceptLoopAsync(listener As TcpListener, token As CancellationToken) As Task
            Do While Not token.IsCancellationRequested
                Dim tcp As TcpClient
                Try
                    tcp = Await listener.AcceptTcpClientAsync(token).ConfigureAwait(False)
                Catch
                    Exit Do   ' listener stopped / server disposed
                End Try
                Dim c As ClusterClient = New ClusterClient(tcp, MaxQueuedLines)
                Dim snapshot As String()
                SyncLock _lock
                    ' The client joins the list and the snapshot is taken under one lock, so a
                    ' concurrent Publish reaches it either through _current or through Broadcast.
                    ' No line is missed, though one may arrive twice.
                    ' Stop cancels before it clears the list, so a client accepted after that
                    ' clear is closed here instead of joining.
                    If token.IsCancellationRequested Then
                        c.Close()
                        Exit Do
                    End If
                    _clients.Add(c)
                    ' The world as it stands, so the new client draws a full cluster
                    ' screen at once.
                    Dim nowUtc = Date.UtcNow
                    ' The snapshot is stamped with the connect time, not each call's report time;
                    ' callsigns are upper-cased here because _current holds them as given.
                    snapshot = _current.Select(Function(r) FormatSkimmerLine(Spotter, r.Hz, r.Callsign.ToUpperInvariant(), r.SnrDb, r.Wpm, r.Comment, nowUtc)).ToArray()
                End SyncLock
                RaiseEvent StatusChanged($"LOGGER cluster: client connected from {tcp.Client.RemoteEndPoint} ({ClientCount} now).")
                c.Start(token, AddressOf DropClient)
                For Each ln In snapshot
                    If Not c.TryQueue(ln) Then
                        DropClient(c, "its queue is full")
                        Exit For
                    End If
                    Interlocked.Increment(_linesSent)
                Next
            Loop
        End Function

        ''' <summary>One connected session — its own writer task drains a bounded channel
        ''' onto the socket, so a client reading slower than the publisher can never stall
        ''' the roster push; a dead client is closed and reported to <c>drop</c>.</summary>
        Private NotInheritable Class ClusterClient
            Private ReadOnly _tcp As TcpClient
            Private ReadOnly _queue As Channel(Of String)
            Private _closed As Integer

            Public Sub New(tcp As TcpClient, capacity As Integer)
                _tcp = tcp
                ' NoDelay sends each short spot line at once instead of batching.
                _tcp.NoDelay = True
                ' The capacity is at least 1 because the channel rejects a smaller bound. There
                ' are several writers (publisher and accept loop) and one reader (WriteLoopAsync).
                _queue = Channel.CreateBounded(Of String)(New BoundedChannelOptions(Math.Max(1, capacity)) With {
                     .FullMode = BoundedChannelFullMode.Wait, .SingleReader = True, .SingleWriter = False})
            End Sub

            Public Sub Start(ct As CancellationToken, drop As Action(Of ClusterClient, String))
                Dim stream = _tcp.GetStream()
                Task.Run(Function() WriteLoopAsync(stream, ct, drop))
                Task.Run(Function() ReadLoopAsync(stream, ct, drop))
            End Sub

            Public Function TryQueue(line As String) As Boolean
                ' A closed client reports success so Broadcast and the accept loop do not drop it
                ' a second time; the line is discarded.
                If Volatile.Read(_closed) <> 0 Then Return True
                ' TryWrite never waits, whatever FullMode says; False means the queue already
                ' holds its capacity (or was completed), and the caller drops the client.
                Return _queue.Writer.TryWrite(line)
            End Function

            Public Sub Close()
                ' Exchange lets only the first of Stop, the write loop, the read loop or Broadcast
                ' do the closing.
                If Interlocked.Exchange(_closed, 1) = 0 Then
                    ' Completing the channel makes WaitToReadAsync end the write loop once the
                    ' queue is drained or a write fails on the closed socket.
                    _queue.Writer.TryComplete()
                    Try
                        _tcp.Close()
                    Catch
                    End Try
                End If
            End Sub

            Private Async Function WriteLoopAsync(stream As NetworkStream, ct As CancellationToken, drop As Action(Of ClusterClient, String)) As Task
                Try
                    Do While Await _queue.Reader.WaitToReadAsync(ct).ConfigureAwait(False)
                        Dim ln As String = Nothing
                        While _queue.Reader.TryRead(ln)
                            ' ASCII turns any non-ASCII character into "?"; CRLF ends each telnet
                            ' line.
                            Dim bytes = Encoding.ASCII.GetBytes(ln & vbCrLf)
                            Await stream.WriteAsync(bytes, 0, bytes.Length, ct).ConfigureAwait(False)
                        End While
                    Loop
                Catch
                    ' Both loops may report the same client; DropClient's Remove makes only the
                    ' first one announce it.
                    If Not ct.IsCancellationRequested Then drop(Me, "the connection closed")
                End Try
            End Function

            ' Anything the client types is read and discarded so it never builds up
            ' in the receive buffer.
            Private Async Function ReadLoopAsync(stream As NetworkStream, ct As CancellationToken, drop As Action(Of ClusterClient, String)) As Task
                Dim scratch(511) As Byte
                Try
                    Do While Not ct.IsCancellationRequested
                        Dim n As Integer = Await stream.ReadAsync(scratch, 0, scratch.Length, ct).ConfigureAwait(False)
                        ' A read of 0 bytes means the client closed its side.
                        If n <= 0 Then Exit Do
                    Loop
                Catch
                    ' read error — handled below
                End Try
                If Not ct.IsCancellationRequested Then drop(Me, "it disconnected")
            End Function
        End Class

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub

    End Class

End Namespace
