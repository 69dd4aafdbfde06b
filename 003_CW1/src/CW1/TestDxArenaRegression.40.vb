' Holds state for test callbacks: each class keeps the values its delegates need in public fields
' and offers short methods that build generated contest texts, match ids, record lines or
' commands, count events, or check frequency and time windows. Constructors that take another
' instance copy only some fields, and they copy references, so lists and objects end up shared
' between the two instances. Several helpers reach engine and pool members by string name
' (ReactToUserActionAsync, CreateCaller, _callers, _standingBy, _lastCompleted, _qrmEpisode), so
' renaming those members is not caught at compile time. Scope objects chain through Owner fields
' (ActionScope to StrangerScope to EpisodeContext), which must be assigned before their checks
' run.
Imports System.Reflection
Imports System.Threading

Namespace CW1
Partial Module TestDxArenaRegression
    Partial Friend NotInheritable Class ContestMessageSource
        Public Generator As ClassQsoContentGenerator
        Public Enabled As Boolean
        ''' <summary>
        ''' The index i is ignored, so every call builds the same kind of final message for the
        ''' fixed persona and passes Nothing as the contest definition. Generator must be assigned
        ''' first.
        ''' </summary>
        Friend Function BuildMessage(i As Integer) As String
            Return Generator.BuildContestFinal(Persona("IXTATRA"), True, Nothing, False)
        End Function
        Friend Function IsEnabled() As Boolean
            Return Enabled
        End Function
    End Class

    Friend NotInheritable Class ContestIdMatcher
        Public ContestId As String
        ''' <summary>
        ''' VB string = compares ordinally and treats Nothing and "" as equal, so a ContestId of
        ''' Nothing matches a definition whose Id is "".
        ''' </summary>
        Friend Function MatchesContest(c As ClassContestDefinition) As Boolean
            Return c.Id = ContestId
        End Function
    End Class

    Friend NotInheritable Class CounterHolder
        Public Count As Integer
        Friend Sub Increment()
            Count += 1
        End Sub
    End Class

    Friend NotInheritable Class ArenaFixture2
        Public Replies As List(Of String)
        Public Engine As ClassContestArenaEngine
        ''' <summary>
        ''' Copying assigns references, so both fixtures append to the same Replies list and drive
        ''' the same engine.
        ''' </summary>
        Public Sub New(other As ArenaFixture2)
            If other IsNot Nothing Then
                Replies = other.Replies
                Engine = other.Engine
            End If
        End Sub
        ''' <summary>
        ''' Only the second argument is stored; Replies must already hold a list.
        ''' </summary>
        Friend Sub AddReply(x As String, y As String)
            Replies.Add(y)
        End Sub
        ''' <summary>
        ''' The ten arguments are passed positionally in an object array, so their order and count
        ''' must match the parameters of the method named by the string. CType throws
        ''' InvalidCastException if the returned object is not a Task.
        ''' </summary>
        Friend Function SendUserAction(action As QsoUserActionKind, sentCall As String, text As String) As Task
            Return CType(InvokePrivateResult(Engine, "ReactToUserActionAsync", New Object() {action, sentCall, CancellationToken.None, False, False, Nothing, "", False, text, False}), Task)
        End Function
    End Class

    Friend NotInheritable Class EntryHolder
        Public LogGrade As QsoLogEntry
        ''' <summary>
        ''' Passing Nothing leaves LogGrade as Nothing.
        ''' </summary>
        Public Sub New(other As EntryHolder)
            If other IsNot Nothing Then
                LogGrade = other.LogGrade
            End If
        End Sub
        Friend Sub SetEntry(entry As QsoLogEntry)
            LogGrade = entry
        End Sub
    End Class

    Friend NotInheritable Class ExchangeOverBuilder
        Public Persona4 As QsoPersona
        Public Context As ContextHolder
        ''' <summary>
        ''' Only Persona4 is copied; Context stays Nothing and must be assigned before
        ''' BuildExchangeOver runs, because that method reads Context.Style.
        ''' </summary>
        Public Sub New(other As ExchangeOverBuilder)
            If other IsNot Nothing Then
                Persona4 = other.Persona4
            End If
        End Sub
        ''' <summary>
        ''' i is ignored, and the remaining arguments are fixed literals, so repeated calls differ
        ''' only through whatever variation the shared generator adds.
        ''' </summary>
        Friend Function BuildExchangeOver(i As Integer) As String
            Return ClassQsoContentGenerator.Instance.BuildExchangeOver(Persona4, Context.Style, "RENREDEX", "OTTO", True, True, "579", "ULM", True)
        End Function
    End Class

    Friend NotInheritable Class ContextHolder
        Public Style As String
        Public Sub New(other As ContextHolder)
            If other IsNot Nothing Then
                Style = other.Style
            End If
        End Sub
    End Class

    Friend NotInheritable Class StyleIdFilter
        Public StyleId As String
        Public StylePredicate As Predicate(Of QsoStyleDefinition)
        ''' <summary>
        ''' StylePredicate is not copied and has to be set on the new instance if it is needed.
        ''' </summary>
        Public Sub New(other As StyleIdFilter)
            If other IsNot Nothing Then
                StyleId = other.StyleId
            End If
        End Sub
        ''' <summary>
        ''' MatchesStyle and MatchesStyleById give the same result for the same input, an ordinal Id
        ''' comparison.
        ''' </summary>
        Friend Function MatchesStyle(s As QsoStyleDefinition) As Boolean
            Return s.Id = StyleId
        End Function
        Friend Function MatchesStyleById(s As QsoStyleDefinition) As Boolean
            Return s.Id = StyleId
        End Function
    End Class

    Friend NotInheritable Class StyleMatcher
        Public StyleId As String
        Public Sub New(other As StyleMatcher)
            If other IsNot Nothing Then
                StyleId = other.StyleId
            End If
        End Sub
        ''' <summary>
        ''' Same comparison as StyleIdFilter: ordinal, with Nothing and "" treated as equal.
        ''' </summary>
        Friend Function MatchesStyle(s As QsoStyleDefinition) As Boolean
            Return s.Id = StyleId
        End Function
    End Class

    Friend NotInheritable Class ContestSetup
        Public Lines As List(Of String)
        Public Style As QsoStyleDefinition
        Public Contest As ClassContestDefinition
        ''' <summary>
        ''' The first argument is dropped; Lines must be non-Nothing before any call.
        ''' </summary>
        Friend Sub AddLine(a As String, b As String)
            Lines.Add(b)
        End Sub
    End Class

    Friend NotInheritable Class CallerFactory2
        Public Callers As List(Of ClassContestCaller)
        Public LastQso As QsoLogEntry
        Public Setup As ContestSetup
        ''' <summary>
        ''' Builds a caller with fixed settings: 60 wpm, copy probability 1.0, member number 567 for
        ''' members and 0 otherwise, waiting at 14,025,000 Hz with patience 10 after an answered CQ.
        ''' Setup, with Style and Contest assigned, and Callers must be set first. Each caller is
        ''' added to Callers before it is returned.
        ''' </summary>
        Friend Function CreateCaller(callText As String, isMember As Boolean) As ClassContestCaller
            Dim sp = Persona(callText)
            sp.Wpm = 60
            sp.ClubMember = isMember
            sp.MemberNumber = If(isMember, 567, 0)
            sp.CopyProbability = 1.0R
            Dim caller As New ClassContestCaller(sp, New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, sp, Setup.Style.Id, "RENREDEX", QsoOperatorState.AnsweredCq, Setup.Contest, True)) With {.State = ContestCallerState.Waiting, .FrequencyHz = 14025000L, .Patience = 10}
            Callers.Add(caller)
            Return caller
        End Function
        Friend Sub SetLastQso(qso As QsoLogEntry)
            LastQso = qso
        End Sub
    End Class

    Friend NotInheritable Class ContestCaseFixture
        Public Generator As ClassQsoContentGenerator
        Public Persona5 As QsoPersona
        Public Tokens As String()
        Public ReflectedMethod As MethodInfo
        ''' <summary>
        ''' Makes 400 separate BuildContestCq calls, one per index (the index is unused), so the
        ''' list has exactly 400 entries however much the generator varies its text.
        ''' </summary>
        Friend Function BuildCqList(id As String) As List(Of String)
            Return Enumerable.Range(0, 400).Select(Function(i As Integer) Generator.BuildContestCq(Persona5, id)).ToList()
        End Function
        ''' <summary>
        ''' Default equality, so the match is exact and case-sensitive. A Tokens of Nothing makes
        ''' Enumerable.Contains throw ArgumentNullException.
        ''' </summary>
        Friend Function ContainsToken(t As String) As Boolean
            Return Enumerable.Contains(Tokens, t)
        End Function
        ''' <summary>
        ''' Like BuildCqList, this yields 400 independently generated finals for one persona,
        ''' definition and membership flag.
        ''' </summary>
        Friend Function BuildFinalList(st As QsoPersona, def As ClassContestDefinition, partnerMember As Boolean) As List(Of String)
            Return Enumerable.Range(0, 400).Select(Function(i As Integer) Generator.BuildContestFinal(st, True, def, partnerMember)).ToList()
        End Function
        ''' <summary>
        ''' Invoke with a Nothing target only works for a static method, and the single-element
        ''' array must match a one-parameter signature. CStr converts the returned object, and a
        ''' Nothing result becomes Nothing.
        ''' </summary>
        Friend Function InvokeReflected(i As Integer) As String
            Return CStr(ReflectedMethod.Invoke(Nothing, New Object() {"RENREDEX"}))
        End Function
    End Class

    Friend NotInheritable Class CqTextBuilder
        Public ContestId As String
        Public Owner As ContestCaseFixture
        ''' <summary>
        ''' Reads generator and persona through Owner at call time, so later changes to the
        ''' fixture's fields affect later calls.
        ''' </summary>
        Friend Function BuildCq(i As Integer) As String
            Return Owner.Generator.BuildContestCq(Owner.Persona5, ContestId)
        End Function
    End Class

    Friend NotInheritable Class CallSuffixMatcher
        Public Suffix As String
        ''' <summary>
        ''' The suffix must stand as its own word after a space. With Suffix "K", "CQ TEST K"
        ''' matches through EndsWith, and "CQ K TEST" matches through Contains, but "K CQ" does not,
        ''' because there is no leading space, and neither does "CQ K1ABC".
        ''' </summary>
        Friend Function MatchesSuffix(t As String) As Boolean
            Return t.Contains(" " & Suffix & " ") OrElse t.EndsWith(" " & Suffix)
        End Function
    End Class

    Friend NotInheritable Class FinalTextBuilder
        Public Persona6 As QsoPersona
        Public Contest As ClassContestDefinition
        Public PartnerMember As Boolean
        Public Owner As ContestCaseFixture
        ''' <summary>
        ''' Same call as BuildFinalList, one text per call, with all inputs taken from fields when
        ''' the call is made.
        ''' </summary>
        Friend Function BuildFinal(i As Integer) As String
            Return Owner.Generator.BuildContestFinal(Persona6, True, Contest, PartnerMember)
        End Function
    End Class

    Friend NotInheritable Class CallFilter
        Public Text As String
        Friend Function IsMismatchAt(k As Integer) As Boolean
            ' k must be below both Text's length and 8, the length of "RENREDEX", or indexing
            ' throws.
            Return Text(k) <> "RENREDEX".Chars(k)
        End Function
    End Class

    Friend NotInheritable Class ContestFixture
        Public Engine As ClassContestArenaEngine
        ''' <summary>
        ''' Differs from ArenaFixture2.SendUserAction only in always passing "" as the sent call.
        ''' </summary>
        Friend Function SendAction(action As QsoUserActionKind, text As String) As Task
            Return CType(InvokePrivateResult(Engine, "ReactToUserActionAsync", New Object() {action, "", CancellationToken.None, False, False, Nothing, "", False, text, False}), Task)
        End Function
    End Class

    Friend NotInheritable Class TimeStepper
        Public BaseTime As Date
        ''' <summary>
        ''' OffsetTime, TimeAtSeconds and TimeAtOffset all return BaseTime plus s seconds. A
        ''' negative s gives an earlier time.
        ''' </summary>
        Friend Function OffsetTime(s As Integer) As Date
            Return BaseTime.AddSeconds(s)
        End Function
        ''' <summary>
        ''' The comparison is exact to the tick: with BaseTime 12:00:00 only 12:01:00.000 returns
        ''' False, while 12:01:00.001 returns True.
        ''' </summary>
        Friend Function IsNotOneMinuteAway(t As Date) As Boolean
            Return t <> BaseTime.AddSeconds(60)
        End Function
        Friend Function TimeAtSeconds(s As Integer) As Date
            Return BaseTime.AddSeconds(s)
        End Function
        Friend Function TimeAtOffset(s As Integer) As Date
            Return BaseTime.AddSeconds(s)
        End Function
    End Class

    Friend NotInheritable Class LineCollector
        Public Count As Integer
        Public Completion As TaskCompletionSource(Of List(Of String))
        ''' <summary>
        ''' Completion is shared by reference, so both collectors complete the same task.
        ''' </summary>
        Public Sub New(other As LineCollector)
            If other IsNot Nothing Then
                Count = other.Count
                Completion = other.Completion
            End If
        End Sub
        ''' <summary>
        ''' Count grows on every call, but TrySetResult only takes effect the first time, so later
        ''' lists are dropped silently and the awaited result is always the first list.
        ''' </summary>
        Friend Sub Complete(lines As List(Of String))
            Count += 1
            Completion.TrySetResult(lines)
        End Sub
    End Class

    Friend NotInheritable Class PersonalBestCounter
        Public Count As Integer
        ''' <summary>
        ''' Only the number of calls is tracked; the entry itself is discarded.
        ''' </summary>
        Friend Sub RecordBest(entry As PersonalBestEntry)
            Count += 1
        End Sub
    End Class

    Friend NotInheritable Class CardFitChecker
        Public Setup As FormN1mmBridgeSetup
        ''' <summary>
        ''' Right and Bottom are in the parent's client coordinates, so this compares against
        ''' PnlCard's size only when c sits directly in PnlCard. For example, Left 10 and Width 100
        ''' give Right 110, which must not exceed the panel width.
        ''' </summary>
        Friend Function FitsInCard(c As Control) As Boolean
            Return c.Right <= Setup.PnlCard.Width AndAlso c.Bottom <= Setup.PnlCard.Height
        End Function
    End Class

    Friend NotInheritable Class CallerPoolSeeder
        Public Pool As ClassContestCallerPool
        Public Contest As ClassContestDefinition
        Public Sub New(other As CallerPoolSeeder)
            If other IsNot Nothing Then
                Pool = other.Pool
                Contest = other.Contest
            End If
        End Sub
        ''' <summary>
        ''' Builds a waiting caller with the given CQ zone and stores it in the pool's
        ''' _lastCompleted field by name. No caller is added to any caller list. The operator gets
        ''' Nothing as its generator and the "cqww" style.
        ''' </summary>
        Friend Sub SeedCaller(callText As String, zone As Integer)
            Dim sp = Persona(callText)
            sp.CqZone = zone
            SetField(Pool, "_lastCompleted", New ClassContestCaller(sp, New ClassQsoSimOperator(Nothing, sp, "cqww", "RENREDEX", QsoOperatorState.AnsweredCq, Contest, True)) With {.State = ContestCallerState.Waiting, .Patience = 10})
        End Sub
    End Class

    Friend NotInheritable Class PitchPileCheck
        Public Center As Double
        Public Level As LevelHolder
        ''' <summary>
        ''' Level is not copied and must be set before RandomTone runs, because that method reads
        ''' Level.Preset.
        ''' </summary>
        Public Sub New(other As PitchPileCheck)
            If other IsNot Nothing Then
                Center = other.Center
            End If
        End Sub
        ''' <summary>
        ''' Each call creates a fresh persona with Center as the tone input and returns only its
        ''' ToneHz. The index is ignored, so a range of indexes simply samples many tones.
        ''' </summary>
        Friend Function RandomTone(i As Integer) As Double
            Return ClassQsoContentGenerator.Instance.CreatePersona(28, Center, Level.Preset, 0.5, False, False, False, False, Nothing, False, False, False, False).ToneHz
        End Function
        ''' <summary>
        ''' The window is Center ±150 Hz clipped to the range 250–1350. Center 1200 gives 1050–1350,
        ''' and Center 300 gives 250–450.
        ''' </summary>
        Friend Function IsNearCenter(x As Double) As Boolean
            Return x >= Math.Max(250, Center - 150) AndAlso x <= Math.Min(1350, Center + 150)
        End Function
    End Class

    Friend NotInheritable Class LevelHolder
        Public Preset As QsoLevelPreset
        Public Sub New(other As LevelHolder)
            If other IsNot Nothing Then
                Preset = other.Preset
            End If
        End Sub
    End Class

    Friend NotInheritable Class PublishDialogState
        Public Messages As List(Of String)
        Public Callsigns As List(Of String)
        Public Best As PersonalBestEntry
        Friend Sub AddMessage(value As String)
            Messages.Add(value)
        End Sub
        ''' <summary>
        ''' The callsign is recorded before the count is checked, so the first submission reports
        ''' failure (count 1) and every later one reports success. ErrorMessage is filled in either
        ''' way, and Best must be set because its Category is read on every call.
        ''' </summary>
        Friend Function SubmitScore(run As PersonalBestEntry, callsign As String) As Task(Of CwScoreApiResult)
            Callsigns.Add(callsign)
            Return Task.FromResult(New CwScoreApiResult() With {.Success = Callsigns.Count > 1, .ErrorMessage = "Connection unavailable. Please try again.", .CategoryLabel = Best.Category})
        End Function
    End Class

    Friend NotInheritable Class PublishCardFit
        Public Form As FormDxArenaPublish
        ''' <summary>
        ''' Same bounds rule as CardFitChecker, applied to the publish form's card panel.
        ''' </summary>
        Friend Function FitsInCard(c As Control) As Boolean
            Return c.Right <= Form.PnlCard.Width AndAlso c.Bottom <= Form.PnlCard.Height
        End Function
    End Class

    Friend NotInheritable Class LinesHolder
        Public Groups As List(Of List(Of String))
        Public Sub New(other As LinesHolder)
            If other IsNot Nothing Then
                Groups = other.Groups
            End If
        End Sub
        ''' <summary>
        ''' Stores the list reference itself, so later changes to that list show up in Groups.
        ''' </summary>
        Friend Sub AddLines(lines As List(Of String))
            Groups.Add(lines)
        End Sub
    End Class

    Friend NotInheritable Class BoardIdLookup
        Public ReflectedMethod As MethodInfo
        ''' <summary>
        ''' The static method receives a board for the given contest id with 300 seconds and
        ''' keyboard input. CLng converts its boxed result, and throws if the result cannot be
        ''' converted.
        ''' </summary>
        Friend Function LookupBoard(id As String) As Long
            Return CLng(ReflectedMethod.Invoke(Nothing, New Object() {New ClassPersonalBestStore.ArenaBoard() With {.ContestId = id, .DurationSeconds = 300, .Input = "keyboard"}}))
        End Function
    End Class

    Friend NotInheritable Class LastQsoHolder2
        Public Qso As QsoLogEntry
        Friend Sub SetQso(qso As QsoLogEntry)
            Me.Qso = qso
        End Sub
    End Class

    Friend NotInheritable Class DurationSummaryCapture
        Public Groups As List(Of List(Of String))
        Friend Sub AddGroup(lines As List(Of String))
            Groups.Add(lines)
        End Sub
    End Class

    Friend NotInheritable Class ConversationRecorder
        Public Lines As List(Of String)
        Public Sub New(other As ConversationRecorder)
            If other IsNot Nothing Then
                Lines = other.Lines
            End If
        End Sub
        ''' <summary>
        ''' The conversation kind is discarded; only the text is appended, in call order.
        ''' </summary>
        Friend Sub Record(kind As QsoConversationKind, value As String)
            Lines.Add(value)
        End Sub
    End Class

    Friend NotInheritable Class StrangerMessageRecorder
        Public Lines As List(Of String)
        Public Sub New(other As StrangerMessageRecorder)
            If other IsNot Nothing Then
                Lines = other.Lines
            End If
        End Sub
        Friend Sub Add2(s As String)
            Lines.Add(s)
        End Sub
    End Class

    Friend NotInheritable Class EpisodeContext
        Public TargetType As Type
        Public Log As List(Of String)
        Public Messages As List(Of String)
        Public Clock As Func(Of Integer)
        Public Pool As ClassContestCallerPool
        ''' <summary>
        ''' Every field is copied by reference, so copies share the same log and message lists, the
        ''' same clock delegate and the same pool.
        ''' </summary>
        Public Sub New(other As EpisodeContext)
            If other IsNot Nothing Then
                TargetType = other.TargetType
                Log = other.Log
                Messages = other.Messages
                Clock = other.Clock
                Pool = other.Pool
            End If
        End Sub
        ''' <summary>
        ''' Type.GetField(name) with no binding flags finds public fields only. A private or
        ''' misspelled name returns Nothing, and the GetValue call then throws
        ''' NullReferenceException.
        ''' </summary>
        Friend Function ReadField(ep As Object, name As String) As Object
            Return TargetType.GetField(name).GetValue(ep)
        End Function
        ''' <summary>
        ''' Each entry is the tag, then a space, then the text, so a tag "RXh" with text "(QRM ..."
        ''' becomes a line that CountQrm counts.
        ''' </summary>
        Friend Sub LogTagged(tag As String, text As String)
            SyncLock Log
                Log.Add(tag & " " & text)
            End SyncLock
        End Sub
        ''' <summary>
        ''' Only the text is kept. The lock on Messages keeps appends from concurrent callbacks from
        ''' corrupting the list.
        ''' </summary>
        Friend Sub LogMessage(label As String, text As String)
            SyncLock Messages
                Messages.Add(text)
            End SyncLock
        End Sub
        ''' <summary>
        ''' Counting under the same lock LogTagged takes stops a concurrent append from invalidating
        ''' the enumeration. The prefix match is exact and case-sensitive.
        ''' </summary>
        Friend Function CountQrm() As Integer
            SyncLock Log
                Return Log.Where(Function(l As String) l.StartsWith("RXh (QRM")).Count()
            End SyncLock
        End Function
    End Class

    Friend NotInheritable Class ActionScope
        Public ThresholdA As Integer
        Public ThresholdB As Integer
        Public Owner As StrangerScope
        ''' <summary>
        ''' Owner is not copied, so it must be assigned before either check runs, or Owner.Owner
        ''' throws.
        ''' </summary>
        Public Sub New(other As ActionScope)
            If other IsNot Nothing Then
                ThresholdA = other.ThresholdA
                ThresholdB = other.ThresholdB
            End If
        End Sub
        ''' <summary>
        ''' Invokes the clock on every call, and needs both the time past ThresholdA and a
        ''' non-Nothing _qrmEpisode in the pool. Either condition alone returns False.
        ''' </summary>
        Friend Function IsQrmReady() As Boolean
            Return Owner.Owner.Clock.Invoke() > ThresholdA AndAlso GetField(Of Object)(Owner.Owner.Pool, "_qrmEpisode") IsNot Nothing
        End Function
        ''' <summary>
        ''' Either condition ends the wait: the clock passing ThresholdB, or the first task
        ''' completing.
        ''' </summary>
        Friend Function IsTimedOut() As Boolean
            Return Owner.Owner.Clock.Invoke() > ThresholdB OrElse Owner.FirstTask.IsCompleted
        End Function
    End Class

    Friend NotInheritable Class StrangerScope
        Public FirstTask As Task
        Public Threshold As Integer
        Public pendingCallerTask As Task
        Public Owner As EpisodeContext
        ''' <summary>
        ''' Owner is not copied; IsClockOrQrm needs it assigned.
        ''' </summary>
        Public Sub New(other As StrangerScope)
            If other IsNot Nothing Then
                FirstTask = other.FirstTask
                Threshold = other.Threshold
                pendingCallerTask = other.pendingCallerTask
            End If
        End Sub
        Friend Function IsFirstDone() As Boolean
            Return FirstTask.IsCompleted
        End Function
        ''' <summary>
        ''' Despite the name, both conditions must hold: the clock past Threshold and the pool's
        ''' _qrmEpisode set.
        ''' </summary>
        Friend Function IsClockOrQrm() As Boolean
            Return Owner.Clock.Invoke() > Threshold AndAlso GetField(Of Object)(Owner.Pool, "_qrmEpisode") IsNot Nothing
        End Function
        ''' <summary>
        ''' Throws NullReferenceException until pendingCallerTask is assigned.
        ''' </summary>
        Friend Function IsSecondDone() As Boolean
            Return pendingCallerTask.IsCompleted
        End Function
    End Class

    Friend NotInheritable Class BandFrequency
        Public ExpectedTailMs As Double
        Public Sub New(other As BandFrequency)
            If other IsNot Nothing Then
                ExpectedTailMs = other.ExpectedTailMs
            End If
        End Sub
        ''' <summary>
        ''' The station argument is ignored; every station gets the stored value.
        ''' </summary>
        Friend Function GetFrequency(s As ClassArenaBandStation) As Double
            Return ExpectedTailMs
        End Function
    End Class

    Friend NotInheritable Class ContestFixture2
        Public Style As QsoStyleDefinition
        ''' <summary>
        ''' The pool gets an already cancelled token, at most 2 voices, a fixed persona factory and
        ''' no-op callbacks, so nothing the pool reports through those callbacks is seen here.
        ''' </summary>
        Friend Function CreatePool() As ClassContestCallerPool
            Return New ClassContestCallerPool(New ContestPoolConfig() With {.Contest = Style.Contest, .MaxVoices = 2}, New ClassContestBandAudio(), New CancellationToken(True), Function() Persona("TORBERIA"), Sub(s As String)
            End Sub, Sub(a As String, b As String)
            End Sub, Sub(a As String, b As String)
            End Sub, Sub()
            End Sub, Sub()
            End Sub)
        End Function
        ''' <summary>
        ''' The caller is parked and waiting with patience 10, appended to the pool's _callers list
        ''' and set as _standingBy by field name, so it becomes the standing-by caller even if
        ''' another was set before.
        ''' </summary>
        Friend Function AddCaller(pool As ClassContestCallerPool, callText As String, opState As QsoOperatorState) As ClassContestCaller
            Dim sp = Persona(callText)
            Dim c As New ClassContestCaller(sp, New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, sp, Style.Id, "RENREDEX", opState, Style.Contest, True)) With {.State = ContestCallerState.Waiting, .Parked = True, .Patience = 10}
            GetField(Of List(Of ClassContestCaller))(pool, "_callers").Add(c)
            SetField(pool, "_standingBy", c)
            Return c
        End Function
    End Class

    Friend NotInheritable Class Counter
        Public Count As Integer
        Public Sub New(other As Counter)
            If other IsNot Nothing Then
                Count = other.Count
            End If
        End Sub
        ''' <summary>
        ''' Increment, Bump and Tick all use Interlocked.Increment, so concurrent calls from
        ''' different threads are never lost; Count therefore equals the total number of calls to
        ''' the three methods.
        ''' </summary>
        Friend Sub Increment()
            Interlocked.Increment(Count)
        End Sub
        Friend Sub Bump()
            Interlocked.Increment(Count)
        End Sub
        Friend Sub Tick()
            Interlocked.Increment(Count)
        End Sub
    End Class

    Friend NotInheritable Class CallerPoolFixture
        Public Pool As ClassContestCallerPool
        ''' <summary>
        ''' Each call creates a new caller through the pool's private CreateCaller and returns only
        ''' its frequency, so repeated calls sample the frequency choice. ProbeFrequencyAgain does
        ''' the same.
        ''' </summary>
        Friend Function ProbeFrequency(i As Integer) As Long
            Return CType(InvokePrivateResult(Pool, "CreateCaller", New Object() {}), ClassContestCaller).FrequencyHz
        End Function
        Friend Function ProbeFrequencyAgain(i As Integer) As Long
            Return CType(InvokePrivateResult(Pool, "CreateCaller", New Object() {}), ClassContestCaller).FrequencyHz
        End Function
    End Class

    Friend NotInheritable Class ArenaSessionFixture
        Public Vfo As ClassArenaVfo
        ''' <summary>
        ''' Accepts 3–18 kHz above TX, inclusive. With TxHz 14,025,000 that is 14,028,000 to
        ''' 14,043,000.
        ''' </summary>
        Friend Function InOffsetWindow(f As Long) As Boolean
            Return f >= Vfo.TxHz + 3000L AndAlso f <= Vfo.TxHz + 18000L
        End Function
        ''' <summary>
        ''' Within 1 kHz of TX+5 kHz, so with TxHz 14,025,000 the range is 14,029,000 to 14,031,000
        ''' inclusive.
        ''' </summary>
        Friend Function NearOffsetFive(f As Long) As Boolean
            Return Math.Abs(f - (Vfo.TxHz + 5000L)) <= 1000L
        End Function
        ''' <summary>
        ''' Within 1 kHz of TX+12 kHz, which for TxHz 14,025,000 is 14,036,000 to 14,038,000.
        ''' </summary>
        Friend Function NearOffsetTwelve(f As Long) As Boolean
            Return Math.Abs(f - (Vfo.TxHz + 12000L)) <= 1000L
        End Function
        ''' <summary>
        ''' A tighter ±700 Hz window around the receive frequency rather than the transmit one.
        ''' </summary>
        Friend Function NearRx(f As Long) As Boolean
            Return Math.Abs(f - Vfo.RxHz) <= 700L
        End Function
    End Class

    Friend NotInheritable Class CommandSink
        Public Commands As List(Of String)
        Public Sub New(other As CommandSink)
            If other IsNot Nothing Then
                Commands = other.Commands
            End If
        End Sub
        ''' <summary>
        ''' Locking keeps concurrent enqueues from corrupting the shared list. The returned task is
        ''' already complete, so callers that await it continue at once.
        ''' </summary>
        Friend Function Enqueue(command As String) As Task
            SyncLock Commands
                Commands.Add(command)
            End SyncLock
            Return Task.CompletedTask
        End Function
    End Class

    Friend NotInheritable Class CommandQueue
        Public Commands As List(Of String)
        Public Sub New(other As CommandQueue)
            If other IsNot Nothing Then
                Commands = other.Commands
            End If
        End Sub
        ''' <summary>
        ''' Behaves the same as CommandSink.Enqueue.
        ''' </summary>
        Friend Function Enqueue(command As String) As Task
            SyncLock Commands
                Commands.Add(command)
            End SyncLock
            Return Task.CompletedTask
        End Function
    End Class

    Friend NotInheritable Class KeyedMessageState
        Public Tag As String
        Public Sub New(other As KeyedMessageState)
            If other IsNot Nothing Then
                Tag = other.Tag
            End If
        End Sub
        ''' <summary>
        ''' Exact, case-sensitive match against the prefix plus Tag: with Tag "0A0B", only
        ''' "WINKEY:BYTES:0A0B" matches, not a lower-case or longer string.
        ''' </summary>
        Friend Function MatchesTag(c As String) As Boolean
            Return c = "WINKEY:BYTES:" & Tag
        End Function
    End Class

    Friend NotInheritable Class ByteCommandState
        Public Hex As String
        Public Sub New(other As ByteCommandState)
            If other IsNot Nothing Then
                Hex = other.Hex
            End If
        End Sub
        ''' <summary>
        ''' Byte k comes from hex characters 2k and 2k+1. For k = 3 the pair at index 6 is parsed in
        ''' base 16, so "1F" gives 31. Hex needs at least 2k+2 characters, or Substring throws.
        ''' </summary>
        Friend Function ReadByte(k As Integer) As Byte
            Return Convert.ToByte(Hex.Substring(k * 2, 2), 16)
        End Function
    End Class

    Friend NotInheritable Class HangProbe
        Public Flag As Boolean
        ''' <summary>
        ''' True while Flag is False.
        ''' </summary>
        Friend Function IsCleared() As Boolean
            Return Not Flag
        End Function
    End Class

    Partial Friend NotInheritable Class PcOutputProbe
        Public Messages As List(Of String)
        ''' <summary>
        ''' Every player created is added to Players before it is returned, so each one can be
        ''' reached afterwards.
        ''' </summary>
        Friend Function CreatePlayer() As NAudio.Wave.IWavePlayer
            Dim player As New ControlledWavePlayer()
            Players.Add(player)
            Return player
        End Function
        Friend Sub Log(message As String)
            Messages.Add(message)
        End Sub
    End Class

    Friend NotInheritable Class BoxCommandRecorder
        Public Commands As List(Of String)
        ''' <summary>
        ''' There is no lock here, unlike CommandSink, so calls must not run concurrently.
        ''' </summary>
        Friend Function Submit(command As String) As Task
            Commands.Add(command)
            Return Task.CompletedTask
        End Function
    End Class

    Partial Friend NotInheritable Class BoxSessionFixture
        Public Log As List(Of String)
        Public Done As Boolean
        ''' <summary>
        ''' There are two separate completion sources, so each stage can be awaited on its own.
        ''' </summary>
        Public FirstCompletion As TaskCompletionSource(Of Boolean)
        Public SecondCompletion As TaskCompletionSource(Of Boolean)
    End Class

End Module
End Namespace
