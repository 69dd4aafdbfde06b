Namespace CW1
''' <summary>
''' Almost every property has an initializer, so a freshly constructed instance is already a
''' complete default configuration. The exceptions are the nullable time overrides and the welcome
''' flag, which start as Nothing on purpose.
''' </summary>
Public Class ContestArenaSettings

    Public Property MyCall As String = ""    ' empty until user fills it in
    Public Property MyName As String = ""   ' operator name for tx macros
    Public Property Wpm As Integer = 25
    Public Property ToneHz As Double = 600
    ''' <summary>
    ''' The F suffix makes 0.8 a Single literal. A plain 0.8 is a Double, and Option Strict On
    ''' rejects the narrowing assignment.
    ''' </summary>
    Public Property PcVolume As Single = 0.8F
    Public Property SidetoneVolume As Single = 0.8F
    Public Property ImmediateSendEnabled As Boolean = False
    Public Property ContestId As String = "rst"
    Public Property StyleId As String = ""
    Public Property LevelId As String = "beginner"
    ' Version marker for the level presets this install has seen, so an
    ' upgrade of the shipped presets only runs once per machine.
    Public Property LevelPresetsVersion As Integer = 0
    Public Property MyQth As String = ""

    ''' <summary>QSO flow mode used by the Exchange Trainer.</summary>
    Public Property QsoMode As String = "run"

    ''' <summary>Idle gap between consecutive callers in the QSO Exchange
    ''' Trainer (milliseconds).</summary>
    Public Property QsoIdleGapMs As Integer = 2000

    ''' <summary>Set once the user has been asked whether to carry the
    ''' contest state into a QSO.</summary>
    Public Property QsoCarryoverDone As Boolean = False

    ''' <summary>Version of the per-band condition profile defaults this
    ''' install has seen. Compared against CurrentBandConditionProfilesVersion
    ''' so a change of the shipped defaults can rewrite the profiles once.</summary>
    Public Property BandConditionProfilesVersion As Integer = 0

    ''' <summary>
    ''' The stored BandConditionProfilesVersion starts at 0, so a new install is always below this
    ''' value. Raise it whenever CreateQsoDefaults or CreateContestDefaults change. Otherwise
    ''' installs that already hold the current number keep their old profiles.
    ''' </summary>
    Public Const CurrentBandConditionProfilesVersion As Integer = 3

    ''' <summary>Per-band condition profile for the QSO Exchange
    ''' Trainer, kept separate from the contest profile.</summary>
    Public Property QsoBandConditions As ContestArenaBandConditionProfile =
        ContestArenaBandConditionProfile.CreateQsoDefaults()

    ''' <summary>
    ''' The factory runs again for every new instance, so each settings object starts with its own
    ''' contest profile. The QSO profile comes from a separate factory call.
    ''' </summary>
    Public Property ContestBandConditions As ContestArenaBandConditionProfile =
        ContestArenaBandConditionProfile.CreateContestDefaults()

    ' Competition Mode settings. Separate from Pile-Up Tuner's settings above so
    ' switching modes doesn't trash whichever one you used last.
    Public Property Mode As String = "pileup"
    ''' <summary>
    ''' DurationMinutes and CompetitionDurationMinutes both default to 10 but are stored separately.
    ''' Changing one leaves the other untouched.
    ''' </summary>
    Public Property DurationMinutes As Integer = 10
    ' Dedicated duration for Competition Mode, kept separate from
    ' DurationMinutes so the two modes can run different lengths.
    Public Property CompetitionDurationMinutes As Integer = 10
    Public Property Activity As Integer = 3
    Public Property MaxVoices As Integer = 4
    ' Dedicated activity/max-voices pair for the QSO Exchange Trainer,
    ' kept separate from the Contest Mode values.
    Public Property QsoActivity As Integer = 1
    ''' <summary>
    ''' The QSO trainer's activity, voice limit and crowd all default to 1. The contest values
    ''' default to 3, 4 and 3.
    ''' </summary>
    Public Property QsoMaxVoices As Integer = 1
    Public Property Crowd As Integer = 3
    ' QSO Exchange Trainer crowd, kept separate from Contest Mode.
    Public Property QsoCrowd As Integer = 1
    Public Property BandsEnabled As Boolean = True
    Public Property SunSetting As String = "LIVE"
    ' True once the user has entered MyLocator at least once.
    Public Property MyLocatorTyped As Boolean = False

    ' Optional manual overrides for the time inputs.
    ' Nothing = use the live clock.
    Public Property TimeOverrideUtcHour As Integer?    ' 0..23
    ''' <summary>
    ''' The month override is independent of the hour override. Either one can stay Nothing while
    ''' the other is set, and each falls back to the live clock on its own.
    ''' </summary>
    Public Property TimeOverrideMonth As Integer?      ' 1..12

    ' ------------------------------------------------------------------
    ' Noise / signal-degradation channel toggles and VFO.
    ' ------------------------------------------------------------------
    Public Property NoiseEnabled As Boolean = True
    Public Property QrnEnabled As Boolean = False
    Public Property QrmEnabled As Boolean = False
    Public Property QsbEnabled As Boolean = False
    Public Property FlutterEnabled As Boolean = False
    Public Property LidsEnabled As Boolean = False

    ' Receive filter bandwidth in Hz.
    Public Property RxBandwidthHz As Integer = 500

    Public Property VfoEnabled As Boolean = True

    ' VFO click step in Hz.
    Public Property VfoStepHz As Integer = 50

    ' ------------------------------------------------------------------
    ' Waterfall window: open/closed state + geometry. WaterfallLeft/Top
    ' default to -1 to mean "no saved position yet".
    ' ------------------------------------------------------------------
    Public Property WaterfallOpen As Boolean = False
    ''' <summary>
    ''' Both coordinates use -1 to mean no saved position. A window really placed at x = -1 or y =
    ''' -1 is therefore read as unsaved. The size fields have no such marker and always hold a
    ''' usable default.
    ''' </summary>
    Public Property WaterfallLeft As Integer = -1
    Public Property WaterfallTop As Integer = -1
    Public Property WaterfallWidth As Integer = 900
    Public Property WaterfallHeight As Integer = 300
    Public Property WaterfallZoomed As Boolean = False
    Public Property WaterfallSpectrumShare As Double = 0.0

    ' ------------------------------------------------------------------
    ' Show spots on the waterfall. Default off.
    ' ------------------------------------------------------------------
    Public Property SpotsOn As Boolean = False
    ' ------------------------------------------------------------------
    ' Check Partial window: open/closed state + geometry, -1 meaning
    ' "no saved position".
    ' ------------------------------------------------------------------
    Public Property CheckPartialOpen As Boolean = False
    ''' <summary>
    ''' Same -1 rule as the waterfall: -1 in either coordinate means no saved position.
    ''' </summary>
    Public Property CheckPartialLeft As Integer = -1
    Public Property CheckPartialTop As Integer = -1
    Public Property CheckPartialWidth As Integer = 760
    Public Property CheckPartialHeight As Integer = 230

    ' ------------------------------------------------------------------
    ' DX Cluster window: open/closed state, geometry, age filter (minutes,
    ' 0 = no limit) and band filter.
    ' ------------------------------------------------------------------
    Public Property ClusterOpen As Boolean = False
    ''' <summary>
    ''' Same -1 rule as the waterfall: -1 in either coordinate means no saved position.
    ''' </summary>
    Public Property ClusterLeft As Integer = -1
    Public Property ClusterTop As Integer = -1
    Public Property ClusterWidth As Integer = 766
    Public Property ClusterHeight As Integer = 520
    Public Property ClusterMaxAgeMinutes As Integer = 0
    Public Property ClusterBandFilter As Boolean = False

    ' ------------------------------------------------------------------
    ' CW timing + keying.
    ' ------------------------------------------------------------------
    Public Property IdleGapMs As Integer = 650
    Public Property TxDelayMs As Integer = 0
    Public Property StraightKeyEnabled As Boolean = False
    Public Property AutoLogEnabled As Boolean = True
    Public Property CompetitionInput As String = "keyboard"
    Public Property EyeModeEnabled As Boolean = False
    Public Property TxTextEnabled As Boolean = False
    Public Property MonEnabled As Boolean = False
    ' Logbook grid height in pixels (0 = default).
    Public Property LogbookHeight As Integer = 0
    ' Expanded/collapsed state of the Station panel.
    Public Property StationPanelExpanded As Boolean = True
    Public Property EsmEnabled As Boolean = True

    ' ------------------------------------------------------------------
    ' Per-session "my" exchange fields.
    ' ------------------------------------------------------------------
    Public Property MyZone As String = "14"
    Public Property MyItuZone As String = "28"
    Public Property MyContestNumber As String = "1"
    Public Property MyFocNumber As String = ""
    ''' <summary>
    ''' MyLocator is never empty by default, so an emptiness check cannot tell whether the user
    ''' entered a locator. MyLocatorTyped is what carries that.
    ''' </summary>
    Public Property MyLocator As String = "JN58TD"
    Public Property MyArrlState As String = ""
    Public Property MyArrlPower As String = ""
    Public Property MyRdxcOblast As String = ""
    Public Property MyWagDok As String = ""
    ' ------------------------------------------------------------------
    ' Prefill toggle.
    ' ------------------------------------------------------------------
    Public Property PrefillEnabled As Boolean = True
    ' ------------------------------------------------------------------
    ' First-launch / welcome flag. Nothing until set.
    ' ------------------------------------------------------------------
    Public Property WelcomeDone As Boolean?
    Public Property CqRepeatDelaySeconds As Double = 3.0
    Public Property N1mmUserDir As String = ""
    Public Property N1mmBroadcastSkipped As Boolean = False

    ' ------------------------------------------------------------------
    ' Logger connection settings.
    ' ------------------------------------------------------------------
    Public Property LoggerCatPort As String = ""
    Public Property LoggerWinkeyPort As String = ""
    Public Property LoggerClusterPort As Integer = 7373

End Class

End Namespace
