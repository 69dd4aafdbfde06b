Imports System.Globalization

Namespace CW1
''' <summary>
''' What the simulated stations key: personas (call, name, QTH, habits) from country pools, and the
''' texts of every over of a QSO or a contest exchange in the persona's own words. The signal
''' scale of the arena (S9 at -20 dB, one S-unit per dB) lives here too. One shared instance; the
''' wording is drawn at random.
''' </summary>
Public Class ClassQsoContentGenerator

    Public Shared ReadOnly Property Instance As ClassQsoContentGenerator = New ClassQsoContentGenerator()

    ''' <summary>A country the stations come from: its prefixes, zones, and name and city pools.</summary>
    Private NotInheritable Class LocalePool
        Public Prefixes As String()
        Public Country As String
        Public CqZone As Integer
        Public ItuZone As Integer
        Public German As Boolean
        Public States As String()
        Public Names As String()
        Public Cities As String()
    End Class

    Private Shared ReadOnly Pools As LocalePool() = {
        New LocalePool With {.Prefixes = {"DL", "DK", "DJ", "DF", "DO"}, .Country = "GERMANY", .CqZone = 14, .ItuZone = 28, .German = True,
            .Names = {"HANS", "PETER", "KLAUS", "JENS", "UWE", "FRANK", "ANDREAS", "MICHAEL", "RALF", "WOLFGANG"},
            .Cities = {"KOELN", "MUENCHEN", "HAMBURG", "BERLIN", "ULM", "KASSEL", "BREMEN", "DRESDEN", "BONN", "MAINZ"}},
        New LocalePool With {.Prefixes = {"OE"}, .Country = "AUSTRIA", .CqZone = 15, .ItuZone = 28, .German = True,
            .Names = {"FRANZ", "JOSEF", "GERHARD", "KARL", "HELMUT"},
            .Cities = {"WIEN", "GRAZ", "LINZ", "SALZBURG", "INNSBRUCK"}},
        New LocalePool With {.Prefixes = {"HB9"}, .Country = "SWITZERLAND", .CqZone = 14, .ItuZone = 28,
            .Names = {"URS", "BEAT", "RETO", "MARKUS", "DANIEL"},
            .Cities = {"ZUERICH", "BERN", "BASEL", "LUZERN", "CHUR"}},
        New LocalePool With {.Prefixes = {"G", "M", "G4", "G3"}, .Country = "ENGLAND", .CqZone = 14, .ItuZone = 27,
            .Names = {"JOHN", "DAVE", "MIKE", "STEVE", "PAUL", "IAN", "NIGEL", "PETE"},
            .Cities = {"LEEDS", "LONDON", "BRISTOL", "YORK", "BATH", "OXFORD", "DERBY", "HULL"}},
        New LocalePool With {.Prefixes = {"K", "W", "N", "AA", "KD"}, .Country = "USA", .CqZone = 5, .ItuZone = 8,
            .States = {"PA", "NY", "MA", "CT", "NJ", "VA", "OH", "MI"},
            .Names = {"BOB", "BILL", "JIM", "TOM", "HANK", "RICK", "JOE", "ED", "CHUCK", "DON"},
            .Cities = {"PITTSBURGH", "BOSTON", "ALBANY", "HARTFORD", "RICHMOND", "DAYTON", "TOLEDO", "TRENTON"}},
        New LocalePool With {.Prefixes = {"OK", "OL"}, .Country = "CZECH REP", .CqZone = 15, .ItuZone = 28,
            .Names = {"JAN", "PETR", "KAREL", "MILAN", "PAVEL", "JIRI"},
            .Cities = {"PRAHA", "BRNO", "PLZEN", "OLOMOUC", "LIBEREC", "OSTRAVA"}},
        New LocalePool With {.Prefixes = {"SM", "SA"}, .Country = "SWEDEN", .CqZone = 14, .ItuZone = 18,
            .Names = {"LARS", "ANDERS", "OLOF", "PER", "BENGT"},
            .Cities = {"STOCKHOLM", "UPPSALA", "MALMO", "LUND", "OREBRO"}},
        New LocalePool With {.Prefixes = {"I", "IK", "IZ"}, .Country = "ITALY", .CqZone = 15, .ItuZone = 28,
            .Names = {"MARCO", "PAOLO", "LUCA", "GIANNI", "FRANCO", "MASSIMO"},
            .Cities = {"ROMA", "MILANO", "TORINO", "FIRENZE", "BOLOGNA", "NAPOLI"}},
        New LocalePool With {.Prefixes = {"F"}, .Country = "FRANCE", .CqZone = 14, .ItuZone = 27,
            .Names = {"JEAN", "PIERRE", "MICHEL", "ALAIN", "ERIC"},
            .Cities = {"PARIS", "LYON", "NANTES", "LILLE", "DIJON"}},
        New LocalePool With {.Prefixes = {"HA", "HG"}, .Country = "HUNGARY", .CqZone = 15, .ItuZone = 28,
            .Names = {"LACI", "ZOLI", "GABOR", "ISTVAN", "PETI"},
            .Cities = {"BUDAPEST", "PECS", "GYOR", "SZEGED", "EGER"}},
        New LocalePool With {.Prefixes = {"SP", "SQ"}, .Country = "POLAND", .CqZone = 15, .ItuZone = 28,
            .Names = {"JUREK", "ADAM", "MAREK", "TOMEK", "ROMAN"},
            .Cities = {"KRAKOW", "WARSZAWA", "POZNAN", "GDANSK", "LODZ"}},
        New LocalePool With {.Prefixes = {"EA"}, .Country = "SPAIN", .CqZone = 14, .ItuZone = 37,
            .Names = {"JOSE", "PACO", "JUAN", "LUIS", "CARLOS"},
            .Cities = {"MADRID", "SEVILLA", "VALENCIA", "BILBAO", "MURCIA"}}}

    Private Shared ReadOnly GermanEntities As String() = {"DL", "OE"}
    Private Shared ReadOnly Rigs As String() = {"IC7300", "K3", "FT991", "TS590", "K4", "FTDX10", "IC7610", "KX3"}
    Private Shared ReadOnly Ants As String() = {"DIPOLE", "VERTICAL", "YAGI", "LOOP", "WINDOM", "GP", "LW"}
    Private Shared ReadOnly Pwrs As String() = {"100W", "50W", "5W", "500W", "10W", "100W"}
    Private Shared ReadOnly Wxs As String() = {"SUNNY", "CLOUDY", "RAIN", "COLD", "WARM", "FOG", "SNOW", "WINDY"}
    Private Shared ReadOnly GermanWords As New Dictionary(Of String, String) From {
        {"SUNNY", "SONNIG"}, {"CLOUDY", "WOLKIG"}, {"RAIN", "REGEN"}, {"COLD", "KALT"}, {"WARM", "WARM"},
        {"FOG", "NEBEL"}, {"SNOW", "SCHNEE"}, {"WINDY", "WINDIG"},
        {"DIPOLE", "DIPOL"}, {"VERTICAL", "VERTIKAL"}, {"YAGI", "YAGI"}, {"LOOP", "LOOP"}, {"WINDOM", "WINDOM"},
        {"GP", "GP"}, {"LW", "LANGDRAHT"}}
    Private Shared ReadOnly ArrlStates As String() = {"MA", "CT", "NY", "PA", "OH", "TX", "CA", "ON", "QC", "FL", "VA", "MI"}
    Private Shared ReadOnly RdxcOblasts As String() = {"MA", "SP", "NN", "SV", "KR", "TU", "VO", "RO"}
    Private Shared ReadOnly Doks As String() = {"K17", "A01", "P12", "Z69", "C35", "F05", "H20", "R09"}

    Private ReadOnly _sync As New Object()
    Private ReadOnly _rnd As New Random()
    Private _userPrefix As String = ""
    Private _callsigns As List(Of String)

    ''' <summary>True when the user is a club member (FOC/CWops): members exchange the club words.</summary>
    Public Property UserClubMember As Boolean

    Private Function Roll() As Double
        SyncLock _sync
            Return _rnd.NextDouble()
        End SyncLock
    End Function

    Private Function Pick(Of T)(items As IList(Of T)) As T
        SyncLock _sync
            Return items(_rnd.Next(items.Count))
        End SyncLock
    End Function

    Private Function NextInt(minValue As Integer, maxValue As Integer) As Integer
        SyncLock _sync
            Return _rnd.Next(minValue, maxValue)
        End SyncLock
    End Function

    Private Shared Function Clean(text As String) As String
        Return String.Join(" ", If(text, "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
    End Function

#Region "Signal scale"

    ''' <summary>S-units of an amplitude: S9 at 0.1 (-20 dB), one S-unit per dB, nothing below S0.</summary>
    Public Shared Function MeterSUnits(amplitude As Double) As Double
        If amplitude <= 0 Then Return 0.0
        Return Math.Max(0.0, 9.0 + 20.0 * (Math.Log10(amplitude) + 1.0))
    End Function

    ''' <summary>The amplitude that reads the given S-units.</summary>
    Public Shared Function AmplitudeForSUnits(sUnits As Double) As Double
        Return 10.0 ^ ((sUnits - 9.0) / 20.0 - 1.0)
    End Function

    ''' <summary>The S-meter reading as keyed and shown: "S3", "S9", "S9+14".</summary>
    Public Shared Function SMeter(amplitude As Double) As String
        Dim s = MeterSUnits(amplitude)
        If s <= 9.0 Then Return "S" & CInt(Math.Round(s)).ToString(CultureInfo.InvariantCulture)
        Return "S9+" & CInt(Math.Round(s - 9.0)).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A caller's amplitude in the arena: from floorDb up to 20 dB stronger, evenly; a weak
    ''' pile (heavy noise) sits 3 dB lower.</summary>
    Public Shared Function RollSignalStrengthArena(floorDb As Double, weakPile As Boolean) As Double
        Dim db = floorDb + Instance.Roll() * 20.0 - If(weakPile, 3.0, 0.0)
        Return 10.0 ^ (db / 20.0)
    End Function

    ''' <summary>The share of operators who key a single-digit zone with its leading zero, by tier.</summary>
    Public Shared Function ZoneLeadingZeroShare(tier As Integer) As Double
        Select Case tier
            Case 1 : Return 0.05
            Case 2 : Return 0.1
            Case Else : Return 0.2
        End Select
    End Function

    ''' <summary>Whether this call keeps the leading-zero habit: the same call always answers the same.</summary>
    Public Shared Function RollZoneLeadingZero(callsign As String, tier As Integer) As Boolean
        Dim h As UInteger = 2166136261UI
        For Each ch In If(callsign, "").Trim().ToUpperInvariant()
            h = CUInt((CULng(h Xor CUInt(AscW(ch))) * 16777619UL) And &HFFFFFFFFUL)
        Next
        Return (h Mod 10000UI) / 10000.0 < ZoneLeadingZeroShare(tier)
    End Function

#End Region

#Region "Personas"

    Private Shared Function PoolFor(callsign As String) As LocalePool
        Dim c = If(callsign, "").Trim().ToUpperInvariant()
        Dim best As LocalePool = Nothing
        Dim bestLength = 0
        For Each p In Pools
            For Each prefix In p.Prefixes
                If c.StartsWith(prefix, StringComparison.Ordinal) AndAlso prefix.Length > bestLength AndAlso
                   c.Length > prefix.Length AndAlso (prefix.Length > 1 OrElse Char.IsDigit(c(1)) OrElse Char.IsLetter(c(1))) Then
                    best = p
                    bestLength = prefix.Length
                End If
            Next
        Next
        Return best
    End Function

    ''' <summary>True when the call belongs to a country with its own name and city pools.</summary>
    Public Function HasLocalePools(callsign As String) As Boolean
        Return PoolFor(callsign) IsNot Nothing
    End Function

    ''' <summary>True for the German-speaking entities (DL, OE, HB9, HB0).</summary>
    Public Shared Function IsGermanSpeakingEntity(dxccPrefix As String) As Boolean
        Dim p = If(dxccPrefix, "").Trim().ToUpperInvariant()
        Return p.Length > 0 AndAlso GermanEntities.Contains(p)
    End Function

    ''' <summary>Sets the user's own call, so German partners know when to speak German.</summary>
    Public Sub SetUserLocation(userCall As String)
        Dim pool = PoolFor(userCall)
        _userPrefix = If(pool IsNot Nothing AndAlso pool.German, "DL", If(pool IsNot Nothing, pool.Prefixes(0), ""))
    End Sub

    Private ReadOnly Property UserSpeaksGerman As Boolean
        Get
            Return _userPrefix = "DL"
        End Get
    End Property

    Private Function NewCallsign(pool As LocalePool) As String
        Dim prefix = Pick(pool.Prefixes)
        Dim digit = If(Char.IsDigit(prefix(prefix.Length - 1)), "", NextInt(0, 10).ToString(CultureInfo.InvariantCulture))
        Dim suffixLength = NextInt(2, 4)
        Dim suffix = New String(Enumerable.Range(0, suffixLength).Select(Function(i) ChrW(65 + NextInt(0, 26))).ToArray())
        Return prefix & digit & suffix
    End Function

    ''' <summary>The calls the band draws from (built once).</summary>
    Public ReadOnly Property Callsigns As List(Of String)
        Get
            SyncLock _sync
                If _callsigns Is Nothing Then
                    Dim seeded As New Random(73)
                    _callsigns = New List(Of String)
                    For Each pool In Pools
                        For i = 1 To 40
                            Dim prefix = pool.Prefixes(seeded.Next(pool.Prefixes.Length))
                            Dim digit = If(Char.IsDigit(prefix(prefix.Length - 1)), "", seeded.Next(10).ToString(CultureInfo.InvariantCulture))
                            Dim suffix = New String(Enumerable.Range(0, 2 + seeded.Next(2)).Select(Function(n) ChrW(65 + seeded.Next(26))).ToArray())
                            _callsigns.Add(prefix & digit & suffix)
                        Next
                    Next
                    ' One station from every DXCC entity, so the band hears the whole world.
                    For Each prefix In ClassCtyDat.Instance.MainPrefixes.Where(Function(x) x.All(AddressOf Char.IsLetterOrDigit)).OrderBy(Function(x) x, StringComparer.Ordinal)
                        Dim digit = If(Char.IsDigit(prefix(prefix.Length - 1)), "", seeded.Next(10).ToString(CultureInfo.InvariantCulture))
                        _callsigns.Add(prefix & digit & New String(Enumerable.Range(0, 2 + seeded.Next(2)).Select(Function(n) ChrW(65 + seeded.Next(26))).ToArray()))
                    Next
                End If
                Return _callsigns
            End SyncLock
        End Get
    End Property

    Private Sub Dress(p As QsoPersona, pool As LocalePool)
        p.Country = pool.Country
        p.DxccPrefix = pool.Prefixes(0).TrimEnd("0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c)
        If p.DxccPrefix = "HB" Then p.DxccPrefix = "HB9"
        p.CqZone = pool.CqZone
        p.ItuZone = pool.ItuZone
        p.OpName = Pick(pool.Names)
        p.Qth = Pick(pool.Cities)
        p.State = If(pool.States IsNot Nothing, Pick(pool.States), "")
        p.SpeaksGerman = False
        p.ThanksWord = Pick({"TNX", "TKS", "TU", "VY TNX"})
        p.ForWord = Pick({"FER", "FR", "4"})
        ' German is spoken only between German-speaking stations.
        If pool.German AndAlso UserSpeaksGerman Then ApplyGermanHabits(p)
        p.Rig = Pick(Rigs)
        p.Ant = Pick(Ants)
        p.Pwr = Pick(Pwrs)
        p.Wx = Pick(Wxs)
        p.Age = NextInt(25, 85)
        p.ArrlDxText = If(pool.Country = "USA", Pick(ArrlStates), Pick(Pwrs).Replace("W", "").Replace("500", "K").Replace("100", "100"))
        p.RdxcOblast = ""
        p.Dok = If(pool.Country = "GERMANY", Pick(Doks), "")
        p.Locator = "JO" & NextInt(30, 70).ToString(CultureInfo.InvariantCulture) & ChrW(65 + NextInt(0, 24)) & ChrW(65 + NextInt(0, 24))
        p.MemberNumber = NextInt(1, 3000)
        p.ClubMember = Roll() < 0.7
        p.CwtNonMemberText = If(p.ClubMember, "", If(String.IsNullOrEmpty(p.State), p.DxccPrefix, p.State))
    End Sub

    Private Sub ApplyGermanHabits(p As QsoPersona)
        p.SpeaksGerman = True
        p.ThanksWord = Pick({"VLN DK", "DK", "DKS", "VY DK"})
        p.DearWord = "LBR"
        p.ForWord = "FR"
        p.NameIntro = Pick({"NAME", "MEIN NAME IST", "OP"})
        p.QthIntro = Pick({"QTH", "QTH IST"})
        p.CopyWord = "CPI"
    End Sub

    ''' <summary>A person of a country with name and city pools, a set member's look-alike.</summary>
    Public Function RandomPerson() As QsoPersona
        Dim pool = Pick(Pools)
        Dim p As New QsoPersona With {.Callsign = NewCallsign(pool)}
        Dress(p, pool)
        Return p
    End Function

    ''' <summary>A new partner persona at the session's speed and tone, with the level's copy
    ''' skill and patience, the signal effects that are on, and the talkativeness that mirrors the
    ''' user's brevity (0 terse .. 1 chatty).</summary>
    Public Function CreatePersona(wpm As Integer, toneHz As Double, level As QsoLevelPreset, userBrevity As Double,
                                  qsb As Boolean, flutter As Boolean, bandConditions As Boolean, contestStation As Boolean,
                                  callsign As String, conversational As Boolean,
                                  qsbHeavy As Boolean, flutterHeavy As Boolean, noiseHeavy As Boolean) As QsoPersona
        Dim lvl = If(level, QsoLevelPreset.BuiltInLevels()(0))
        Dim pool = If(PoolFor(callsign), Pick(Pools))
        Dim p As New QsoPersona With {.Callsign = If(String.IsNullOrWhiteSpace(callsign), NewCallsign(pool), callsign.Trim().ToUpperInvariant())}
        Dress(p, pool)
        Dim spread = Math.Max(0, lvl.WpmSpread)
        p.Wpm = Math.Max(5, wpm + If(spread > 0, NextInt(-spread, spread + 1), 0))
        p.ToneHz = toneHz + If(lvl.Id = QsoLevelPreset.BeginnerId, 0, NextInt(-60, 61))
        p.CopyProbability = lvl.CopyProbability
        p.Patience = lvl.Patience
        p.RstGiven = If(lvl.AlwaysGive599, 599, Pick({599, 579, 589, 569, 559, 599}))
        p.FistVariationPercent = lvl.FistVariationPercent
        p.QsbPercent = If(qsb, If(qsbHeavy, 60, 25) + NextInt(0, 15), 0)
        p.FlutterPercent = If(flutter, If(flutterHeavy, 30, 10) + NextInt(0, 8), 0)
        p.AmplitudeFactor = If(noiseHeavy, 0.6, 1.0) * (0.7 + 0.3 * Roll())
        p.Verbosity = If(conversational, Math.Max(0, Math.Min(3, CInt(Math.Round((1.0 - userBrevity) * 3.0 * (0.6 + 0.8 * Roll()))))), 0)
        p.Chattiness = If(conversational, Math.Max(0.0, Math.Min(1.0, lvl.ChattinessPercent / 100.0 * (1.0 - userBrevity) * 2.0)), 0.0)
        p.ReactionSpeedFactor = If(conversational, 0.8 + 0.6 * Roll(), 1.0)
        p.PrefersCutNumbers = Not conversational OrElse Roll() < 0.3
        p.CutNumberStyle = NextInt(0, 3)
        p.ZoneLeadingZero = RollZoneLeadingZero(p.Callsign, 0)
        p.SendsEnnRst = Roll() < 0.1
        p.RepeatCount = If(lvl.Id = QsoLevelPreset.BeginnerId, 2, NextInt(1, 3))
        p.AbortsUnderQrm = PersonaRoll(lvl, 0.0, 8)
        Return p
    End Function

    ''' <summary>Whether a new partner breaks off under QRM: about percent % at the realistic level
    ''' (more with the extra share), never at the beginner level.</summary>
    Public Function PersonaRoll(level As QsoLevelPreset, extraShare As Double, percent As Integer) As Boolean
        If level Is Nothing OrElse QsoLevelPreset.NormalizeLevelId(level.Id) = QsoLevelPreset.BeginnerId Then Return False
        Return Roll() < percent / 100.0 + extraShare
    End Function

    ''' <summary>The persona as it speaks to this user: with german a German copy with the German
    ''' habit words; otherwise the persona itself.</summary>
    Public Function PersonaSpeaking(persona As QsoPersona, german As Boolean) As QsoPersona
        If Not german OrElse persona Is Nothing Then Return persona
        Dim c = persona.Copy()
        ApplyGermanHabits(c)
        Return c
    End Function

    Private Function Speaks(p As QsoPersona) As Boolean
        Return p IsNot Nothing AndAlso p.SpeaksGerman
    End Function

    ''' <summary>The weather word in the persona's language.</summary>
    Public Shared Function WxText(p As QsoPersona) As String
        Return Localized(p, If(p?.Wx, ""))
    End Function

    ''' <summary>The antenna word in the persona's language.</summary>
    Public Shared Function AntText(p As QsoPersona) As String
        Return Localized(p, If(p?.Ant, ""))
    End Function

    Private Shared Function Localized(p As QsoPersona, word As String) As String
        Dim w = word.Trim().ToUpperInvariant()
        Dim german As String = Nothing
        If p IsNot Nothing AndAlso p.SpeaksGerman AndAlso GermanWords.TryGetValue(w, german) Then Return german
        Return w
    End Function

#End Region

#Region "Numbers and exchanges"

    Private Shared Function CutDigits(digits As String, style As Integer) As String
        Dim s = digits
        If style >= 1 Then s = s.Replace("0"c, "T"c).Replace("9"c, "N"c)
        If style >= 2 Then s = s.Replace("1"c, "A"c)
        Return s
    End Function

    ''' <summary>A zone as the persona keys it: a single digit bare (a lone 9 never cut), with the
    ''' leading-zero habit padded and then cut; two digits cut by the persona's style.</summary>
    Private Shared Function ZoneText(p As QsoPersona, zone As Integer) As String
        Dim z = zone.ToString(CultureInfo.InvariantCulture)
        If zone < 10 Then
            If Not p.ZoneLeadingZero Then Return z
            z = "0" & z
        End If
        Return If(p.PrefersCutNumbers, CutDigits(z, p.CutNumberStyle), z)
    End Function

    Private Shared Function SerialText(p As QsoPersona) As String
        Dim digits = Math.Max(1, p.SerialGiven).ToString("000", CultureInfo.InvariantCulture)
        Return If(p.PrefersCutNumbers, CutDigits(digits, p.CutNumberStyle), digits)
    End Function

    Private Shared Function ContestRst(p As QsoPersona) As String
        Return If(p.SendsEnnRst, "ENN", "5NN")
    End Function

    ''' <summary>The persona's contest exchange as keyed: the report (when withRst and the contest
    ''' uses one) and the contest's fields.</summary>
    Public Shared Function ContestExchangeText(p As QsoPersona, contest As ClassContestDefinition, withRst As Boolean) As String
        If p Is Nothing Then Return ""
        If contest Is Nothing Then Return ContestRst(p)
        Dim parts As New List(Of String)
        If withRst AndAlso contest.UsesRst Then parts.Add(ContestRst(p))
        Select Case contest.Kind
            Case ContestExchangeKind.CqZone : parts.Add(ZoneText(p, p.CqZone))
            Case ContestExchangeKind.ItuZone
                parts.Add(If(p.IaruHqText.Length > 0, p.IaruHqText, ZoneText(p, p.ItuZone)))
            Case ContestExchangeKind.WpxSerial
                parts.Add(SerialText(p))
                If contest.UsesDok AndAlso p.Dok.Length > 0 Then parts.Add(p.Dok)
            Case ContestExchangeKind.CwtNameNumber
                parts.Add(p.OpName)
                parts.Add(If(p.CwtNonMemberText.Length > 0, p.CwtNonMemberText, p.MemberNumber.ToString(CultureInfo.InvariantCulture)))
            Case ContestExchangeKind.FocNameNumber
                parts.Add(p.OpName)
                parts.Add(p.MemberNumber.ToString(CultureInfo.InvariantCulture))
            Case ContestExchangeKind.CwOpenSerialName
                parts.Add(SerialText(p))
                parts.Add(p.OpName)
            Case ContestExchangeKind.IotaSerialRef
                parts.Add(SerialText(p))
                If p.IotaRef.Length > 0 Then parts.Add(p.IotaRef)
            Case ContestExchangeKind.WagDok, ContestExchangeKind.DarcDok
                parts.Add(If(p.Dok.Length > 0, p.Dok, SerialText(p)))
            Case ContestExchangeKind.Rdxc
                parts.Add(If(p.RdxcOblast.Length > 0, p.RdxcOblast, SerialText(p)))
            Case ContestExchangeKind.ArrlDx
                ' A power in digits goes out cut like any number (100 as 1TT); KW, K and states stay.
                Dim sent = If(p.ArrlDxText.Length > 0, p.ArrlDxText, "100")
                parts.Add(If(p.PrefersCutNumbers AndAlso sent.All(AddressOf Char.IsDigit), CutDigits(sent, p.CutNumberStyle), sent))
            Case ContestExchangeKind.VhfLocator
                parts.Add(SerialText(p))
                parts.Add(p.Locator)
        End Select
        Return Clean(String.Join(" ", parts))
    End Function

    ''' <summary>The CWT exchange of a non-member: the call's name, then the state or the DXCC prefix.</summary>
    Public Shared Function CwtNonMemberExch(p As QsoPersona) As String
        If p Is Nothing Then Return ""
        Return If(Not String.IsNullOrEmpty(p.State), p.State, If(p.DxccPrefix, ""))
    End Function

    ''' <summary>In the FOC Marathon a non-member station working a member sends only the report.</summary>
    Public Shared Function MarathonRstOnly(p As QsoPersona, contest As ClassContestDefinition, partnerMember As Boolean) As Boolean
        Return contest IsNot Nothing AndAlso contest.Id = "focm" AndAlso p IsNot Nothing AndAlso Not p.ClubMember AndAlso partnerMember
    End Function

    ''' <summary>A member's refusal of a non-member in a members-only run.</summary>
    Public Shared Function MembersOnlyRefusal(userCall As String) As String
        Return Clean($"{userCall} SRI FOC MBRS ONLY")
    End Function

#End Region

#Region "Contest overs"

    ''' <summary>A contest CQ of the persona in the contest's words.</summary>
    Public Function ContestCqText(contest As ClassContestDefinition, p As QsoPersona, rnd As Random) As String
        Dim c = p.Callsign
        Dim r = rnd.NextDouble()
        Select Case If(contest?.Id, "")
            Case "focm" : Return $"CQ FOC {c}" & If(r < 0.15, $" {c}", "")
            Case "focbw"
                If r < 0.5 Then Return $"CQ BW {c}" & If(rnd.NextDouble() < 0.15, $" {c}", "")
                Return $"CQ FOC {c}" & If(rnd.NextDouble() < 0.15, $" {c}", "") & " BW"
            Case "cwt"
                If r < 0.6 Then Return $"CQ CWT {c} TEST"
                If r < 0.85 Then Return $"CQ CWT {c}"
                Return $"TEST {c}"
            Case Else
                If r < 0.2 Then Return $"TEST {c}"
                Return $"CQ TEST {c}" & If(rnd.NextDouble() < 0.5, $" {c}", "")
        End Select
    End Function

    ''' <summary>A contest CQ for the contest with this id.</summary>
    Public Function BuildContestCq(p As QsoPersona, contestId As String) As String
        Dim rnd As Random
        SyncLock _sync
            rnd = New Random(_rnd.Next())
        End SyncLock
        Return ContestCqText(ClassContestDefinition.Builtin(contestId), p, rnd)
    End Function

    ''' <summary>The short CQ of a crowded band: the contest word and the call once.</summary>
    Public Function BuildContestCqShort(p As QsoPersona, contestId As String) As String
        Return If(Roll() < 0.5, $"TEST {p.Callsign}", $"{p.Callsign} TEST")
    End Function

    ''' <summary>The long CQ after several unanswered ones: CQ doubled and the call twice.</summary>
    Public Function BuildContestCqLong(p As QsoPersona, contestId As String) As String
        Dim head = String.Join(" ", BuildContestCq(p, contestId).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).
                                    Where(Function(w) w <> p.Callsign))
        Return $"CQ {head} {p.Callsign} {p.Callsign}"
    End Function

    ''' <summary>The opening word of a contest reply: usually TU, between FOC members now and then
    ''' TU 161.</summary>
    Public Function OpeningWord(contest As ClassContestDefinition, p As QsoPersona, rnd As Random, partnerMember As Boolean) As String
        Dim foc = contest IsNot Nothing AndAlso contest.IsFocContest
        Dim members = foc AndAlso p IsNot Nothing AndAlso p.ClubMember AndAlso partnerMember
        Dim r = rnd.NextDouble()
        If members AndAlso r < 0.25 Then Return "TU 161"
        Return "TU"
    End Function

    ''' <summary>A contest exchange over. A runner (isRunner) sends the caller's call and its
    ''' exchange; a caller answers with TU (withThanks) and its exchange.</summary>
    Public Function BuildContestExchange(p As QsoPersona, contest As ClassContestDefinition, otherCall As String,
                                         isRunner As Boolean, withThanks As Boolean) As String
        Dim exch = ContestExchangeText(p, contest, True)
        If isRunner Then Return Clean($"{otherCall} {exch}")
        Return Clean(If(withThanks, "TU ", "") & exch)
    End Function

    ''' <summary>A contest station's final: TU (and its call now and then when runner), or nothing.</summary>
    Public Function BuildContestFinal(p As QsoPersona, isRunner As Boolean, contest As ClassContestDefinition, partnerMember As Boolean) As String
        Dim rnd As Random
        SyncLock _sync
            rnd = New Random(_rnd.Next())
        End SyncLock
        Dim word = OpeningWord(contest, p, rnd, partnerMember)
        If isRunner AndAlso rnd.NextDouble() < 0.4 Then Return $"{word} {p.Callsign}"
        Return word
    End Function

    ''' <summary>A contest repeat (after NR? or AGN) of the persona's exchange, never opened with R.</summary>
    Public Function BuildContestRepeat(p As QsoPersona, contest As ClassContestDefinition, userClubMember As Boolean) As String
        Dim exch = ContestExchangeText(p, contest, True)
        Return If(Roll() < 0.5, exch, $"{exch} {exch}")
    End Function

    ''' <summary>The repeat variant n of a runner's exchange to callsign.</summary>
    Public Function ContestRepeat(contest As ClassContestDefinition, callsign As String, n As Integer) As String
        Dim p As New QsoPersona With {.Callsign = callsign, .CutNumberStyle = 1}
        Dim exch = ContestExchangeText(p, contest, True)
        Select Case n Mod 3
            Case 0 : Return exch
            Case 1 : Return $"{exch} {exch}"
            Case Else : Return $"{callsign} {exch}"
        End Select
    End Function

    ''' <summary>The runner's final variant n: mostly TU and the runner's call.</summary>
    Public Function RunnerFinal(contest As ClassContestDefinition, callsign As String, n As Integer) As String
        Select Case n Mod 10
            Case 7 : Return "TU"
            Case 8 : Return $"TU {callsign} TEST"
            Case 9 : Return "TU GL"
            Case Else : Return $"TU {callsign}"
        End Select
    End Function

    ''' <summary>A fill request for one element: "NR?" or "AGN"; in ARRL DX (arrlPower) a W/VE
    ''' caller also asks PWR? for the power.</summary>
    Public Function BuildFillRequest(element As String, contest As Boolean, german As Boolean, arrlPower As Boolean) As String
        Dim e = If(element, "").Trim().ToUpperInvariant()
        Dim r = Roll()
        If contest Then
            Select Case e
                Case "AGN" : Return If(r < 0.5, "AGN", "AGN?")
                Case "RST" : Return If(r < 0.7, "RST?", "RST? AGN")
                Case "NAME" : Return If(r < 0.6, "NAME?", "NAME AGN")
                Case "LOC" : Return If(r < 0.4, "LOC?", If(r < 0.7, "QTH?", If(r < 0.85, "LOC AGN", "WWL?")))
            End Select
            If arrlPower AndAlso e = "NR" AndAlso r < 0.35 Then Return "PWR?"
            If r < 0.7 Then Return e & "?"
            Return If(r < 0.85, "AGN", "AGN?")
        End If
        If e = "AGN" Then Return If(german, "BTE AGN", "PSE AGN")
        Return If(german, $"BTE {e} {e}", $"PSE {e} AGN")
    End Function

    ''' <summary>One part of the persona's contest exchange as keyed: NAME, the locator (LOC, QTH,
    ''' WWL), the report (RST) or the number (NR: member number, zone or serial); Nothing for a part
    ''' the contest does not have.</summary>
    Public Shared Function ContestExchangePart(p As QsoPersona, contest As ClassContestDefinition, element As String) As String
        If p Is Nothing OrElse contest Is Nothing Then Return Nothing
        Select Case element
            Case "RST" : Return If(contest.UsesRst, ContestRst(p), Nothing)
            Case "NAME"
                Dim named = contest.Kind = ContestExchangeKind.CwtNameNumber OrElse contest.Kind = ContestExchangeKind.FocNameNumber OrElse
                            contest.Kind = ContestExchangeKind.CwOpenSerialName
                Return If(named AndAlso p.OpName.Length > 0, p.OpName, Nothing)
            Case "LOC", "QTH", "WWL"
                Return If(contest.Kind = ContestExchangeKind.VhfLocator AndAlso p.Locator.Length > 0, p.Locator, Nothing)
            Case "NR", "ZONE"
                Select Case contest.Kind
                    Case ContestExchangeKind.CwtNameNumber
                        Return If(p.CwtNonMemberText.Length > 0, p.CwtNonMemberText, p.MemberNumber.ToString(CultureInfo.InvariantCulture))
                    Case ContestExchangeKind.FocNameNumber : Return p.MemberNumber.ToString(CultureInfo.InvariantCulture)
                    Case ContestExchangeKind.CqZone : Return ZoneText(p, p.CqZone)
                    Case ContestExchangeKind.ItuZone : Return If(p.IaruHqText.Length > 0, p.IaruHqText, ZoneText(p, p.ItuZone))
                    Case ContestExchangeKind.SignalReport : Return ContestRst(p)
                    Case Else : Return ContestExchangeText(p, contest, False).Split(" "c)(0)
                End Select
        End Select
        Return Nothing
    End Function

    ''' <summary>A caller's tail-end call: its call once or twice.</summary>
    Public Function BuildTailEnd(p As QsoPersona) As String
        Return If(Roll() < 0.6, p.Callsign, $"{p.Callsign} {p.Callsign}")
    End Function

    ''' <summary>An answer to a CQ: the caller's call (twice unless single), in a QSO style with DE.</summary>
    Public Function BuildAnswerToCq(p As QsoPersona, cqCall As String, singleCall As Boolean) As String
        Dim c = p.Callsign
        If singleCall Then Return c
        If p.Verbosity >= 1 AndAlso Not String.IsNullOrEmpty(cqCall) Then Return $"{cqCall} DE {c} {c} K"
        Return $"{c} {c}"
    End Function

    ''' <summary>The occupant's answer to QRL? on its frequency.</summary>
    Public Function BuildQrlDefense(p As QsoPersona) As String
        Return If(Roll() < 0.5, "QRL", "QRL PSE QSY") & If(Roll() < 0.5, $" DE {p.Callsign}", "")
    End Function

    ''' <summary>The answer to QRL? on a busy frequency.</summary>
    Public Function BuildQrlBusy() As String
        Return Pick({"QRL", "YES", "C", "QRL QRL"})
    End Function

    ''' <summary>An occupant's protest when the user asks it to QSY.</summary>
    Public Function BuildQsyProtest(userCall As String) As String
        Return Clean($"{userCall} QRL SRI")
    End Function

    ''' <summary>The closing dits: mostly TU EE, now and then the bare EE.</summary>
    Public Function BuildDitFinal() As String
        Return If(Roll() < 0.75, "TU EE", "EE")
    End Function

#End Region

#Region "Conversational overs"

    Private Function Rst(p As QsoPersona) As String
        Dim r = p.RstGiven.ToString(CultureInfo.InvariantCulture)
        Return If(p.PrefersCutNumbers, r.Replace("9"c, "N"c), r)
    End Function

    Private Function Twice(p As QsoPersona, word As String) As String
        If String.IsNullOrEmpty(word) Then Return ""
        Return If(p.RepeatCount >= 2, $"{word} {word}", word)
    End Function

    Private Function Greeting() As String
        Dim h = DateTime.UtcNow.Hour
        Return If(h < 11, "GM", If(h < 17, "GA", "GE"))
    End Function

    ''' <summary>The acknowledgement with the report: usually TU, now and then the persona's
    ''' thanks word, seldom a thanks for the report; then the speaker's report.</summary>
    Public Function SentThanks(styleId As String, speaker As QsoPersona) As String
        Dim r = Roll()
        Dim thanks = If(r < 0.65, "TU", If(r < 0.9, If(speaker IsNot Nothing AndAlso speaker.ThanksWord <> "TU", speaker.ThanksWord, "TNX"),
                        If(speaker IsNot Nothing AndAlso speaker.SpeaksGerman, "DK FR RPRT", "TNX FER RPRT")))
        If speaker Is Nothing Then Return thanks
        Return Clean($"{thanks} UR RST {Twice(speaker, Rst(speaker))}")
    End Function

    ''' <summary>The opening exchange of an English persona: thanks, report, name and QTH.</summary>
    Public Function FirstExch(p As QsoPersona) As String
        Dim parts As New List(Of String) From {Greeting(), p.ThanksWord, p.ForWord, "CALL", "UR RST", Twice(p, Rst(p))}
        parts.Add(p.NameIntro) : parts.Add(Twice(p, p.OpName))
        parts.Add(p.QthIntro) : parts.Add(Twice(p, p.QthText))
        If p.Chattiness > 0.5 AndAlso Roll() < p.Chattiness Then parts.Add("WX " & WxText(p))
        parts.Add(p.HwPhrase)
        Return Clean(String.Join(" ", parts))
    End Function

    ''' <summary>The reply exchange of an English persona: R, report, name and QTH.</summary>
    Public Function ReplyExch(p As QsoPersona) As String
        Dim parts As New List(Of String) From {"R", Pick({"TNX", "TU", "FB"}), p.DearWord, "OM", "UR RST", Twice(p, Rst(p))}
        parts.Add(p.NameIntro) : parts.Add(Twice(p, p.OpName))
        parts.Add(p.QthIntro) : parts.Add(Twice(p, p.QthText))
        Return Clean(String.Join(" ", parts))
    End Function

    ''' <summary>The opening exchange of a German persona: thanks for the ANRUF.</summary>
    Public Function DeFirstExch(p As QsoPersona) As String
        Dim parts As New List(Of String) From {Pick({"GD", "GT", "GA"}), Pick({"DK", "VLN DK", "DKS"}), "FR ANRUF", "UR RST", Twice(p, Rst(p))}
        parts.Add(p.NameIntro) : parts.Add(Twice(p, p.OpName))
        parts.Add(p.QthIntro) : parts.Add(Twice(p, p.QthText))
        parts.Add("WIE CPI?")
        Return Clean(String.Join(" ", parts))
    End Function

    ''' <summary>The reply exchange of a German persona: DK, LBR and the name, ALLES OK.</summary>
    Public Function DeReplyExch(p As QsoPersona) As String
        Dim parts As New List(Of String) From {"R", Pick({"DK", "VLN DK", "ALLES OK"}), "LBR", Pick({"FRANK", "OM", "FREUND"})}
        parts.Add("UR RST") : parts.Add(Twice(p, Rst(p)))
        parts.Add(p.NameIntro) : parts.Add(Twice(p, p.OpName))
        parts.Add(p.QthIntro) : parts.Add(Twice(p, p.QthText))
        Return Clean(String.Join(" ", parts))
    End Function

    ''' <summary>The German final: AWDH, AWS or 55.</summary>
    Public Function DeEndTx(p As QsoPersona) As String
        Return Clean($"{Pick({"VLN DK", "DK", "DKS"})} FR QSO {Pick({"AWDH", "AWS", "VY 55", "73 ES 55"})}")
    End Function

    ''' <summary>The German answer to a fill: BTE and the name twice.</summary>
    Public Function DeFillRes(p As QsoPersona) As String
        Return Clean($"OK NAME {p.OpName} {p.OpName} BTE")
    End Function

    ''' <summary>The German ragchew story: rig, antenna and the German weather.</summary>
    Public Function DeRagchew(p As QsoPersona) As String
        Return Clean($"RIG IST {p.Rig} MIT {p.Pwr} ANT IST {AntText(p)} WX IST {WxText(p)}")
    End Function

    ''' <summary>The first exchange with a greeting, calls repeated as the persona repeats them.</summary>
    Public Function FirstExchWithGreeting(p As QsoPersona, german As Boolean) As String
        Dim body = If(german, DeFirstExch(p), FirstExch(p))
        Return Clean($"{body} {p.Callsign} K")
    End Function

    ''' <summary>The first CQ with a greeting: CQ and the persona's call, twice at most.</summary>
    Public Function FirstCqWithGreeting(p As QsoPersona, german As Boolean) As String
        Return Clean($"CQ CQ DE {p.Callsign} {p.Callsign} K")
    End Function

    ''' <summary>A ragchew info over: rig, antenna, power and weather.</summary>
    Public Function BuildInfoOver(p As QsoPersona, otherCall As String, otherName As String, extra As String) As String
        If Speaks(p) Then Return Clean($"{otherCall} DE {p.Callsign} {DeRagchew(p)} {extra} {p.HwPhrase} {otherCall} DE {p.Callsign} KN")
        Return Clean($"{otherCall} DE {p.Callsign} {otherName} RIG {p.Rig} PWR {p.Pwr} ANT {AntText(p)} WX {WxText(p)} {extra} {p.HwPhrase} {otherCall} DE {p.Callsign} KN")
    End Function

    ''' <summary>The exchange over of a conversational QSO: as first over (isFirst) thanks for the
    ''' call, else R and the other's name; the report (rst or the persona's), name and QTH where the
    ''' style has them.</summary>
    Public Function BuildExchangeOver(p As QsoPersona, styleId As String, otherCall As String, otherName As String,
                                      isReply As Boolean, isFirst As Boolean, sentRst As String, qth As String,
                                      withCalls As Boolean) As String
        Dim body As String
        Dim withNames = styleId = "standard" OrElse styleId = "ragchew"
        If withNames Then
            body = If(Speaks(p), If(isReply, DeReplyExch(p), DeFirstExch(p)), If(isReply, ReplyExch(p), FirstExch(p)))
            If Not String.IsNullOrEmpty(otherName) Then body = body.Replace(" OM ", $" {otherName} ")
        Else
            body = Clean($"{If(isReply, "R ", "")}{If(String.IsNullOrEmpty(sentRst), SentThanks(styleId, p), $"TU UR RST {Twice(p, sentRst)}")}")
            If styleId = "sota" AndAlso p.Reference.Length > 0 AndAlso Not isReply Then body &= " REF " & p.KeyedReference
        End If
        If Not withCalls Then Return Clean(body & " K")
        Return Clean($"{otherCall} DE {p.Callsign} {body} {otherCall} DE {p.Callsign} K")
    End Function

    ''' <summary>The farewell block: TU 73 (44 in the SOTA style now and then), GL.</summary>
    Public Function TuBlock(isSingle As Boolean, isBareTrainee As Boolean, styleId As String) As String
        Dim sota = styleId = "sota"
        Dim bye = If(sota AndAlso Roll() < 0.7, "44", "73")
        If isSingle OrElse isBareTrainee Then Return $"TU {bye}"
        Return Clean($"TU {bye} {Pick({"GL", "GD DX", "CUAGN", ""})}")
    End Function

    ''' <summary>The answer with the report in a report-only style (SOTA and others).</summary>
    Public Function ReportExchange(p As QsoPersona, Optional styleId As String = "") As String
        Dim report = If(p IsNot Nothing, Rst(p), Pick({"599", "5NN", "579"}))
        Return Clean($"{If(Roll() < 0.5, "R", "")} UR {report} {report} {TuBlock(True, False, styleId)}")
    End Function

    ''' <summary>The final of a conversational QSO: thanks, the name, the sign-off.</summary>
    Public Function BuildFinal(p As QsoPersona, styleId As String, otherCall As String, otherName As String,
                               isRunner As Boolean, otherQth As String) As String
        If Speaks(p) AndAlso (styleId = "standard" OrElse styleId = "ragchew") Then
            Return Clean($"{otherCall} DE {p.Callsign} {DeEndTx(p)} {otherName} SK")
        End If
        Dim tu = TuBlock(False, False, styleId)
        Dim name = If(String.IsNullOrEmpty(otherName), "", $"{p.DearWord} {otherName}")
        Return Clean($"{otherCall} DE {p.Callsign} {If(Roll() < 0.5, "R", "")} {p.ThanksWord} {p.ForWord} QSO {name} {tu} SK {If(p.SignOffDits, "E E", "")}")
    End Function

    ''' <summary>A partner's last words when the frequency stayed silent.</summary>
    Public Function BuildGiveUp(p As QsoPersona, userCall As String, styleId As String) As String
        Return Clean($"{userCall} {If(Speaks(p), "NIX HRD", "NIL HRD")} {If(styleId = "sota", "44", "73")} DE {p.Callsign} SK")
    End Function

    ''' <summary>A SOTA/POTA chaser's first call: the activator's reference about half the time,
    ''' each call at most once, no DE.</summary>
    Public Function CallMessage(activator As QsoPersona, chaser As QsoPersona, userCall As String) As String
        Dim reference = QsoPersona.ReferenceKey(chaser.Reference)
        Dim withRef = reference.Length > 0 AndAlso Roll() < 0.6
        Return Clean($"{userCall} {If(withRef, reference, "")} UR {Rst(activator)} {TuBlock(True, False, "sota")}")
    End Function

    ''' <summary>A SOTA/POTA follow-up: the report again, no reference.</summary>
    Public Function ReplyMessage(activator As QsoPersona, speaker As QsoPersona, userCall As String, thanks As Boolean) As String
        Return Clean($"{If(thanks, "TU", "R")} {Rst(speaker)} {Rst(speaker)}")
    End Function

    ''' <summary>A SOTA/POTA exchange: the call once, the report, the reference at most once.</summary>
    Public Function ExchangeMessage(activator As QsoPersona, speaker As QsoPersona, userCall As String, n As Integer, otherCall As String) As String
        Dim reference = QsoPersona.ReferenceKey(activator.Reference)
        Return Clean($"{otherCall} {Rst(speaker)} {If(n Mod 2 = 1 AndAlso reference.Length > 0, reference, "")} {TuBlock(True, False, "sota")}")
    End Function

    ''' <summary>A SOTA/POTA exchange without the short form: the report twice.</summary>
    Public Function NoShortExchangeMessage(activator As QsoPersona, speaker As QsoPersona) As String
        Return Clean($"R {Rst(speaker)} {Rst(speaker)} {TuBlock(True, False, "sota")}")
    End Function

    ''' <summary>The text of a conversation line as shown: upper case, single spaces, the
    ''' prefix (a station's call label) removed.</summary>
    Public Function DisplayText(text As String, label As String) As String
        Dim t = Clean(If(text, "").ToUpperInvariant())
        If Not String.IsNullOrEmpty(label) AndAlso t.StartsWith(label & ":", StringComparison.Ordinal) Then t = t.Substring(label.Length + 1).Trim()
        Return t
    End Function

#End Region

End Class
End Namespace
