' Self-tests for the Wavelog gateway and for the tap that polls rig frequency and mode. RunTests
' runs them one after another and returns a text report that starts with the pass and fail counts.
' Each check builds its own pieces. A gateway runs on two free loopback ports. A tap points at an
' in-process FakeRigctld on an ephemeral port. The check then drives them through WebSocket reads,
' HTTP GETs or direct calls and asserts with Require. Until polls a condition until a deadline,
' and ReceiveText returns Nothing on timeout, so silence can be asserted as well as messages.
' Every check stops its gateway and tap in a Finally block, so no listener or poller carries into
' the next check.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Text
Imports System.Text.Json
Imports System.Threading

Namespace CW1
Public Module TestWavelogGateway

    ''' <summary>
    ''' Selbsttests fuer das Wavelog-Gateway und die Frequenz-Abfrage.
    ''' </summary>
    Public Function RunTests() As String
        ' GetAwaiter().GetResult() blocks until every check has finished. It rethrows the original
        ' exception rather than an AggregateException.
        Return RunAsync().GetAwaiter().GetResult()
    End Function

    Private Async Function RunAsync() As Task(Of String)
        ' Each entry pairs the report text with the check to run. The checks share no state, so
        ' their order only decides the order of the report lines.
        Dim tests As (String, Func(Of Task))() = {
            ("mode names: Wavelog sees CWR as CW, QSY treats CW and CWR alike", AddressOf CheckModeNames),
            ("gateway broadcasts the provider state and follows changes", AddressOf CheckGatewayBroadcast),
            ("gateway says nothing for an unusable or failing provider", AddressOf CheckGatewaySilence),
            ("gateway asks for a snapshot on connect and a live state on the timer", AddressOf CheckSnapshotFlag),
            ("QSY endpoint answers with the real outcome", AddressOf CheckQsyEndpoint),
            ("a taken port is reported in plain words", AddressOf CheckPortInUse),
            ("tap reads frequency and mode", AddressOf CheckTapReadsFrequencyAndMode),
            ("tap polls no mode unless asked, and then only every third round", AddressOf CheckTapModeThrottle),
            ("tap addresses a non-VFO rigctld without the VFO argument", AddressOf CheckTapNonVfo),
            ("tap follows a changed rigctld endpoint and probes its VFO shape again", AddressOf CheckTapFollowsEndpoint),
            ("local rigctld port comes from the launcher command line", AddressOf CheckLocalRigctldPort),
            ("QSY writes only what differs from the rig", AddressOf CheckQsyWritesOnlyDifferences),
            ("QSY refuses bad requests and a stale reading, and works in a session once the client answered", AddressOf CheckQsyRefusals),
            ("a silent rig is not reported and not written to", AddressOf CheckSilentRig),
            ("host wiring: tap feeds the gateway, a QSY click reaches the rig, in a session too once the client answered", AddressOf CheckHostWiring)
        }

        ' Result lines are collected first. The summary line is prepended once the counts are
        ' final.
        Dim sb As New StringBuilder()
        Dim passed As Integer = 0, failed As Integer = 0
        For Each test In tests
            Try
                ' WaitAsync caps each check at 60 seconds. A check that hangs ends with a
                ' TimeoutException, is counted as FAIL, and the run moves on to the next check.
                Await test.Item2.Invoke().WaitAsync(TimeSpan.FromSeconds(60))
                passed += 1
                sb.AppendLine("PASS: " & test.Item1)
            Catch ex As Exception
                failed += 1
                ' GetBaseException unwraps any wrapping exception, so the report shows the
                ' innermost message, which for a failed Require is its own text.
                sb.AppendLine("FAIL: " & test.Item1 & ": " & ex.GetBaseException().Message)
            End Try
        Next
        ' Inserted at index 0 after the loop. With 13 passes and 2 failures, the report begins
        ' "WavelogGateway tests: 13 passed, 2 failed." followed by one PASS or FAIL line per
        ' check.
        sb.Insert(0, $"WavelogGateway tests: {passed} passed, {failed} failed.{vbCrLf}")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Synchronous checks return Task.CompletedTask so they fit the Func(Of Task) shape of the test
    ''' table.
    ''' </summary>
    Private Function CheckModeNames() As Task
        ' Wavelog is given CWR as CW and every mode in upper case, so "usb" becomes "USB".
        Require(ClassRemoteConnectWavelogGateway.NormalizeModeForWavelog("CWR") = "CW", "CWR is not reported as CW")
        Require(ClassRemoteConnectWavelogGateway.NormalizeModeForWavelog("usb") = "USB", "mode is not upper-cased")
        ' ModesMatch treats CW and CWR as the same mode in either argument position and ignores
        ' case. An empty rig mode matches nothing, so an unread mode never counts as already set.
        Require(ClassHostRigFrequencyTap.ModesMatch("CWR", "CW"), "rig CWR must count as CW")
        Require(ClassHostRigFrequencyTap.ModesMatch("cw", "CWR"), "requested CWR must count as rig CW")
        Require(ClassHostRigFrequencyTap.ModesMatch("USB", "usb"), "mode match is case sensitive")
        Require(Not ClassHostRigFrequencyTap.ModesMatch("USB", "LSB"), "USB and LSB must differ")
        Require(Not ClassHostRigFrequencyTap.ModesMatch("", "CW"), "an unknown rig mode must not match")
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Two gateways on the same pair of ports. The second Start must fail and explain why, and the
    ''' first must keep running.
    ''' </summary>
    Private Function CheckPortInUse() As Task
        Dim gw1 As New ClassRemoteConnectWavelogGateway()
        Dim gw2 As New ClassRemoteConnectWavelogGateway()
        Dim ports = FreePorts()
        ' A Start that fails reports False and leaves its reason in LastStartError. Every check
        ' puts that reason into its failure message.
        Require(gw1.Start(ports.Item1, ports.Item2), "first gateway did not start: " & gw1.LastStartError)
        Try
            Require(Not gw2.Start(ports.Item1, ports.Item2), "a second gateway started on taken ports")
            ' The reason has to say the port is already in use and name WaveLogGate.
            Require(gw2.LastStartError.Contains("already in use"), $"reason is not plain: '{gw2.LastStartError}'")
            Require(gw2.LastStartError.Contains("WaveLogGate"), "reason does not name WaveLogGate")
            Require(Not gw2.IsRunning, "the failed gateway reports running")
            Require(gw1.IsRunning, "the first gateway stopped")
        Finally
            ' Both gateways are stopped, including the one whose Start failed.
            gw2.Stop()
            gw1.Stop()
        End Try
        Return Task.CompletedTask
    End Function

    Private Function CheckLocalRigctldPort() As Task
        ' Each case is (launcher command line, fallback port text, expected port). An explicit
        ' port wins, whether written as "-t 4533", "-t4534", "--port=4535" or "--port 4536".
        ' Without one, the fallback text is used, as in 4537. With no port at all, 4532 is used.
        ' For "-t 99999" with fallback "abc", neither value is usable, so the result is 4532. In
        ' "-s 4800", the 4800 belongs to -s and is not taken as a port, so the fallback 4538 is
        ' used.
        Dim cases = {
            ("-m 3073 -r COM5 -s 19200 -t 4533 -T 127.0.0.1 --vfo", "4532", 4533),
            ("-m 3073 -r COM5 -t4534", "", 4534),
            ("-m 1035 -r COM3 --port=4535 -T 127.0.0.1", "4532", 4535),
            ("-m 1035 -r COM3 --port 4536", "4532", 4536),
            ("-m 1035 -r COM3 -T 127.0.0.1", "4537", 4537),
            ("", "", 4532),
            ("-m 1035 -t 99999", "abc", 4532),
            ("-m 1035 -r COM14 -s 4800", "4538", 4538)
        }
        For Each c In cases
            Dim actual = FormRemoteConnect.ResolveLocalRigctldPort(c.Item1, c.Item2)
            Require(actual = c.Item3, $"'{c.Item1}' / '{c.Item2}' -> {actual}, expected {c.Item3}")
        Next
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' A failed assertion throws a plain Exception carrying the message. RunAsync catches it and
    ''' records it as FAIL.
    ''' </summary>
    Private Sub Require(condition As Boolean, message As String)
        If Not condition Then Throw New Exception(message)
    End Sub

    ''' <summary>
    ''' Returns two distinct free ports, one for the HTTP QSY endpoint and one for the WebSocket.
    ''' Each probe releases its port, so the OS may hand out the same number twice. The loop keeps
    ''' drawing until the second port differs from the first.
    ''' </summary>
    Private Function FreePorts() As (Item1 As Integer, Item2 As Integer)
        Dim first = FreePort()
        Dim second = FreePort()
        Do While second = first
            second = FreePort()
        Loop
        Return (first, second)
    End Function

    Private Function FreePort() As Integer
        ' Binding to port 0 lets the operating system pick a free port. The listener is stopped
        ' right away and only the number is kept.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p = DirectCast(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ''' <summary>
    ''' Kleiner rigctld-Ersatz zum Testen.
    ''' Set-Kommandos werden protokolliert.
    ''' </summary>
    Private NotInheritable Class FakeRigctld
        Implements IDisposable

        ''' <summary>
        ''' Listener for the tap's rigctld connection. It is bound to loopback on an OS-chosen port.
        ''' </summary>
        Private ReadOnly _listener As TcpListener
        ''' <summary>
        ''' Cancelled by Dispose. This ends the accept loop and every Serve loop.
        ''' </summary>
        Private ReadOnly _cts As New CancellationTokenSource()

        ''' <summary>
        ''' The bound port. Tests pass it to tap.Configure.
        ''' </summary>
        Public ReadOnly Port As Integer
        ''' <summary>
        ''' Every received command line, in arrival order, including probes and polls. Count and
        ''' Contains read it.
        ''' </summary>
        Public ReadOnly Commands As New ConcurrentQueue(Of String)
        ''' <summary>
        ''' Only the +F and +M set lines, kept apart so tests can assert exactly what was written.
        ''' Tests clear it between steps.
        ''' </summary>
        Public ReadOnly Sets As New ConcurrentQueueWithClear()
        ''' <summary>
        ''' Starting rig state. The checks wait for these values, 14025000 Hz and CW, before they
        ''' act.
        ''' </summary>
        Public FreqHz As Long = 14025000
        Public Mode As String = "CW"
        ''' <summary>Laeuft der rigctld im VFO-Modus?</summary>
        Public Vfo As Boolean = True
        ''' <summary>Antwortet die Funke gar nicht?</summary>
        Public Silent As Boolean = False
        ''' <summary>
        ''' When True, set lines are still recorded in Sets but are answered with RPRT -1, and the
        ''' stored frequency and mode stay unchanged.
        ''' </summary>
        Public RejectSets As Boolean = False

        ''' <summary>
        ''' The listener is started before the constructor returns, so Port is valid at once.
        ''' AcceptLoop is not awaited and keeps serving until Dispose.
        ''' </summary>
        Public Sub New()
            _listener = New TcpListener(IPAddress.Loopback, 0)
            _listener.Start()
            Port = DirectCast(_listener.LocalEndpoint, IPEndPoint).Port
            AcceptLoop()
        End Sub

        ''' <summary>Wie oft ist ein Kommando mit diesem Praefix gekommen?</summary>
        Public Function Count(prefix As String) As Integer
            ' Ordinal comparison is case sensitive, so Count("+f") counts frequency reads with or
            ' without a VFO argument but never the +F set commands.
            Return Enumerable.Count(Commands, Function(c) c.StartsWith(prefix, StringComparison.Ordinal))
        End Function

        ''' <summary>
        ''' Builds the reply for one command line in rigctld's extended response format: a header
        ''' line naming the command, value lines, then an RPRT status line. Lower-case +f and +m are
        ''' reads and upper-case +F and +M are sets. Anything else is answered with RPRT -1.
        ''' </summary>
        Private Function Answer(line As String) As String
            Commands.Enqueue(line)
            ' The VFO probe answers 1 or 0 depending on Vfo. This tells the tap whether its
            ' commands must carry a VFO argument.
            If line = "\chk_vfo" Then Return If(Vfo, "1", "0") & vbLf
            If line.StartsWith("+f", StringComparison.Ordinal) Then
                ' A silent rig still sends the header, but with no value and a failing status, so
                ' the tap sees a reply that carries no frequency.
                If Silent Then Return "get_freq:" & vbLf & "RPRT -5" & vbLf
                ' In VFO mode the header echoes the VFO name " Main". In non-VFO mode the header
                ' stays bare.
                Return "get_freq:" & If(Vfo, " Main", "") & vbLf &
                       "Frequency: " & FreqHz & vbLf & "RPRT 0" & vbLf
            End If
            If line.StartsWith("+m", StringComparison.Ordinal) Then
                If Silent Then Return "get_mode:" & vbLf & "RPRT -5" & vbLf
                Return "get_mode:" & If(Vfo, " Main", "") & vbLf &
                       "Mode: " & Mode & vbLf & "Passband: 500" & vbLf & "RPRT 0" & vbLf
            End If
            If line.StartsWith("+F", StringComparison.Ordinal) OrElse
               line.StartsWith("+M", StringComparison.Ordinal) Then
                ' Recorded before RejectSets is checked, so refused writes also show up in Sets.
                Sets.Enqueue(line)
                If RejectSets Then Return "set:" & vbLf & "RPRT -1" & vbLf
                Dim parts = line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
                ' The value's position depends on the VFO shape. "+F Main 14030000" splits into
                ' three parts with the frequency at index 2. "+F 14030000" has it at index 1. For
                ' "+M Main USB 0", Mode becomes "USB" and the trailing passband is ignored.
                Dim index = If(Vfo, 2, 1)
                If line.StartsWith("+F", StringComparison.Ordinal) AndAlso parts.Length > index Then
                    ' A frequency that is not a number throws here. The catch in Serve then ends
                    ' that connection.
                    FreqHz = Long.Parse(parts(index))
                ElseIf line.StartsWith("+M", StringComparison.Ordinal) AndAlso parts.Length > index Then
                    Mode = parts(index)
                End If
                Return "set:" & vbLf & "RPRT 0" & vbLf
            End If
            Return "RPRT -1" & vbLf
        End Function

        ''' <summary>
        ''' Cancelling first lets the read loops exit. Stopping the listener makes a pending accept
        ''' fail, which ends AcceptLoop. Errors from Stop are ignored.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _cts.Cancel()
            Try : _listener.Stop() : Catch : End Try
        End Sub

        ''' <summary>
        ''' Accepts connections until cancelled. Any accept failure, including the one caused by
        ''' Dispose, ends the loop.
        ''' </summary>
        Private Async Function AcceptLoop() As Task
            Do While Not _cts.IsCancellationRequested
                Dim client As TcpClient
                Try
                    client = Await _listener.AcceptTcpClientAsync(_cts.Token)
                Catch
                    Exit Do
                End Try
                ' Serve is not awaited, so several connections are served at once and a
                ' reconnecting tap is never blocked by an older connection.
                Serve(client)
            Loop
        End Function

        ''' <summary>
        ''' Splits the incoming byte stream into LF-terminated lines and answers each one in order.
        ''' Trim removes a trailing CR and spaces. Text after the last LF waits in pending. For
        ''' example, if one read delivers "+f\n+m", only "+f" is answered and "+m" waits until its
        ''' newline arrives.
        ''' </summary>
        Private Async Function Serve(client As TcpClient) As Task
            Using client
                Dim stream = client.GetStream()
                Dim buf(1023) As Byte
                Dim pending As New StringBuilder()
                Try
                    Do While Not _cts.IsCancellationRequested
                        Dim n = Await stream.ReadAsync(buf, 0, buf.Length, _cts.Token)
                        ' A read of zero bytes means the tap closed the connection.
                        If n <= 0 Then Exit Do
                        pending.Append(Encoding.ASCII.GetString(buf, 0, n))
                        Dim text = pending.ToString()
                        Dim nl = text.IndexOf(vbLf, StringComparison.Ordinal)
                        Do While nl >= 0
                            Dim line = text.Substring(0, nl).Trim()
                            text = text.Substring(nl + 1)
                            Dim reply = Encoding.ASCII.GetBytes(Answer(line))
                            Await stream.WriteAsync(reply, 0, reply.Length, _cts.Token)
                            nl = text.IndexOf(vbLf, StringComparison.Ordinal)
                        Loop
                        ' Only the unfinished tail of the line is kept for the next read.
                        pending.Clear().Append(text)
                    Loop
                Catch
                End Try
            End Using
        End Function

    End Class

    ''' <summary>
    ''' A string queue that can be cleared between test steps. It is enumerable, so String.Join and
    ''' LINQ Any work on it directly.
    ''' </summary>
    Private NotInheritable Class ConcurrentQueueWithClear
        Implements IEnumerable(Of String)

        Private ReadOnly _items As New ConcurrentQueue(Of String)

        Public Function GetEnumerator() As IEnumerator(Of String) _
            Implements IEnumerable(Of String).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator _
            Implements System.Collections.IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Public Sub Enqueue(item As String)
            _items.Enqueue(item)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>
        ''' Exact, case-sensitive string equality on a whole line, so "+F 14030000" does not match
        ''' "+F Main 14030000".
        ''' </summary>
        Public Function Contains(item As String) As Boolean
            Return _items.Contains(item)
        End Function

        Public Sub Clear()
            _items.Clear()
        End Sub

        Public Function ToArray() As String()
            Return _items.ToArray()
        End Function

    End Class

    Private Async Function CheckTapNonVfo() As Task
        ' The fake answers without a VFO argument. The tap is expected to detect this and send
        ' bare commands.
        Using rigctld As New FakeRigctld() With {.Vfo = False}
            Dim tap As New ClassHostRigFrequencyTap()
            tap.Configure("127.0.0.1", rigctld.Port)
            tap.TrackMode = True
            tap.Start()
            Try
                ' Waiting for the mode as well as for IsRigAnswering makes sure at least one full
                ' round of frequency and mode reads has completed.
                Await Until(Function() tap.IsRigAnswering AndAlso tap.GetCurrentMode() = "CW", 8000)

                Require(rigctld.Commands.Contains("+f") AndAlso rigctld.Commands.Contains("+m"),
                        "no bare +f / +m: " & String.Join(" | ", rigctld.Commands))
                ' No command may contain "Main", neither polls nor probes nor sets.
                Require(Not rigctld.Commands.Any(Function(c) c.Contains("Main")),
                        "VFO argument sent to a non-VFO rigctld")

                'ein QSY auf die Funke geht ebenso ohne VFO-Argument
                Dim oldState = Await tap.RequestQsyAsync(14030000, "USB", CancellationToken.None)
                ' RequestQsyAsync returns an empty string when it accepts a request and a reason
                ' text when it refuses. Both frequency and mode differ from the rig here, so both
                ' are written.
                Require(oldState = "", "QSY refused")
                Require(rigctld.Sets.Contains("+F 14030000") AndAlso rigctld.Sets.Contains("+M USB 0"),
                        "non-VFO sets: " & String.Join(" | ", rigctld.Sets))
            Finally
                tap.Stop()
            End Try
        End Using
    End Function

    Private Async Function CheckTapFollowsEndpoint() As Task
        ' The old rig is in VFO mode on 14025000 Hz CW. The new one is non-VFO on 7030000 Hz LSB,
        ' so every kind of value changes after the switch.
        Using oldRig As New FakeRigctld()
            Using newRig As New FakeRigctld() With {.Vfo = False, .FreqHz = 7030000, .Mode = "LSB"}
                Dim tap As New ClassHostRigFrequencyTap()
                ' Configure reports True only when host or port differ from the current endpoint.
                Require(tap.Configure("127.0.0.1", oldRig.Port), "first Configure reported no change")
                tap.TrackMode = True
                tap.Start()
                Try
                    Await Until(Function() tap.IsRigAnswering AndAlso tap.GetCurrentFrequencyHz() = 14025000, 8000)

                    'dieselben Daten aendern nichts
                    Require(Not tap.Configure("127.0.0.1", oldRig.Port), "an unchanged endpoint reported a change")
                    ' The longer 12 second wait below leaves time for reconnecting and probing the
                    ' VFO shape again before the values arrive.
                    Require(tap.Configure("127.0.0.1", newRig.Port), "a new endpoint reported no change")
                    'die neue Funke antwortet ohne VFO, diese Form ist unbekannt
                    'und muss erst ermittelt werden
                    Await Until(Function() tap.GetCurrentFrequencyHz() = 7030000 AndAlso
                                           tap.GetCurrentMode() = "LSB", 12000)
                    ' The VFO shape learned from the old rig must not be reused for the new one.
                    Require(newRig.Commands.Contains("\chk_vfo"), "the new rigctld was not probed for its VFO shape")
                    Require(Not newRig.Commands.Any(Function(c) c.Contains("Main")),
                            "VFO argument sent to the new non-VFO rigctld: " & String.Join(" | ", newRig.Commands))

                    'die alte Funke wird nicht mehr gepollt
                    Dim oldPolls = oldRig.Count("+f")
                    ' The old rig's frequency-poll count must not move over this 2.5 second span.
                    Await Task.Delay(2500)
                    Require(oldRig.Count("+f") = oldPolls, "the old rigctld is still polled")
                Finally
                    tap.Stop()
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The tap compares each request with its last reading and writes only the parts that differ.
    ''' Each step traces one combination.
    ''' </summary>
    Private Async Function CheckQsyWritesOnlyDifferences() As Task
        Using rigctld As New FakeRigctld()
            Dim tap As New ClassHostRigFrequencyTap()
            tap.Configure("127.0.0.1", rigctld.Port)
            tap.TrackMode = True
            tap.Start()
            Try
                Await Until(Function() tap.IsRigAnswering AndAlso tap.GetCurrentMode() = "CW", 8000)

                'Frequenz und Modus stehen schon auf dem Wunsch - es wird nichts geschrieben.
                Dim oldState = Await tap.RequestQsyAsync(14025000, "CW", CancellationToken.None)
                ' The rig already stands at 14025000 Hz CW, so the request is accepted without
                ' writing anything.
                Require(oldState = "", "no-op QSY refused")

                'CW und CWR sind am Rig derselbe Modus.
                rigctld.Mode = "CWR"
                ' The tap must have read CWR before the request, otherwise the step would compare
                ' against the old CW reading and test nothing.
                Await Until(Function() tap.GetCurrentMode() = "CWR", 8000)
                oldState = Await tap.RequestQsyAsync(14025000, "CW", CancellationToken.None)
                Require(oldState = "", "CW on a CWR rig refused")
                ' Sets has not been cleared yet, so a count of zero covers both no-op requests.
                Require(rigctld.Sets.Count = 0,
                        "written although the rig was already there: " & String.Join(" | ", rigctld.Sets))

                'nur die Frequenz schreibt ein Frequenz-Kommando, ohne Modus.
                oldState = Await tap.RequestQsyAsync(14030000, "CW", CancellationToken.None)
                Require(oldState = "", "frequency QSY refused")
                Require(String.Join("|", rigctld.Sets) = "+F Main 14030000",
                        "frequency QSY wrote: " & String.Join(" | ", rigctld.Sets))
                ' Waits for the poll to read the new frequency, so the next step compares against
                ' 14030000 Hz.
                Await Until(Function() tap.GetCurrentFrequencyHz() = 14030000, 8000)

                'nur der Modus schreibt ein Modus-Kommando, ohne Frequenz.
                rigctld.Sets.Clear()
                oldState = Await tap.RequestQsyAsync(14030000, "USB", CancellationToken.None)
                Require(oldState = "", "mode QSY refused")
                Require(String.Join("|", rigctld.Sets) = "+M Main USB 0",
                        "mode QSY wrote: " & String.Join(" | ", rigctld.Sets))

                'beides verschieden - beides wird geschrieben.
                rigctld.Sets.Clear()
                ' The tap must have read USB. Then a request for 7030000 Hz CW differs in both
                ' parts.
                Await Until(Function() tap.GetCurrentMode() = "USB", 8000)
                oldState = Await tap.RequestQsyAsync(7030000, "CW", CancellationToken.None)
                Require(oldState = "", "full QSY refused")
                ' The frequency is written before the mode, and each is written once.
                Require(String.Join("|", rigctld.Sets) = "+F Main 7030000|+M Main CW 0",
                        "full QSY wrote: " & String.Join(" | ", rigctld.Sets))
            Finally
                tap.Stop()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Covers refusals in order: a malformed mode, an out-of-range frequency, a set command the rig
    ''' refuses, and a QSY during a peer session before the client has answered.
    ''' </summary>
    Private Async Function CheckQsyRefusals() As Task
        Using rigctld As New FakeRigctld()
            Dim tap As New ClassHostRigFrequencyTap()
            tap.Configure("127.0.0.1", rigctld.Port)
            tap.TrackMode = True
            tap.Start()
            Try
                Await Until(Function() tap.IsRigAnswering AndAlso tap.GetCurrentMode() = "CW", 8000)

                'Modus nicht in dem, was Hamlib sicher kann.
                Dim badMode = Await tap.RequestQsyAsync(14030000, "CW" & vbLf & "+T 1", CancellationToken.None)
                ' The embedded LF could otherwise carry an extra "+T 1" line to rigctld. The mode
                ' is refused with "not accepted".
                Require(badMode.Contains("not accepted"), $"injected mode accepted: '{badMode}'")

                'Frequenz ausserhalb des erlaubten Bereichs.
                Dim badFreq = Await tap.RequestQsyAsync(5, "CW", CancellationToken.None)
                ' 5 Hz is refused as out of range. The next assertion checks that neither bad
                ' request reached the fake in any form.
                Require(badFreq.Contains("out of range"), $"5 Hz accepted: '{badFreq}'")
                Require(rigctld.Sets.Count = 0 AndAlso
                        Not rigctld.Commands.Any(Function(c) c.Contains("+T")),
                        "a malformed request reached the rig")

                'der Rig weist das Set-Kommando ab.
                rigctld.RejectSets = True
                ' 14030000 differs from the rig's 14025000, so a write is attempted. The fake
                ' answers RPRT -1, and that status must appear in the returned reason. The rig's
                ' frequency stays 14025000.
                Dim rejected = Await tap.RequestQsyAsync(14030000, "CW", CancellationToken.None)
                Require(rejected.Contains("RPRT -1"), $"rig refusal not reported: '{rejected}'")
                rigctld.RejectSets = False
                ' The refused write was still logged, so Sets is cleared before the session part.
                rigctld.Sets.Clear()

                'Host waehrend einer Session stoert den Client nicht: solange er
                'nicht geantwortet hat, weicht seine Funke ab, der Poll waere stale.
                tap.SetPeerConnected(True)
                ' Once a peer is connected, the tap's own reading no longer counts as the rig
                ' answering.
                Require(Not tap.IsRigAnswering, "still answering with a client connected")
                Dim stale = Await tap.RequestQsyAsync(14030000, "CW", CancellationToken.None)
                Require(stale.Contains("not answering"), $"QSY before the client's first reply: '{stale}'")
                Dim oldPolls = rigctld.Count("+f")
                Await Task.Delay(1600)
                ' Over 1.6 seconds at most one more frequency poll may arrive, such as one already
                ' in flight when the peer connected.
                Require(rigctld.Count("+f") <= oldPolls + 1, "polling continued with a client connected")
                Require(rigctld.Sets.Count = 0, "written before the client's first reply")
                ' The replies the client sent back are fed in as outbound bytes. From these the
                ' tap takes 14025000 Hz CW as the rig state.
                tap.ObserveOutboundBytes(Encoding.ASCII.GetBytes(
                    "get_freq: Main" & vbLf & "Frequency: 14025000" & vbLf & "RPRT 0" & vbLf &
                    "get_mode: Main" & vbLf & "Mode: CW" & vbLf & "Passband: 500" & vbLf & "RPRT 0" & vbLf))
                Require(tap.IsRigAnswering, "the client's main reply does not count as the rig answering")
                Dim live = Await tap.RequestQsyAsync(14030000, "CW", CancellationToken.None)
                Require(live = "", $"QSY during a session: '{live}'")
                ' Compared with the observed 14025000 Hz CW, only the frequency differs, so only
                ' +F is written.
                Require(String.Join("|", rigctld.Sets) = "+F Main 14030000",
                        "during a session the rig was sent: " & String.Join(" | ", rigctld.Sets))
                rigctld.Sets.Clear()
                ' After the session ends, the tap's own polling must bring IsRigAnswering back.
                tap.SetPeerConnected(False)
                Await Until(Function() tap.IsRigAnswering, 8000)
            Finally
                tap.Stop()
            End Try
        End Using
    End Function

    Private Async Function CheckSilentRig() As Task
        Using rigctld As New FakeRigctld() With {.Silent = True}
            Dim tap As New ClassHostRigFrequencyTap()
            tap.Configure("127.0.0.1", rigctld.Port)
            tap.TrackMode = True
            tap.Start()
            Try
                ' Waits until at least one poll has reached the fake. The 300 ms that follow give
                ' its failing reply time to be processed before the assertion.
                Await Until(Function() rigctld.Count("+f") >= 1, 8000)
                Await Task.Delay(300)
                Require(Not tap.IsRigAnswering, "silent rig reported as answering")

                Dim oldState = Await tap.RequestQsyAsync(14030000, "CW", CancellationToken.None)
                ' A silent rig is refused with a "not answering" reason and is not written to.
                Require(oldState.Contains("not answering"), $"no silent-rig reason: '{oldState}'")
                Require(rigctld.Sets.Count = 0, "written to a silent rig")

                'das Rig antwortet wieder, und die Bedingung ist wieder erfuellt.
                rigctld.Silent = False
                ' Once the fake answers again, the tap must recover without a restart and read the
                ' unchanged 14025000 Hz.
                Await Until(Function() tap.IsRigAnswering, 9000)
                Require(tap.GetCurrentFrequencyHz() = 14025000,
                        "frequency after the rig woke: " & tap.GetCurrentFrequencyHz())
            Finally
                tap.Stop()
            End Try
        End Using
    End Function

    Private Async Function CheckHostWiring() As Task
        Using rigctld As New FakeRigctld()
            Dim tap As New ClassHostRigFrequencyTap()
            tap.Configure("127.0.0.1", rigctld.Port)
            tap.TrackMode = True
            tap.Start()
            Dim gw As New ClassRemoteConnectWavelogGateway()
            Dim ports = FreePorts()
            ' The provider follows the host wiring. An empty WavelogRigState stands for "rig not
            ' answering", which the gateway does not send. forBroadcast is ignored here.
            gw.SetStateProvider(Function(forBroadcast)
                                    Dim state As New WavelogRigState()
                                    If Not tap.IsRigAnswering Then Return state
                                    state.FreqHz = tap.GetCurrentFrequencyHz()
                                    state.Mode = ClassRemoteConnectWavelogGateway.NormalizeModeForWavelog(tap.GetCurrentMode())
                                    Return state
                                End Function)
            ' HTTP QSY requests are passed through to the tap. The tap's reason text decides the
            ' HTTP status.
            gw.SetQsyHandler(Function(freqHz, mode) tap.RequestQsyAsync(freqHz, mode, CancellationToken.None))
            Try
                'der Tap hat den Startzustand vom Rig gelesen
                Await Until(Function() tap.IsRigAnswering AndAlso tap.GetCurrentMode() = "CW", 8000)
                ' The gateway starts only after the tap has a reading, so the first snapshot
                ' already carries 14025000 Hz CW.
                Require(gw.Start(ports.Item1, ports.Item2), "gateway did not start: " & gw.LastStartError)

                Using ws = Await ConnectWs(ports.Item2)
                    'die erste Textzeile ist das Welcome, dann kommt
                    'beim Verbinden der aktuelle Zustand auf einmal
                    Await ReceiveText(ws, 5000)
                    ' The welcome line is discarded. The snapshot must carry the tap's reading in
                    ' Wavelog's JSON field names.
                    Dim snapshotJson = Await ReceiveText(ws, 5000)
                    Require(snapshotJson IsNot Nothing AndAlso
                            snapshotJson.Contains("""frequency"":14025000") AndAlso
                            snapshotJson.Contains("""mode"":""CW"""),
                            $"snapshot: {snapshotJson}")

                    'der Pfad des Klickens: Gateway -> Host -> Tap -> Rig
                    Using http As New HttpClient()
                        http.Timeout = TimeSpan.FromSeconds(8)
                        Dim base = $"http://127.0.0.1:{ports.Item1}"
                        ' The URL is /frequency-in-Hz/mode. The frequency differs from the rig and
                        ' the mode matches, so only +F must reach the fake.
                        Dim response = Await http.GetAsync($"{base}/14030000/CW")
                        Require(response.StatusCode = HttpStatusCode.OK, $"QSY status {CInt(response.StatusCode)}")
                        Require(String.Join("|", rigctld.Sets) = "+F Main 14030000",
                                "the rig was sent: " & String.Join(" | ", rigctld.Sets))

                        'die Funke hat es gemacht, also geht es als Broadcast raus
                        Dim broadcast = Await ReceiveText(ws, 8000)
                        ' After the fake applies the set, the tap's next poll changes the
                        ' provider's answer, and the gateway pushes it out on the already open
                        ' socket.
                        Require(broadcast IsNot Nothing AndAlso broadcast.Contains("""frequency"":14030000"),
                                "broadcast after the QSY: " & broadcast)

                        'Host waehrend einer Session stoert den Client nicht:
                        'solange er nicht geantwortet hat, weicht seine Funke
                        'ab, der Poll waere stale und das QSY wird abgewiesen
                        tap.SetPeerConnected(True)
                        ' Sets is cleared here, so only writes made during the session are
                        ' counted.
                        rigctld.Sets.Clear()
                        Dim stale = Await http.GetAsync($"{base}/7030000/CW")
                        ' The tap's refusal comes back as 409 Conflict with its reason in the
                        ' body.
                        Require(stale.StatusCode = HttpStatusCode.Conflict,
                                $"QSY before the client's first reply status {CInt(stale.StatusCode)}")
                        Require((Await stale.Content.ReadAsStringAsync()).Contains("not answering"),
                                "QSY refusal does not say the rig is not answering")
                        Require(rigctld.Sets.Count = 0, "the rig was written before the client's first reply")

                        'das Rig aendert sich in einer Session: der eigene
                        'Poll des Hosts geht nicht als Broadcast raus.
                        rigctld.FreqHz = 21030000
                        ' While no client reply has been seen, the provider returns an empty
                        ' state, so the rig's move to 21030000 Hz must produce no broadcast within
                        ' 2.6 seconds.
                        Dim hostPoll = Await ReceiveText(ws, 2600)
                        Require(hostPoll Is Nothing, "broadcast from the host's own poll during a client session")

                        'nach der ersten Antwort des Clients werden QSY akzeptiert
                        tap.ObserveOutboundBytes(Encoding.ASCII.GetBytes(
                            "get_freq: Main" & vbLf & "Frequency: 7012000" & vbLf & "RPRT 0" & vbLf &
                            "get_mode: Main" & vbLf & "Mode: CW" & vbLf & "Passband: 500" & vbLf & "RPRT 0" & vbLf))
                        ' A new connection gets a snapshot on connect. It must show the client's
                        ' observed 7012000 Hz, not the rig's own 21030000 Hz.
                        Using ws2 = Await ConnectWs(ports.Item2)
                            Await ReceiveText(ws2, 5000)
                            Dim clientPage = Await ReceiveText(ws2, 5000)
                            Require(clientPage IsNot Nothing AndAlso clientPage.Contains("""frequency"":7012000"),
                                    "page during a session: " & clientPage)
                        End Using
                        ' With an observed reading, the QSY is accepted. Only the frequency
                        ' differs from the observed CW state, so only +F is sent.
                        Dim duringSession = Await http.GetAsync($"{base}/7030000/CW")
                        Require(duringSession.StatusCode = HttpStatusCode.OK,
                                $"QSY during a session status {CInt(duringSession.StatusCode)}")
                        Require(String.Join("|", rigctld.Sets) = "+F Main 7030000",
                                "during a session the rig was sent: " & String.Join(" | ", rigctld.Sets))
                    End Using
                End Using
            Finally
                gw.Stop()
                tap.Stop()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Checks the condition before each 25 ms pause, so a condition that already holds returns at
    ''' once. A plain Exception naming the timeout is thrown once the deadline passes.
    ''' </summary>
    Private Async Function Until(condition As Func(Of Boolean), timeoutMs As Integer) As Task
        Dim deadline = Date.UtcNow.AddMilliseconds(timeoutMs)
        Do While Not condition()
            If Date.UtcNow > deadline Then
                Throw New Exception($"condition not met within {timeoutMs} ms")
            End If
            Await Task.Delay(25)
        Loop
    End Function

    Private Async Function CheckGatewayBroadcast() As Task
        ' The provider below captures this variable. Assigning a new state to it changes what the
        ' gateway reads on its next call.
        Dim current As New WavelogRigState With {.FreqHz = 14025000, .Mode = "CW"}
        Dim gw As New ClassRemoteConnectWavelogGateway()
        Dim ports = FreePorts()
        gw.SetStateProvider(Function(forBroadcast) current)
        Require(gw.Start(ports.Item1, ports.Item2), "gateway did not start: " & gw.LastStartError)
        Try
            Using ws = Await ConnectWs(ports.Item2)
                'Textzeile 1 ist das Welcome, Textzeile 2 der Snapshot
                Dim welcome = Await ReceiveText(ws, 5000)
                Require(welcome IsNot Nothing AndAlso welcome.Contains("""type"":""welcome"""),
                        "no welcome: " & welcome)
                Dim snapshot = Await ReceiveText(ws, 5000)
                Require(snapshot IsNot Nothing, "no radio_status snapshot on connect")
                Using json = JsonDocument.Parse(snapshot)
                    Dim root = json.RootElement
                    Dim valueElement As JsonElement
                    valueElement = root.GetProperty("type")
                    Require(valueElement.GetString() = "radio_status",
                            "snapshot type: " & snapshot)
                    valueElement = root.GetProperty("frequency")
                    Require(valueElement.GetInt64() = 14025000, "snapshot frequency: " & snapshot)
                    valueElement = root.GetProperty("mode")
                    Require(valueElement.GetString() = "CW", "snapshot mode: " & snapshot)
                    Dim rxElement As JsonElement
                    ' frequency_rx is left out when the state has no RX frequency.
                    Require(Not root.TryGetProperty("frequency_rx", rxElement),
                            "RX frequency without split: " & snapshot)
                End Using

                ' With RxFreqHz set, the next timer broadcast must include frequency_rx alongside
                ' the new frequency and mode.
                current = New WavelogRigState With {
                    .FreqHz = 14030000, .Mode = "USB", .RxFreqHz = 14030500}
                Dim broadcast = Await ReceiveText(ws, 6000)
                Require(broadcast IsNot Nothing, "no broadcast after the rig moved")
                Using json = JsonDocument.Parse(broadcast)
                    Dim root = json.RootElement
                    Dim valueElement As JsonElement
                    valueElement = root.GetProperty("frequency")
                    Require(valueElement.GetInt64() = 14030000, "moved frequency: " & broadcast)
                    valueElement = root.GetProperty("mode")
                    Require(valueElement.GetString() = "USB", "moved mode: " & broadcast)
                    valueElement = root.GetProperty("frequency_rx")
                    Require(valueElement.GetInt64() = 14030500, "split RX frequency: " & broadcast)
                End Using
            End Using
        Finally
            gw.Stop()
        End Try
    End Function

    ''' <summary>
    ''' A state with no frequency, and a provider that throws, must both leave clients with nothing
    ''' but the welcome line. The gateway must keep running in both cases.
    ''' </summary>
    Private Async Function CheckGatewaySilence() As Task
        Dim gw As New ClassRemoteConnectWavelogGateway()
        Dim ports = FreePorts()
        gw.SetStateProvider(Function(forBroadcast) New WavelogRigState())
        Require(gw.Start(ports.Item1, ports.Item2), "gateway did not start: " & gw.LastStartError)
        Try
            'unbrauchbarer Zustand: kein Snapshot
            Using ws = Await ConnectWs(ports.Item2)
                Dim welcome = Await ReceiveText(ws, 5000)
                Require(welcome.Contains("welcome"), "no welcome")
                ' Nothing within 2.6 seconds counts as silence. The check does not read again
                ' after the timeout.
                Dim jsonLine = Await ReceiveText(ws, 2600)
                Require(jsonLine Is Nothing, "radio_status sent for an unusable state")
            End Using
            'Provider wirft: kein Text, das Relay laeuft weiter
            gw.SetStateProvider(Function(forBroadcast) As WavelogRigState
                                    ' The provider is replaced while the gateway is running. The
                                    ' next connection must already use the new provider.
                                    Throw New InvalidOperationException("provider failed")
                                End Function)
            Using ws = Await ConnectWs(ports.Item2)
                Dim welcome = Await ReceiveText(ws, 5000)
                Require(welcome.Contains("welcome"), "no welcome after a failing provider")
                Dim jsonLine = Await ReceiveText(ws, 2600)
                Require(jsonLine Is Nothing, "radio_status sent by a failing provider")
            End Using
        Finally
            gw.Stop()
        End Try
    End Function

    ''' <summary>
    ''' The connect attempt is bounded at 5 seconds. The caller owns the socket and disposes it.
    ''' </summary>
    Private Async Function ConnectWs(port As Integer) As Task(Of ClientWebSocket)
        Dim ws As New ClientWebSocket()
        Using cts As New CancellationTokenSource(TimeSpan.FromSeconds(5))
            Await ws.ConnectAsync(New Uri($"ws://127.0.0.1:{port}/"), cts.Token)
        End Using
        Return ws
    End Function

    ''' <summary>
    ''' A single receive into a 4 KB buffer, decoded as UTF-8. Only the first 4096 bytes of a longer
    ''' message would be returned. A timeout or a socket error returns Nothing, which callers use to
    ''' assert silence. In ClientWebSocket a cancelled receive aborts the socket, so no check reads
    ''' the same socket again after a timed-out read.
    ''' </summary>
    Private Async Function ReceiveText(ws As ClientWebSocket, timeoutMs As Integer) As Task(Of String)
        Dim buf(4095) As Byte
        Using cts As New CancellationTokenSource(timeoutMs)
            Try
                Dim result = Await ws.ReceiveAsync(New ArraySegment(Of Byte)(buf), cts.Token)
                Return Encoding.UTF8.GetString(buf, 0, result.Count)
            Catch ex As OperationCanceledException
                Return Nothing
            Catch ex As WebSocketException
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>Beim Verbinden wird ein Snapshot, vom Timer ein Live-Zustand angefragt.</summary>
    Private Async Function CheckSnapshotFlag() As Task
        ' The provider is called from the gateway's own threads. Interlocked updates and Volatile
        ' reads keep the two counters consistent.
        Dim snapshotRequests As Integer
        Dim liveRequests As Integer
        Dim gw As New ClassRemoteConnectWavelogGateway()
        Dim ports = FreePorts()
        gw.SetStateProvider(Function(forBroadcast)
                                ' forBroadcast is False for the snapshot taken on connect and True
                                ' for timer calls.
                                If forBroadcast Then
                                    Interlocked.Increment(liveRequests)
                                Else
                                    Interlocked.Increment(snapshotRequests)
                                End If
                                Return New WavelogRigState With {.FreqHz = 7030000, .Mode = "CW"}
                            End Function)
        Require(gw.Start(ports.Item1, ports.Item2), "gateway did not start: " & gw.LastStartError)
        Try
            Using ws = Await ConnectWs(ports.Item2)
                Await ReceiveText(ws, 5000)
                Await ReceiveText(ws, 5000)
                ' The two reads take the welcome and the snapshot. Then the check waits for at
                ' least one timer call to the provider.
                Await Until(Function() Volatile.Read(liveRequests) > 0, 5000)
            End Using
            Require(Volatile.Read(snapshotRequests) >= 1, "no snapshot request on connect")
            Require(Volatile.Read(liveRequests) >= 1, "no live request from the timer")
        Finally
            gw.Stop()
        End Try
    End Function

    ''' <summary>QSY-Endpunkt: Verhalten und Antwort entsprechen dem Anstoss.</summary>
    Private Async Function CheckQsyEndpoint() As Task
        ' The QSY endpoint without a handler, then with a refusing handler, then with an accepting
        ' handler.
        Dim gw As New ClassRemoteConnectWavelogGateway()
        Dim ports = FreePorts()
        Dim requestedFreqHz As Long
        Dim requestedMode As String = ""
        ' The handler writes into the test's locals, so the assertions can see what was requested.
        AddHandler gw.QsyRequested, Sub(freqHz As Long, mode As String)
                                        requestedFreqHz = freqHz
                                        requestedMode = mode
                                    End Sub
        Require(gw.Start(ports.Item1, ports.Item2), "gateway did not start: " & gw.LastStartError)
        Try
            Using http As New HttpClient()
                http.Timeout = TimeSpan.FromSeconds(8)
                Dim base = $"http://127.0.0.1:{ports.Item1}"

                'ohne Handler: das Ereignis QsyRequested meldet den Wunsch
                Dim response = Await http.GetAsync($"{base}/14025000/CW")
                Require(response.StatusCode = HttpStatusCode.OK, $"QSY status {CInt(response.StatusCode)}")
                Require(requestedFreqHz = 14025000 AndAlso requestedMode = "CW",
                        $"QsyRequested got {requestedFreqHz} {requestedMode}")

                'unbekannter Modus und unbrauchbare Frequenz werden abgewiesen
                response = Await http.GetAsync($"{base}/14025000/BOGUS")
                ' An unknown mode and a non-numeric frequency are both answered with 400 Bad
                ' Request.
                Require(response.StatusCode = HttpStatusCode.BadRequest, $"unknown mode status {CInt(response.StatusCode)}")
                response = Await http.GetAsync($"{base}/abc/CW")
                Require(response.StatusCode = HttpStatusCode.BadRequest, $"bad frequency status {CInt(response.StatusCode)}")

                'falsche Methode
                response = Await http.PostAsync($"{base}/14025000/CW", New StringContent(""))
                ' Only GET is accepted. POST gets 405 Method Not Allowed.
                Require(response.StatusCode = HttpStatusCode.MethodNotAllowed, $"POST status {CInt(response.StatusCode)}")

                'mit Handler: der Handler entscheidet und sein Grund wird durchgereicht
                requestedFreqHz = 0
                gw.SetQsyHandler(Function(freqHz, mode) Task.FromResult("a client session is active"))
                response = Await http.GetAsync($"{base}/14025000/CW")
                ' A non-empty handler result becomes 409 Conflict with the result as the body.
                ' Once a handler is set, the event is no longer raised.
                Require(response.StatusCode = HttpStatusCode.Conflict, $"refused status {CInt(response.StatusCode)}")
                Dim body = Await response.Content.ReadAsStringAsync()
                Require(body.Contains("a client session is active"), "refusal reason missing from the reply")
                Require(requestedFreqHz = 0, "QsyRequested raised although a handler is set")

                'erfolgreiches QSY
                gw.SetQsyHandler(Function(freqHz, mode) Task.FromResult(""))
                response = Await http.GetAsync($"{base}/14030000/USB")
                Require(response.StatusCode = HttpStatusCode.OK, $"applied status {CInt(response.StatusCode)}")
            End Using
        Finally
            gw.Stop()
        End Try
    End Function

    Private Async Function CheckTapReadsFrequencyAndMode() As Task
        Using rigctld As New FakeRigctld()
            Dim stateChanges As Integer
            Dim tap As New ClassHostRigFrequencyTap()
            ' Counted with Interlocked because the event is raised from the tap's polling thread.
            AddHandler tap.RigStateChanged, Sub() Interlocked.Increment(stateChanges)
            tap.Configure("127.0.0.1", rigctld.Port)
            tap.TrackMode = True
            ' Before Start, and again after Stop, IsRigAnswering must be False.
            Require(Not tap.IsRigAnswering, "answering before the first poll")
            tap.Start()
            Try
                Await Until(Function() tap.IsRigAnswering AndAlso tap.GetCurrentMode() = "CW", 8000)
                Require(tap.GetCurrentFrequencyHz() = 14025000, $"frequency {tap.GetCurrentFrequencyHz()}")
                Require(Volatile.Read(stateChanges) >= 1, "RigStateChanged was not raised")

                'ein Rigwechsel per Frequenzsprung.
                rigctld.FreqHz = 7030000
                rigctld.Mode = "LSB"
                Await Until(Function() tap.GetCurrentFrequencyHz() = 7030000 AndAlso tap.GetCurrentMode() = "LSB", 8000)
            Finally
                tap.Stop()
            End Try
            Require(Not tap.IsRigAnswering, "still answering after Stop")
        End Using
    End Function

    ''' <summary>Der Modus wird nur mit TrackMode und dann nur jede dritte Runde gefragt.</summary>
    Private Async Function CheckTapModeThrottle() As Task
        ' Without TrackMode, three frequency polls pass with no mode poll and no cached mode.
        Using rigctld As New FakeRigctld()
            Dim tap As New ClassHostRigFrequencyTap()
            tap.Configure("127.0.0.1", rigctld.Port)
            tap.Start()
            Try
                Await Until(Function() rigctld.Count("+f") >= 3, 8000)
                Require(rigctld.Count("+m") = 0, "mode polled without TrackMode")
                Require(tap.GetCurrentMode() = "", "mode cached without TrackMode")
            Finally
                tap.Stop()
            End Try
        End Using

        Using rigctld As New FakeRigctld()
            Dim tap As New ClassHostRigFrequencyTap()
            tap.Configure("127.0.0.1", rigctld.Port)
            tap.TrackMode = True
            tap.Start()
            Try
                ' With TrackMode, the mode is read about once every three rounds. After at least 6
                ' frequency polls, at least 2 mode polls must have happened. The upper bound uses
                ' integer division: 6 frequency polls give 6 \ 3 + 1 = 3, and 8 give 8 \ 3 + 1 =
                ' 3.
                Await Until(Function() rigctld.Count("+f") >= 6, 12000)
                Dim freqPolls = rigctld.Count("+f")
                Dim modePolls = rigctld.Count("+m")
                Require(modePolls >= 2, $"mode polled {modePolls} time(s) in {freqPolls} frequency polls")
                Require(modePolls <= freqPolls \ 3 + 1, $"mode polled {modePolls} time(s) in {freqPolls} frequency polls - not throttled")
            Finally
                tap.Stop()
            End Try
        End Using
    End Function

End Module
End Namespace
