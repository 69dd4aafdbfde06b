Namespace CW1
''' <summary>
''' Plain mutable settings bag: no setter validates or clamps, so every range named in these
''' comments is kept only by whoever fills it.
''' </summary>
Friend Class ContestPoolConfig
    ''' <summary>
    ''' Starts as an empty string, not Nothing, so string calls on it never meet a null.
    ''' </summary>
    Public Property StyleId As String = ""

    ' Contest parameters for the drills: how the exchange reads, what the
    ' logger expects, what the user must send back. Null keeps the plain
    ' answer-my-call POTA callers and skips the exchange-read gating.
    Public Property Contest As ClassContestDefinition

    ' The operator's call - the personas answer it and the queries bust it.
    Public Property UserCall As String = ""

    ' How the user answers: True - each caller sends a number and waits for
    ' the RST, False - open pile. From settings "Contest Number Exchange"
    ' (Yes / No / ?). Applies on contests that need a serial.
    Public Property UserSendsNumber As Boolean = True

    ' The "?" option: the number DOES go out, but one that can read like a
    ' report (599) - the caller partner-judges rather than matching the
    ' formula. Only meaningful when UserSendsNumber is True.
    Public Property UserNumberCanLookLikeReport As Boolean

    ' One caller per turn instead of a pile. From settings "Contest Calls".
    Public Property SingleCalls As Boolean

    ' Pile chattiness and the simultaneous-voice cap - the "Pile Look" axes
    ' (Activity = PileActivity 0..4, 0 solo, 1 neatest...4 hammer pile;
    ' MaxVoices = ContestMaxStations 1..5).
    Public Property Activity As Integer = 2
    ''' <summary>
    ''' The default of 4 sits inside the stated 1..5 range, but other values are accepted as they
    ''' are.
    ''' </summary>
    Public Property MaxVoices As Integer = 4

    ' QSK rhythm - the whole parade goes brisker or leisurely.
    Public Property PaceScale As Double = 1.0

    ' Conditions. One switch per family:
    '   LidsEnabled    - sender-transmission grammar errors
    '   QsbEnabled     - slow amplitude dips of the whole stream
    '   FlutterEnabled - fast tremolo of the whole stream
    '   QrmEnabled     - interfering callers under the runners
    ' The *Heavy flags come from the ladder's "Heavy" knob (off / normal /
    ' heavy).
    Public Property LidsEnabled As Boolean
    Public Property QsbEnabled As Boolean
    Public Property FlutterEnabled As Boolean
    Public Property QrmEnabled As Boolean
    ''' <summary>
    ''' The Heavy flags are stored apart from their Enabled flags; a Heavy flag can be True while
    ''' its family is off.
    ''' </summary>
    Public Property QrmHeavy As Boolean
    Public Property QsbHeavy As Boolean
    Public Property FlutterHeavy As Boolean
    Public Property LidsHeavy As Boolean

    ' Deep field: the caller cast thins to the weak end of the band profile
    ' and drifts out of copy range, so what arrives needs lengthy breaking
    ' to get everything logged. From settings "Weak Stations". Default
    ' False - the normal, top of the profile.
    Public Property WeakPile As Boolean

    ' Require a report: settings "Require Report" - no repeating the call,
    ' no lookup engine; the caller exhausts and I have to chase the signal
    ' reading by breaking.
    Public Property RequireReport As Boolean

    ' The spectrum picture. Band names the receiving window around the
    ' tuned point; VFO is the callers' home annotation. Both optional.
    Public Property Band As ClassArenaBand
    Public Property Vfo As ClassArenaVfo

    ' ---- THE CAST. ----
    Public Property UnheardCallShare As Double = 0.15
    ''' <summary>
    ''' These shares are independent fractions, not one split: the defaults 0.15, 0.15, 0.1 and 0.75
    ''' add to 1.15, and nothing here keeps any of them within 0..1.
    ''' </summary>
    Public Property MyCallQueryShare As Double = 0.15
    Public Property MyCallBustShare As Double = 0.1
    Public Property QsoB4Share As Double = 0.75
    ''' <summary>
    ''' Nothing by default, like the other delegate hooks below; invoking one unset throws, so check
    ''' before calling.
    ''' </summary>
    Public Property IsWorked As Func(Of String, Boolean)
    Public Property QsoNotConfirmed As Action(Of String)
    ''' <summary>
    ''' NaN marks "not set"; any comparison with NaN is False, so readers must test Double.IsNaN
    ''' rather than compare against a threshold.
    ''' </summary>
    Public Property UserSignalAmplitude As Double = Double.NaN
    Public Property PartialAnswerShare As Double = 0.4
    Public Property DxSideSplit As Boolean
    Public Property SplitPileSize As Integer = 36

    ' Cast flags for the drills that need their callers trimmed off the open
    ' rotation.
    Public Property Policy As ClassArenaStationPolicy = ClassArenaStationPolicy.Contest

    ' Raised when a caller finished their turn.
    Public Property QsoCompleted As Action(Of ClassContestCaller)

    ' Raised when the user confirmed a caller.
    Public Property QsoConfirmed As Action(Of ClassContestCaller)

    ' The bystander source: a persona per caller.
    Public Property CreateBystander As Func(Of QsoPersona)

    ' Text read out loud by the partner instead of keyed. Returns True when
    ' the partner read it.
    Public Property PartnerVoice As Func(Of ClassContestCaller, String, Task(Of Boolean))

End Class

End Namespace
