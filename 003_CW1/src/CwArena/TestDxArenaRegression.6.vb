' Regression checks for the contest arena and QSO trainer: cut-number formatting, Enter-key advice
' after a post-log fill, the automatic CALL-box log, log grading and edits, and the one-time move
' of stored band profiles. Each test builds a real engine, then uses reflection helpers (GetField,
' SetField, InvokePrivate) to seed the private pool, flags and log. It then calls the same public
' or private steps the live session would, in the order a real QSO runs them. Results go through
' Check with a message that often embeds the observed value, and EndFixture closes each engine the
' test creates.
Option Strict On
Option Explicit On
Imports System.Reflection

Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>
    ''' Trace for the defaults: 7 pads to "007" and each 0 becomes T, giving "TT7"; 42 pads to
    ''' "042", giving "T42"; 100 gives "1TT"; 999 gives "NNN". One-to-A is off by default, so 1
    ''' stays "TT1".
    ''' </summary>
    Private Sub TestCutNumbers()

        ' ----- The cut number style and its switches -----
        Dim style As QsoCutNumberStyle = New QsoTrainerSettings().CutStyle()
        Check("cut defaults: leading zeros, 0=T, 9=N, no 1=A",
              style.FormatSerial(7) = "TT7" AndAlso style.FormatSerial(42) = "T42" AndAlso
              style.FormatSerial(100) = "1TT" AndAlso style.FormatSerial(999) = "NNN" AndAlso
              style.Cut("599") = "5NN" AndAlso style.FormatSerial(1) = "TT1")

        ' With padding off, 90 stays two digits and becomes "NT", while 7 and 42 keep no letters
        ' because they contain no 0 or 9.
        Dim untouched As New QsoCutNumberStyle() With {.LeadingZeros = False}
        Check("cut without leading zeros",
              untouched.FormatSerial(7) = "7" AndAlso
              untouched.FormatSerial(42) = "42" AndAlso untouched.FormatSerial(90) = "NT")

        ' 11 becomes "AA", but a lone unpadded 1 or 9 must stay a digit, so a single-digit serial
        ' is never sent as a bare letter.
        Dim oneA As New QsoCutNumberStyle() With {.LeadingZeros = False, .OneAsA = True}
        Check("an unpadded single digit is never a lone cut letter",
              oneA.FormatSerial(1) = "1" AndAlso oneA.FormatSerial(9) = "9" AndAlso
              oneA.FormatSerial(11) = "AA")

        ' With both zero and nine switches off, padding still happens ("007") and "599" passes
        ' through unchanged. The inline style turns on only OneAsA, so 1 pads to "001" and then
        ' reads "TTA".
        Dim raw As New QsoCutNumberStyle() With {.ZeroAsT = False, .NineAsN = False}
        Check("cut letters can be switched off one by one",
              raw.FormatSerial(7) = "007" AndAlso raw.Cut("599") = "599" AndAlso
              (New QsoCutNumberStyle() With {.OneAsA = True}).FormatSerial(1) = "TTA")

        ' ----- Macros, the callers and the engines use the style -----
        Dim macroContext As New QsoMacroContext() With {
            .SentRst = "599", .SerialNumber = 7,
            .CutStyle = New QsoCutNumberStyle() With {.LeadingZeros = False, .NineAsN = False}}
        ' The first context carries a custom style (no padding, no N), so 599 and 7 come out
        ' plain. The second sets no CutStyle and must still produce the default "5NN TT7".
        Check("macros expand # and {SENTRSTCUT} with the user's cut style",
              ClassCwMessageMacros.ExpandMacros("{SENTRSTCUT} #", macroContext).Text = "599 7" AndAlso
              ClassCwMessageMacros.ExpandMacros("{SENTRSTCUT} #",
                  New QsoMacroContext() With {.SentRst = "599", .SerialNumber = 7}).Text = "5NN TT7")

        ' The parser must accept the cut forms produced above, including letter-only serials, or
        ' callers would not answer them as an exchange.
        Check("callers read every cut style as the serial",
              ClassCwIntentParser.CarriesNumericExchange("5NN TTA") AndAlso
              ClassCwIntentParser.CarriesNumericExchange("599 7") AndAlso
              ClassCwIntentParser.CarriesNumericExchange("5NN AA"))

        Dim arena As New ClassContestArenaEngine(New ControlledRouter())
        arena.SetCutNumberStyle(oneA)
        ' Identity check: the engine must hold the very object passed in, not a copy.
        Check("the arena engine keeps the cut style",
              GetField(Of QsoCutNumberStyle)(arena, "_cutStyle") Is oneA)

        Dim trainer = QsoEngine(New ControlledRouter(),
            QsoStyleDefinition.BuiltInStyles().Single(Function(s) s.Id = "standard"),
            QsoTrainerMode.RunMode, Nothing, "DL2CC", "", "")
        ' Passing Nothing must not leave the field empty; the check below expects a default style
        ' that still pads and cuts 7 to "TT7".
        trainer.SetCutNumberStyle(Nothing)
        EndFixture(trainer)
        Check("the QSO engine falls back to the default cut style",
              GetField(Of QsoCutNumberStyle)(trainer, "_cutStyle").FormatSerial(7) = "TT7")

    End Sub

    ''' <summary>
    ''' Replays a run where the QSO is logged before the exchange and TU go out. The Enter advice
    ''' for the next caller must then treat that late send as belonging to the logged QSO.
    ''' </summary>
    Private Sub TestEsmAfterPostLogFill()
        Dim contest = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
        Dim style = QsoStyleDefinition.FromContest(contest)

        Dim arena As New ClassContestArenaEngine(New ControlledRouter())
        SeedEngine(arena, New ContestArenaSessionConfig() With {
            .Style = style, .Contest = contest, .MyCall = "DL2CC"})
        ' The scorer and pool are swapped in by reflection so logging and truth lookup work
        ' without starting a live session.
        SetField(arena, "_scorer", New ClassContestScorer(contest, Nothing))

        ' The token is created already cancelled and every callback is a no-op; the test fills the
        ' pile itself through the private _callers list.
        Dim pool As New ClassContestCallerPool(
            New ContestPoolConfig() With {.Contest = contest, .StyleId = style.Id, .UserCall = "DL2CC", .MaxVoices = 2},
            Nothing, New Threading.CancellationToken(True), Function() Persona("DL8LAS"),
            Sub(m) Exit Sub, Sub(k, d) Exit Sub, Sub(k, d) Exit Sub, Sub() Exit Sub, Sub() Exit Sub)
        SetField(arena, "_pool", pool)

        ' Builds a pile station whose simulated operator starts in the Done state, with the given
        ' caller state.
        Dim newPileCaller = Function(call_ As String, st As ContestCallerState) As ClassContestCaller
                                Dim callerPersona = Persona(call_)
                                Dim sim = New ClassQsoSimOperator(Nothing, callerPersona, style.Id, "DL2CC",
                                                                  QsoOperatorState.Done, contest, True)
                                Return New ClassContestCaller(callerPersona, sim) With {.State = st}
                            End Function
        Dim callers = GetField(Of List(Of ClassContestCaller))(pool, "_callers")
        Dim worked = newPileCaller("DL5BAW/P", ContestCallerState.Active)
        callers.Add(worked)

        ' The operator logs the QSO by hand, then sends the exchange and the TU.
        arena.LogManually(New QsoEntryFieldsSnapshot() With {.Callsign = "DL5BAW/P", .RstSent = "599", .RstRcvd = "599", .OpName = "14"})
        ' Mark the exchange as sent and report it delivered, then do the same for the TU, in that
        ' order, after the manual log.
        SetField(arena, "_ExchSent", True)
        InvokePrivate(arena, "NoteDeliveredExchange", QsoUserActionKind.ExchangeOnly, False, True, "")
        SetField(arena, "_TuSent", True)
        InvokePrivate(arena, "NoteDeliveredExchange", QsoUserActionKind.Tu, False, False, "")

        ' The worked caller leaves the pile.
        worked.State = ContestCallerState.Gone
        ' Mimic a completed QSO: the caller is Gone, out of the list and recorded as
        ' _lastCompleted. loggedCardEnter is only shown in the message, not asserted.
        callers.Remove(worked)
        SetField(pool, "_lastCompleted", worked)
        Dim loggedCardEnter = ClassCwMessageMacros.AdviseEnter(
            arena.BuildEsmState(New QsoEntryFieldsSnapshot() With {.Callsign = "DL5BAW/P", .RstRcvd = "599", .OpName = "14"}))

        ' Another station calls; Enter on its call.
        Dim fill = newPileCaller("YO8KSB", ContestCallerState.Active)
        callers.Add(fill)
        ' A fresh call with nothing sent to it yet must get call plus exchange, not a TU left over
        ' from the logged QSO.
        Dim fillCardEnter = ClassCwMessageMacros.AdviseEnter(arena.BuildEsmState(Fields("YO8KSB")))
        Check($"ESM: a fill sent after the log belongs to the logged QSO — Enter on the next call sends his call + exchange ({fillCardEnter}; on the logged call {loggedCardEnter})",
            fillCardEnter = EsmActionKind.SendHisCallAndExch)

        ' His call and exchange went out.
        SetField(arena, "_HisCallSent", True)
        SetField(arena, "_ExchSent", True)
        SetField(arena, "_TuSent", False)
        SetField(arena, "_lastSentHisCall", "YO8KSB")
        SetField(arena, "_deliveredCall", "YO8KSB")
        InvokePrivate(arena, "NoteDeliveredExchange", QsoUserActionKind.HisCallAndExchange, False, True, "YO8KSB")

        ' With his exchange typed, Enter sends the TU and logs.
        Dim cardEntry = Fields("YO8KSB")
        ' Typing his exchange is what turns the Enter advice from resend into TU and log.
        cardEntry.OpName = "20"
        Dim fillWriteThrough = ClassCwMessageMacros.AdviseEnter(arena.BuildEsmState(cardEntry))
        Check($"ESM: the TU before this exchange belonged to the earlier QSO — Enter in YO8KSB's exchange sends TU and logs ({fillWriteThrough})",
            fillWriteThrough = EsmActionKind.SendTuAndLog)
        ' Log and retire YO8KSB the same way as the first station, so the next QSO starts from a
        ' completed one.
        arena.LogManually(cardEntry)

        callers.Remove(fill)
        SetField(pool, "_lastCompleted", fill)

        ' He answers HA9NC; the call is then corrected to HA9RC.
        SetField(arena, "_HisCallSent", True)
        SetField(arena, "_ExchSent", True)
        SetField(arena, "_TuSent", False)
        SetField(arena, "_lastSentHisCall", "HA9NC")
        SetField(arena, "_deliveredCall", "HA9NC")
        ' HA9NC is what went out; the card is then corrected to HA9RC.
        InvokePrivate(arena, "NoteDeliveredExchange", QsoUserActionKind.HisCallAndExchange, False, True, "HA9NC")

        Dim corrected = Fields("HA9RC")
        ' Asked twice on the same snapshot: before the number is typed the advice must be call
        ' plus exchange again, after "1" is typed it must be TU and log.
        Dim firstEnter = ClassCwMessageMacros.AdviseEnter(arena.BuildEsmState(corrected))
        corrected.OpName = "1"
        Dim loggedEnter = ClassCwMessageMacros.AdviseEnter(arena.BuildEsmState(corrected))
        Check($"ESM: HA9NC corrected to HA9RC with his number typed — Enter sends the corrected call + TU and logs ({loggedEnter}); nothing typed yet, call + exchange again ({firstEnter})",
            loggedEnter = EsmActionKind.SendTuAndLog AndAlso
            firstEnter = EsmActionKind.SendHisCallAndExch)
        ' EndFixture closes the arena; the pool is not ended separately.
        EndFixture(arena)
    End Sub

    ''' <summary>
    ''' Drives the private auto-log steps directly to fix which call the automatic log takes from
    ''' the CALL box versus the keyed call.
    ''' </summary>
    Private Sub TestAutoLogCallBox()
        ' With the automatic QSO log switched on, the CALL box feeds the log.
        Dim contest = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
        Dim style = QsoStyleDefinition.FromContest(contest)
        Dim arena As New ClassContestArenaEngine(New ControlledRouter())
        SeedEngine(arena, New ContestArenaSessionConfig() With {.Style = style, .Contest = contest, .MyCall = "DL2CC"})
        SetField(arena, "_scorer", New ClassContestScorer(contest, Nothing))
        Dim pool As New ClassContestCallerPool(
            New ContestPoolConfig() With {.Contest = contest, .StyleId = style.Id, .UserCall = "DL2CC", .MaxVoices = 2},
            Nothing, New Threading.CancellationToken(True), Function() Persona("DL8LAS"),
            Sub(m) Exit Sub, Sub(k, d) Exit Sub, Sub(k, d) Exit Sub, Sub() Exit Sub, Sub() Exit Sub)
        SetField(arena, "_pool", pool)
        ' Without this switch the auto-log steps under test are not expected to write entries.
        arena.AutoLogEnabled = True

        ' Live reference to the engine's private log, so counts below reflect each step
        ' immediately.
        Dim sessionLog = GetField(Of List(Of QsoLogEntry))(arena, "_sessionLog")
        ' Forwards three strings to UpdateAutoLogEntry in order; the cases below vary which of
        ' them is empty.
        Dim keyed = Sub(typed As String, everything As String, keyedText As String) _
            InvokePrivate(arena, "UpdateAutoLogEntry", typed, everything, keyedText)

        ' Only the first argument is set here and nothing is logged, so an empty third argument
        ' blocks the entry.
        keyed("GM3YOR", "", "")
        Check("AUTO LOG: no call keyed and CALL empty — skipped", sessionLog.Count = 0)
        ' The lowercase box text must be logged upper-cased as "GM3YOR", matched to a station
        ' (HasTruth, CallOk), and carry "14" as the exchange.
        keyed("GM3YOR", "", "gm3yor")
        Check("AUTO LOG: no call keyed — the CALL box is logged (" &
              If(sessionLog.Count > 0, sessionLog(0).Callsign, "none") & ")",
              sessionLog.Count = 1 AndAlso sessionLog(0).Callsign = "GM3YOR" AndAlso
              sessionLog(0).HasTruth AndAlso sessionLog(0).CallOk AndAlso sessionLog(0).OpName = "14")

        ' Here the second argument differs ("K1ZN"), yet the logged call must be K1ZM from the
        ' first and third arguments.
        keyed("K1ZM", "K1ZN", "K1ZM")
        Check("AUTO LOG: a call typed after the keyed one is logged (" &
              If(sessionLog.Count > 1, sessionLog(1).Callsign, "none") & ")",
              sessionLog.Count = 2 AndAlso sessionLog(1).Callsign = "K1ZM" AndAlso
              sessionLog(1).CallOk)

        ' A call keyed after the box entry clears the entry; the completed QSO is logged.
        arena.AutoLogEntryCall = "W1AW"
        ' Keying W1AX after the box held W1AW must empty AutoLogEntryCall, read back on the next
        ' line before logging.
        InvokePrivate(arena, "AutoLogCaptureCall", QsoUserActionKind.HisCallAndExchange, "W1AX", "")
        Dim entryCall = arena.AutoLogEntryCall
        Dim truth = Persona("W1AW") : truth.CqZone = 5
        ' The completed caller's true call is W1AW with zone 5, but the check expects the logged
        ' call to be the keyed W1AX.
        SetField(pool, "_lastCompleted",
                 New ClassContestCaller(truth, New ClassQsoSimOperator(Nothing, truth, style.Id, "DL2CC",
                                        QsoOperatorState.Done, contest, True)) With {.State = ContestCallerState.Gone})
        InvokePrivate(arena, "AutoLogCompletedQso")
        Check("AUTO LOG: a call keyed after the box entry clears it and is logged ('" &
              entryCall & "', " &
              If(sessionLog.Count > 2, sessionLog(2).Callsign, "none") & ")",
              entryCall = "" AndAlso sessionLog.Count = 3 AndAlso sessionLog(2).Callsign = "W1AX")

        ' A box value with "?" counts as partial; the log count must stay at 3.
        keyed("G4IIY", "", "G4?")
        Check("AUTO LOG: a partial call in the box is skipped", sessionLog.Count = 3)

        EndFixture(arena)
    End Sub

    ''' <summary>
    ''' Checks which station a manually logged call is graded against, how a dupe and an unknown
    ''' call are handled, and that edits re-grade in place.
    ''' </summary>
    Private Sub TestLogTruthAndEdits()
        ' ----- Truth for new calls, unknown calls and duplicates -----
        Dim contest = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "iaru")
        Dim style = QsoStyleDefinition.FromContest(contest)
        Dim arena As New ClassContestArenaEngine(New ControlledRouter())
        SeedEngine(arena, New ContestArenaSessionConfig() With {.Style = style, .Contest = contest, .MyCall = "HA3NU"})
        SetField(arena, "_scorer", New ClassContestScorer(contest, Nothing))
        Dim pool As New ClassContestCallerPool(
            New ContestPoolConfig() With {.Contest = contest, .StyleId = style.Id, .UserCall = "HA3NU", .MaxVoices = 2},
            Nothing, New Threading.CancellationToken(True), Function() Persona("DL8LAS"),
            Sub(m) Exit Sub, Sub(k, d) Exit Sub, Sub(k, d) Exit Sub, Sub() Exit Sub, Sub() Exit Sub)
        SetField(arena, "_pool", pool)
        ' Each station's Name holds its number as text, so TrueName can be compared with a typed
        ' number such as "28".
        Dim newPileCaller = Function(call_ As String, nr As Integer) As ClassContestCaller
                                Dim callerPersona = Persona(call_)
                                callerPersona.Name = nr.ToString()
                                Dim sim = New ClassQsoSimOperator(Nothing, callerPersona, style.Id, "HA3NU",
                                                                  QsoOperatorState.Done, contest, True)
                                Return New ClassContestCaller(callerPersona, sim)
                            End Function

        ' VK4CT is set up as already completed, auto-logged and in _loggedCallers; only OK1MNV is
        ' in the live pile.
        Dim worked = newPileCaller("VK4CT", 55)
        Dim newcomer = newPileCaller("OK1MNV", 28)
        GetField(Of List(Of ClassContestCaller))(pool, "_callers").Add(newcomer)
        SetField(pool, "_lastCompleted", worked)
        SetField(arena, "_autoLoggedCaller", worked)
        GetField(Of HashSet(Of ClassContestCaller))(arena, "_loggedCallers").Add(worked)

        Dim sessionLog = GetField(Of List(Of QsoLogEntry))(arena, "_sessionLog")
        ' The typed exchange "V" is wrong, but truth must come from OK1MNV in the pile, not from
        ' the last completed VK4CT.
        arena.LogManually(New QsoEntryFieldsSnapshot() With {.Callsign = "OK1MNV", .RstSent = "599", .RstRcvd = "599", .OpName = "V"})
        Check("a new call is not graded against the already-logged station",
              sessionLog(0).HasTruth AndAlso sessionLog(0).TrueCall = "OK1MNV" AndAlso sessionLog(0).TrueName = "28")
        ' No station in the pile or logged set has DL9ZZZ, so the entry has no truth to grade
        ' against.
        arena.LogManually(New QsoEntryFieldsSnapshot() With {.Callsign = "DL9ZZZ", .RstSent = "599", .RstRcvd = "599", .OpName = "28"})
        Check("a call nobody in the pile has is logged without truth",
              Not sessionLog(1).HasTruth)
        ' VK4CT is not in _callers but is already logged; the dupe must still resolve to that
        ' station.
        arena.LogManually(New QsoEntryFieldsSnapshot() With {.Callsign = "VK4CT", .RstSent = "599", .RstRcvd = "599", .OpName = "55"})
        Check("the same call again keeps its station (dupe)",
              sessionLog(2).HasTruth AndAlso sessionLog(2).TrueCall = "VK4CT")

        ' Editing a logged QSO re-grades just that one; an edit without change returns the entry.
        Dim edited = arena.EditLoggedQso(0, New QsoEntryFieldsSnapshot() With {.Callsign = "OK1MNV", .RstSent = "599", .RstRcvd = "599", .OpName = "28", .Qth = ""})
        Check("an in-place edit re-grades only its own QSO",
              edited Is sessionLog(0) AndAlso sessionLog(0).NameOk AndAlso sessionLog(0).TrueCall = "OK1MNV" AndAlso
              sessionLog(2).Callsign = "VK4CT")
        ' Values identical to the stored entry must return the same object with nothing changed.
        Dim untouched = arena.EditLoggedQso(2, New QsoEntryFieldsSnapshot() With {.Callsign = "VK4CT", .RstSent = "599", .RstRcvd = "599", .OpName = "55", .Qth = ""})
        Check("an unchanged edit returns the entry untouched",
              untouched Is sessionLog(2) AndAlso sessionLog(2).Callsign = "VK4CT")
        EndFixture(arena)

        ' ----- Competition: a busted call is graded against the station worked -----
        Dim race As New ClassContestArenaEngine(New ControlledRouter())
        ' Same contest, but Competition mode, where grading follows the station actually worked.
        SeedEngine(race, New ContestArenaSessionConfig() With {.Style = style, .Contest = contest, .MyCall = "HA3NU", .Mode = ContestArenaMode.Competition})
        SetField(race, "_scorer", New ClassContestScorer(contest, Nothing))
        Dim racePool As New ClassContestCallerPool(
            New ContestPoolConfig() With {.Contest = contest, .StyleId = style.Id, .UserCall = "HA3NU", .MaxVoices = 2},
            Nothing, New Threading.CancellationToken(True), Function() Persona("DL8LAS"),
            Sub(m) Exit Sub, Sub(k, d) Exit Sub, Sub(k, d) Exit Sub, Sub() Exit Sub, Sub() Exit Sub)
        SetField(race, "_pool", racePool)
        Dim racer = newPileCaller("VK4CT", 55)
        racer.State = ContestCallerState.Active
        GetField(Of List(Of ClassContestCaller))(racePool, "_callers").Add(racer)

        Dim raceLog = GetField(Of List(Of QsoLogEntry))(race, "_sessionLog")
        ' VK4CX is one letter off the active VK4CT; the entry must carry VK4CT as truth, fail
        ' CallOk and add no correct QSO.
        race.LogManually(New QsoEntryFieldsSnapshot() With {.Callsign = "VK4CX", .RstSent = "599", .RstRcvd = "599", .OpName = "55"})
        Check("Competition: a busted call is graded against the station worked",
              raceLog(0).HasTruth AndAlso Not raceLog(0).CallOk AndAlso raceLog(0).TrueCall = "VK4CT" AndAlso
              race.CorrectQsoCount = 0)
        ' The station was already used for the busted entry, so this one is flagged
        ' StationAlreadyLogged, carries no truth, and both counters stay at zero.
        race.LogManually(New QsoEntryFieldsSnapshot() With {.Callsign = "VK4CT", .RstSent = "599", .RstRcvd = "599", .OpName = "55"})
        Check("Competition: logging that station again under its real call earns nothing",
              raceLog.Count = 2 AndAlso raceLog(1).StationAlreadyLogged AndAlso Not raceLog(1).HasTruth AndAlso
              race.CorrectQsoCount = 0 AndAlso race.CleanQsoCount = 0)
        EndFixture(race)

        ' ----- The log grid's columns are not sortable -----
        Dim savedContext = Threading.SynchronizationContext.Current
        Try
            Using arenaForm As New FormContestArena()
                ' The grid is set up by calling the private method directly, without showing the
                ' form.
                InvokePrivate(arenaForm, "SetupLogGrid")
                Check("the log grid cannot be sorted", arenaForm.DgvLog.Columns.Cast(Of DataGridViewColumn)().All(
                    Function(c) c.SortMode = DataGridViewColumnSortMode.NotSortable))
            End Using
        Finally
            Threading.SynchronizationContext.SetSynchronizationContext(savedContext)
        End Try
    End Sub

    ''' <summary>
    ''' Calls the private static normaliser by reflection on a settings object saved at profiles
    ''' version 2.
    ''' </summary>
    Private Sub TestContestBandRoughDefault()
        ' Stored contest band profiles of an older profiles version are moved to REAL once.
        Dim normalize = GetType(ClassContestArenaSettingsStore).GetMethod(
            "NormalizeBandConditionProfiles", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        ' The stored contest profile has only noise, QRN and QSB on, so the switched-on QRM,
        ' flutter and lids flags show it was replaced.
        Dim saved = New ContestArenaBandConditionProfile() With {.NoiseEnabled = True, .QrnEnabled = True, .QsbEnabled = True}
        Dim userQso = New ContestArenaBandConditionProfile() With {.QrnEnabled = True}
        Dim stored = New ContestArenaSettings() With {
            .BandConditionProfilesVersion = 2,
            .ContestBandConditions = saved, .QsoBandConditions = userQso, .Mode = "single"}
        ' After one run the version must read 3, the contest profile has all six checked flags on,
        ' and the QSO profile object and Mode are the same as before.
        normalize.Invoke(Nothing, New Object() {stored})
        Dim gone = stored.ContestBandConditions
        Check("contest band profile becomes REAL once",
              gone.NoiseEnabled AndAlso gone.QrnEnabled AndAlso gone.QrmEnabled AndAlso gone.QsbEnabled AndAlso
              gone.FlutterEnabled AndAlso gone.LidsEnabled AndAlso
              stored.BandConditionProfilesVersion = 3)
        Check("QSO band profile and contest mode stay as saved",
              stored.QsoBandConditions Is userQso AndAlso stored.Mode = "single")

        ' An explicit choice survives every later start.
        stored.ContestBandConditions = saved
        normalize.Invoke(Nothing, New Object() {stored})
        Check("a later contest band choice is kept", stored.ContestBandConditions Is saved)

        ' The shipped default for a fresh installation.
        Check("fresh settings start contests at REAL",
              New ContestArenaSettings().ContestBandConditions.LidsEnabled AndAlso
              Not New ContestArenaSettings().QsoBandConditions.QrnEnabled)
    End Sub

End Module
End Namespace
