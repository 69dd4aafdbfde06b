Option Strict Off
Option Explicit On

Namespace CW1
Module TestDxArenaBandChangeAudio

    ''' <summary>
    ''' Counts every first-chance exception by the code location that threw it (the first
    ''' frame inside our own code, not this pump's plumbing).
    ''' </summary>
    Friend ReadOnly Sources As New Dictionary(Of String, Integer)()

    Friend NotInheritable Class PumpWindow
        Public Name As String
        Public SlowestReadMs As Double   ' worst single read() latency = how long the audio thread can freeze
        Public LongestGapMs As Double    ' biggest wall-clock gap between consecutive reads
        Public Reads As Integer
        Public Peak As Single
        Public BiggestStep As Single
        Public Exceptions As Integer     ' first-chance exceptions thrown during this window, in any thread
    End Class

    ''' <summary>
    ''' Reads the arena source the way soundcard output does - at 44.1 kHz in real time,
    ''' 441 samples per read - from a thread of its own for the length of the whole test.
    ''' A read whose latency jumps to many tens of milliseconds is where the soundcard
    ''' would go hungry and crackle becomes audible.
    ''' </summary>
    Friend NotInheritable Class RealTimePump
        Implements IDisposable

        Private ReadOnly _source As Func(Of NAudio.Wave.ISampleProvider)
        Private ReadOnly _thread As Threading.Thread
        Private ReadOnly _lock As New Object
        Private _stop As Boolean
        Private _current As New PumpWindow With {.Name = "start"}
        Private ReadOnly _done As New List(Of PumpWindow)

        Public Sub New(source As Func(Of NAudio.Wave.ISampleProvider))
            _source = source
            _thread = New Threading.Thread(AddressOf Run) With {.IsBackground = True,
                                                                .Name = "ArenaTestPump",
                                                                .Priority = Threading.ThreadPriority.Highest}
            _thread.Start()
            AddHandler AppDomain.CurrentDomain.FirstChanceException, AddressOf OnFirstChance
        End Sub

        Private Sub OnFirstChance(sender As Object, e As Runtime.ExceptionServices.FirstChanceExceptionEventArgs)
            ' Counted wherever it was thrown: UI thread, pool task or audio thread.
            Dim pw = _current
            If pw IsNot Nothing Then Threading.Interlocked.Increment(pw.Exceptions)
            ' The code location for the report: the first frame inside our own
            ' code (while skipping this pump's own plumbing).
            Try
                ' Failures while building the report are swallowed, because anything thrown here
                ' would raise the event again from inside its own handler.
                Dim site As String = "?"
                ' Skipping one frame drops this handler itself. The RealTimePump frames are
                ' skipped too, so a throw inside a read is charged to the arena code below it.
                For Each f In New StackTrace(1, False).GetFrames()
                    Dim m = f.GetMethod()
                    Dim dt = m?.DeclaringType
                    If dt IsNot Nothing AndAlso dt.FullName IsNot Nothing AndAlso
                       dt.FullName.StartsWith("CW1.") AndAlso Not dt.FullName.Contains("RealTimePump") Then
                        site = dt.FullName.Replace("CW1.", "") & "." & m.Name
                        Exit For
                    End If
                Next
                Dim key = e.Exception.GetType().Name & " @ " & site
                ' Sources is shared by every thread that throws and by the report.
                SyncLock Sources
                    Dim c As Integer
                    Sources.TryGetValue(key, c)
                    Sources(key) = c + 1
                End SyncLock
            Catch
            End Try
        End Sub

        Public Sub Mark(name As String)
            ' Run holds the same lock for a whole read, so each read counts entirely in one
            ' window.
            SyncLock _lock
                _done.Add(_current)
                _current = New PumpWindow With {.Name = name}
            End SyncLock
        End Sub

        Public Function Windows() As List(Of PumpWindow)
            SyncLock _lock
                ' The copy lets callers enumerate while the pump keeps going, but the current
                ' window object stays live and can still change.
                Dim list = _done.ToList()
                list.Add(_current)
                Return list
            End SyncLock
        End Function

        Private Sub Run()
            ' The bound is 440, so the buffer holds 441 samples.
            Dim buf(440) As Single  ' ten milliseconds of mono audio, one output callback
            Dim sw = Stopwatch.StartNew()
            Dim pos As Long = 0
            Dim lastEnd As Double = -1
            ' This carries across reads and windows, so the first step of a window is measured
            ' from the last sample of the one before it.
            Dim prev As Single = 0
            Do While Not Threading.Volatile.Read(_stop)
                ' This is the sample count real time has reached, e.g. 1500 ms gives 66150. When
                ' the pump falls behind, it reads back-to-back without sleeping until it catches
                ' up.
                Dim wanted As Long = sw.ElapsedMilliseconds * 44100 \ 1000
                If pos >= wanted Then
                    Threading.Thread.Sleep(1)
                    Continue Do
                End If
                ' The source is fetched again before every read, and the lambda captures the local
                ' variable, so reassigning that variable after a band change moves the pump onto
                ' the new output.
                Dim src = _source()
                If src Is Nothing Then
                    ' With no source, the missed time is skipped rather than read later in one
                    ' burst.
                    pos = wanted
                    Threading.Thread.Sleep(5)
                    Continue Do
                End If
                Dim t0 = sw.Elapsed.TotalMilliseconds
                Dim got As Integer = src.Read(buf, 0, buf.Length)
                Dim t1 = sw.Elapsed.TotalMilliseconds
                ' This always advances by a full buffer even if fewer samples came back, so a
                ' short read never makes the pump read faster.
                pos += buf.Length
                SyncLock _lock
                    Dim pw = _current
                    pw.Reads += 1
                    If t1 - t0 > pw.SlowestReadMs Then pw.SlowestReadMs = t1 - t0
                    ' The first read has no previous end, so it records no gap.
                    If lastEnd >= 0 AndAlso t0 - lastEnd > pw.LongestGapMs Then
                        pw.LongestGapMs = t0 - lastEnd
                    End If
                    For i = 0 To got - 1
                        Dim s = buf(i)
                        If Math.Abs(s) > pw.Peak Then pw.Peak = Math.Abs(s)
                        Dim st = Math.Abs(s - prev)
                        If st > pw.BiggestStep Then pw.BiggestStep = st
                        prev = s
                    Next
                End SyncLock
                lastEnd = t1
            Loop
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The handler is removed before the join, so nothing is counted once disposal starts.
            ' The join is bounded, and the background thread cannot hold the process open.
            Threading.Volatile.Write(_stop, True)
            RemoveHandler AppDomain.CurrentDomain.FirstChanceException, AddressOf OnFirstChance
            _thread.Join(2000)
        End Sub
    End Class

    Private NotInheritable Class QuietRouter
        Inherits ClassQsoAudioRouter
        Public Overrides Function PlayOwnAsync(text As String,
                                               Optional turnaroundGate As Func(Of Boolean) = Nothing,
                                               Optional callToken As String = "") As Task(Of Boolean)
            ' Own transmissions complete at once as successful without producing any sound.
            Return Task.FromResult(True)
        End Function
    End Class

    Private Function BandsConfig(contest As ClassContestDefinition, meters As Integer) As ContestArenaSessionConfig
        Return New ContestArenaSessionConfig With {.Contest = contest, .Style = QsoStyleDefinition.FromContest(contest), .MyCall = "N0CALL", .MyLocator = "JN48", .MyLocatorTyped = True, .Wpm = 28, .ToneHz = 600.0, .Mode = ContestArenaMode.PileUp, .DurationMinutes = 0, .HeadlessAudio = True, .NoiseEnabled = True, .BandEnabled = True, .BandsEnabled = True, .BandMeters = meters, .Crowd = 3, .Activity = 3, .SunSetting = ClassArenaSolarService.SunSetting.Mid, .TimeOverrideHour = 14, .TimeOverrideMonth = 10}
    End Function

    Private Function WindowsText(windows As List(Of PumpWindow)) As String
        Dim report As New Text.StringBuilder
        For Each pw In windows
            report.AppendLine($"{pw.Name,-18} reads {pw.Reads,5}  slowest read {pw.SlowestReadMs,8:0.0} ms  longest gap {pw.LongestGapMs,7:0.0} ms  peak {pw.Peak:0.000}  step {pw.BiggestStep:0.000}  exceptions {pw.Exceptions}")
        Next
        SyncLock Sources
            For Each kv In Sources.OrderByDescending(Function(x) x.Value)
                report.AppendLine($"{kv.Value,5} x {kv.Key}")
            Next
        End SyncLock
        Return report.ToString()
    End Function

    Friend Function MeasureWpmText() As String
        Return WindowsText(MeasureWpmAsync(4000).GetAwaiter().GetResult())
    End Function

    Friend Function MeasureText() As String
        Return WindowsText(MeasureAsync(6000, 4000).GetAwaiter().GetResult())
    End Function

    ''' <summary>
    ''' Simulates WPM changes made while the bands are active: first a quiet settle,
    ''' then a CQ to wake up the callers, then PgUp x5 and then box entries x5, each
    ''' 300 ms apart. The pump returns the audio figures of every window with the
    ''' number of exceptions in each.
    ''' </summary>
    Friend Async Function MeasureWpmAsync(Optional settleMs As Integer = 4000) As Task(Of List(Of PumpWindow))
        Dim nDef = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "arrldx")
        Dim arena As New ClassContestArenaEngine(New QuietRouter)
        ' The counts are cleared so the report covers only this run.
        SyncLock Sources
            Sources.Clear()
        End SyncLock
        Try
            arena.StartSession(BandsConfig(nDef, 20))
            Dim output = arena.HeadlessBandOutput
            Using pump As New RealTimePump(Function() output)
                Await Task.Delay(settleMs)
                ' Call CQ so the callers wake up.
                Dim pool = arena.Pool
                If pool IsNot Nothing Then Await pool.HandleUserOverAsync(QsoUserActionKind.Cq, "", False, False, Nothing, False, False, Nothing, False)
                Await Task.Delay(1500)
                pump.Mark("quiet (callers)")
                Await Task.Delay(1500)
                pump.Mark("PgUp x5")
                ' Five rapid repetitions of what PgUp does (the speed rises by one per press).
                For Each wm In {29, 30, 31, 32, 33}
                    arena.SetOwnWpm(wm, True)
                    Await Task.Delay(300)
                Next
                pump.Mark("box reports x5")
                ' These values jump both ways and end at 28, the starting speed.
                Dim boxSteps As Integer() = {35, 37, 34, 30, 28}
                For Each wm In boxSteps
                    arena.SetOwnWpm(wm, False)
                    Await Task.Delay(300)
                Next
                pump.Mark("after")
                Await Task.Delay(1500)
                ' The windows are taken before the pump is disposed, and the session stops in
                ' Finally only after that.
                Return pump.Windows()
            End Using
        Finally
            arena.StopSession()
        End Try
    End Function

    ''' <summary>
    ''' Simulates real use of the bands: first a quiet settle, then for each band a CQ
    ''' to the pile, a band change and a stay on the new band, while the pump keeps
    ''' reading in real time. The pump returns the read latency, longest gap and levels
    ''' of every window in the run.
    ''' </summary>
    Friend Async Function MeasureAsync(Optional settleMs As Integer = 6000,
                                       Optional betweenMs As Integer = 4000) As Task(Of List(Of PumpWindow))
        Dim nDef = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "arrldx")
        Dim arena As New ClassContestArenaEngine(New QuietRouter)
        Dim stopped As Boolean = False
        SyncLock Sources
            Sources.Clear()
        End SyncLock
        Try
            arena.StartSession(BandsConfig(nDef, 20))
            Dim output = arena.HeadlessBandOutput
            Using pump As New RealTimePump(Function() output)
                Await Task.Delay(settleMs)
                ' Change bands: 15, 20, 40 and back to 20 m.
                For Each meters In {15, 20, 40, 20}
                    ' CQ to the pile.
                    Dim pool = arena.Pool
                    If pool IsNot Nothing Then Await pool.HandleUserOverAsync(QsoUserActionKind.Cq, "", False, False, Nothing, False, False, Nothing, False)
                    Await Task.Delay(1200)
                    ' The mark comes before ChangeBand so the cost of the change falls in its own
                    ' window.
                    pump.Mark($"change to {meters} m")
                    arena.ChangeBand(meters, 0L)
                    ' The pump's lambda captured this variable, so reassigning it here is what
                    ' makes the pump read the new band's output from now on.
                    output = arena.HeadlessBandOutput
                    Await Task.Delay(1500)
                    pump.Mark($"on {meters} m")
                    Await Task.Delay(betweenMs)
                Next
                Dim endPool = arena.Pool
                If endPool IsNot Nothing Then Await endPool.HandleUserOverAsync(QsoUserActionKind.Cq, "", False, False, Nothing, False, False, Nothing, False)
                Await Task.Delay(1200)
                pump.Mark("run end")
                ' The session is stopped while the pump still reads, so the shutdown itself is
                ' measured. The flag keeps Finally from stopping it a second time.
                arena.StopSession()
                stopped = True
                Await Task.Delay(2800)
                pump.Mark("after the run")
                Await Task.Delay(1500)
                Return pump.Windows()
            End Using
        Finally
            If Not stopped Then arena.StopSession()
        End Try
    End Function

End Module
End Namespace
