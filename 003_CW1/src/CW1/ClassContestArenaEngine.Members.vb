Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace CW1
Partial Public Class ClassContestArenaEngine

#Region "Events"

    Public Event ConversationAppend(kind As QsoConversationKind, text As String) Implements IQsoTrainingEngine.ConversationAppend
    ''' <summary>What the parser understood from the user's over, with its notes.</summary>
    Public Event OverUnderstood(kind As QsoConversationKind, description As String, annotations As String)
    Public Event BandSoundingChanged()
    Public Event QsoLogged(entry As QsoLogEntry)
    Public Event QsoLogEntryChanged As QsoLogEntryChangedEventHandler
    Public Event ScoreChanged As ScoreChangedEventHandler
    Public Event SessionStateChanged()
    Public Event SessionSummaryReady(lines As List(Of String))
    Public Event OwnWpmAdopted As OwnWpmAdoptedEventHandler
    Public Event AutoLogFieldsSuggested As AutoLogFieldsSuggestedEventHandler

#End Region

#Region "Posting and logging"

    ' The creator's thread (the window's), where the events are raised.
    Private ReadOnly _uiContext As SynchronizationContext = SynchronizationContext.Current
    Private ReadOnly _runLogLock As New Object()
    Private _runLog As TextWriter
    ' Lines written while no run log is open (newest 200), written into the next run's log.
    Private ReadOnly _preRunLines As New Queue(Of String)()
    Private Const PreRunLinesKept As Integer = 200

    ''' <summary>Runs an action on the creator's thread; at once where there is none.</summary>
    Private Sub Post(action As Action)
        If action Is Nothing Then Return
        Dim context = _uiContext
        If context Is Nothing OrElse context Is SynchronizationContext.Current Then
            action()
        Else
            context.Post(Sub(state) action(), Nothing)
        End If
    End Sub

    ''' <summary>A note in the conversation (and the run log).</summary>
    Friend Sub PostNote(text As String)
        If String.IsNullOrWhiteSpace(text) Then Return
        LogLine("··", text)
        Post(Sub() RaiseEvent ConversationAppend(QsoConversationKind.Note, text))
    End Sub

    ''' <summary>A station's over in the conversation, with its call in front where it is given.</summary>
    Private Sub PostStationText(callsign As String, text As String)
        If String.IsNullOrWhiteSpace(text) Then Return
        Dim line = If(String.IsNullOrEmpty(callsign), text, callsign & ": " & text)
        Post(Sub() RaiseEvent ConversationAppend(QsoConversationKind.Note, line))
        ' A QSO partner's over also goes out bare, as the hidden copy the window does not show.
        If String.IsNullOrEmpty(callsign) Then Post(Sub() RaiseEvent ConversationAppend(QsoConversationKind.Hidden, text))
    End Sub

    ''' <summary>A line of the run log: time, a short tag and the text.</summary>
    Friend Sub LogLine(tag As String, text As String)
        Dim line = $"{DateTime.UtcNow:HH:mm:ss} {tag,-3} {text}"
        SyncLock _runLogLock
            If _runLog Is Nothing Then
                _preRunLines.Enqueue(line)
                If _preRunLines.Count > PreRunLinesKept Then _preRunLines.Dequeue()
                Return
            End If
            Try
                _runLog.WriteLine(line)
                _runLog.Flush()
            Catch ex As IOException
            Catch ex As ObjectDisposedException
            End Try
        End SyncLock
    End Sub

    ''' <summary>Opens a run's log on a writer: its header, then the lines written since the last
    ''' run (the newest 200), then the run's own lines.</summary>
    Friend Sub StartRunLog(writer As TextWriter, header As IEnumerable(Of String))
        SyncLock _runLogLock
            For Each line In header
                writer.WriteLine(line)
            Next
            While _preRunLines.Count > 0
                writer.WriteLine(_preRunLines.Dequeue())
            End While
            writer.Flush()
            _runLog = writer
        End SyncLock
    End Sub

    ''' <summary>Ends the run's log with its footer and closes it.</summary>
    Private Sub CloseSessionLog()
        SyncLock _runLogLock
            Dim writer = _runLog
            _runLog = Nothing
            If writer Is Nothing Then Return
            Try
                writer.WriteLine($"Ended   : {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
                writer.Dispose()
            Catch ex As IOException
            End Try
        End SyncLock
    End Sub

    Friend Sub LogDiagnostic(text As String)
        LogLine("DBG", text)
        Debug.WriteLine("ContestArenaEngine: " & text)
    End Sub

    ''' <summary>The run log's file name: qso_trainer_ for the QSO styles, contest_arena_ for the contests.</summary>
    Friend Shared Function RunLogFileName(cfg As ContestArenaSessionConfig, runDate As DateTime) As String
        Dim prefix = If(cfg IsNot Nothing AndAlso cfg.IsQsoStyle, "qso_trainer_", "contest_arena_")
        Return prefix & runDate.ToString("yyyyMMdd_HHmmss") & ".log"
    End Function

    ''' <summary>The run log's header: the QSO header for the QSO styles, the contest header otherwise;
    ''' a resumed run notes that it goes on.</summary>
    Friend Shared Function RunLogHeader(cfg As ContestArenaSessionConfig, resumed As Boolean) As List(Of String)
        Dim lines As List(Of String)
        If cfg.IsQsoStyle Then
            lines = QsoRunLogHeader(cfg)
        Else
            lines = New List(Of String) From {
                "=== OpenShack DX Arena Contest Run Log ===",
                $"Program : {ClassAppVersion.GetDiagnosticsDescription()}",
                $"Started : {DateTime.Now:yyyy-MM-dd HH:mm:ss}",
                $"Station : {cfg.MyCall}  {cfg.Wpm} WPM  {cfg.ToneHz:0} HZ",
                $"Contest : {cfg.Contest?.DisplayName}   Mode: {cfg.Mode}   Duration: {cfg.DurationMinutes} MIN"}
            lines.AddRange(If(cfg.RunLogSettings, Array.Empty(Of String)()))
            lines.Add(New String("="c, 72))
        End If
        If resumed Then lines.Insert(1, "(resumed)")
        Return lines
    End Function

    Private Sub StartRunLog(cfg As ContestArenaSessionConfig)
        Try
            Dim folder = Path.Combine(ClassAppDataPaths.GetRoot(), "Logs")
            Directory.CreateDirectory(folder)
            Dim logPath = Path.Combine(folder, RunLogFileName(cfg, DateTime.Now))
            StartRunLog(New StreamWriter(logPath, False), RunLogHeader(cfg, False))
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>A time span as minutes and seconds, e.g. "12M 03S".</summary>
    Private Shared Function FormatMinSec(span As TimeSpan) As String
        Dim total = CInt(Math.Max(0, Math.Floor(span.TotalSeconds)))
        Return $"{total \ 60}M {total Mod 60:00}S"
    End Function

#End Region

#Region "Session state"

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _IsRunning
        End Get
    End Property

    Public Property HisCallSent As Boolean
    Public Property ExchSent As Boolean
    Public Property TuSent As Boolean

    Private _sessionStartUtc As DateTime
    Private _lastSessionEndUtc As DateTime

    Public ReadOnly Property LastSessionEndUtc As DateTime
        Get
            Return _lastSessionEndUtc
        End Get
    End Property

    ''' <summary>The time run: up to now while running, frozen at the stop afterwards.</summary>
    Public ReadOnly Property SessionElapsed As TimeSpan
        Get
            If _sessionStartUtc = DateTime.MinValue Then Return TimeSpan.Zero
            Dim [end] = If(_IsRunning, DateTime.UtcNow, _lastSessionEndUtc)
            Return If([end] > _sessionStartUtc, [end] - _sessionStartUtc, TimeSpan.Zero)
        End Get
    End Property

    Friend ReadOnly Property IsQsoStyleSession As Boolean
        Get
            Return _cfg IsNot Nothing AndAlso _cfg.IsQsoStyle
        End Get
    End Property

    Private ReadOnly Property IsArrlDx As Boolean
        Get
            Return _cfg?.Contest IsNot Nothing AndAlso _cfg.Contest.Kind = ContestExchangeKind.ArrlDx
        End Get
    End Property

    Private ReadOnly Property IsRdxc As Boolean
        Get
            Return _cfg?.Contest IsNot Nothing AndAlso _cfg.Contest.Kind = ContestExchangeKind.Rdxc
        End Get
    End Property

    Private ReadOnly Property IsDokContest As Boolean
        Get
            Return _cfg?.Contest IsNot Nothing AndAlso _cfg.Contest.UsesDok
        End Get
    End Property

    ''' <summary>The session's ACTIVITY (1..9).</summary>
    Private ReadOnly Property Activity As Integer
        Get
            Return Math.Max(1, Math.Min(9, If(_cfg Is Nothing, 3, _cfg.Activity)))
        End Get
    End Property

#End Region

#Region "ESM and the entry"

    Public Function BuildEsmState(fields As QsoEntryFieldsSnapshot) As EsmState Implements IQsoTrainingEngine.BuildEsmState
        If IsQsoStyleSession Then Return BuildQsoEsmState(fields)
        ' A delivered exchange (and the TU after it) still counts for its call, or for a corrected
        ' one once a report is copied (his exchange, where the contest has one beside the RST).
        Dim entryCall = If(fields.Callsign, "").Trim().ToUpperInvariant()
        Dim reportCopied = If(_cfg?.Contest IsNot Nothing AndAlso _cfg.Contest.UsesField1,
                              Not String.IsNullOrWhiteSpace(fields.OpName) OrElse Not String.IsNullOrWhiteSpace(fields.Qth),
                              Not ReceivedReportEmpty(fields))
        Dim exchangeDelivered = _exchangeDelivered AndAlso entryCall.Length > 0 AndAlso
                                (entryCall = _deliveredCall OrElse reportCopied)
        ' In a run the sent marks hold for the call they went to: another call starts over.
        Dim callsOpen = Not EffectiveRunMode OrElse entryCall.Length = 0 OrElse entryCall = _lastSentHisCall OrElse
                        entryCall = _deliveredCall OrElse exchangeDelivered
        Return New EsmState() With {
            .IsRunMode = EffectiveRunMode,
            .CallsignEmpty = String.IsNullOrWhiteSpace(fields.Callsign),
            .ExchangeValid = IsExchangeValid(fields),
            .HisCallSent = HisCallSent AndAlso callsOpen,
            .ExchSent = (ExchSent AndAlso callsOpen) OrElse exchangeDelivered,
            .TuSent = (TuSent AndAlso callsOpen) OrElse (_tuDelivered AndAlso exchangeDelivered),
            .IsDupe = IsDupe(fields.Callsign),
            .CursorInExchange = fields.CursorInExchange}
    End Function

    ''' <summary>Whether the entry holds what the QSO needs to be logged: the report and the
    ''' contest's exchange fields (an optional second field may stay empty). An FOC contest also
    ''' takes a report-only QSO with a non-member.</summary>
    Public Function IsExchangeValid(fields As QsoEntryFieldsSnapshot) As Boolean
        If fields Is Nothing OrElse String.IsNullOrWhiteSpace(fields.Callsign) Then Return False
        If IsQsoStyleSession Then Return IsQsoExchangeValid(fields)
        Dim contest = _cfg?.Contest
        Dim rst = NormalizeRst(fields.RstRcvd)
        Dim rstValid = rst.Length >= 2 AndAlso rst.Length <= 3 AndAlso rst.All(AddressOf Char.IsDigit)
        If contest Is Nothing Then Return rstValid
        If contest.IsFocContest AndAlso rstValid AndAlso
           String.IsNullOrWhiteSpace(fields.OpName) AndAlso String.IsNullOrWhiteSpace(fields.Qth) Then Return True
        If contest.UsesRst AndAlso Not rstValid Then Return False
        If contest.UsesField1 AndAlso String.IsNullOrWhiteSpace(fields.OpName) Then Return False
        If contest.UsesField2 AndAlso Not contest.Field2Optional AndAlso String.IsNullOrWhiteSpace(fields.Qth) Then Return False
        Return True
    End Function

    ''' <summary>Whether the call is in the log already (on the current band, where bands count).</summary>
    Public Function IsDupe(callsign As String) As Boolean
        Dim c = If(callsign, "").Trim().ToUpperInvariant()
        If c.Length = 0 Then Return False
        Dim meters = CurrentLogBandMeters()
        SyncLock _sessionLog
            Return _sessionLog.Any(Function(e) String.Equals(e.Callsign, c, StringComparison.OrdinalIgnoreCase) AndAlso
                                               (meters = 0 OrElse e.BandMeters = meters))
        End SyncLock
    End Function

    ''' <summary>The band the next QSO is logged on: the session band with BANDS, else 0.</summary>
    Friend Function CurrentLogBandMeters() As Integer
        Dim cfg = _cfg
        Dim band = If(_band, _qsoBand)
        If cfg Is Nothing OrElse Not cfg.BandsEnabled OrElse band Is Nothing Then Return 0
        Return band.Segment.Meters
    End Function

    ''' <summary>A report as digits: cut numbers back to digits (5NN → 599, ENN → 599), blanks off.</summary>
    Private Shared Function NormalizeRst(text As String) As String
        Dim t = If(text, "").Trim().ToUpperInvariant().Replace(" ", "")
        If t.Length = 0 Then Return ""
        Dim chars = t.ToCharArray()
        For i = 0 To chars.Length - 1
            Select Case chars(i)
                Case "N"c : chars(i) = "9"c
                Case "E"c : chars(i) = "5"c
                Case "T"c, "O"c : chars(i) = "0"c
                Case "A"c : chars(i) = "1"c
            End Select
        Next
        Return New String(chars)
    End Function

#End Region

#Region "Reading an over"

    ''' <summary>The over without its keying markup: bracketed speed and pause marks such as {QRS}
    ''' or [+5] and the error sign's 8 dits; blanks collapsed.</summary>
    Friend Shared Function StripKeyingMarkup(text As String) As String
        If String.IsNullOrEmpty(text) Then Return ""
        Dim t = Regex.Replace(text, "\{[^}]*\}|\[[^\]]*\]", " ")
        Return String.Join(" ", t.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries))
    End Function

    ''' <summary>The over's words, upper-cased.</summary>
    Private Shared Function OverWords(text As String) As List(Of String)
        Return StripKeyingMarkup(text).ToUpperInvariant().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).ToList()
    End Function

    ''' <summary>The over as the parser's tokens, one a word.</summary>
    Private Shared Function TokensFromText(text As String) As List(Of CwToken)
        Return OverWords(text).Select(Function(w) New CwToken(w, "")).ToList()
    End Function

    ' A report: R 1..5 (or E), S 1..9 (or N), T 1..9 (or N), at the start of a word.
    Private Shared ReadOnly _reportShape As New Regex("^[1-5E][1-9N][1-9N](.*)$", RegexOptions.Compiled)

    ''' <summary>Whether the over carries a signal report (599, 5NN, ENN, 57N ...), also run
    ''' together with the exchange after it (5NN14, 599A4) — but not as the start of a call (EN9ABC).</summary>
    Friend Shared Function OverCarriesReport(text As String) As Boolean
        For Each w In OverWords(text)
            Dim m = _reportShape.Match(w)
            If Not m.Success Then Continue For
            Dim rest = m.Groups(1).Value
            If rest.Length = 0 OrElse rest.Any(AddressOf Char.IsDigit) OrElse rest.All(Function(c) "TNAEO".IndexOf(c) >= 0) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Whether the over carries the user's own call.</summary>
    Private Function OverCarriesMyCall(text As String) As Boolean
        Dim myCall = If(_cfg?.MyCall, "").Trim().ToUpperInvariant()
        Return myCall.Length > 0 AndAlso OverWords(text).Contains(myCall)
    End Function

    ''' <summary>A speed request in the over: QRS or QRQ as a request ("PSE QRS"), not as a
    ''' question ("QRS?"); "" for none.</summary>
    Friend Shared Function SpeedRequestIn(text As String) As String
        For Each w In OverWords(text)
            If w = "QRS" OrElse w = "QRQ" Then Return w
        Next
        Return ""
    End Function

    ''' <summary>What a keyboard over in a competition sends as the call: a bare fragment of the
    ''' call is the partial query (EA → EA?), a call typed out stays as keyed.</summary>
    Friend Shared Function CompetitionKeyboardCall(keyed As String, parsed As CwParsedTransmission) As String
        Dim k = If(keyed, "").Trim().ToUpperInvariant()
        If k.Length = 0 OrElse parsed Is Nothing Then Return k
        Dim partnerCall = If(parsed.PartnerCallText, "")
        If partnerCall.EndsWith("?") AndAlso partnerCall.TrimEnd("?"c) = k Then Return partnerCall
        ' A fragment without a digit is no call: it is the query for the rest.
        If Not k.Any(AddressOf Char.IsDigit) AndAlso Not k.EndsWith("?") Then Return k & "?"
        Return k
    End Function

#End Region

#Region "Stopping a session"

    ' When the run's time is up (DateTime.MinValue: no limit).
    Private _sessionDeadlineUtc As DateTime = DateTime.MinValue
    Private _lastRunCompleted As Boolean

    ''' <summary>Whether the last run reached its time, rather than being stopped before.</summary>
    Public ReadOnly Property LastRunCompleted As Boolean
        Get
            Return _lastRunCompleted
        End Get
    End Property

    ''' <summary>Ends the session: the clock freezes (at the deadline for a run that reached it), the
    ''' own TX and the stations stop and the summary goes out once. A Stop without a session does nothing.</summary>
    Public Sub StopSession()
        If Not _IsRunning Then Return
        Dim nowUtc = DateTime.UtcNow
        Dim completed = _sessionDeadlineUtc <> DateTime.MinValue AndAlso nowUtc >= _sessionDeadlineUtc
        _lastRunCompleted = completed
        _lastSessionEndUtc = If(completed AndAlso _sessionDeadlineUtc > _sessionStartUtc, _sessionDeadlineUtc, nowUtc)
        _IsRunning = False
        Try
            _sessionCts?.Cancel()
            _bandCts?.Cancel()
        Catch ex As ObjectDisposedException
        End Try
        Try
            If _router.IsOwnTransmitting Then _router.AbortAll()
            _pool?.StopAll()
            StopSpStation()
            _bandAudio.StopAllStations()
            _bandAudio.StopNoise()
        Catch ex As Exception
            LogDiagnostic("Stop failed: " & ex.Message)
        End Try
        Dim lines = If(IsQsoStyleSession, BuildQsoSummaryLines(), BuildContestSummaryLines(completed))
        LastRunEntry = If(IsQsoStyleSession, Nothing, BuildCompetitionEntry(completed))
        For Each line In lines
            LogLine("SUM", line)
        Next
        CloseSessionLog()
        Post(Sub()
                 RaiseEvent SessionSummaryReady(lines)
                 RaiseEvent SessionStateChanged()
             End Sub)
    End Sub

    ''' <summary>The contest run's summary: QSOs and time, clean unique QSOs and dupes, the score,
    ''' the average rates (raw and clean) and the best full minute.</summary>
    Private Function BuildContestSummaryLines(completed As Boolean) As List(Of String)
        Dim log As List(Of QsoLogEntry)
        SyncLock _sessionLog
            log = _sessionLog.ToList()
        End SyncLock
        Dim n = log.Count
        Dim lines As New List(Of String) From {
            $"{If(completed, "RUN COMPLETE", "RUN STOPPED BEFORE THE END")} — {n} QSO{If(n = 1, "", "S")} IN {FormatMinSec(SessionElapsed)}"}
        Dim unique = log.GroupBy(Function(e) e.Callsign.ToUpperInvariant() & "|" & e.BandMeters.ToString()).Select(Function(g) g.First()).ToList()
        Dim clean = unique.Where(Function(e) e.HasTruth AndAlso e.CallOk AndAlso e.RstOk AndAlso e.NameOk AndAlso e.QthOk).ToList()
        Dim pct = If(unique.Count = 0, 0, CInt(Math.Round(100.0 * clean.Count / unique.Count)))
        lines.Add($"CLEAN {clean.Count}/{unique.Count} ({pct}%) · DUPES {n - unique.Count}")
        If _scorer IsNot Nothing Then lines.Add($"SCORE {Score} ({VerifiedScore} VERIFIED) · {Multipliers} MULT")
        Dim hours = Math.Max(1.0 / 60.0, SessionElapsed.TotalHours)
        lines.Add($"AVERAGE {CInt(unique.Count / hours)}/H · CLEAN AVERAGE {CInt(clean.Count / hours)}/H")
        Dim bestMinute = 0
        For Each e In log
            Dim t0 = e.TimeUtc
            bestMinute = Math.Max(bestMinute, log.Where(Function(x) x.TimeUtc >= t0 AndAlso x.TimeUtc < t0.AddMinutes(1)).Count())
        Next
        lines.Add($"BEST FULL MINUTE {bestMinute} QSO{If(bestMinute = 1, "", "S")}")
        Dim nextStep = ClassArenaDebrief.NextStepForContest(If(_cfg Is Nothing, ContestArenaMode.SingleCalls, _cfg.Mode), If(_cfg Is Nothing, 0, _cfg.Wpm), log)
        If nextStep.Length > 0 Then lines.Add(nextStep)
        Return lines
    End Function

#End Region

#Region "Logging a QSO"

    ''' <summary>Logs what the user typed (the same path as TU + log).</summary>
    Public Sub LogManually(fields As QsoEntryFieldsSnapshot)
        LogQso(fields)
    End Sub

    ''' <summary>The caller a logged call is graded against: the one in the QSO, else the one
    ''' completed last; with neither (a QSO logged before the over with his call is through), or
    ''' once that station is logged, another call is graded against the pile's station of that
    ''' call (Nothing when nobody has it).</summary>
    Private Function TruthCallerFor(callsign As String) As ClassContestCaller
        Dim pool = _pool
        If pool Is Nothing Then Return Nothing
        Dim current = pool.Current
        If current Is Nothing OrElse IsLoggedCaller(current) AndAlso
           Not String.Equals(current.Persona.Callsign, callsign, StringComparison.OrdinalIgnoreCase) Then Return pool.CallerByCall(callsign)
        Return current
    End Function

    ''' <summary>Logs the entry: graded against the caller's truth (his call, report and exchange as
    ''' the contest expects them), counted by the scorer, numbered and reported.</summary>
    Private Sub LogQso(fields As QsoEntryFieldsSnapshot)
        If fields Is Nothing OrElse String.IsNullOrWhiteSpace(fields.Callsign) Then Return
        ' A run whose time is up logs nothing more.
        If _sessionDeadlineUtc <> DateTime.MinValue AndAlso DateTime.UtcNow >= _sessionDeadlineUtc Then Return
        If IsQsoStyleSession Then
            LogQsoStyleQso(fields)
            Return
        End If
        Dim contest = If(_cfg?.Contest, ClassContestDefinition.Dxpedition())
        Dim entry As New QsoLogEntry With {
            .TimeUtc = DateTime.UtcNow,
            .Callsign = fields.Callsign.Trim().ToUpperInvariant(),
            .RstSent = If(fields.RstSent, ""),
            .SerialSent = SerialInPlay,
            .RstRcvd = If(fields.RstRcvd, "").Trim().ToUpperInvariant(),
            .OpName = If(fields.OpName, "").Trim().ToUpperInvariant(),
            .Qth = If(fields.Qth, "").Trim().ToUpperInvariant(),
            .Comment = If(fields.Comment, "")}
        Dim truthCaller = TruthCallerFor(entry.Callsign)
        ' In a Competition a station earns once: logged again, it carries no truth.
        If truthCaller IsNot Nothing AndAlso IsLoggedCaller(truthCaller) AndAlso SessionMode = ContestArenaMode.Competition Then
            entry.StationAlreadyLogged = True
            truthCaller = Nothing
        End If
        If truthCaller IsNot Nothing Then MarkLoggedCaller(truthCaller)
        Dim p = SentPersona(truthCaller)
        If p IsNot Nothing Then
            entry.HasTruth = True
            entry.TrueCall = p.Callsign.ToUpperInvariant()
            entry.TrueRst = p.RstGiven.ToString()
            entry.TrueName = contest.ExpectedField1(p)
            entry.TrueQth = contest.ExpectedField2(p)
        End If
        entry.BandMeters = CurrentLogBandMeters()
        GradeLoggedEntry(entry)
        If IsClean(entry) Then _cleanQsos += 1
        SyncLock _sessionLog
            _sessionLog.Add(entry)
        End SyncLock
        _scorer?.AddQso(entry)
        _serial += 1
        HisCallSent = False : ExchSent = False : TuSent = False
        _lastSentHisCall = "" : _deliveredCall = "" : _exchangeDelivered = False : _tuDelivered = False
        _deliveredLoggedCall = entry.Callsign : _myCallDelivered = False
        If _vfo IsNot Nothing Then
            SyncLock _logFrequencies
                _logFrequencies(entry) = _vfo.TxHz
            End SyncLock
        End If
        LogLine("LOG", If(entry.HasTruth,
            $"CALL {entry.Callsign} vs {entry.TrueCall} [{If(entry.CallOk, "OK ", "ERR")}]  RST {entry.RstRcvd}/{entry.TrueRst}  " &
            $"EXCH '{entry.OpName}' '{entry.Qth}' / '{entry.TrueName}' '{entry.TrueQth}' [{If(entry.NameOk AndAlso entry.QthOk, "OK ", "ERR")}]",
            $"{entry.Callsign}  (no truth — manual log)"))
        Dim score = Me.Score, qsos = QsoCount, mults = Multipliers, rate = RatePerHour
        Post(Sub()
                 RaiseEvent QsoLogged(entry)
                 RaiseEvent ScoreChanged(score, qsos, mults, rate)
             End Sub)
    End Sub

#End Region

#Region "Settings of the run"

    ''' <summary>How far (Hz) the RIT reaches, and the spread of a pile's call-in delays (ms).</summary>
    Friend Const RigTuningMaxHz As Integer = 500
    ''' <summary>How far from the marked run frequency a station may sit before the mark is released.</summary>
    Friend Const KeptClearReleaseDistanceHz As Integer = 1000
    ''' <summary>Diagnostics kept while no run log is open.</summary>
    Private Const PendingDiagnosticsMax As Integer = 50

    ''' <summary>The stations' behaviour for the session's style: conversational for the QSO styles,
    ''' the contest policy otherwise.</summary>
    Private ReadOnly Property StationPolicy As ClassArenaStationPolicy
        Get
            Dim style = _cfg?.Style
            Return If(style IsNot Nothing AndAlso Not style.IsContest, ClassArenaStationPolicy.ForStyle(style), ClassArenaStationPolicy.Contest)
        End Get
    End Property

    ''' <summary>Enter sends what the QSO needs next (ESM).</summary>
    Public Property EsmEnabled As Boolean = True

    ' When the auto-mode idle watch comes due.
    Private _autoIdle As DateTime = DateTime.MaxValue

    ''' <summary>Whether the idle watch on this operator is due.</summary>
    Private Shared Function DueNow(watched As ClassQsoSimOperator, dueUtc As DateTime) As Boolean
        Return watched IsNot Nothing AndAlso DateTime.UtcNow >= dueUtc
    End Function

    ''' <summary>Shows the user's own over in the conversation.</summary>
    Private Sub ShowOwnInTx(text As String)
        If String.IsNullOrWhiteSpace(text) Then Return
        RaiseEvent ConversationAppend(QsoConversationKind.OwnTx, text)
    End Sub

    ''' <summary>The user's speed: PgUp/PgDn (by the user) or what the keyer or logger reports.</summary>
    Public Sub SetOwnWpm(wpm As Integer, byUser As Boolean)
        If _cfg Is Nothing OrElse wpm < 5 OrElse wpm > 99 OrElse wpm = _cfg.Wpm Then Return
        _cfg.Wpm = wpm
        If _router IsNot Nothing Then _router.OwnWpm = wpm
        LogLine("··", $"OWN SPEED {wpm} WPM" & If(byUser, "", " (REPORTED)"))
        If Not byUser Then Post(Sub() ApplyWpm(wpm))
    End Sub

    ''' <summary>Tells the window the speed the session took over.</summary>
    Private Sub ApplyWpm(wpm As Integer)
        RaiseEvent OwnWpmAdopted(wpm)
    End Sub

    ''' <summary>A band station's text as the session's style sends it.</summary>
    Private Function DxText(body As String) As String
        Return If(body, "").Trim()
    End Function

    ''' <summary>Where an S&amp;P station of the QSO styles is heard: on the user's RX frequency.</summary>
    Private ReadOnly Property SpStationHz As Long
        Get
            Return If(_vfo IsNot Nothing, _vfo.RxHz, _nextVfoHz)
        End Get
    End Property

#End Region

#Region "Own call discipline and aborts"

    ''' <summary>QSOs in a row the user closed in a run without his own call.</summary>
    Public ReadOnly Property QsosSinceOwnCall As Integer
        Get
            Return _qsosSinceOwnCall
        End Get
    End Property

    Private _qsosSinceOwnCall As Integer

    ''' <summary>Counts a run QSO closed without the own call (a TU, R or EE over while a caller is
    ''' worked); the own call in the over starts the count again. The pile hears the gap.</summary>
    Friend Sub UpdateOwnCallDiscipline(action As QsoUserActionKind, tuThenCq As Boolean, overText As String)
        If Not EffectiveRunMode Then Return
        If OverCarriesMyCall(overText) Then
            _qsosSinceOwnCall = 0
        ElseIf action = QsoUserActionKind.Tu AndAlso Not tuThenCq AndAlso _pool IsNot Nothing AndAlso _pool.HasActive Then
            _qsosSinceOwnCall += 1
        Else
            Return
        End If
        If _pool IsNot Nothing Then _pool.OwnCallGapQsos = _qsosSinceOwnCall
    End Sub

    ''' <summary>Esc: the own transmission stops, what is queued is dropped and the sent marks roll
    ''' back, so the next Enter sends the call and the exchange again.</summary>
    Public Sub AbortTransmissions() Implements IQsoTrainingEngine.AbortTransmissions
        Interlocked.Increment(_ownAbortGeneration)
        _ownTxQueue.Clear()
        Try
            _router?.AbortAll()
        Catch ex As Exception
            LogDiagnostic("Abort failed: " & ex.Message)
        End Try
        ResetInterruptedTxProgress()
    End Sub

    ''' <summary>Rolls back the marks of a transmission that did not go out whole; in S&amp;P my call,
    ''' once delivered, stays sent.</summary>
    Private Sub ResetInterruptedTxProgress()
        HisCallSent = Not EffectiveRunMode AndAlso _myCallDelivered
        ExchSent = False
        TuSent = False
    End Sub

#End Region

#Region "Calls"

    ''' <summary>How far apart two calls are: the edits (a character changed, added or dropped) from
    ''' one to the other.</summary>
    Friend NotInheritable Class CallMatcher
        Friend Function Distance(a As String, b As String) As Integer
            Return Levenshtein(a, b)
        End Function

        Friend Shared Function Levenshtein(a As String, b As String) As Integer
            Dim s = If(a, "").ToUpperInvariant(), t = If(b, "").ToUpperInvariant()
            Dim prev(t.Length) As Integer, cur(t.Length) As Integer
            For j = 0 To t.Length : prev(j) = j : Next
            For i = 1 To s.Length
                cur(0) = i
                For j = 1 To t.Length
                    cur(j) = Math.Min(Math.Min(cur(j - 1) + 1, prev(j) + 1), prev(j - 1) + If(s(i - 1) = t(j - 1), 0, 1))
                Next
                Dim swap = prev : prev = cur : cur = swap
            Next
            Return prev(t.Length)
        End Function
    End Class

    Private ReadOnly _callMatcher As New CallMatcher()

#End Region

#Region "Boards"

    ''' <summary>The leaderboard a run goes on: the contest's name, its band run as a board of its
    ''' own (the DX side is split and always its own), then the run's details.</summary>
    Friend Shared Function BoardName(contest As ClassContestDefinition, details As String, bandRun As Boolean) As String
        Dim name = If(contest?.DisplayName, "")
        If bandRun AndAlso contest IsNot Nothing AndAlso Not contest.SplitDxSide Then name &= " · Band"
        If Not String.IsNullOrEmpty(details) Then name &= " · " & details
        Return name
    End Function

    ''' <summary>The run's id on the online boards: the contest's, with -band for a band run.</summary>
    Friend Shared Function OnlineContestId(contest As ClassContestDefinition, bandRun As Boolean) As String
        If contest Is Nothing Then Return ""
        Return contest.Id & If(bandRun AndAlso Not contest.SplitDxSide, "-band", "")
    End Function

    ''' <summary>Every board id that is ranked online.</summary>
    Friend Shared ReadOnly Property RankedContestIds As List(Of String)
        Get
            Dim ids As New List(Of String)
            For Each c In ClassContestDefinition.ArenaBuiltIns()
                ids.Add(OnlineContestId(c, False))
                If Not c.SplitDxSide Then ids.Add(OnlineContestId(c, True))
            Next
            Return ids
        End Get
    End Property

    ' UK and Crown Dependency calls: G, M and 2 with their regional letters (GM, MW, 2E ...).
    Private Shared ReadOnly _ukCdShape As New Regex("^(G|M|2)[A-Z]?[0-9]", RegexOptions.Compiled)

    ''' <summary>A call of the UK or a Crown Dependency (G/M/2 in all seven entities).</summary>
    Friend Shared Function IsUkCdCall(callsign As String) As Boolean
        Return _ukCdShape.IsMatch(If(callsign, "").Trim().ToUpperInvariant())
    End Function

#End Region

#Region "Session draws and the run frequency"

    ''' <summary>The running session's configuration; Nothing between sessions.</summary>
    Friend ReadOnly Property ActiveSessionConfig As ContestArenaSessionConfig
        Get
            Return _cfg
        End Get
    End Property

    ''' <summary>Paddle logging: a paddle over's call and its TU fill and log the QSO.</summary>
    Public Property AutoLogEnabled As Boolean = True

    ''' <summary>A persona as the session draws its callers (the set's caller source).</summary>
    Friend Function DrawPersona() As QsoPersona
        Return SetCallerFactory()()
    End Function

    ''' <summary>A new station for the set, as <see cref="DrawPersona"/>; Nothing without a session.</summary>
    Friend Function TryNextPersona() As QsoPersona
        If _cfg Is Nothing Then Return Nothing
        Return DrawPersona()
    End Function

    ''' <summary>Alt+Q: from S&amp;P back to the marked run frequency, in Run again. False
    ''' outside a run or without a marked run frequency.</summary>
    Public Function ReturnToCqFrequency() As Boolean
        Dim vfo = _vfo
        If Not _IsRunning OrElse vfo Is Nothing OrElse vfo.CqMarkerHz = 0 Then Return False
        VfoHz = vfo.CqMarkerHz
        vfo.SetMode(ArenaOperatingMode.Run)
        Return True
    End Function

#End Region

End Class
End Namespace
