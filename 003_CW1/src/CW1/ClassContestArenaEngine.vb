Imports System.Threading

Namespace CW1
Partial Public Class ClassContestArenaEngine
    Implements IQsoTrainingEngine

#Region "QSO style training"

    '''<summary>A transmission hands the over back when it ends with K, KN, BK,
    ''' AR or a query such as HW?, CPY? or ?.</summary>
    Friend Shared Function OverHandsOver(text As String) As Boolean
        Dim toks = StripKeyingMarkup(If(text, "")).ToUpperInvariant().Split(" "c, StringSplitOptions.RemoveEmptyEntries)
        If toks.Length = 0 Then Return False
        ' Angle brackets are trimmed, so prosign markup like <KN> or <AR> counts the same as plain
        ' KN or AR. Empty text has no tokens and returns False.
        Select Case toks(toks.Length - 1).Trim("<"c, ">"c)
            Case "K", "KN", "BK", "AR", "HW", "HW?", "CPY?", "CPI?", "?" : Return True
        End Select
        ' "HW ?" with the question mark as a separate token.
        Return toks.Length >= 2 AndAlso toks(toks.Length - 2).TrimEnd("?"c) = "HW"
    End Function

    '''<summary>Returns my own name if the keyed text contains it as a word.</summary>
    Private Function NameHeardIn(text As String) As String
        Dim myName = If(_cfg?.MyName, "").Trim().ToUpperInvariant()
        If myName.Length < 2 OrElse String.IsNullOrEmpty(text) Then Return Nothing
        ' This is a whole-word match: "JOHNNY" does not match a name of JOHN. Names shorter than 2
        ' letters are never detected.
        Return If(text.ToUpperInvariant().Split(" "c, StringSplitOptions.RemoveEmptyEntries).Contains(myName), myName, Nothing)
    End Function

    '''<summary>Returns my own callsign if the keyed text contains it as a word.</summary>
    Private Function OwnCallHeardIn(text As String) As String
        Dim myCall = If(_cfg?.MyCall, "").Trim().ToUpperInvariant()
        ' Callsigns shorter than 3 characters are never detected.
        If myCall.Length < 3 OrElse String.IsNullOrEmpty(text) Then Return Nothing
        Return If(text.ToUpperInvariant().Split(" "c, StringSplitOptions.RemoveEmptyEntries).Contains(myCall), myCall, Nothing)
    End Function

    '''<summary>Detects my QTH inside the transmitted text by a substring test.</summary>
    Private Function QthHeardIn(text As String) As Boolean
        Dim m = If(_cfg?.MyQth, "").Trim().ToUpperInvariant()
        If m.Length < 2 OrElse String.IsNullOrEmpty(text) Then Return False
        ' This is a substring test, unlike the name and call checks, so a QTH of several words
        ' still counts when it is sent whole.
        Return text.ToUpperInvariant().Contains(m)
    End Function

    '''<summary>The first RST in the heard text.</summary>
    Private Shared Function RstHeardIn(text As String) As String
        If String.IsNullOrEmpty(text) Then Return ""
        For Each Tok In text.ToUpperInvariant().Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            Dim R As String = ""
            ' Only the first token that parses as an RST is used. Later reports are ignored.
            If ClassCwIntentParser.TryReadRst(Tok, R) Then Return R
        Next
        Return ""
    End Function

    '''<summary>Exchange brevity of the operator (0 = chatty, 1 = terse) from the
    ''' transmitted text — exchanges only. The EMA drives the length of the
    ''' partner's next exchange.</summary>
    Private Sub ObserveUserStyle(text As String, action As QsoUserActionKind, sentName As Boolean, sentQth As Boolean)
        If (action <> QsoUserActionKind.HisCallAndExchange AndAlso
            action <> QsoUserActionKind.ExchangeOnly) OrElse String.IsNullOrWhiteSpace(text) Then Return
        Dim Words = text.Split(" "c, StringSplitOptions.RemoveEmptyEntries).Length
        Dim brevity = 0.5
        If sentName Then brevity -= 0.25
        If sentQth Then brevity -= 0.2
        If Words <= 4 Then brevity += 0.3
        If Words >= 9 Then brevity -= 0.15  ' long exchange — chatty
        ' Example: name and QTH sent in 3 words gives 0.5 - 0.25 - 0.2 + 0.3 = 0.35. The raw score
        ' runs from -0.1 to 0.8, so the clamp only ever lifts the low end to 0.
        brevity = Math.Max(0R, Math.Min(1R, brevity))
        ' The first sample is taken as it is; after that the new value weighs 0.4. Example: a
        ' previous 0.8 and a new 0.35 give 0.48 + 0.14 = 0.62.
        _userBrevityEma = If(_userStyleSamples = 0, brevity, 0.6 * _userBrevityEma + 0.4 * brevity)
        _userStyleSamples += 1
    End Sub

    '''<summary>The exchange element the partner still misses from the user, or
    ''' nothing: RST first; in the standard style with a talkative partner also
    ''' NAME and QTH; in the ragchew style NAME.</summary>
    Private Function ComputeMissingElement(parsed As CwParsedTransmission) As String
        If parsed.Action <> QsoUserActionKind.HisCallAndExchange AndAlso
           parsed.Action <> QsoUserActionKind.ExchangeOnly Then Return Nothing
        ' A missing RST is asked for first, in every style.
        If Not _userCumRst Then Return "RST"
        Dim Partner = PartnerOp()
        ' With no partner, the verbosity test is not True, so NAME and QTH are not asked for.
        If _cfg.Style.Id = "standard" AndAlso Partner?.Persona.Verbosity >= 2 Then
            If Not _userCumName Then Return "NAME"
            If Not _userCumQth Then Return "QTH"
        ElseIf _cfg.Style.Id = "ragchew" AndAlso Not _userCumName Then
            Return "NAME"
        End If
        Return Nothing
    End Function

    '''<summary>True when the text ends with the closing dits "E E", optionally
    ''' preceded by TU and followed by BK, K, KN or SK.</summary>
    Private Shared Function EndsWithClosingDits(text As String) As Boolean
        ' "TU E E K" and "5NN EE" match. "TREE" does not, because the first E must follow a space
        ' or the start of the text.
        Return System.Text.RegularExpressions.Regex.IsMatch(
            (If(text, "")).Trim().ToUpperInvariant(), "(?:^|\s)(?:TU\s*)?E\s*E(?:\s+(?:BK|K|KN|SK))?$")
    End Function

    '''<summary>Within the courtesy window the arena still answers a bare query
    ''' (at most three times). A query element always gets an answer.</summary>
    Private Function CourtesyWindowAnswers(action As QsoUserActionKind, queryElement As String) As Boolean
        If _courtesyCaller Is Nothing OrElse DateTime.UtcNow > _courtesyUntilUtc OrElse
           _courtesyReplies >= 3 Then Return False
        If Not String.IsNullOrWhiteSpace(queryElement) Then Return True
        Select Case action
            Case QsoUserActionKind.Agn, QsoUserActionKind.QuestionMark,
                 QsoUserActionKind.NrQuery, QsoUserActionKind.CallQuery,
                 QsoUserActionKind.HowCopy
                ' Bare query — no callsign, no RST.
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Sub ShowMacroHintOnce()
        If _macroHintShown Then Return
        ' The flag is set before posting, so the note appears only once.
        _macroHintShown = True
        PostNote("YOUR CQ IS THE F1 MACRO — EDIT IT UNDER MACROS (RIGHT-CLICK F1)")
    End Sub

    '''<summary>Contest only: now and then a second station calls at the tail of
    ''' the current caller. Never for SP stations. The timer belongs to the
    ''' transmission's generation: any newer own over disarms it.</summary>
    Private Sub MaybeSpawnTailEnder(ct As CancellationToken)
        If _cfg Is Nothing Then Return
        ' In search-and-pounce without a VFO there are no tail-enders.
        If _vfo Is Nothing AndAlso _cfg.QsoMode = QsoTrainerMode.SearchPounce Then Return
        If _currentQsoIsSp OrElse _rnd.NextDouble() >= StationPolicy.TailEndShare(QsoLevel.PoliteHalfDuplex) Then Return
        Dim Stamp = _lastOwnTxUtc
        Dim DelayMs = StationPolicy.TailEndDelayMs(_rnd)
        Task.Run(Async Function()
                     Await Task.Delay(DelayMs, ct)
                     ' The stamp must lie in the past and must still match, so any own over sent
                     ' after arming cancels this caller.
                     If ct.IsCancellationRequested OrElse Not (DateTime.UtcNow > _lastOwnTxUtc) Then Return
                     ' Only if nothing else happened in between.
                     If ct.IsCancellationRequested OrElse _lastOwnTxUtc <> Stamp OrElse _userBusy OrElse
                        _qsoBand Is Nothing OrElse _vfo Is Nothing OrElse Not _splitBelowDisturb OrElse
                        _pool?.Current Is Nothing OrElse Not _pool.Current.Op.State = QsoOperatorState.Cqing Then Return
                     ' Fewer tail-enders when the band is full.
                     If _rnd.NextDouble() > Math.Min(0.9R, _qsoBand.FillRatio + 10R / Activity) Then Return
                     Dim Relief = StationPolicy.ReliefDialOffsetHz(_rnd)
                     ' The tail-ender sits at the current caller's TX frequency plus a random
                     ' relief offset.
                     Dim St = New ClassArenaBandStation(CreateQsoPersona(False), Nothing, _pool.Current.FrequencyHz + Relief) _
                                  With {.LeaveAfterCqs = StationPolicy.LeaveAfterCqs}
                     LogLine("··", St.Persona.Callsign & " IS CALLING IN THE TAIL END TOO")
                     Await _qsoBand.PlayStation(St, DxText($"CQ CQ TEST {St.Persona.Callsign} {St.Persona.Callsign} TEST"))
                 End Function, ct)
    End Sub

    '''<summary>Activator tip: with a reference-based QTH style and no QTH entered,
    ''' the user is asked once to enter the summit or park reference.</summary>
    Private Sub ShowActivatorRefHintOnce()
        ' The hint needs a band and a style whose QTH is a reference.
        If _activatorRefHintShown OrElse _band Is Nothing OrElse Not _cfg.Style.QthIsReference OrElse
           Not String.IsNullOrWhiteSpace(_cfg.MyQth) Then Return
        _activatorRefHintShown = True
        PostNote("YOUR CQ MAKES YOU THE ACTIVATOR — ENTER YOUR SUMMIT OR PARK REFERENCE IN MY REF")
    End Sub

    '''<summary>A copy of the pile-up taken under lock, so every thread gets a
    ''' consistent view.</summary>
    Friend Function QsoPileUpSnapshot() As List(Of ClassContestCaller)
        SyncLock _qsoPileUp
            Return _qsoPileUp.ToList()
        End SyncLock
    End Function

    Friend Function QsoPileUpJoiners(alreadyWaiting As Integer) As Integer
        ' Zero callers waiting still counts as one, so with MaxVoices 1 there is never room.
        ' MaxVoices 5 with 2 waiting leaves room for 3.
        Dim Room = Math.Max(1, _cfg.MaxVoices) - Math.Max(1, alreadyWaiting)
        If Room <= 0 Then Return 0
        ' Poisson draw by activity, capped at the room left.
        Dim Lambda = Math.Exp(-Math.Max(1, _cfg.Activity) / 2R) : Dim n = 0 : Dim p = 1R
        ' Knuth's Poisson draw: multiply uniform numbers until the product falls to
        ' e^(-Activity/2) or below, and n - 1 is the count. Activity 4 gives a threshold near
        ' 0.135 and a mean of 2 joiners. Activity below 1 is treated as 1.
        Do : n += 1 : p *= _rnd.NextDouble() : Loop While p > Lambda
        Return Math.Min(Room, n - 1)
    End Function

    Private Sub LeavePileUp(caller As ClassContestCaller, reason As String)
        ' Only the list removal is locked; the pool update runs outside the lock.
        SyncLock _qsoPileUp : _qsoPileUp.Remove(caller) : End SyncLock
        _pool?.RemovePartner(caller)
        LogLine("··", $"{caller.Persona.Callsign} LEFT THE PILE-UP ({reason})")
    End Sub

    '''<summary>Picks the caller of the pile-up that best matches the sent
    ''' callsign, within a penalty of 2; otherwise nobody answers. The others keep
    ''' calling.</summary>
    Private Function PickFromQsoPileUp(sentCallText As String) As ClassContestCaller
        Dim Call_ = (If(sentCallText, "")).Trim().ToUpperInvariant()
        ' Without any callsign content every caller would match equally.
        If Not Call_.Any(Function(ch) Char.IsLetterOrDigit(ch)) Then Return Nothing
        Dim Snap = QsoPileUpSnapshot()
        Dim Best As ClassContestCaller = Nothing, bestPenalty = Integer.MaxValue
        For Each c In Snap
            Dim penalty = ClassQsoSimOperator.CallMatchPenaltyWithFragments(Call_, c.Persona.Callsign)
            ' Strict less-than means a tie goes to the caller that comes first in the snapshot.
            If penalty < bestPenalty Then Best = c : bestPenalty = penalty
        Next
        ' An empty pile-up, or a best penalty above 2, picks nobody and leaves every caller
        ' waiting.
        If Best Is Nothing OrElse bestPenalty > 2 Then Return Nothing
        SyncLock _qsoPileUp : _qsoPileUp.Remove(Best) : End SyncLock
        _pool?.AddPartner(Best) : _currentQsoIsSp = False
        ' The waiting count comes from the snapshot taken before the removal.
        LogLine("··", $"PILE-UP: {Best.Persona.Callsign} PICKED, {Snap.Count - 1} WAIT")
        Dim sessionToken = If(_sessionCts?.Token, CancellationToken.None)
        ' The callers left over keep calling.
        For Each Walker In Snap.Where(Function(c) c IsNot Best)
            ' Each leftover caller gets its own task. Without a session these tasks run with
            ' CancellationToken.None.
            Task.Run(Async Function() Await WalkerCallForConstantPressure(Walker, sessionToken), sessionToken)
        Next
        Return Best
    End Function

    Private Sub CallPileUpAfterQso(ct As CancellationToken)
        ' The stamp lets the after-QSO run tell whether a newer own over came in during the delay.
        Dim Stamp = _lastOwnTxUtc : Dim Delay = StationPolicy.TailEndDelayMs(_rnd)
        Task.Run(Function() AfterQsoPileUp.Run(Stamp, Delay, ct), ct)
    End Sub

    '''<summary>Repeat watch on the standing caller: ticks
    ''' <see cref="ClassQsoSimOperator.TickAnswerRepeat"/> in 1.5-s steps while the
    ''' user stays silent. Any newer own over disarms it.</summary>
    Private Sub ArmAnswerRepeatWatch(op As ClassQsoSimOperator, ct As CancellationToken,
                                     Optional afterBareCall As Boolean = False)
        ' The repeat watch and the double-recovery nudge share one generation counter. Arming
        ' either one retires every older watch of both kinds.
        Dim Stamp = _lastOwnTxUtc, Gen = Interlocked.Increment(_repeatWatchGen)
        Dim Policy = StationPolicy
        Task.Run(Async Function()
                     ' After a bare call the first tick waits 10 s. Otherwise the loop starts at
                     ' once.
                     Await Task.Delay(If(afterBareCall, 10000, 0), ct)
                     While Not ct.IsCancellationRequested AndAlso Gen = _repeatWatchGen AndAlso
                           _lastOwnTxUtc = Stamp AndAlso IsCurrentPartner(op)
                         Await Task.Delay(1500, ct)
                         ' The state is checked again after each 1.5-s wait, because an own over
                         ' or a newer watch may have come in meanwhile.
                         If ct.IsCancellationRequested Or Gen <> _repeatWatchGen Or
                            _lastOwnTxUtc <> Stamp Then Return
                         ' No tick while the user is keying. The loop condition is still checked
                         ' again on the next pass.
                         If _userBusy Then Continue While
                         If op.TickAnswerRepeat(Policy, afterBareCall) Then Exit While
                     End While
                 End Function, ct)
    End Sub

    '''<summary>Nudge watch for a partner that has gone quiet; disarmed by any
    ''' newer own over or when the partner changes.</summary>
    Private Sub ArmDoubleRecoveryNudge(op As ClassQsoSimOperator)
        If op Is Nothing OrElse Not IsRunning OrElse _sessionCts Is Nothing Then Return
        Dim Ct = _sessionCts.Token : Dim Stamp = _lastOwnTxUtc
        Dim Gen = Interlocked.Increment(_repeatWatchGen)
        Dim Policy = StationPolicy
        Task.Run(Async Function()
                     While Not Ct.IsCancellationRequested AndAlso Gen = _repeatWatchGen AndAlso
                           _lastOwnTxUtc = Stamp AndAlso IsCurrentPartner(op)
                         Await Task.Delay(1500, Ct)
                         If Ct.IsCancellationRequested Or Gen <> _repeatWatchGen Or
                            _lastOwnTxUtc <> Stamp Or Not IsCurrentPartner(op) Then Return
                         If _userBusy Then Continue While
                         ' The nudge only ticks while the partner is Gone. A partner in any other
                         ' state ends the watch, and so does a tick that returns True.
                         If op.State <> QsoOperatorState.Gone OrElse op.TickAnswerRepeat(Policy) Then Exit While
                     End While
                 End Function, Ct)
    End Sub

    '''<summary>Persona line for the event log — once per station: callsign, name,
    ''' QTH, country, speed, RST, verbosity, cut numbers and reference.</summary>
    Private Sub LogPersonaOnce(op As ClassQsoSimOperator)
        If op Is Nothing OrElse ReferenceEquals(_loggedPersonaFor, op) Then Return
        _loggedPersonaFor = op : With op.Persona
            LogLine("OP", $"STATION {.Callsign}  NAME {.OpName}  QTH {.QthText}  {.Country}  " &
                          $"{.Wpm}WPM  TRUE-RST {.RstGiven}  VERBOSITY {.Verbosity}  " &
                          $"CUT {If(.PrefersCutNumbers, "Y", "N")}  REF {.Reference}")
        End With
    End Sub

    Private Sub ClearOperator()
        Dim Called = PartnerCaller() : Dim finished = Called?.Op
        ' A finished, not yet logged partner is kept for the log entry.
        If finished IsNot Nothing AndAlso finished.State = QsoOperatorState.Done AndAlso
           finished IsNot _loggedOp Then
            _completedOp = finished : _completedEntryCall = _lastSentHisCall
            ' When no timing ran, the QSO counts 0 seconds.
            _completedQsoSeconds = If(_qsoTiming, (DateTime.UtcNow - _qsoStartUtc).TotalSeconds, 0)
        End If
        If QsoEndedOnSpSide Then _HisCallSent = False : _ExchSent = False : _TuSent = False : _myCallDelivered = False
        DropPartner(Called) : _qsoTiming = False : _userCumRst = False : _userCumName = False : _userCumQth = False : _userCumNr = False
        _handOverNoteShown = False
        ' With a VFO no station is respawned. The user tunes the band instead.
        If _vfo IsNot Nothing Then Return
        Select Case _cfg.QsoMode
            Case QsoTrainerMode.SearchPounce : SpawnCqingOperator(StationPolicy.RespawnDelayMs(_rnd))
            Case QsoTrainerMode.AutoMode : StartAutoIdleWatch()
        End Select
    End Sub

    Private Sub SpawnCqingOperator(initialDelayMs As Integer)
        If Not IsRunning OrElse _sessionCts Is Nothing Then Return
        Dim Ct = _sessionCts.Token
        Task.Run(Async Function()
                     Await Task.Delay(initialDelayMs, Ct)
                     Await DriveQsoLoop(Ct)
                 End Function, Ct)
    End Sub

    Private Sub StartSpStation(caller As ClassContestCaller, sessionCt As CancellationToken)
        ' Only one SP station runs at a time.
        StopSpStation()
        If _qsoBand Is Nothing Then _qsoBand = New ClassArenaBand(_rnd, Nothing)
        ' The station stays quiet until it decides to CQ by itself.
        Dim Station = New ClassArenaBandStation(caller.Persona, caller.Op, SpStationHz) With {
            .LeaveAfterCqs = StationPolicy.LeaveAfterCqs, .StartDelayMs = 0, .Amplitude = caller.Amplitude}
        _qsoBand.Add(Station) : _spStation = Station
        ' The linked source stops the station with the session. StopSpStation can also stop it
        ' alone.
        Dim Cts = CancellationTokenSource.CreateLinkedTokenSource(sessionCt) : _spStationCts = Cts
        ' Marks of the last overs on both sides; see SpMayCq.
        _spOwnMark = _lastPartnerTxUtc : _spUserMark = _lastOwnTxUtc
        Dim bandContext As New ArenaBandContext() With {
            .Band = _qsoBand, .StyleId = _cfg.Style.Id, .Rnd = _rnd,
            .Log = AddressOf LogLine, .UserTransmitting = Function() QsoUserBusy,
            .PlayStation = Function(st, body) PlaySpCqAsync(caller, Me.DxText(body)),
            .MayCq = Function(st) SpMayCq(caller),
            .StationLeft = Sub(st) SpStationLeft(st, caller)
        }
        Dim Ct = Cts.Token
        Task.Run(Function() Station.RunLifeAsync(bandContext, Ct), Ct)
    End Sub

    Private Sub StopSpStation()
        ' The field is cleared before Cancel, so a station started later keeps its own source.
        ' Cancel on a disposed source throws, and that is swallowed here.
        Dim c = _spStationCts : _spStationCts = Nothing : Try : c?.Cancel() : Catch : End Try : c?.Dispose()
        Dim station = _spStation : _spStation = Nothing
        If station IsNot Nothing Then _qsoBand?.Remove(station)
    End Sub

    '''<summary>The SP station may CQ only while it is the current partner, CQing,
    ''' nobody is transmitting, and neither side has sent since the last check.
    ''' Otherwise the marks are refreshed.</summary>
    Private Function SpMayCq(caller As ClassContestCaller) As Boolean
        Dim Op = caller.Op
        Dim May = IsRunning AndAlso IsCurrentPartner(Op) AndAlso
                  Op.State = QsoOperatorState.Cqing AndAlso Not QsoUserBusy AndAlso
                  Not QsoPartnerSounding AndAlso
                  _lastPartnerTxUtc = _spOwnMark AndAlso _lastOwnTxUtc = _spUserMark
        ' Refreshing the marks on a refusal means the next check only passes after a full quiet
        ' interval with no over from either side.
        If Not May Then _spOwnMark = _lastPartnerTxUtc : _spUserMark = _lastOwnTxUtc
        Return May
    End Function

    Private Sub SpStationLeft(st As ClassArenaBandStation, caller As ClassContestCaller)
        ' Events from an SP station that has already been replaced are ignored.
        If Not IsRunning OrElse Not ReferenceEquals(_spStation, st) Then Return
        Dim Op = caller.Op
        If Not IsCurrentPartner(Op) OrElse Op.State <> QsoOperatorState.Cqing Then Return
        ' Gone is set before ClearOperator, which only keeps Done partners for the log.
        Op.State = QsoOperatorState.Gone : PostNote(Op.Persona.Callsign & " QSYED — NEW STATION SOON") : ClearOperator()
    End Sub

    '''<summary>Share of band stations that are not heard; none for beginners.</summary>
    Friend Function QsoBandUnheardShare() As Double
        ' At every level except beginner, 15 % of band stations are not heard.
        Return If(QsoLevel.Id = "beginner", 0, 0.15)
    End Function

    '''<summary>Whether an own over of this kind engages a band station.</summary>
    Private Shared Function QsoOverEngagesBandStation(action As QsoUserActionKind) As Boolean
        Select Case action
            Case QsoUserActionKind.MyCall, QsoUserActionKind.HisCallOnly,
                 QsoUserActionKind.HisCallAndExchange, QsoUserActionKind.ExchangeOnly,
                 QsoUserActionKind.Agn, QsoUserActionKind.QuestionMark,
                 QsoUserActionKind.NrQuery, QsoUserActionKind.CallQuery, QsoUserActionKind.HowCopy : Return True
            Case Else : Return False
        End Select
    End Function

    '''<summary>Leaves the partner behind and disarms the repeat watches. No
    ''' ClearOperator here.</summary>
    Private Sub LeavePartnerBehind(caller As ClassContestCaller)
        ' Bumping the generation retires both the repeat watch and the nudge watch.
        Interlocked.Increment(_repeatWatchGen)
        _pool?.LeaveBandCallerBehind(caller)
    End Sub

    '''<summary>Auto mode: watches for an idle partner and hands over to other
    ''' CQing stations.</summary>
    Private Sub StartAutoIdleWatch()
        If _cfg Is Nothing OrElse Not _cfg.IsQsoStyle OrElse _cfg.QsoMode <> QsoTrainerMode.AutoMode OrElse
           _sessionCts Is Nothing Then Return
        Dim ct = _sessionCts.Token

        Dim Gen = Interlocked.Increment(_autoIdleWatchGen)
        ' The user's silence: after eight seconds a station calls CQ.
        Dim idle As New AutoIdleContext(Nothing) With {.StartToken = ct, .StartGeneration = Gen, .StartEngine = Me}
        Task.Run(Function() idle.RunIdleWatchAsync(), ct)
        Task.Run(Async Function()
                     While Not ct.IsCancellationRequested AndAlso _cfg IsNot Nothing AndAlso
                           _qsoMode = QsoTrainerMode.AutoMode AndAlso Gen = _autoIdleWatchGen AndAlso
                           Not DueNow(_autoIdleWatch, _autoIdle)
                         Await Task.Delay(500, ct)
                     End While
                     If ct.IsCancellationRequested OrElse _cfg Is Nothing OrElse Gen <> _autoIdleWatchGen OrElse
                        _qsoMode <> QsoTrainerMode.AutoMode Then Return

                     Dim CurrentPartner = PartnerCaller()?.Op : NotePartnerIdle()
                     ' If the partner the idle watch is labelled with is still current, this watch
                     ' ends.
                     If ReferenceEquals(_autoIdleWatch, CurrentPartner) Then Return
                     ' A partner that has been warned of a timeout keeps its time until GoneAtUtc.
                     If CurrentPartner IsNot Nothing AndAlso IsCurrentPartner(CurrentPartner) AndAlso
                        CurrentPartner.State = QsoOperatorState.Pot AndAlso CurrentPartner.TimeoutsWarned AndAlso
                        DateTime.UtcNow < CurrentPartner.GoneAtUtc Then Return
                     BeginPartnerQso()

                     Do
                         If Not ct.IsCancellationRequested AndAlso IsRunning AndAlso _cfg.QsoMode = QsoTrainerMode.AutoMode Then
                             Dim Pool = PartnerQsoImpl()?.ActivePool
                             Dim Candidates = If(Pool, New List(Of ClassQsoSimOperator)).ToList() _
                                 .Where(Function(op) Not ReferenceEquals(op, _autoIdleWatch) AndAlso
                                        op.State = QsoOperatorState.Cqing AndAlso
                                        ((_qsoBand?.IsInSet(op) = True OrElse
                                (op.Primary AndAlso op IsNot _logPartner)) OrElse
                               (_cfg.QsoMode = QsoTrainerMode.AutoMode AndAlso
                                _autoIdleWatch Is Nothing AndAlso
                                (DirectCast(Nothing, ClassQsoSimOperator) IsNot _logPartner AndAlso
                                 op Is _logPartner) OrElse
                               (op.SplitInterest AndAlso op IsNot _logPartner)))).ToList()
                             ' Total is counted before the trimming, so the note reports every
                             ' candidate on the split.
                             Const Grace = 3 : Dim Total = Candidates.Count
                             While Pool IsNot Nothing AndAlso Candidates.Count > Grace AndAlso
                                   _rnd.Next(Candidates.Count) >= Grace AndAlso Pool.Remove(Candidates(Grace)) : Candidates.RemoveAt(Grace) : End While
                             ' The state is checked again after trimming. A replaced pool or a
                             ' newer watch ends this run.
                             If ct.IsCancellationRequested OrElse Gen <> _autoIdleWatchGen OrElse
                                Not IsRunning OrElse _cfg.QsoMode <> QsoTrainerMode.AutoMode OrElse
                                PartnerQsoImpl()?.ActivePool IsNot Pool Then Return

                             ReleaseAutoIdleWatchLabel($" FOR BREAK ({Total} ON THE SPLIT)")
                             ' Only candidates still in the pool are left behind.
                             For Each Op In Candidates.Where(Function(c) Pool?.Contains(c) = True)
                                 Pool?.Leave(Op, "BEHIND")
                             Next
                         End If
                         ' Fresh jitter on each tick.
                         Await Task.Delay(1000 + _rnd.Next(61), ct)
                     Loop Until ct.IsCancellationRequested OrElse Gen <> _autoIdleWatchGen OrElse
                                _cfg Is Nothing OrElse _qsoMode <> QsoTrainerMode.AutoMode
                 End Function, ct)
    End Sub

    '''<summary>The operator whose truth the log entry is graded against: the
    ''' completed partner while the current one has not sent an exchange yet, or
    ''' when the entered call names the completed one; otherwise the current
    ''' partner, or Nothing.</summary>
    Private Function OperatorForLog(fields As QsoEntryFieldsSnapshot) As ClassQsoSimOperator
        Dim completed = _completedOp, p = PartnerOp()
        Dim entered = (If(fields.Callsign, "")).Trim().ToUpperInvariant()
        ' Example: the previous partner is logged as K1ABC while a new partner has not yet sent an
        ' exchange. The entry is then graded against K1ABC.
        Return If(completed IsNot Nothing AndAlso
                  (p Is Nothing OrElse Not p.HasSentExchange OrElse
                   entered = completed.Persona.Callsign OrElse
                   (_completedEntryCall.Length > 0 AndAlso entered = _completedEntryCall)),
               completed, p)
    End Function

    '''<summary>Grades a log entry against its truth: callsign, RST, name and QTH
    ''' by QSO style.</summary>
    Private Sub GradeQsoEntry(entry As QsoLogEntry)
        entry.CallOk = entry.Callsign = entry.TrueCall
        ' TrueRst is the persona's RstGiven as text, so the typed RST is normalized before the
        ' compare.
        entry.RstOk = NormalizeRst(entry.RstRcvd) = entry.TrueRst
        Select Case _cfg.Style.Id
            Case "standard", "ragchew"
                ' An unknown true name expects an empty field.
                entry.NameOk = If(entry.TrueName.Length = 0, entry.OpName.Length = 0,
                                  entry.OpName = entry.TrueName.ToUpperInvariant())
                ' The QTH matches the true QTH or its alternative.
                entry.QthOk = If(entry.TrueQth.Length = 0, entry.Qth.Length = 0,
                                 entry.Qth = entry.TrueQth.ToUpperInvariant() OrElse
                                 (entry.TrueQthAlt.Length > 0 AndAlso entry.Qth = entry.TrueQthAlt.ToUpperInvariant()))
            Case "sota"
                ' The name is not graded; the reference is compared by key.
                entry.NameOk = True
                Dim Ref = QsoPersona.ReferenceKey(entry.Qth)
                ' When no reference is required, TrueQth is empty. An empty field then passes, or
                ' one matching the alternative reference key.
                entry.QthOk = If(entry.TrueQth.Length > 0,
                                 Ref = QsoPersona.ReferenceKey(entry.TrueQth),
                                 Ref.Length = 0 OrElse (entry.TrueQthAlt.Length > 0 AndAlso
                                                        Ref = QsoPersona.ReferenceKey(entry.TrueQthAlt)))
            Case Else : entry.NameOk = True : entry.QthOk = True
        End Select
    End Sub

    Private Sub LogQsoStyleQso(fields As QsoEntryFieldsSnapshot)
        Dim Entry As New QsoLogEntry With {
            .TimeUtc = DateTime.UtcNow, .Callsign = fields.Callsign.Trim().ToUpperInvariant(),
            .RstSent = fields.RstSent.Trim(), .RstRcvd = fields.RstRcvd.Trim(),
            .OpName = fields.OpName.Trim().ToUpperInvariant(), .Qth = fields.Qth.Trim().ToUpperInvariant(),
            .Comment = (If(fields.Comment, "")).Trim()}
        Dim Partner = OperatorForLog(fields)
        If Partner IsNot Nothing Then
            With Partner.Persona
                Entry.HasTruth = True : Entry.TrueCall = .Callsign : Entry.TrueRst = .RstGiven.ToString()
                Entry.TrueName = .OpName
                Entry.TrueQth = If(_cfg.Style.QthIsReference, .Reference, .QthText)
                Select Case _cfg.Style.Id
                    Case "standard", "ragchew"
                        ' Name and QTH only count once the partner has sent them.
                        If Not Partner.RevealedName Then Entry.TrueName = ""
                        ' Once revealed, the persona's Qth is accepted as an alternative to
                        ' TrueQth.
                        If Partner.RevealedQth Then Entry.TrueQthAlt = .Qth Else Entry.TrueQth = ""
                    Case "sota"
                        Entry.TrueQth = If(Partner.RequiresReference, .Reference.ToUpperInvariant(), "")
                        Entry.TrueQthAlt = .Reference
                End Select
                GradeQsoEntry(Entry)
                ' A QSO only counts as clean when all four fields grade OK.
                If Entry.CallOk AndAlso Entry.RstOk AndAlso Entry.NameOk AndAlso Entry.QthOk Then _cleanQsos += 1
            End With
        End If
        ' A completed partner adds its stored seconds once and is then cleared. Otherwise the
        ' running timer is used.
        If Partner IsNot Nothing AndAlso ReferenceEquals(Partner, _completedOp) Then _totalQsoSeconds += _completedQsoSeconds : _completedOp = Nothing : _completedEntryCall = "" : _completedQsoSeconds = 0 _
        Else If _qsoTiming Then _totalQsoSeconds += (DateTime.UtcNow - _qsoStartUtc).TotalSeconds
        ' Recording the logged operator stops ClearOperator from keeping this partner again.
        If Partner IsNot Nothing Then _loggedOp = Partner
        Entry.BandMeters = CurrentLogBandMeters() : _sessionLog.Add(Entry) : _serial += 1
        _HisCallSent = False : _ExchSent = False : _TuSent = False : _lastSentHisCall = "" : _deliveredCall = "" : _exchangeDelivered = False : _tuDelivered = False : _deliveredLoggedCall = "" : _myCallDelivered = False
        ' The frequency is stored under lock, keyed by the entry object.
        If _vfo IsNot Nothing Then SyncLock _logFrequencies : _logFrequencies(Entry) = _vfo.TxHz : End SyncLock
        LogQsoStyleEntry(Entry) : Post(Sub() OnLogFilled(EventArgs.Empty))
    End Sub

    '''<summary>Log line comparing the entry with the truth — OK or ERR per field;
    ''' in the standard style an empty name or QTH field shows MISSING.</summary>
    Private Sub LogQsoStyleEntry(entry As QsoLogEntry)
        If Not entry.HasTruth Then LogLine("LOG", $"{entry.Callsign}  (no truth — manual log)") : Return
        Dim Verdict = Function(ok As Boolean) If(ok, "OK ", "ERR")
        Dim Cutoff = _cfg.Style.Id = "standard"
        ' MISSING shows only in the standard style, and only for an empty field that failed.
        Dim Name = If(Cutoff AndAlso Not entry.NameOk AndAlso entry.OpName.Length = 0, "MISSING", Verdict(entry.NameOk))
        Dim Qth = If(Cutoff AndAlso Not entry.QthOk AndAlso entry.Qth.Length = 0, "MISSING", Verdict(entry.QthOk))
        Dim Vfo = LoggedFrequencyHz(entry) : Dim Trace = If(Vfo > 0, $"  FREQ {ClassArenaVfo.Format(Vfo)}", "")
        LogLine("LOG", $"CALL {entry.Callsign} vs {entry.TrueCall} [{Verdict(entry.CallOk)}]  " &
                       $"RST {entry.RstRcvd}/{entry.TrueRst} [{Verdict(entry.RstOk)}]  " &
                       $"NAME '{entry.OpName}'/'{entry.TrueName}' [{Name}]  " &
                       $"QTH '{entry.Qth}'/'{entry.TrueQth}' [{Qth}]" & Trace)
    End Sub

#End Region

#Region "Set mode"
    '''<summary>The station set the arena draws its callers from for the run;
    ''' one station per call.</summary>
    Friend ReadOnly Property StationSet As ClassArenaStationSet
        Get
            Return _set
        End Get
    End Property

    '''<summary>Mean run length in minutes: 20 to 60, by the fill ratio [0..1].</summary>
    Friend Shared Function MeanRunMinutes(fill As Double) As Double
        ' Example: fill 0.5 gives 40 minutes. Values outside 0 to 1 are clamped first.
        Return 20 + 40 * Math.Max(0, Math.Min(1, fill))
    End Function

    '''<summary>Sets up the station set when the band is enabled.</summary>
    Private Sub StartStationSet(cfg As ContestArenaSessionConfig, band As ClassArenaBand)
        StopStationSet()
        If Not cfg.BandEnabled OrElse band Is Nothing Then Return
        Dim NewSet = New ClassArenaStationSet(_rnd, Nothing, True)
        _set = NewSet
        ' The handler is kept in a field so the same delegate can be detached later.
        _setBandHandler = Sub(st) NewSet.OnStationLeft(st)
        AddHandler band.StationRemoved, _setBandHandler
        LogSetup("STATION SET ON — ONE STATION PER CALL FOR THE RUN, EVERY ROLE DRAWS FROM IT" &
                 If(cfg.Contest?.Kind = ContestExchangeKind.ItuZone,
                    " (IARU HQ STATIONS: ONE PER BAND)", ""))
    End Sub

#End Region
End Class
End Namespace
