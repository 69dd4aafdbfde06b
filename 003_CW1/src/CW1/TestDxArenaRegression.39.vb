' Holds a collection of small functions over the arena, contest, callsign, signal and timing
' types, each shaped to be handed to LINQ as a predicate, selector, factory or check. Most of them
' test one field against a fixed value or project one member. A few do more work: they sample
' solar elevation at fixed coordinates and UTC times, estimate a signal fraction from 20000 random
' draws, and build a contest engine by writing its private fields by name. The class keeps no
' per-call state, so its methods can be called in any order. Shared state comes only from the
' static Instance and from singletons such as ClassCtyDat.Instance and
' ClassQsoContentGenerator.Instance.
Namespace CW1
Partial Module TestDxArenaRegression

    Partial Friend NotInheritable Class DelegateCache

        ''' <summary>
        ''' One shared, read-only instance created when the type initialises, so every caller gets
        ''' the same object and bound method groups have a common target.
        ''' </summary>
        Public Shared ReadOnly Instance As New DelegateCache

        ''' <summary>
        ''' Passes 48.14 and 11.58 as the coordinates and builds the time on 15 January 2027 in UTC.
        ''' For example, h = 11 and m = 30 asks for 11:30 UTC. h must be 0–23 and m 0–59, or the
        ''' Date constructor throws ArgumentOutOfRangeException.
        ''' </summary>
        Friend Function MunichWinterSunElevation(h As Integer, m As Integer) As Double
            Return ClassSolarPosition.ElevationDeg(48.14, 11.58, New Date(2027, 1, 15, h, m, 0, DateTimeKind.Utc))
        End Function

        ''' <summary>
        ''' m counts minutes from midnight on 21 March 2027 UTC and is split with integer division
        ''' and Mod. For example, m = 754 gives 754 \ 60 = 12 and 754 Mod 60 = 34, so 12:34 UTC. The
        ''' value must be 0–1439, because m = 1440 asks for hour 24 and the Date constructor throws.
        ''' </summary>
        Friend Function EquatorEquinoxSunElevation(m As Integer) As Double
            Return ClassSolarPosition.ElevationDeg(48.0, 0.0, New Date(2027, 3, 21, m \ 60, m Mod 60, 0, DateTimeKind.Utc))
        End Function

        ''' <summary>
        ''' Returns True only when the elevation is strictly negative at coordinates 80.0 and 15.0
        ''' on 15 January 2027, hour h UTC. An elevation of exactly 0 counts as not night.
        ''' </summary>
        Friend Function IsPolarNightHour(h As Integer) As Boolean
            Return ClassSolarPosition.ElevationDeg(80.0, 15.0, New Date(2027, 1, 15, h, 0, 0, DateTimeKind.Utc)) < 0
        End Function

        ''' <summary>
        ''' The year is fixed at 2027 and the day at 15, so every sample lands mid-month at a whole
        ''' UTC hour. month must be 1–12 and hour 0–23, or construction throws.
        ''' </summary>
        Friend Function MakeUtcSampleTime(month As Integer, hour As Integer) As Date
            Return New Date(2027, month, 15, hour, 0, 0, DateTimeKind.Utc)
        End Function

        ''' <summary>
        ''' Exact string equality against five labels, so "10" matches but "10m" or " 10" do not.
        ''' </summary>
        Friend Function IsSelectedBandMeter(m As String) As Boolean
            Return m = "10" OrElse m = "160" OrElse m = "30" OrElse m = "17" OrElse m = "12"
        End Function

        ''' <summary>
        ''' Maps the meter value to a band through ClassArenaBandPlan.ByMeters, indexes the
        ''' conditions' BandStats with that band, and returns the tuple's second item.
        ''' </summary>
        Friend Function BandSecondStat(c As ClassArenaBandConditions, meters As Integer) As Double
            Return c.BandStats(ClassArenaBandPlan.ByMeters(meters)).Item2
        End Function

        Friend Function IsCqWwContest(c As ClassContestDefinition) As Boolean
            Return c.Id = "cqww"
        End Function

        ''' <summary>
        ''' Resolves through the shared CTY singleton, so every call reads the same loaded prefix
        ''' data.
        ''' </summary>
        Friend Function ResolveCallsignPrefix(s As ClassArenaBandStation) As CtyMatch
            Return ClassCtyDat.Instance.Resolve(s.Persona.Callsign)
        End Function

        ''' <summary>
        ''' Compares the continent code with "EU" exactly, so a differently cased code would count
        ''' as not European.
        ''' </summary>
        Friend Function IsNotEuropeanContinent(m As CtyMatch) As Boolean
            Return m.Continent <> "EU"
        End Function

        Friend Function GetContinent(m As CtyMatch) As String
            Return m.Continent
        End Function

        Friend Function GetGroupKey(g As IGrouping(Of String, CtyMatch)) As String
            Return g.Key
        End Function

        ''' <summary>
        ''' Produces the key, a space and the element count. For example, a group keyed "NA" holding
        ''' 7 matches gives "NA 7". Count enumerates the group on each call.
        ''' </summary>
        Friend Function FormatGroupSummary(g As IGrouping(Of String, CtyMatch)) As String
            Return $"{g.Key} {g.Count}"
        End Function

        ''' <summary>
        ''' Converts the station's Amplitude to S-units with the content generator's shared
        ''' MeterSUnits.
        ''' </summary>
        Friend Function GetSUnitsOfAmplitude(s As ClassArenaBandStation) As Double
            Return ClassQsoContentGenerator.MeterSUnits(s.Amplitude)
        End Function

        ''' <summary>
        ''' True for exactly three continent codes: NA, SA and AF.
        ''' </summary>
        Friend Function IsAmericasOrAfricaContinent(m As CtyMatch) As Boolean
            Return m.Continent = "NA" OrElse m.Continent = "SA" OrElse m.Continent = "AF"
        End Function

        ''' <summary>
        ''' Tests the DXCC prefix, not the callsign, so any callsign that resolves to JA or VK
        ''' matches.
        ''' </summary>
        Friend Function IsJapanOrAustraliaPrefix(m As CtyMatch) As Boolean
            Return m.DxccPrefix = "JA" OrElse m.DxccPrefix = "VK"
        End Function

        ''' <summary>
        ''' Builds the persona through the module's Persona helper with the fixed callsign K1ABC.
        ''' </summary>
        Friend Function CreateK1AbcPersona() As QsoPersona
            Return Persona("K1ABC")
        End Function

        Friend Sub NoOpStep01(x As String)
        End Sub

        Friend Sub NoOpStep02(x As String, y As String)
        End Sub

        Friend Sub NoOpStep03(x As String, y As String)
        End Sub

        Friend Sub NoOpStep04()
        End Sub

        Friend Sub NoOpStep05()
        End Sub

        Friend Function IsDxpeditionStyle(st As QsoStyleDefinition) As Boolean
            Return st.Id = "dxped"
        End Function

        Friend Function IsCqWwStyle(st As QsoStyleDefinition) As Boolean
            Return st.Id = "cqww"
        End Function

        ''' <summary>
        ''' IEEE comparison, so negative zero also returns True and NaN returns False.
        ''' </summary>
        Friend Function IsZeroFloat(x As Single) As Boolean
            Return x = 0.0F
        End Function

        ''' <summary>
        ''' A strict magnitude test: 0.1F and -0.1F return False, while 0.1001F returns True. NaN
        ''' returns False.
        ''' </summary>
        Friend Function IsAboveTenthThreshold(x As Single) As Boolean
            Return Math.Abs(x) > 0.1F
        End Function

        Friend Function IsExactlyZero(x As Single) As Boolean
            Return x = 0.0F
        End Function

        ''' <summary>
        ''' Single-precision Abs cannot overflow, unlike the integer overloads, so even
        ''' Single.MinValue returns a finite positive value.
        ''' </summary>
        Friend Function AbsoluteFloat1(x As Single) As Single
            Return Math.Abs(x)
        End Function

        Friend Function AbsoluteFloat2(x As Single) As Single
            Return Math.Abs(x)
        End Function

        Friend Function AbsoluteFloat3(x As Single) As Single
            Return Math.Abs(x)
        End Function

        Friend Function AbsoluteFloat4(x As Single) As Single
            Return Math.Abs(x)
        End Function

        Friend Function AbsoluteFloat5(x As Single) As Single
            Return Math.Abs(x)
        End Function

        ''' <summary>
        ''' Returns True when b is at most a. For example, a = 2 and b = 2 gives True, and a = 1 and
        ''' b = 2 gives False.
        ''' </summary>
        Friend Function IsNotGreaterThan(a As Single, b As Single) As Boolean
            Return b <= a
        End Function

        ''' <summary>
        ''' Returns its argument unchanged, which makes it usable as a predicate over a sequence of
        ''' Booleans.
        ''' </summary>
        Friend Function IdentityFlagA(x As Boolean) As Boolean
            Return x
        End Function

        ''' <summary>
        ''' Returns True when b is at least a. For example, a = 3 and b = 3 gives True, and a = 3
        ''' and b = 2 gives False.
        ''' </summary>
        Friend Function IsNotLessThan(a As Single, b As Single) As Boolean
            Return b >= a
        End Function

        Friend Function IdentityFlagB(x As Boolean) As Boolean
            Return x
        End Function

        Friend Function AbsoluteFloat6(x As Single) As Single
            Return Math.Abs(x)
        End Function

        Friend Function BuildSampledRowPairs(r As Integer) As IEnumerable(Of (String, Boolean))
            Dim closure As RangeRowClosure = Nothing
            closure = New RangeRowClosure(closure)
            ' OpeningAt reads Roll from the closure, so every tuple produced by this closure sees
            ' the same r.
            closure.Roll = r
            ' Select is deferred, so OpeningAt runs again on every enumeration. Each run yields ten
            ' tuples, for indices 0 to 9, with r captured in the closure.
            Return Enumerable.Range(0, 10).[Select](Of (String, Boolean))(AddressOf closure.OpeningAt)
        End Function

        ''' <summary>
        ''' Contains is an ordinal, case-sensitive search, so a lower-case form of the marker would
        ''' not be filtered out.
        ''' </summary>
        Friend Function IsNotRenredexEntry(o As (String, Boolean)) As Boolean
            Return Not o.Item1.Contains("RENREDEX")
        End Function

        Friend Function TupleFlagIsSet(o As (String, Boolean)) As Boolean
            Return o.Item2
        End Function

        ''' <summary>
        ''' StartsWith(String) without a comparison argument uses the current culture, and the match
        ''' is case-sensitive.
        ''' </summary>
        Friend Function StartsWithQrlQuery(o As (String, Boolean)) As Boolean
            Return o.Item1.StartsWith("QRL?")
        End Function

        Friend Function GetQrmStrangerOpeningText(c As Integer) As String
            ' Calls the shared opening builder with the fixed arguments 6, False and an empty
            ' string, varying only c, and keeps the tuple's first item.
            Return ClassContestCallerPool.QrmStrangerOpening(6, False, c, "").Item1
        End Function

        Friend Function IdentityText(t As String) As String
            Return t
        End Function

        ''' <summary>
        ''' Uses the same strict magnitude rule as the 0.1 check, but with 0.05. For example, 0.06F
        ''' returns True and 0.05F returns False.
        ''' </summary>
        Friend Function IsAboveSmallThreshold(x As Single) As Boolean
            Return Math.Abs(x) > 0.05F
        End Function

        Friend Function IsWpxContest(c As ClassContestDefinition) As Boolean
            Return c.Id = "wpx"
        End Function

        ''' <summary>
        ''' Forwards to the engine's shared OverCarriesReport, as the B variant below does, so the
        ''' two always give the same result for the same text.
        ''' </summary>
        Friend Function IsOverCarryReportA(t As String) As Boolean
            Return ClassContestArenaEngine.OverCarriesReport(t)
        End Function

        Friend Function IsOverCarryReportB(t As String) As Boolean
            Return ClassContestArenaEngine.OverCarriesReport(t)
        End Function

        Friend Function CreateTorbeRiaPersona1() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep06(x As String)
        End Sub

        Friend Sub NoOpStep07(x As String, y As String)
        End Sub

        Friend Sub NoOpStep08(x As String, y As String)
        End Sub

        Friend Sub NoOpStep09()
        End Sub

        Friend Sub NoOpStep10()
        End Sub

        Friend Function HasRstFillRequest(i As Integer) As Boolean
            ' The fill request is always built with "RST" and the flags True, False, False, so the
            ' result depends only on the generator singleton's output containing "RST?".
            Return ClassQsoContentGenerator.Instance.BuildFillRequest("RST", True, False, False).Contains("RST?")
        End Function

        Friend Function IsWagContest(c As ClassContestDefinition) As Boolean
            Return c.Id = "wag"
        End Function

        ''' <summary>
        ''' ToList forces the Select now, so f runs during this call, once for each of the 400
        ''' indices, and the list always holds 400 entries.
        ''' </summary>
        Friend Function SampleFunctionValues(f As Func(Of Integer)) As List(Of Integer)
            Dim closure As New SampleClosure
            closure.Sample = f
            Return Enumerable.Range(0, 400).[Select](Of Integer)(AddressOf closure.Draw).ToList()
        End Function

        ''' <summary>
        ''' All stops at the first value that fails IsWithin and returns True for an empty list. The
        ''' bound rules live in BoundsClosure.IsWithin.
        ''' </summary>
        Friend Function AllValuesInRange(values As List(Of Integer), lo As Integer, hi As Integer) As Boolean
            Dim closure As New BoundsClosure
            closure.Low = lo
            closure.High = hi
            Return values.All(AddressOf closure.IsWithin)
        End Function

        ''' <summary>
        ''' The inverse of IsContestStyle below, so the two split any style list into disjoint
        ''' halves.
        ''' </summary>
        Friend Function IsNonContestStyle(s As QsoStyleDefinition) As Boolean
            Return Not s.IsContest
        End Function

        Friend Function IsContestStyle(s As QsoStyleDefinition) As Boolean
            Return s.IsContest
        End Function

        Friend Function CreateTorbeRiaPersona2() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep11(s As String)
        End Sub

        Friend Sub NoOpStep12(a As String, b As String)
        End Sub

        Friend Sub NoOpStep13(a As String, b As String)
        End Sub

        Friend Sub NoOpStep14()
        End Sub

        Friend Sub NoOpStep15()
        End Sub

        Friend Function CreateTorbeRiaPersona3() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep16(s As String)
        End Sub

        Friend Sub NoOpStep17(a As String, b As String)
        End Sub

        Friend Sub NoOpStep18(a As String, b As String)
        End Sub

        Friend Sub NoOpStep19()
        End Sub

        Friend Sub NoOpStep20()
        End Sub

        Friend Function IsStandardStyle(s As QsoStyleDefinition) As Boolean
            Return s.Id = "standard"
        End Function

        Friend Function HasLocalePoolsForPersona(p As QsoPersona) As Boolean
            ' AndAlso short-circuits, so HasLocalePools is consulted only when Wpm is exactly 22
            ' and RstGiven is exactly 599.
            Return p.Wpm = 22 AndAlso p.RstGiven = 599 AndAlso ClassQsoContentGenerator.Instance.HasLocalePools(p.Callsign)
        End Function

        Friend Function IsModerateSpeedPersona(p As QsoPersona) As Boolean
            ' Both speed bounds are inclusive and RepeatCount must be 1 or 2. For example, Wpm 30
            ' with RepeatCount 2 gives True, Wpm 37 gives False, and Wpm 30 with RepeatCount 3
            ' gives False.
            Return p.Wpm >= 24 AndAlso p.Wpm <= 36 AndAlso (p.RepeatCount = 1 OrElse p.RepeatCount = 2)
        End Function

        Friend Function ZeroCount() As Integer
            Return 0
        End Function

        Friend Function CreateTorbeRiaPersona4() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep21(s As String)
        End Sub

        Friend Sub NoOpStep22(a As String, b As String)
        End Sub

        Friend Sub NoOpStep23(a As String, b As String)
        End Sub

        Friend Sub NoOpStep24()
        End Sub

        Friend Sub NoOpStep25()
        End Sub

        ''' <summary>
        ''' Projects a reflected method to its bare name, without the type or parameters, for
        ''' name-based filtering.
        ''' </summary>
        Friend Function GetMethodName(m As Reflection.MethodInfo) As String
            Return m.Name
        End Function

        ''' <summary>
        ''' Ordinal, case-sensitive substring test, so "autostart" does not match.
        ''' </summary>
        Friend Function ContainsAutoStartName(n As String) As Boolean
            Return n.Contains("AutoStart")
        End Function

        ''' <summary>
        ''' Strictly within 1.0 of 20. For example, 19.5 and 20.9 give True, while 19.0 and 21.0
        ''' give False.
        ''' </summary>
        Friend Function IsNearTwentyValue(d As Double) As Boolean
            Return Math.Abs(d - 20.0) < 1.0
        End Function

        Friend Function IsCqWwContestB(c As ClassContestDefinition) As Boolean
            Return c.Id = "cqww"
        End Function

        Friend Function CreateTorbeRiaPersona5() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep26(x As String)
        End Sub

        Friend Sub NoOpStep27(x As String, y As String)
        End Sub

        Friend Sub NoOpStep28(x As String, y As String)
        End Sub

        Friend Sub NoOpStep29()
        End Sub

        Friend Sub NoOpStep30()
        End Sub

        Friend Function IsCqWwContestC(c As ClassContestDefinition) As Boolean
            Return c.Id = "cqww"
        End Function

        Friend Function CreateTorbeRiaPersona6() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep31(x As String)
        End Sub

        Friend Sub NoOpStep32(x As String, y As String)
        End Sub

        Friend Sub NoOpStep33(x As String, y As String)
        End Sub

        Friend Sub NoOpStep34()
        End Sub

        Friend Sub NoOpStep35()
        End Sub

        Friend Function IsIaruContest(c As ClassContestDefinition) As Boolean
            Return c.Id = "iaru"
        End Function

        Friend Function CreateTorbeRiaPersona7() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep36(x As String)
        End Sub

        Friend Sub NoOpStep37(x As String, y As String)
        End Sub

        Friend Sub NoOpStep38(x As String, y As String)
        End Sub

        Friend Sub NoOpStep39()
        End Sub

        Friend Sub NoOpStep40()
        End Sub

        Friend Function CreateTorbeRiaPersona8() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep41(x As String)
        End Sub

        Friend Sub NoOpStep42(x As String, y As String)
        End Sub

        Friend Sub NoOpStep43(x As String, y As String)
        End Sub

        Friend Sub NoOpStep44()
        End Sub

        Friend Sub NoOpStep45()
        End Sub

        ''' <summary>
        ''' Matches only columns set to NotSortable. Automatic and Programmatic both return False.
        ''' </summary>
        Friend Function IsSortModeNone(c As DataGridViewColumn) As Boolean
            Return c.SortMode = DataGridViewColumnSortMode.NotSortable
        End Function

        Friend Function IsCqWwContestD(c As ClassContestDefinition) As Boolean
            Return c.Id = "cqww"
        End Function

        Friend Function CreateTorbeRiaPersona9() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep46(x As String)
        End Sub

        Friend Sub NoOpStep47(x As String, y As String)
        End Sub

        Friend Sub NoOpStep48(x As String, y As String)
        End Sub

        Friend Sub NoOpStep49()
        End Sub

        Friend Sub NoOpStep50()
        End Sub

        ''' <summary>
        ''' Draws 20000 arena signal strengths with a first argument of -26 and the given flag, and
        ''' counts those below 10^-1.1, which is about 0.0794. For example, 1500 such draws give
        ''' 1500 / 20000.0 = 0.075. The result lies in [0, 1] and varies from run to run with the
        ''' generator's randomness.
        ''' </summary>
        Friend Function EstimateWeakSignalFraction(weakPile As Boolean) As Double
            Dim weak As Integer = 0
            For i As Integer = 1 To 20000
                If ClassQsoContentGenerator.RollSignalStrengthArena(-26, weakPile) < 10 ^ -1.1 Then
                    weak += 1
                End If
            Next
            ' Dividing by the Double literal 20000.0 keeps the fraction from being truncated.
            Return (weak / 20000.0)
        End Function

        Friend Function CreateTorbeRiaPersona10() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep51(s As String)
        End Sub

        Friend Sub NoOpStep52(a As String, b As String)
        End Sub

        Friend Sub NoOpStep53(a As String, b As String)
        End Sub

        Friend Sub NoOpStep54()
        End Sub

        Friend Sub NoOpStep55()
        End Sub

        ''' <summary>
        ''' Projects a function key to the text it sends.
        ''' </summary>
        Friend Function GetFunctionKeyMessage(k As QsoFunctionKey) As String
            Return k.Message
        End Function

        Friend Function IsStandardStyleB(s As QsoStyleDefinition) As Boolean
            Return s.Id = "standard"
        End Function

        Friend Function IsSotaStyle(s As QsoStyleDefinition) As Boolean
            Return s.Id = "sota"
        End Function

        ''' <summary>
        ''' Creates a run-mode engine through the module's QsoEngine helper and then adjusts its
        ''' private state by field name. The strings "_cfg", "_band", "_vfo" and "_pool" must match
        ''' the engine's field names exactly, so renaming those fields breaks this helper.
        ''' </summary>
        Private Function BuildContestEngineWithBand(router As ControlledRouter, style As QsoStyleDefinition, level As QsoLevelPreset, band As ClassArenaBand, vfo As ClassArenaVfo) As ClassContestArenaEngine
            Dim e As ClassContestArenaEngine = QsoEngine(router, style, QsoTrainerMode.RunMode, level, "RENREDEX", "FRANK", "ULM")
            Dim cfg As ContestArenaSessionConfig = GetField(Of ContestArenaSessionConfig)(e, "_cfg")
            ' BandEnabled is set before the pool is created below, so CreateSessionPool receives a
            ' config that already has the band enabled.
            cfg.BandEnabled = True
            SetField(e, "_band", band)
            SetField(e, "_vfo", vfo)
            ' The pool is built last, after the band and VFO fields are set, and it replaces
            ' whatever pool the engine held before.
            SetField(e, "_pool", e.CreateSessionPool(cfg))
            Return e
        End Function

        Friend Function IsCannotHearYouMessage(n As String) As Boolean
            ' Exact equality with the full notice, including its em dash, so a plain hyphen or any
            ' extra text does not match.
            Return n = "G3KNU CANNOT HEAR YOU — YOU TUNED AWAY FROM ITS FREQUENCY"
        End Function

        Friend Function HasNoLeaveAfterCqs(b As ClassArenaBandStation) As Boolean
            ' True only when LeaveAfterCqs is exactly zero.
            Return b.LeaveAfterCqs = 0
        End Function

        Friend Function IsStandardStyleC(st As QsoStyleDefinition) As Boolean
            Return st.Id = "standard"
        End Function

        Friend Function IsContestStyleB(s As QsoStyleDefinition) As Boolean
            Return s.IsContest
        End Function

        Friend Function CreateTorbeRiaPersona11() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep56(s As String)
        End Sub

        Friend Sub NoOpStep57(a As String, b As String)
        End Sub

        Friend Sub NoOpStep58(a As String, b As String)
        End Sub

        Friend Sub NoOpStep59()
        End Sub

        Friend Sub NoOpStep60()
        End Sub

        Friend Function IsWagContestB(c As ClassContestDefinition) As Boolean
            Return c.Id = "wag"
        End Function

        Friend Function CreateTorbeRiaPersona12() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep61(s As String)
        End Sub

        Friend Sub NoOpStep62(a As String, b As String)
        End Sub

        Friend Sub NoOpStep63(a As String, b As String)
        End Sub

        Friend Sub NoOpStep64()
        End Sub

        Friend Sub NoOpStep65()
        End Sub

        ''' <summary>
        ''' Case-sensitive substring test on the upper-case phrase.
        ''' </summary>
        Friend Function ContainsStoppedBefore(s As String) As Boolean
            Return s.Contains("STOPPED BEFORE")
        End Function

        ''' <summary>
        ''' A constant predicate that returns True for any call.
        ''' </summary>
        Friend Function ReturnTrue() As Boolean
            Return True
        End Function

        Friend Function ReturnFalse() As Boolean
            Return False
        End Function

        Friend Function IsCqWwStyleB(st As QsoStyleDefinition) As Boolean
            Return st.Id = "cqww"
        End Function

        Friend Function IsCqWwContestE(x As ClassContestDefinition) As Boolean
            Return x.Id = "cqww"
        End Function

        Friend Function CreateTorbeRiaPersona13() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep66(x As String)
        End Sub

        Friend Sub NoOpStep67(x As String, y As String)
        End Sub

        Friend Sub NoOpStep68(x As String, y As String)
        End Sub

        Friend Sub NoOpStep69()
        End Sub

        Friend Sub NoOpStep70()
        End Sub

        ''' <summary>
        ''' An ordinal prefix test, so "TU" and "TU 5NN" match, and so does any word that starts
        ''' with "TU", such as "TUNE".
        ''' </summary>
        Friend Function StartsWithTuPrefix(m As String) As Boolean
            Return m.StartsWith("TU", StringComparison.Ordinal)
        End Function

        ''' <summary>
        ''' Compares the preset Id with "realistic" exactly.
        ''' </summary>
        Friend Function IsRealisticLevel(l As QsoLevelPreset) As Boolean
            Return l.Id = "realistic"
        End Function

        Friend Function IsCqWwContestF(x As ClassContestDefinition) As Boolean
            Return x.Id = "cqww"
        End Function

        Friend Function CreateTorbeRiaPersona14() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep71(x As String)
        End Sub

        Friend Sub NoOpStep72(x As String, y As String)
        End Sub

        Friend Sub NoOpStep73(x As String, y As String)
        End Sub

        Friend Sub NoOpStep74()
        End Sub

        Friend Sub NoOpStep75()
        End Sub

        Friend Function CreateTorbeRiaPersona15() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep76(a As String, b As String)
        End Sub

        Friend Sub NoOpStep77(a As String, b As String)
        End Sub

        Friend Sub NoOpStep78()
        End Sub

        Friend Sub NoOpStep79()
        End Sub

        ''' <summary>
        ''' Case-sensitive substring test on the notice text.
        ''' </summary>
        Friend Function ContainsTimeYourProtest(n As String) As Boolean
            Return n.Contains("TIME YOUR PROTEST")
        End Function

        Friend Function CreateTorbeRiaPersona16() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep80(m As String)
        End Sub

        Friend Sub NoOpStep81(a As String, b As String)
        End Sub

        Friend Sub NoOpStep82(a As String, b As String)
        End Sub

        Friend Sub NoOpStep83()
        End Sub

        Friend Sub NoOpStep84()
        End Sub

        ''' <summary>
        ''' Returns an already completed task holding True for any station and text, so an Await on
        ''' it continues at once.
        ''' </summary>
        Friend Function ReturnCompletedTrueTask(s As ClassArenaBandStation, text As String) As Task(Of Boolean)
            Return Task.FromResult(True)
        End Function

        Friend Function CreateTorbeRiaPersona17() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep85(s As String)
        End Sub

        Friend Sub NoOpStep86(a As String, b As String)
        End Sub

        Friend Sub NoOpStep87(a As String, b As String)
        End Sub

        Friend Sub NoOpStep88()
        End Sub

        Friend Sub NoOpStep89()
        End Sub

        Friend Function IsWagContestC(c As ClassContestDefinition) As Boolean
            Return c.Id = "wag"
        End Function

        Friend Function CreateTorbeRiaPersona18() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep90(s As String)
        End Sub

        Friend Sub NoOpStep91(a As String, b As String)
        End Sub

        Friend Sub NoOpStep92(a As String, b As String)
        End Sub

        Friend Sub NoOpStep93()
        End Sub

        Friend Sub NoOpStep94()
        End Sub

        ''' <summary>
        ''' Pairs the word with the CW elements that ClassCwIntentParser computes for the same text.
        ''' </summary>
        Friend Function BuildCwToken(w As String) As CwToken
            Return New CwToken(w, ClassCwIntentParser.ElementsForText(w))
        End Function

        Friend Function CreateTorbeRiaPersona19() As QsoPersona
            Return Persona("TORBERIA")
        End Function

        Friend Sub NoOpStep95(s As String)
        End Sub

        Friend Sub NoOpStep96(a As String, b As String)
        End Sub

        Friend Sub NoOpStep97(a As String, b As String)
        End Sub

        Friend Sub NoOpStep98()
        End Sub

        Friend Sub NoOpStep99()
        End Sub

        ''' <summary>
        ''' IsParkedCallerB below has the same body, and each Not variant is its exact complement,
        ''' so a parked and an unparked filter together cover every caller once.
        ''' </summary>
        Friend Function IsParkedCaller(c As ClassContestCaller) As Boolean
            Return c.Parked
        End Function

        Friend Function IsNotParkedCaller(c As ClassContestCaller) As Boolean
            Return Not c.Parked
        End Function

        Friend Function IsParkedCallerB(c As ClassContestCaller) As Boolean
            Return c.Parked
        End Function

        Friend Function IsNotParkedCallerB(c As ClassContestCaller) As Boolean
            Return Not c.Parked
        End Function

        ''' <summary>
        ''' Case-sensitive substring test for the stopped-sidetone notice.
        ''' </summary>
        Friend Function ContainsSidetoneStopped(s As String) As Boolean
            Return s.Contains("SIDETONE OUTPUT STOPPED")
        End Function

        ''' <summary>
        ''' Reads the test player's Disposed flag, which lets a check confirm the player was
        ''' released.
        ''' </summary>
        Private Function IsPlayerDisposed(o As ControlledWavePlayer) As Boolean
            Return o.Disposed
        End Function

    End Class

End Module
End Namespace
