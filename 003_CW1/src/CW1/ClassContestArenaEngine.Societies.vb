Namespace CW1

''' <summary>The band levels of the running session as the caller pile takes them, and the callers
''' as the contest mixes its field.</summary>
Partial Public Class ClassContestArenaEngine

    ''' <summary>The running pile takes the band levels at once: a HEAVY flag only where its effect
    ''' is on, and NOISE HEAVY thins the pile to weaker callers.</summary>
    Private Sub ApplyLevelsToPile()
        Dim cfg = _cfg
        Dim live = _pool?.Config
        If cfg Is Nothing OrElse live Is Nothing Then Return
        live.QrmEnabled = cfg.QrmEnabled : live.QrmHeavy = cfg.QrmEnabled AndAlso cfg.QrmHeavy
        live.QsbEnabled = cfg.QsbEnabled : live.QsbHeavy = cfg.QsbEnabled AndAlso cfg.QsbHeavy
        live.FlutterEnabled = cfg.FlutterEnabled : live.FlutterHeavy = cfg.FlutterEnabled AndAlso cfg.FlutterHeavy
        live.LidsEnabled = cfg.LidsEnabled : live.LidsHeavy = cfg.LidsEnabled AndAlso cfg.LidsHeavy
        live.WeakPile = cfg.NoiseEnabled AndAlso cfg.NoiseHeavy
    End Sub

    ''' <summary>The user's call is of the UK or a Crown Dependency (RSGB 80m CC).</summary>
    Private _ukUserIsUk As Boolean

    ''' <summary>The next caller of the session, as the contest mixes its field.</summary>
    Friend Function NextPersona() As QsoPersona
        Return CreateConcurrentMemberPersona(EntrantShareDecided(UkCallerShareForUkUser), If(_band Is Nothing, 0, _band.Segment.Meters))
    End Function

    ''' <summary>A caller of a contest that mixes its field, Nothing for any other: in the DOK contests
    ''' German stations with their DOK (WAG: 30 % for a German user, only Germans for the others;
    ''' XMAS/Easter and DARC 10m: 80 %), the others European; in the MWC Europeans; in the RSGB
    ''' 80m CC UK and Crown Dependency stations (85 % for a UK user, the rest European; only they for
    ''' the others).</summary>
    Private Function ContestMixPersona(cfg As ContestArenaSessionConfig) As QsoPersona
        Dim contest = cfg.Contest
        If contest Is Nothing OrElse cfg.IsQsoStyle Then Return Nothing
        If contest.UsesDok Then
            Dim share = If(contest.Kind = ContestExchangeKind.WagDok,
                           If(_dokUserIsGerman, ClassDarcDokService.WagGermanShareForGermanUser, 1.0),
                           If(contest.Id = "darc10m", ClassDarcDokService.Darc10mGermanCallerShare, ClassDarcDokService.XmasEasterGermanCallerShare))
            If _rnd.NextDouble() < share Then Return GermanDokPersona(cfg)
            Return DrawMixPersona(cfg, Function(c) Not ClassDarcDokService.IsGermanCall(c) AndAlso IsEuropeanCall(c))
        End If
        Select Case contest.Id
            Case "mwc"
                Return DrawMixPersona(cfg, AddressOf IsEuropeanCall)
            Case "rsgb80cc"
                If Not _ukUserIsUk OrElse _rnd.NextDouble() < UkCallerShareForUkUser Then Return DrawMixPersona(cfg, AddressOf IsUkCdCall)
                Return DrawMixPersona(cfg, Function(c) Not IsUkCdCall(c) AndAlso IsEuropeanCall(c))
        End Select
        Return Nothing
    End Function

    ''' <summary>A German station with its DOK: one of the DOK list (now and then a non-member of
    ''' MASTER.SCP, sending NM), else a German caller of the generator with its DOK.</summary>
    Private Function GermanDokPersona(cfg As ContestArenaSessionConfig) As QsoPersona
        Dim station = ClassDarcDokService.NextStation()
        If station Is Nothing Then Return DrawMixPersona(cfg, AddressOf ClassDarcDokService.IsGermanCall)
        Dim persona = MixPersona(cfg, station.Callsign)
        persona.Dok = station.Dok
        Return persona
    End Function

    ''' <summary>A caller whose call passes the test, drawn from the generator's countries.</summary>
    Private Function DrawMixPersona(cfg As ContestArenaSessionConfig, accept As Func(Of String, Boolean)) As QsoPersona
        Dim persona As QsoPersona = Nothing
        For i = 1 To 300
            persona = MixPersona(cfg, Nothing)
            If accept(persona.Callsign) Then Exit For
        Next
        Return persona
    End Function

    ''' <summary>A contest station of the session under this call (Nothing: a new one).</summary>
    Private Function MixPersona(cfg As ContestArenaSessionConfig, callsign As String) As QsoPersona
        Return ClassQsoContentGenerator.Instance.CreatePersona(cfg.Wpm, cfg.ToneHz, If(cfg.Level, QsoLevelPreset.BuiltInLevels()(0)), 0.5,
            cfg.QsbEnabled, cfg.FlutterEnabled, _conditions IsNot Nothing, True, callsign, False,
            cfg.QsbEnabled AndAlso cfg.QsbHeavy, cfg.FlutterEnabled AndAlso cfg.FlutterHeavy, cfg.NoiseEnabled AndAlso cfg.NoiseHeavy)
    End Function

    Private Shared Function IsEuropeanCall(callsign As String) As Boolean
        Dim m = ClassCtyDat.Instance.Resolve(callsign)
        Return m.Resolved AndAlso m.Continent = "EU"
    End Function

End Class

End Namespace
