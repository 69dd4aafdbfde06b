Imports System.IO.Ports
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks

Namespace CW1
''' <summary>
''' Behavioural tests for the power-management logic of
''' <see cref="ClassAuxDevElecraftKat500"/>. A virtual serial pair (com0com) stands
''' in for the tuner: the adapter owns COM25, the test wires a minimal fake KAT500
''' to COM26 that understands the power commands ('PS', 'PS1', 'PS0') and boots
''' either on or off.
'''
''' End-to-end against the real adapter and the real classes:
'''   * tuner off  -> opening the window switches it on; closing the window
'''                   leaves it on
'''   * tuner on   -> opening the window leaves it on; a settings-change restart
'''                   leaves it on
'''   * tuner that never answers is still switched on once
'''   * operator POWER_OFF switches it off and keeps it off until POWER_ON
'''   * a port held by another application is skipped, not reported as a failure
''' </summary>
Public Module TestKat500Power

    Private Const AdapterPort As String = "COM25"    ' adapter side
    Private Const TunerPort As String = "COM26"    ' simulated tuner side
    Private Const Baud As Integer = 4800

    Public Function RunTests() As String
        Dim out As New StringBuilder()
        Dim passed As Integer = 0
        Dim failed As Integer = 0

        ' Mono lists /dev/tty* here, where Windows lists the ports of SERIALCOMM, which names com0com's pairs.
        Dim ports = SerialPort.GetPortNames().Concat(ClassCom0comPairs.Load().Ends)
        If Not ports.Contains(AdapterPort, StringComparer.OrdinalIgnoreCase) OrElse
           Not ports.Contains(TunerPort, StringComparer.OrdinalIgnoreCase) Then
            out.Insert(0, $"KAT500 power tests: 0 passed, 0 failed. SKIPPED: com0com pair {AdapterPort}/{TunerPort} not present.{vbCrLf}")
            Return out.ToString()
        End If

        ' A port held by another application is skipped rather than hanging the suite.
        Dim busy = BusyPort(AdapterPort)
        If busy IsNot Nothing Then
            out.Insert(0, $"KAT500 power tests: 0 passed, 0 failed. SKIPPED: {AdapterPort} in use ({busy}).{vbCrLf}")
            Return out.ToString()
        End If

        Try
            Using tuner As New FakeKat500(TunerPort)
                RunOffAtStart(tuner, out, passed, failed)
                RunOnAtStart(tuner, out, passed, failed)
                RunSilentTuner(tuner, out, passed, failed)
                RunOperatorOff(tuner, out, passed, failed)
            End Using
        Catch ex As UnauthorizedAccessException
            out.Insert(0, $"KAT500 power tests: {passed} passed, {failed} failed. SKIPPED: {TunerPort} in use ({ex.Message}).{vbCrLf}")
            Return out.ToString()
        End Try

        ' Inserting at position 0 puts the summary line above the per-scenario details.
        out.Insert(0, $"KAT500 power tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        Return out.ToString()
    End Function

#Region " Scenarios "

    ''' <summary>The tuner is off and nothing has touched it: the window opens, the
    ''' tuner is switched on, and on shutdown it stays on.</summary>
    Private Sub RunOffAtStart(tuner As FakeKat500, output As StringBuilder,
                              ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== Tuner off when the window opens ==")
        tuner.Reset(isOn:=False, answers:=True)

        Dim adapter = NewAdapter(output)
        adapter.StartAsync().GetAwaiter().GetResult()
        Dim cmds = tuner.Commands()
        Assert(output, passed, failed, "start asks PS; before PS1;",
               IndexOf(cmds, "PS") >= 0 AndAlso IndexOf(cmds, "PS") < IndexOf(cmds, "PS1"))
        Assert(output, passed, failed, "start sends PS1; once",
               cmds.Where(Function(c) c = "PS1").Count() = 1)
        Assert(output, passed, failed, "tuner is on after start", tuner.IsOn)

        ' Polling adds PS; queries to the log, which is why the later checks look only for PS0;
        ' and not for an exact count.
        Thread.Sleep(1500)                ' let the adapter poll a few times
        ' This uses the default PowerDownOnStop, which is the path taken when the window closes.
        adapter.Stop()                    ' window closed
        Thread.Sleep(300)

        Assert(output, passed, failed, "window close sends no PS0;", Not tuner.Commands().Contains("PS0"))
        Assert(output, passed, failed, "tuner stays on after the window closed", tuner.IsOn)
        output.AppendLine("   commands: " & String.Join(" ", tuner.Commands().Select(Function(c) c & ";")))
    End Sub

    ''' <summary>The tuner is already on: nothing is switched on and a
    ''' settings-change restart leaves it on.</summary>
    Private Sub RunOnAtStart(tuner As FakeKat500, output As StringBuilder,
                             ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== Tuner on when the window opens ==")
        tuner.Reset(isOn:=True, answers:=True)

        Dim adapter = NewAdapter(output)
        adapter.StartAsync().GetAwaiter().GetResult()
        Assert(output, passed, failed, "start asks PS;", tuner.Commands().Contains("PS"))
        Assert(output, passed, failed, "no PS1; for a tuner that is on", Not tuner.Commands().Contains("PS1"))

        Thread.Sleep(1500)
        ' A settings-change restart stops the adapter without powering down.
        adapter.PowerDownOnStop = False
        adapter.Stop()
        Thread.Sleep(300)

        Assert(output, passed, failed, "settings-change restart sends no PS0;", Not tuner.Commands().Contains("PS0"))
        Assert(output, passed, failed, "tuner stays on", tuner.IsOn)
    End Sub

    ''' <summary>A tuner that does not answer the wake probe is still sent PS1;
    ''' once.</summary>
    Private Sub RunSilentTuner(tuner As FakeKat500, output As StringBuilder,
                               ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== Tuner does not answer ==")
        tuner.Reset(isOn:=False, answers:=False)

        Dim adapter = NewAdapter(output)
        adapter.StartAsync().GetAwaiter().GetResult()
        Dim cmds = tuner.Commands()
        Assert(output, passed, failed, "20 wake semicolons without an answer",
               cmds.Where(Function(c) c = "").Count() = 20)
        Assert(output, passed, failed, "PS1; sent without a PS reply",
               cmds.Where(Function(c) c = "PS1").Count() = 1)

        adapter.PowerDownOnStop = False
        adapter.Stop()
        Thread.Sleep(200)
    End Sub

    ''' <summary>Switching the adapter off switches the tuner off and keeps it off
    ''' until the operator switches the adapter on again.</summary>
    Private Sub RunOperatorOff(tuner As FakeKat500, output As StringBuilder,
                               ByRef passed As Integer, ByRef failed As Integer)
        output.AppendLine("== Operator switched the tuner off ==")
        tuner.Reset(isOn:=True, answers:=True)

        Dim adapter = NewAdapter(output)
        adapter.StartAsync().GetAwaiter().GetResult()

        adapter.SendCommandAsync("POWER_OFF").GetAwaiter().GetResult()
        Thread.Sleep(200)
        Assert(output, passed, failed, "POWER_OFF sends PS0;", tuner.Commands().Contains("PS0") AndAlso Not tuner.IsOn)

        adapter.PowerDownOnStop = False
        adapter.Stop()
        ' Only the log is cleared here, not the state. The tuner must stay off to check that
        ' reopening does not switch it back on.
        tuner.ClearCommands()

        ' Window opens again while the adapter is switched off: leave it off.
        adapter.StartAsync().GetAwaiter().GetResult()
        Assert(output, passed, failed, "reopened port after POWER_OFF sends no PS1;", Not tuner.Commands().Contains("PS1"))
        Assert(output, passed, failed, "tuner stays off", Not tuner.IsOn)

        ' The operator switches the adapter on again.
        adapter.SendCommandAsync("POWER_ON").GetAwaiter().GetResult()
        Thread.Sleep(200)
        Assert(output, passed, failed, "POWER_ON sends PS1;", tuner.IsOn)

        ' A later reopened port switches it on again.
        tuner.Reset(isOn:=False, answers:=True)
        adapter.Stop()
        adapter.StartAsync().GetAwaiter().GetResult()
        Assert(output, passed, failed, "after POWER_ON a reopened port switches it on again",
               tuner.Commands().Contains("PS1") AndAlso tuner.IsOn)

        adapter.PowerDownOnStop = False
        adapter.Stop()
        Thread.Sleep(200)
    End Sub

#End Region

#Region " Helpers "

    Private Function NewAdapter(output As StringBuilder) As ClassAuxDevElecraftKat500
        Dim adapter As New ClassAuxDevElecraftKat500(New Kat500Config With {
            .Enabled = True, .ComPort = AdapterPort, .BaudRate = Baud})
        adapter.SetSlot(1)
        ' Adapter events can arrive on other threads, so each append locks the shared report, just
        ' as Assert does.
        AddHandler adapter.DebugMessageRaised, Sub(message)
                                                   ' skip the poll messages to keep the report readable
                                                   If Not message.StartsWith("KAT500: Poll #", StringComparison.Ordinal) Then
                                                       SyncLock output : output.AppendLine("   log: " & message) : End SyncLock
                                                   End If
                                               End Sub
        AddHandler adapter.DeviceError, Sub(sender, message)
                                            SyncLock output : output.AppendLine("   error: " & message) : End SyncLock
                                        End Sub
        Return adapter
    End Function

    ''' <summary>Returns a reason when the port cannot be opened right now, otherwise Nothing.</summary>
    Private Function BusyPort(portName As String) As String
        ' The adapter port is opened and released at once. Any failure becomes the skip reason, so
        ' the suite never waits on a held port.
        Try
            Using probe As New SerialPort(portName, Baud)
                probe.Open()
            End Using
            Return Nothing
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Private Function IndexOf(commands As List(Of String), command As String) As Integer
        Return commands.IndexOf(command)
    End Function

    Private Sub Assert(output As StringBuilder, ByRef passed As Integer, ByRef failed As Integer,
                       name As String, condition As Boolean)
        ' The lock keeps PASS and FAIL lines from interleaving with log lines raised on adapter
        ' threads.
        SyncLock output
            If condition Then
                passed += 1
                output.AppendLine("PASS: " & name)
            Else
                failed += 1
                output.AppendLine("FAIL: " & name)
            End If
        End SyncLock
    End Sub

#End Region

#Region " Fake KAT500 "

    ''' <summary>A minimal KAT500 on the far end of the virtual serial pair. It
    ''' understands the power commands: 'PS' (query), 'PS1' (power on), 'PS0'
    ''' (power off). An empty command is answered with a lone ';'.</summary>
    Private NotInheritable Class FakeKat500
        Implements IDisposable

        Private ReadOnly _port As SerialPort
        Private ReadOnly _cts As New CancellationTokenSource()
        Private ReadOnly _reader As Task
        Private ReadOnly _lock As New Object()
        Private ReadOnly _commands As New List(Of String)
        Private ReadOnly _buffer As New StringBuilder()

        Private _isOn As Boolean
        Private _answers As Boolean = True

        Public Sub New(portName As String)
            ' The fake uses 8N1 at the same baud rate as the adapter configuration. Both ends of
            ' the pair must match.
            _port = New SerialPort(portName, Baud, Parity.None, 8, StopBits.One)
            _port.Open()
            _reader = Task.Run(Sub() ReadLoop(_cts.Token))
        End Sub

        Public ReadOnly Property IsOn As Boolean
            Get
                SyncLock _lock : Return _isOn : End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' One fake serves every scenario, so each scenario resets power state, answering mode and
        ''' the command log before it starts.
        ''' </summary>
        Public Sub Reset(isOn As Boolean, answers As Boolean)
            SyncLock _lock
                _isOn = isOn
                _answers = answers
                _commands.Clear()
            End SyncLock
        End Sub

        Public Sub ClearCommands()
            SyncLock _lock : _commands.Clear() : End SyncLock
        End Sub

        Public Function Commands() As List(Of String)
            ' This returns a copy, so callers can enumerate it with LINQ while the reader task
            ' keeps adding commands.
            SyncLock _lock : Return New List(Of String)(_commands) : End SyncLock
        End Function

        Private Sub ReadLoop(ct As CancellationToken)
            While Not ct.IsCancellationRequested
                Try
                    ' ReadExisting returns at once, and the 5 ms sleep keeps this loop from
                    ' spinning. Any exception, including the one raised when Dispose closes the
                    ' port, ends the loop.
                    Dim chunk = _port.ReadExisting()
                    If chunk.Length > 0 Then
                        _buffer.Append(chunk)
                        HandleBuffer()
                    End If
                Catch
                    Exit While
                End Try
                Thread.Sleep(5)
            End While
        End Sub

        ''' <summary>
        ''' The buffer is touched only by the reader task, so it needs no lock. Every complete
        ''' ';'-terminated command is handled, and any trailing partial command stays in the buffer
        ''' for the next chunk. For example, "PS;PS" handles "PS" and keeps "PS".
        ''' </summary>
        Private Sub HandleBuffer()
            Dim text = _buffer.ToString()
            Dim semi = text.IndexOf(";"c)
            While semi >= 0
                ' Trimming drops stray whitespace or line breaks. A lone ';' becomes the empty
                ' command, which the silent-tuner scenario counts as a wake semicolon.
                Dim command = text.Substring(0, semi).Trim()
                text = text.Substring(semi + 1)
                Handle(command)
                semi = text.IndexOf(";"c)
            End While
            _buffer.Clear()
            _buffer.Append(text)
        End Sub

        Private Sub Handle(command As String)
            Dim reply As String = Nothing
            SyncLock _lock
                _commands.Add(command)
                Select Case command
                    Case ""
                        ' Wake semicolons.
                        reply = ";"
                    Case "PS"
                        ' PS; is answered with the current power state.
                        reply = If(_isOn, "PS1;", "PS0;")
                    Case "PS1"
                        _isOn = True
                    Case "PS0"
                        _isOn = False
                End Select
                ' A silent tuner still records every command and still changes power state on PS1
                ' or PS0. Only the reply is suppressed.
                If Not _answers Then reply = Nothing
            End SyncLock
            ' The reply is written outside the lock, so test threads reading IsOn or Commands are
            ' not held up by the serial write.
            If reply IsNot Nothing Then _port.Write(reply)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _cts.Cancel()
            ' The wait is capped at 500 ms and its exceptions are swallowed, so disposal goes on
            ' to close the port even if the reader does not stop in time.
            Try : _reader.Wait(500) : Catch : End Try
            _port.Close()
            _port.Dispose()
        End Sub
    End Class

#End Region

End Module
End Namespace
