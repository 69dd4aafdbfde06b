' Small holder classes keep arena objects in public fields and expose one-argument methods that
' are passed as delegates, as HasMatchingPersona and BandsForContest do with
' Enumerable.Range(...).All and Contests.Single. Many reach private engine, form and pool members
' by name through InvokePrivate, InvokePrivateResult, SetField and GetField, so the name strings
' must match members of those objects. Most classes have a constructor that copies some or all
' fields of another instance, and reference-type fields are copied as references, so copies share
' lists, locks and engines. Callers build from Nothing and then assign fields, which must happen
' before any method reads them.
Namespace CW1
Partial Module TestDxArenaRegression

    Friend Partial Class ArenaMemberProbe
        Public Engine As ClassContestArenaEngine

        ''' <summary>
        ''' The integer argument is ignored and only lets the method serve as a Func(Of Integer,
        ''' Double). K9XYZ and W3XYZ are fixed callsigns, so repeated reads compare the engine's
        ''' result for one persona across calls.
        ''' </summary>
        Friend Function ReadStationDbFirst(i As Integer) As Double
            Return CDbl(InvokePrivateResult(Engine, "MemberStationDb", New Object() {Persona("K9XYZ"), Nothing, False}))
        End Function

        ''' <summary>
        ''' Same call as ReadStationDbFirst with the fixed W3XYZ persona, so the two results can be
        ''' compared side by side.
        ''' </summary>
        Friend Function ReadStationDbSecond(i As Integer) As Double
            Return CDbl(InvokePrivateResult(Engine, "MemberStationDb", New Object() {Persona("W3XYZ"), Nothing, False}))
        End Function

        ''' <summary>
        ''' Passes only the persona and Nothing, two arguments instead of the three used for
        ''' MemberStationDb.
        ''' </summary>
        Friend Function ReadBaseAmplitude(i As Integer) As Double
            Return CDbl(InvokePrivateResult(Engine, "MemberBaseAmplitude", New Object() {Persona("K9XYZ"), Nothing}))
        End Function
    End Class

    Friend Class EntrantStationLookup
        Public EntrantClassName As String
        Public EntrantTier As Integer
        Public Probe As ArenaMemberProbe

        ''' <summary>
        ''' The copy takes the class name and tier but not Probe, so a copy needs its own Probe
        ''' before StationDbForEntrant.
        ''' </summary>
        Public Sub New(other As EntrantStationLookup)
            If other IsNot Nothing Then
                EntrantClassName = other.EntrantClassName
                EntrantTier = other.EntrantTier
            End If
        End Sub

        Friend Function StationDbForEntrant(i As Integer) As Double
            ' Probe must be assigned before this runs, since the entrant's station level is
            ' computed from its Rng.
            Return ClassArenaContestEntrants.StationDbFor(New ClassArenaContestEntrants.Entrant() With {.ClassName = EntrantClassName, .Tier = EntrantTier}, Probe.Rng)
        End Function
    End Class

    Friend Class DitTimingCapture
        Public _syncRoot As Object
        Public Samples As List(Of Double)

        ''' <summary>
        ''' Copying shares the lock object and the Samples list, so samples recorded through either
        ''' instance land in one list.
        ''' </summary>
        Public Sub New(other As DitTimingCapture)
            If other IsNot Nothing Then
                _syncRoot = other._syncRoot
                Samples = other.Samples
            End If
        End Sub

        ''' <summary>
        ''' Only key-down samples are kept; key-up calls still take the lock but add nothing. The
        ''' lock matters when samples arrive from another thread while a reader holds the same
        ''' _syncRoot.
        ''' </summary>
        Friend Sub RecordSample(down As Boolean, ms As Double)
            SyncLock _syncRoot
                If down Then
                    Samples.Add(ms)
                End If
            End SyncLock
        End Sub
    End Class

    Friend Class ExchangeSpotFilter
        Public SpotIndex As System.Collections.IDictionary
        Public GroupByKey As Func(Of String, List(Of Object))
        Public FieldAccessor As Func(Of Object, String, Object)
        Public ContentGenerator As ClassQsoContentGenerator
        Public LevelPreset As QsoLevelPreset

        Public Sub New(other As ExchangeSpotFilter)
            If other IsNot Nothing Then
                SpotIndex = other.SpotIndex
                GroupByKey = other.GroupByKey
                FieldAccessor = other.FieldAccessor
                ContentGenerator = other.ContentGenerator
                LevelPreset = other.LevelPreset
            End If
        End Sub

        ''' <summary>
        ''' The entry found for the key must be enumerable, or DirectCast throws
        ''' InvalidCastException.
        ''' </summary>
        Friend Function ListSpotsFor(key As String) As List(Of Object)
            Return DirectCast(SpotIndex(key), IEnumerable).Cast(Of Object)().ToList()
        End Function

        ''' <summary>
        ''' Each spot from GroupByKey becomes its "c" field, a slash and its "s" field, so c = "A"
        ''' and s = "B" give "A/B".
        ''' </summary>
        Friend Function ExchangeLabelsFor(key As String) As List(Of String)
            Dim spots As List(Of Object) = GroupByKey.Invoke(key)
            Return spots.Select(Function(ct As Object) String.Format("{0}/{1}", FieldAccessor.Invoke(ct, "c"), FieldAccessor.Invoke(ct, "s"))).ToList()
        End Function

        ''' <summary>
        ''' CStr converts the "d" field before an exact comparison with "7".
        ''' </summary>
        Friend Function IsSevenDesignation(ct As Object) As Boolean
            Return CStr(FieldAccessor.Invoke(ct, "d")) = "7"
        End Function

        Friend Function ReadCode(ct As Object) As String
            Return CStr(FieldAccessor.Invoke(ct, "c"))
        End Function

        ''' <summary>
        ''' True only when every spot's "d" field has at least one character; a key with no spots
        ''' gives True, because All on an empty sequence is True.
        ''' </summary>
        Friend Function AllHaveDesignation(key As String) As Boolean
            Dim spots As List(Of Object) = GroupByKey.Invoke(key)
            Return spots.All(Function(ct As Object) CStr(FieldAccessor.Invoke(ct, "d")).Length > 0)
        End Function

        ''' <summary>
        ''' Builds 20 personas through the content generator and requires each one's State to equal
        ''' kv.Value. All stops at the first mismatch, so a False may come from any of the 20 draws.
        ''' </summary>
        Friend Function HasMatchingPersona(kv As KeyValuePair(Of String, String)) As Boolean
            Dim matcher As CallPersonaMatcher = Nothing
            ' The matcher is built from Nothing and then wired to this filter;
            ' MatchesExpectedState dereferences Owner, so Owner must be set first.
            matcher = New CallPersonaMatcher(matcher)
            matcher.Owner = Me
            matcher.ExpectedEntry = kv
            Return Enumerable.Range(0, 20).All(New Func(Of Integer, Boolean)(AddressOf matcher.MatchesExpectedState))
        End Function
    End Class

    Friend Class CallPersonaMatcher
        Public ExpectedEntry As KeyValuePair(Of String, String)
        Public Owner As ExchangeSpotFilter

        ''' <summary>
        ''' Owner is not copied, so a copy must be given one before MatchesExpectedState runs.
        ''' </summary>
        Public Sub New(other As CallPersonaMatcher)
            If other IsNot Nothing Then
                ExpectedEntry = other.ExpectedEntry
            End If
        End Sub

        ''' <summary>
        ''' The integer is ignored; each call asks for a fresh persona with fixed settings and the
        ''' expected entry's key. Only the resulting State is compared with the entry's value.
        ''' </summary>
        Friend Function MatchesExpectedState(i As Integer) As Boolean
            Return Owner.ContentGenerator.CreatePersona(25, 600.0, Owner.LevelPreset, 0.5, False, False, False, False, ExpectedEntry.Key, False, False, False, False).State = ExpectedEntry.Value
        End Function
    End Class

    Friend Class StyleIdMatcher
        Public StyleId As String

        Public Sub New(other As StyleIdMatcher)
            If other IsNot Nothing Then
                StyleId = other.StyleId
            End If
        End Sub

        ''' <summary>
        ''' Exact Id comparison, used as a predicate over style definitions.
        ''' </summary>
        Friend Function MatchesStyleId(s As QsoStyleDefinition) As Boolean
            Return s.Id = StyleId
        End Function
    End Class

    Friend Class ArenaFixture4
        Public BandLimits As Dictionary(Of Integer, (Long, Long))
        Public RunBand As ClassArenaBandPlan.BandEntry
        Public StationCount As Integer
        Public Contests As List(Of ClassContestDefinition)
        Public SplitBand As ClassArenaBandPlan.BandEntry

        Public Sub New(other As ArenaFixture4)
            If other IsNot Nothing Then
                BandLimits = other.BandLimits
                RunBand = other.RunBand
                StationCount = other.StationCount
                Contests = other.Contests
                SplitBand = other.SplitBand
            End If
        End Sub

        ''' <summary>
        ''' A band entry passes when it lies within BandLimits for its Meters, the run start is more
        ''' than 700 Hz inside both edges, the split TX frequency and TX plus the maximum offset are
        ''' in the band, and the start offset is between the minimum and maximum offsets inclusive.
        ''' With StartHz 14000000, a RunStartHz of 14000700 fails and 14000701 passes. A Meters
        ''' value missing from BandLimits makes the dictionary indexer throw.
        ''' </summary>
        Friend Function IsValidBandEntry(b As ClassArenaBandPlan.BandEntry) As Boolean
            Return b.StartHz >= BandLimits(b.Meters).Item1 AndAlso b.EndHz <= BandLimits(b.Meters).Item2 AndAlso b.RunStartHz - 700L > b.StartHz AndAlso b.RunStartHz + 700L < b.EndHz AndAlso b.Contains(b.SplitTxHz) AndAlso b.Contains(b.SplitTxHz + b.SplitMaxOffsetHz) AndAlso b.SplitStartOffsetHz >= b.SplitMinOffsetHz AndAlso Not (b.SplitStartOffsetHz > b.SplitMaxOffsetHz)
        End Function

        ''' <summary>
        ''' True for a station inside RunBand but more than 700 Hz from its run start. With
        ''' RunStartHz 14025000, a station at 14025700 gives False and one at 14025701 gives True.
        ''' </summary>
        Friend Function IsOutsideRun(s As ClassArenaBandStation) As Boolean
            Return RunBand.Contains(s.FrequencyHz) AndAlso Math.Abs(s.FrequencyHz - RunBand.RunStartHz) > 700L
        End Function

        ''' <summary>
        ''' Takes a station argument only to fit an Action(Of ClassArenaBandStation) and just counts
        ''' the calls.
        ''' </summary>
        Friend Sub CountStation(st As ClassArenaBandStation)
            StationCount += 1
        End Sub

        ''' <summary>
        ''' Single throws when no contest or more than one contest has the id, so the id must be
        ''' unique in Contests.
        ''' </summary>
        Friend Function BandsForContest(id As String) As Integer()
            Dim matcher As ContestIdMatcher2 = Nothing
            matcher = New ContestIdMatcher2(matcher)
            matcher.ContestId = id
            Return Contests.Single(New Func(Of ClassContestDefinition, Boolean)(AddressOf matcher.MatchesContestId)).Bands
        End Function

        ''' <summary>
        ''' Membership uses SplitBand.Contains alone, with no offset from the run frequency.
        ''' </summary>
        Friend Function InSplitBand(s As ClassArenaBandStation) As Boolean
            Return SplitBand.Contains(s.FrequencyHz)
        End Function
    End Class

    Friend Class ContestIdMatcher2
        Public ContestId As String

        Public Sub New(other As ContestIdMatcher2)
            If other IsNot Nothing Then
                ContestId = other.ContestId
            End If
        End Sub

        Friend Function MatchesContestId(c As ClassContestDefinition) As Boolean
            Return c.Id = ContestId
        End Function
    End Class

    Friend Class BandButtonChecker
        Public ArenaForm As FormContestArena

        Public Sub New(other As BandButtonChecker)
            If other IsNot Nothing Then
                ArenaForm = other.ArenaForm
            End If
        End Sub

        ''' <summary>
        ''' The button is looked up by name, so m = 20 looks for "BtnBand20" in PanelBands.
        ''' </summary>
        Friend Function IsBandButtonVisible(m As Integer) As Boolean
            Return IntendedVisible(ArenaForm.PanelBands.Controls(String.Format("BtnBand{0}", m)))
        End Function
    End Class

    Friend Class ContestIdSelector
        Public ExpectedId As String

        Public Sub New(other As ContestIdSelector)
            If other IsNot Nothing Then
                ExpectedId = other.ExpectedId
            End If
        End Sub

        Friend Function MatchesExpectedId(c As ClassContestDefinition) As Boolean
            Return c.Id = ExpectedId
        End Function
    End Class

    Friend Class ArenaExchangeProbe
        Public Contest As ClassContestDefinition
        Public Engine As ClassContestArenaEngine
        Public Society As String

        Public Sub New(other As ArenaExchangeProbe)
            If other IsNot Nothing Then
                Contest = other.Contest
                Engine = other.Engine
                Society = other.Society
            End If
        End Sub

        ''' <summary>
        ''' Only zone, cut-number style and the leading-zero flag vary. The callsign is fixed at
        ''' K9ABC and SendsEnnRst is off, so results differ only through those three inputs and the
        ''' contest.
        ''' </summary>
        Friend Function BuildExchangeText(zone As Integer, style As Integer, zero As Boolean) As String
            Return ClassQsoContentGenerator.ContestExchangeText(New QsoPersona() With {.Callsign = "K9ABC", .CqZone = zone, .CutNumberStyle = style, .ZoneLeadingZero = zero, .SendsEnnRst = False}, Contest, True)
        End Function

        ''' <summary>
        ''' The integer is ignored; each call asks the engine for a new persona with no arguments.
        ''' </summary>
        Friend Function CreatePersona(i As Integer) As QsoPersona
            Return DirectCast(InvokePrivateResult(Engine, "CreateArenaPersona", New Object() {}), QsoPersona)
        End Function

        ''' <summary>
        ''' TryGetSociety is evaluated first, and the comparison of Society with the persona's
        ''' IaruHqText runs only when it returns True.
        ''' </summary>
        Friend Function MatchesSociety(p As QsoPersona) As Boolean
            Return ClassIaruHqService.TryGetSociety(p.Callsign, Society) AndAlso Society = p.IaruHqText
        End Function

        ''' <summary>
        ''' The persona is created and checked in one call, so each call tests a new persona.
        ''' </summary>
        Friend Function HasEmptyIaruHq(i As Integer) As Boolean
            Return DirectCast(InvokePrivateResult(Engine, "CreateArenaPersona", New Object() {}), QsoPersona).IaruHqText.Length = 0
        End Function
    End Class

    Friend Class DualSessionExchangeFilter
        Public FirstConfig As ContestArenaSessionConfig
        Public SecondConfig As ContestArenaSessionConfig

        Public Sub New(other As DualSessionExchangeFilter)
            If other IsNot Nothing Then
                FirstConfig = other.FirstConfig
                SecondConfig = other.SecondConfig
            End If
        End Sub

        ''' <summary>
        ''' BothCarryWord and NeitherCarriesWord are not complements: an over that only one config
        ''' carries makes both return False.
        ''' </summary>
        Friend Function BothCarryWord(o As String) As Boolean
            Return FirstConfig.OverCarriesExchangeWord(o) AndAlso SecondConfig.OverCarriesExchangeWord(o)
        End Function

        Friend Function NeitherCarriesWord(o As String) As Boolean
            Return Not FirstConfig.OverCarriesExchangeWord(o) AndAlso Not SecondConfig.OverCarriesExchangeWord(o)
        End Function
    End Class

    Friend Class ArenaPersonaSource
        Public Engine As ClassContestArenaEngine

        Public Sub New(other As ArenaPersonaSource)
            If other IsNot Nothing Then
                Engine = other.Engine
            End If
        End Sub

        Friend Function CreatePersona(i As Integer) As QsoPersona
            Return DirectCast(InvokePrivateResult(Engine, "CreateArenaPersona", New Object() {}), QsoPersona)
        End Function
    End Class

    Friend Class ContestCallerFactory
        Public Style As QsoStyleDefinition
        Public Contest As ClassContestDefinition

        ''' <summary>
        ''' The caller persona gets CQ zone 14 and an operator built with no content generator, own
        ''' call DL9XYZ and state AnsweredCq. Only the caller state varies; patience is fixed at 10.
        ''' </summary>
        Friend Function CreateCaller(callText As String, state As ContestCallerState) As ClassContestCaller
            Dim callerPersona As QsoPersona = Persona(callText)
            callerPersona.CqZone = 14
            Return New ClassContestCaller(callerPersona, New ClassQsoSimOperator(Nothing, callerPersona, Style.Id, "DL9XYZ", QsoOperatorState.AnsweredCq, Contest, True)) With {.State = state, .Patience = 10}
        End Function
    End Class

    Friend Class AutoLogFixture
        Public CallerPool As ClassContestCallerPool
        Public Style As QsoStyleDefinition
        Public Contest As ClassContestDefinition
        Public Engine As ClassContestArenaEngine

        ''' <summary>
        ''' Steps run in a fixed order: a finished caller (operator Done, caller Gone) is placed in
        ''' the pool's _lastCompleted, the keyed call goes into _autoCall, the entry box text into
        ''' AutoLogEntryCall, and only then AutoLogCompletedQso runs. Running the method earlier
        ''' would make it see the previous state.
        ''' </summary>
        Friend Sub RunAutoLogScenario(callText As String, keyed As String, box As String)
            Dim callerPersona As QsoPersona = Persona(callText)
            callerPersona.CqZone = 14
            SetField(CallerPool, "_lastCompleted", New ClassContestCaller(callerPersona, New ClassQsoSimOperator(Nothing, callerPersona, Style.Id, "DL9XYZ", QsoOperatorState.Done, Contest, True)) With {.State = ContestCallerState.Gone})
            SetField(Engine, "_autoCall", keyed)
            Engine.AutoLogEntryCall = box
            InvokePrivate(Engine, "AutoLogCompletedQso", New Object() {})
        End Sub
    End Class

    Friend Class ItuCallerFactory
        Public Style As QsoStyleDefinition
        Public Contest As ClassContestDefinition

        ''' <summary>
        ''' Like ContestCallerFactory but sets the ITU zone instead of the CQ zone, uses own call
        ''' HA9XYZ and starts the caller in Waiting.
        ''' </summary>
        Friend Function CreateCallerWithItu(callText As String, itu As Integer) As ClassContestCaller
            Dim callerPersona As QsoPersona = Persona(callText)
            callerPersona.ItuZone = itu
            Return New ClassContestCaller(callerPersona, New ClassQsoSimOperator(Nothing, callerPersona, Style.Id, "HA9XYZ", QsoOperatorState.AnsweredCq, Contest, True)) With {.State = ContestCallerState.Waiting, .Patience = 10}
        End Function
    End Class

    Friend Class CtyResolverInvoker
        Public Method As Reflection.MethodInfo

        ''' <summary>
        ''' Method is invoked with no target, so it must be a shared method taking the callsign and
        ''' the CTY resolution of that callsign. Method must be assigned before the first call.
        ''' </summary>
        Friend Function ResolveCtyPrefix(c As String) As String
            Return CStr(Method.Invoke(Nothing, New Object() {c, ClassCtyDat.Instance.Resolve(c)}))
        End Function
    End Class

    Friend Class AutoFillInvoker
        Public ArenaForm As FormContestArena

        ''' <summary>
        ''' The four values are forwarded in order to the form's AutoFillMy.
        ''' </summary>
        Friend Sub InvokeAutoFill(box As TextBox, key As String, value As String, def As String)
            InvokePrivate(ArenaForm, "AutoFillMy", New Object() {box, key, value, def})
        End Sub
    End Class

    Friend Class ArenaBandSimulation
        Public Transcript As List(Of String)
        Public SyncRoot As Object
        Public PendingSends As List(Of (String, String, DateTime))
        Public Rng As Random
        Public PileScores As List(Of ArenaPileCaller)
        Public PileA() As ArenaPileCaller
        Public PileB() As ArenaPileCaller
        Public PileC() As ArenaPileCaller
        Public PileD() As ArenaPileCaller
        Public PileE() As ArenaPileCaller
        Public BusyFlag As Boolean
        Public UserCall As ArenaBandUserCall
        Public Station As ClassArenaBandStation
        Public BandContext As ArenaBandContext
        Public Ghosts As List(Of ArenaBandGhost)
        Public Tasks As List(Of Task)
        Public StartTime As DateTime
        Public PendingGhostSends As List(Of (String, String, DateTime))

        ''' <summary>
        ''' Every field is copied, so the copy shares the transcript, lock, send queues, Random and
        ''' piles with its source. BusyFlag and StartTime are copied as values, and later changes to
        ''' one instance do not reach the other.
        ''' </summary>
        Public Sub New(other As ArenaBandSimulation)
            If other IsNot Nothing Then
                Transcript = other.Transcript
                SyncRoot = other.SyncRoot
                PendingSends = other.PendingSends
                Rng = other.Rng
                PileScores = other.PileScores
                PileA = other.PileA
                PileB = other.PileB
                PileC = other.PileC
                PileD = other.PileD
                PileE = other.PileE
                BusyFlag = other.BusyFlag
                UserCall = other.UserCall
                Station = other.Station
                BandContext = other.BandContext
                Ghosts = other.Ghosts
                Tasks = other.Tasks
                StartTime = other.StartTime
                PendingGhostSends = other.PendingGhostSends
            End If
        End Sub

        ''' <summary>
        ''' The tag is dropped and no lock is taken; AddTranscriptLocked is the variant that holds
        ''' SyncRoot.
        ''' </summary>
        Friend Sub AddTranscript(tag As String, text As String)
            Transcript.Add(text)
        End Sub

        ''' <summary>
        ''' Records the sender's callsign, the text and the current UTC time under SyncRoot and
        ''' returns an already completed True task, so awaiting it never waits.
        ''' </summary>
        Friend Function EnqueueSend(s As ClassArenaBandStation, text As String) As Task(Of Boolean)
            SyncLock SyncRoot
                PendingSends.Add((s.Persona.Callsign, text, DateTime.UtcNow))
            End SyncLock
            Return Task.FromResult(True)
        End Function

        ''' <summary>
        ''' The ghost's callsign is recorded in PendingSends, the same list EnqueueSend uses, not in
        ''' PendingGhostSends.
        ''' </summary>
        Friend Function EnqueueGhostSend(s As ClassArenaBandStation, ghost As ArenaBandGhost, text As String) As Task(Of Boolean)
            SyncLock SyncRoot
                PendingSends.Add((ghost.Persona.Callsign, text, DateTime.UtcNow))
            End SyncLock
            Return Task.FromResult(True)
        End Function

        ''' <summary>
        ''' NextDouble lies in [0, 1), so this returns True with probability 0.8.
        ''' </summary>
        Friend Function RollChance(i As Integer) As Boolean
            Return Rng.NextDouble() < 0.8
        End Function

        ''' <summary>
        ''' All pile picks and rolls draw from one shared Random, so their results depend on the
        ''' order of calls across these methods.
        ''' </summary>
        Friend Function RollPileSize(i As Integer) As Integer
            Return ClassArenaBandStation.RollPileSize(Rng, 9)
        End Function

        ''' <summary>
        ''' Here the integer is used, as the index passed to CopyScore over PileScores.
        ''' </summary>
        Friend Function ComputeCopyScore(i As Integer) As Double
            Return ClassArenaBandStation.CopyScore(PileScores, i)
        End Function

        Friend Function PickPileA(i As Integer) As ArenaPilePick
            Return ClassArenaBandStation.PickFromPile(PileA, Rng)
        End Function

        Friend Function PickPileB(i As Integer) As ArenaPilePick
            Return ClassArenaBandStation.PickFromPile(PileB, Rng)
        End Function

        Friend Function PickPileC(i As Integer) As ArenaPilePick
            Return ClassArenaBandStation.PickFromPile(PileC, Rng)
        End Function

        Friend Function PickPileD(i As Integer) As ArenaPilePick
            Return ClassArenaBandStation.PickFromPile(PileD, Rng)
        End Function

        ''' <summary>
        ''' The fixed call DL9XYZ goes in with True here and False in PartOfCallSuffix; both draw
        ''' from the shared Random.
        ''' </summary>
        Friend Function PartOfCallPrefix(i As Integer) As String
            Return ClassArenaBandStation.PartOfCall("DL9XYZ", True, Rng)
        End Function

        Friend Function PartOfCallSuffix(i As Integer) As String
            Return ClassArenaBandStation.PartOfCall("DL9XYZ", False, Rng)
        End Function

        Friend Function PickPileE(i As Integer) As ArenaPilePick
            Return ClassArenaBandStation.PickFromPile(PileE, Rng)
        End Function

        Friend Function IsBusy() As Boolean
            Return BusyFlag
        End Function

        ''' <summary>
        ''' Returns the same UserCall for every station argument.
        ''' </summary>
        Friend Function GetUserCall(s As ClassArenaBandStation) As ArenaBandUserCall
            Return UserCall
        End Function

        ''' <summary>
        ''' Passes the band context, ghosts, tasks and start time, in that order, to the station's
        ''' private EarlyCandidate and converts the result with CInt.
        ''' </summary>
        Friend Function EarlyCandidateIndex() As Integer
            Return CInt(InvokePrivateResult(Station, "EarlyCandidate", New Object() {BandContext, Ghosts, Tasks, StartTime}))
        End Function

        Friend Sub AddTranscriptLocked(tag As String, text As String)
            SyncLock SyncRoot
                Transcript.Add(text)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Unlike EnqueueGhostSend, this records into PendingGhostSends; it still uses the
        ''' station's own callsign.
        ''' </summary>
        Friend Function EnqueueSpecialSend(s As ClassArenaBandStation, text As String) As Task(Of Boolean)
            SyncLock SyncRoot
                PendingGhostSends.Add((s.Persona.Callsign, text, DateTime.UtcNow))
            End SyncLock
            Return Task.FromResult(True)
        End Function
    End Class

    Friend Class RdxcFixture
        Public RegionTable As ClassRdxcService.RegionTable
        Public Engine As ClassContestArenaEngine
        Public OblastLookup As Func(Of String, String)

        Public Sub New(other As RdxcFixture)
            If other IsNot Nothing Then
                RegionTable = other.RegionTable
                Engine = other.Engine
                OblastLookup = other.OblastLookup
            End If
        End Sub

        Friend Function OblastFor(c As String) As String
            Return ClassRdxcService.OblastFor(RegionTable, c)
        End Function

        Friend Function CreatePersona(i As Integer) As QsoPersona
            Return DirectCast(InvokePrivateResult(Engine, "CreateArenaPersona", New Object() {}), QsoPersona)
        End Function

        ''' <summary>
        ''' A persona matches when its call is Russian and either the oblast lookup or the rdxc
        ''' entrant exchange equals its oblast. When no entrant is found, ?. yields Nothing, and
        ''' VB's string = treats Nothing as empty, so that branch then matches an empty oblast.
        ''' </summary>
        Friend Function IsRussianMatch(x As QsoPersona) As Boolean
            Return ClassRdxcService.IsRussianCall(x.Callsign) AndAlso (OblastLookup.Invoke(x.Callsign) = x.RdxcOblast OrElse ClassArenaContestEntrants.Find(x.Callsign, "rdxc")?.Exchange = x.RdxcOblast)
        End Function
    End Class

    Friend Class IotaFixture
        Public Engine As ClassContestArenaEngine
        Public IotaLookup As Func(Of String, String)

        Public Sub New(other As IotaFixture)
            If other IsNot Nothing Then
                Engine = other.Engine
                IotaLookup = other.IotaLookup
            End If
        End Sub

        Friend Function CreatePersona(i As Integer) As QsoPersona
            Return DirectCast(InvokePrivateResult(Engine, "CreateArenaPersona", New Object() {}), QsoPersona)
        End Function

        ''' <summary>
        ''' The roster exchange is consulted only when the lookup gives an empty string. A lookup
        ''' result that differs from a non-empty IotaRef fails without checking the roster.
        ''' </summary>
        Friend Function MatchesIotaRef(x As QsoPersona) As Boolean
            Return IotaLookup.Invoke(x.Callsign) = x.IotaRef OrElse (IotaLookup.Invoke(x.Callsign) = "" AndAlso ClassArenaContestEntrants.Find(x.Callsign, "iota")?.Exchange = x.IotaRef)
        End Function

        ''' <summary>
        ''' True for calls with no IOTA reference from the lookup that ClassIotaService does not
        ''' exclude.
        ''' </summary>
        Friend Function IsUnassignedNonExcluded(x As QsoPersona) As Boolean
            Return IotaLookup.Invoke(x.Callsign) = "" AndAlso Not ClassIotaService.IsExcludedCall(x.Callsign)
        End Function
    End Class

    Friend Class ArenaPersonaProvider
        Public Engine As ClassContestArenaEngine

        Public Sub New(other As ArenaPersonaProvider)
            If other IsNot Nothing Then
                Engine = other.Engine
            End If
        End Sub

        Friend Function CreatePersona(i As Integer) As QsoPersona
            Return DirectCast(InvokePrivateResult(Engine, "CreateArenaPersona", New Object() {}), QsoPersona)
        End Function
    End Class

    Friend Class ArenaPersonaFetcher
        Public Engine As ClassContestArenaEngine

        Friend Function CreatePersona(i As Integer) As QsoPersona
            Return DirectCast(InvokePrivateResult(Engine, "CreateArenaPersona", New Object() {}), QsoPersona)
        End Function
    End Class

    Friend Class ContestRunContext
        Public Events As List(Of String)
        Public Lines As List(Of String)
        Public Style As QsoStyleDefinition
        Public Contest As ClassContestDefinition

        Public Sub New(other As ContestRunContext)
            If other IsNot Nothing Then
                Events = other.Events
                Lines = other.Lines
                Style = other.Style
                Contest = other.Contest
            End If
        End Sub

        ''' <summary>
        ''' The list itself is the lock, so AddEvent and any reader that locks Events see whole
        ''' additions. The kind argument is dropped.
        ''' </summary>
        Friend Sub AddEvent(kind As String, text As String)
            SyncLock Events
                Events.Add(text)
            End SyncLock
        End Sub

        Friend Sub AddLine(who As String, text As String)
            SyncLock Lines
                Lines.Add(text)
            End SyncLock
        End Sub

        ''' <summary>
        ''' The count is read under the same lock AddLine takes, so it does not race with an
        ''' addition in progress.
        ''' </summary>
        Friend Function LineCount() As Integer
            Dim count As Integer
            SyncLock Lines
                count = Lines.Count
            End SyncLock
            Return count
        End Function
    End Class

    Friend Class ActiveCallerSeeder
        Public CallerPool As ClassContestCallerPool
        Public Context As ContestRunContext

        ''' <summary>
        ''' Context is not copied and must be set before SeedCaller, which reads its style and
        ''' contest.
        ''' </summary>
        Public Sub New(other As ActiveCallerSeeder)
            If other IsNot Nothing Then
                CallerPool = other.CallerPool
            End If
        End Sub

        ''' <summary>
        ''' The caller copies at 60 WPM with probability 1.0 and sits active at 14025000 Hz. It is
        ''' appended straight to the pool's private _callers list, bypassing any add logic the pool
        ''' has.
        ''' </summary>
        Friend Function SeedCaller(callText As String) As ClassContestCaller
            Dim callerPersona As QsoPersona = Persona(callText)
            callerPersona.Wpm = 60
            callerPersona.CopyProbability = 1.0
            Dim caller As ClassContestCaller = New ClassContestCaller(callerPersona, New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, callerPersona, Context.Style.Id, "DL9XYZ", QsoOperatorState.AnsweredCq, Context.Contest, True)) With {.State = ContestCallerState.Active, .FrequencyHz = 14025000L, .Patience = 10}
            GetField(Of List(Of ClassContestCaller))(CallerPool, "_callers").Add(caller)
            Return caller
        End Function
    End Class

    Friend Class AreaNameResolver
        Public Areas As ClassCommonwealthService.AreaList
        Public CallsignLookup As Func(Of String, String)

        Public Sub New(other As AreaNameResolver)
            If other IsNot Nothing Then
                Areas = other.Areas
                CallsignLookup = other.CallsignLookup
            End If
        End Sub

        ''' <summary>
        ''' Returns an empty string when no area is found for the call.
        ''' </summary>
        Friend Function AreaNameFor(c As String) As String
            Return If(ClassCommonwealthService.AreaFor(Areas, c)?.Name, "")
        End Function

        ''' <summary>
        ''' Item1 is the callsign and Item2 the expected result; any difference from the lookup,
        ''' including case, counts as a mismatch.
        ''' </summary>
        Friend Function IsMismatch(x As (String, String)) As Boolean
            Return CallsignLookup.Invoke(x.Item1) <> x.Item2
        End Function

        ''' <summary>
        ''' Shows the call and what the lookup returned, so ("X", …) with lookup "Y" gives "X→'Y'".
        ''' </summary>
        Friend Function DescribeMismatch(x As (String, String)) As String
            Return String.Format("{0}→'{1}'", x.Item1, CallsignLookup.Invoke(x.Item1))
        End Function

        Friend Function LookupCallsign(x As QsoPersona) As String
            Return CallsignLookup.Invoke(x.Callsign)
        End Function
    End Class

    Friend Class ScoringContactFilter
        Public StationCall As String

        Public Sub New(other As ScoringContactFilter)
            If other IsNot Nothing Then
                StationCall = other.StationCall
            End If
        End Sub

        ''' <summary>
        ''' Negates IsScoringContact for the fixed station call against the persona's call.
        ''' </summary>
        Friend Function IsNonScoring(x As QsoPersona) As Boolean
            Return Not ClassCommonwealthService.IsScoringContact(StationCall, x.Callsign)
        End Function
    End Class

    Friend Partial Class ProgramCaptionFilter
        Public ProgramName As String

        ''' <summary>
        ''' Exact match only: with ProgramName "Alpha", "Program : Alpha" matches, but a line with
        ''' trailing spaces or other spacing around the colon does not.
        ''' </summary>
        Friend Function IsProgramLine(l As String) As Boolean
            Return l = "Program : " & ProgramName
        End Function
    End Class

End Module
End Namespace
