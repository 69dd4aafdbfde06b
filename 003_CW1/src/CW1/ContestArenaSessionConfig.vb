Namespace CW1
''' <summary>
''' Everything the Contest Arena window needs to start a pileup (operator
''' info, mode, rig, audio, band/noise setup).
''' </summary>
Public Class ContestArenaSessionConfig
    ' ---- Run&Log integration ----

    ''' <summary>Run&amp;Log settings handed to the session.</summary>
    Public Property RunLogSettings As IReadOnlyList(Of String) = Array.Empty(Of String)()

    ' ---- Competition ----

    ''' <summary>How long a Competition runs, in minutes.</summary>
    Public Shared ReadOnly CompetitionDurations As Integer() = {3, 5, 10}

    ''' <summary>
    ''' The fixed, equal setup of a competition: the same activity, crowd,
    ''' voice cap, band and condition levels on every run.
    ''' </summary>
    Public Const CompetitionActivity As Integer = 3
    Public Const CompetitionMaxVoices As Integer = 4

    Public Sub ApplyCompetitionPreset()
        ' Other modes keep the user's own settings; only Competition is forced to the fixed
        ' preset.
        If Mode <> ContestArenaMode.Competition Then Return
        ' Any duration outside CompetitionDurations snaps to 10 minutes, so a stale value such as
        ' 7 never reaches a competition run.
        If Array.IndexOf(CompetitionDurations, DurationMinutes) < 0 Then DurationMinutes = 10
        Activity = CompetitionActivity
        ' Crowd takes the same constant as Activity, so every competition starts with a crowd of
        ' 3.
        Crowd = CompetitionActivity
        MaxVoices = CompetitionMaxVoices
        ' With the simulator off, BandPlanEntry always yields the 20 m segment, whatever
        ' BandMeters holds.
        BandsEnabled = False
        BandMeters = 20
        NoiseEnabled = True
        QrnEnabled = True
        QrmEnabled = True
        QsbEnabled = True
        FlutterEnabled = True
        LidsEnabled = True
        ' Every condition is switched on, but none is heavy, so all competitors face the same
        ' moderate conditions.
        NoiseHeavy = False
        QrnHeavy = False
        QrmHeavy = False
        QsbHeavy = False
        FlutterHeavy = False
        LidsHeavy = False
    End Sub

    ' ---- Operator / station ----

    Public Property MyCall As String = ""
    Public Property MyName As String = ""
    Public Property Wpm As Integer = 25
    Public Property ToneHz As Double = 600
    Public Property DeviceNumber As Integer = -1
    Public Property Volume As Single = 0.8F
    ''' <summary>Own keying-sidetone volume.</summary>
    Public Property SidetoneVolume As Single = 0.8F
    Public Property TxDelayMs As Integer = 0
    Public Property AudioSource As QsoAudioSink = QsoAudioSink.Pc
    Public Property HeadlessAudio As Boolean = False

    ' ---- Contest ----

    Public Property Contest As ClassContestDefinition
    Public Property Style As QsoStyleDefinition

    ' ---- Mode / pileup setup ----

    Public Property Mode As ContestArenaMode = ContestArenaMode.SingleCalls
    ''' <summary>Competition: PADDLE or STRAIGHT KEY.</summary>
    Public Property CompetitionPaddle As Boolean
    ''' <summary>Competition running time in minutes (3 / 5 / 10).</summary>
    Public Property DurationMinutes As Integer = 10
    ''' <summary>The decoding window used during the session.</summary>
    Public Property DecodingForm As FormDecoding = Nothing

    ''' <summary>Dead air between the overs of a queued pileup, in milliseconds.</summary>
    Public Property IdleGapMs As Integer = 650

    ''' <summary>The candidate keys with a straight key instead of a paddle.</summary>
    Public Property StraightKeyMode As Boolean = False
    ''' <summary>How many competing calls share the air at once (1 = one at a time).</summary>
    Public Property Activity As Integer = CompetitionActivity
    ''' <summary>The hard cap on simultaneously active voices.</summary>
    Public Property MaxVoices As Integer = CompetitionMaxVoices
    ''' <summary>Band plan on.</summary>
    Public Property BandEnabled As Boolean
    ''' <summary>Starting VFO frequency in Hz.</summary>
    Public Property VfoStartHz As Long = 14025000
    ''' <summary>Band-conditions simulator on.</summary>
    Public Property BandsEnabled As Boolean
    ''' <summary>The selected main band, in meters.</summary>
    Public Property BandMeters As Integer = 20
    ''' <summary>Pileup crowd size.</summary>
    Public Property Crowd As Integer = CompetitionActivity
    Public Property MyLocatorTyped As Boolean
    Public Property SunSetting As ClassArenaSolarService.SunSetting = ClassArenaSolarService.SunSetting.Live
    Public Property TimeOverrideHour As Integer?
    Public Property TimeOverrideMonth As Integer?

    ''' <summary>
    ''' The band-plan segment of the selected main band (20 m when the band
    ''' conditions simulator is off).
    ''' </summary>
    Public ReadOnly Property BandPlanEntry As ClassArenaBandPlan.BandEntry
        Get
            If Not BandsEnabled Then Return ClassArenaBandPlan.Band20
            ' A band that ByMeters does not know falls back to 20 m rather than leaving the entry
            ' empty.
            Return If(ClassArenaBandPlan.ByMeters(BandMeters), ClassArenaBandPlan.Band20)
        End Get
    End Property

    ' ---- Conditions noise levels ----

    ''' <summary>
    ''' Independent, toggle-able, two-state (ON / HEAVY) levels: noise, QRN,
    ''' QRM, QSB, flutter and lids.
    ''' </summary>
    Public Property NoiseEnabled As Boolean = True
    Public Property QrnEnabled As Boolean
    Public Property QrmEnabled As Boolean
    Public Property QsbEnabled As Boolean
    Public Property FlutterEnabled As Boolean
    Public Property LidsEnabled As Boolean
    Public Property NoiseHeavy As Boolean
    Public Property QrnHeavy As Boolean
    Public Property QrmHeavy As Boolean
    Public Property QsbHeavy As Boolean
    Public Property FlutterHeavy As Boolean
    Public Property LidsHeavy As Boolean

    ''' <summary>The level as text: OFF, ON or HEAVY.</summary>
    Public Shared Function LevelText(enabled As Boolean, heavy As Boolean) As String
        ' Disabled wins over heavy: a level that is off reads OFF even if its heavy flag is set.
        If Not enabled Then Return "OFF"
        Return If(heavy, "HEAVY", "ON")
    End Function

    ''' <summary>The compact caption of all levels.</summary>
    Public Function BandLevelsText() As String
        ' Two spaces separate the entries, so the six levels stay readable on one caption line.
        Return $"NOISE {LevelText(NoiseEnabled, NoiseHeavy)}  QRN {LevelText(QrnEnabled, QrnHeavy)}  " &
               $"QRM {LevelText(QrmEnabled, QrmHeavy)}  QSB {LevelText(QsbEnabled, QsbHeavy)}  " &
               $"FLUTTER {LevelText(FlutterEnabled, FlutterHeavy)}  LIDS {LevelText(LidsEnabled, LidsHeavy)}"
    End Function

    ' ---- Exchange values ----

    Public Property MyZone As String = "14"
    Public Property MyItu As String = "28"
    Public Property MyNumber As String = "1"
    Public Property MyLocator As String = "JN58TD"
    Public Property MyState As String = ""
    Public Property MyPower As String = ""
    Public Property MyOblast As String = ""
    Public ReadOnly Property RdxcUserIsRussian As Boolean
        Get
            ' This is read from MyCall on every access, so a changed call takes effect at once and
            ' is not cached.
            Return ClassRdxcService.IsRussianCall(MyCall)
        End Get
    End Property
    Public Property MyDok As String = ""
    Public ReadOnly Property DokUserIsGerman As Boolean
        Get
            Return ClassDarcDokService.IsGermanCall(MyCall)
        End Get
    End Property
    ''' <summary>The user works ARRL DX with a W/VE call: his exchange is his
    ''' state or province.</summary>
    Public ReadOnly Property ArrlDxUserIsWve As Boolean
        Get
            Return ClassArrlDxService.IsWveCall(MyCall)
        End Get
    End Property
    ''' <summary>The single exchange word the user must send for the selected
    ''' contest, or empty.</summary>
    Public ReadOnly Property UserExchangeWord As String
        Get
            If Contest Is Nothing Then Return ""
            Dim value As String
            Select Case Contest.Kind
                Case ContestExchangeKind.ArrlDx
                    ' A W/VE station sends its state or province; every other station sends its
                    ' power.
                    value = If(ArrlDxUserIsWve, MyState, MyPower)
                Case ContestExchangeKind.CwtNameNumber
                    value = MyNumber
                Case ContestExchangeKind.Rdxc
                    ' An empty word cannot match in the final token scan, so a non-Russian never
                    ' gets credit for RDXC.
                    value = If(RdxcUserIsRussian, MyOblast, "")     ' Russians only
                Case ContestExchangeKind.WagDok, ContestExchangeKind.DarcDok
                    value = If(DokUserIsGerman, MyDok, "")          ' Germans only
                Case Else
                    Return ""
            End Select
            ' Appending an empty string turns a Nothing value into empty text before Trim, so an
            ' unset property cannot throw here.
            value = (value & "").Trim.ToUpperInvariant
            ' A digits-only word is never used as the exchange word.
            If value.Length > 0 AndAlso value.All(AddressOf Char.IsDigit) Then Return ""
            Return value
        End Get
    End Property

    ''' <summary>
    ''' Whether a station's over carries the user's designated exchange word.
    ''' </summary>
    Public Function OverCarriesExchangeWord(overText As String) As Boolean
        If Contest Is Nothing Then Return False
        ' Markup is stripped before upper-casing and splitting on spaces. Repeated spaces give no
        ' empty tokens, so the phrase below is single-spaced.
        Dim tokens = ClassContestArenaEngine.StripKeyingMarkup(If(overText, "")).
            ToUpperInvariant.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim phrase = String.Join(" ", tokens)
        Dim word = UserExchangeWord
        ' The code checks below can only return True; when they fail, the plain word scan at the
        ' end still decides.
        If Contest.Kind = ContestExchangeKind.ArrlDx Then
            If ArrlDxUserIsWve Then
                ' W/VE: the exchange is the state / province code.
                If ClassCwIntentParser.CarriesExchangeCode(phrase, AddressOf ClassArrlDxService.StateCodes.Contains, False) Then Return True
            ElseIf ClassCwIntentParser.CarriesPowerWord(phrase) Then
                Return True
            ElseIf word = "K" Then
                Return False
            End If
        ElseIf Contest.Kind = ContestExchangeKind.Rdxc Then
            If RdxcUserIsRussian AndAlso ClassCwIntentParser.CarriesExchangeCode(phrase, AddressOf ClassRdxcService.IsOblastCode, False) Then Return True
        ElseIf Contest.Kind = ContestExchangeKind.WagDok OrElse Contest.Kind = ContestExchangeKind.DarcDok Then
            If DokUserIsGerman AndAlso ClassCwIntentParser.CarriesExchangeCode(phrase, AddressOf ClassDarcDokService.IsValidUserDok, True) Then Return True
        ElseIf Contest.Kind = ContestExchangeKind.CwtNameNumber Then
            If ClassCwIntentParser.CarriesSlotCode(phrase, AddressOf IsCwtNonMemberCode) Then Return True
        ElseIf Contest.Kind = ContestExchangeKind.IotaSerialRef Then
            ' IOTA: the word scan below decides.
        End If
        ' This is a whole-token match: the word must stand alone, so for "CA" the over "CALIF"
        ' does not count.
        Return word.Length > 0 AndAlso tokens.Contains(word)
    End Function

    ''' <summary>
    ''' Whether a carried CWT code is a US state or a main DXCC prefix other
    ''' than K and VE.
    ''' </summary>
    Private Shared Function IsCwtNonMemberCode(code As String) As Boolean
        ' K and VE are excluded even when they are main DXCC prefixes, while any US state code is
        ' accepted.
        Return ClassArrlDxService.StateCodes.Contains(code) OrElse
               (code <> "K" AndAlso code <> "VE" AndAlso ClassCtyDat.Instance.IsMainDxccPrefix(code))
    End Function

    ''' <summary>Whether the user sends a number in the selected contest.</summary>
    Public ReadOnly Property UserSendsNumber As Boolean
        Get
            If Contest Is Nothing OrElse Not Contest.UsesNumericExchange Then Return False
            ' An FOC contest with a blank number sends no number, even though the contest uses a
            ' numeric exchange.
            If Contest.IsFocContest AndAlso String.IsNullOrWhiteSpace(MyNumber) Then Return False
            Return True
        End Get
    End Property

    ' ---- Practice setup ----

    Public Property Level As QsoLevelPreset
    Public Property QsoMode As QsoTrainerMode = QsoTrainerMode.RunMode
    Public Property MyQth As String = ""

    ''' <summary>
    ''' True when a plain everyday QSO pattern (not a contest exchange) is being
    ''' practised: no contest definition and a non-contest style.
    ''' </summary>
    Public ReadOnly Property IsQsoStyle As Boolean
        Get
            ' A missing Style also gives False, so plain QSO practice needs a style and no
            ' contest.
            Return Contest Is Nothing AndAlso Style IsNot Nothing AndAlso Not Style.IsContest
        End Get
    End Property

    ''' <summary>The station set's band of this session, as it draws its stations.</summary>
    Public Function BandSetFor(meters As Integer) As ContestArenaBandSet
        Return New ContestArenaBandSet(Me, meters)
    End Function

End Class
End Namespace
