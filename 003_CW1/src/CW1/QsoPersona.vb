Namespace CW1
''' <summary>
''' Per-QSO identity + timing model, consumed by the correspondent jobs.
''' </summary>
Public Class QsoPersona
    Public Property Callsign As String = ""
    Public Property OpName As String = ""
    Public Property Qth As String = ""
    Public Property Country As String = ""
    Public Property Wpm As Integer = 20
    Public Property ToneHz As Double = 620.0
    Public Property RstGiven As Integer = 599
    Public Property CopyProbability As Double = 1.0
    Public Property Patience As Integer = 6

    ' Station equipment + signals-report quality (from the station profile).
    Public Property Rig As String = ""
    Public Property Ant As String = ""
    Public Property Pwr As String = ""
    Public Property Wx As String = ""
    ' Operator detail (human stations). Age is in years; State is the
    ' state-abbreviation part of the QTH, so QTH reads like "Pittsburgh PA".
    Public Property Age As Integer = 0
    Public Property State As String = ""
    Public ReadOnly Property QthText As String
        Get
            ' When State is empty, Qth is returned alone with no trailing space. Otherwise a
            ' single space joins the two, as in "Pittsburgh" + "PA" -> "Pittsburgh PA".
            Return If(String.IsNullOrEmpty(State), Qth, $"{Qth} {State}")
        End Get
    End Property

    ' Station location/ID for the non-national sets SVS/SOTA/IOTA/POTA (and, when
    ' transmitted, the ARRL DX / RDXC set). Reference holds the set-specific code:
    '   SVS  -> NAR (e.g. "T123")              SOTA -> Summit Reference (e.g. "DM/NO-276")
    '   IOTA -> Reference Designator (e.g. "NA-045") POTA -> Park Reference (e.g. "K-1234")
    ' Country (above) carries the country for every set.
    Public Property Reference As String = ""

    ''' <summary>The reference as keyed on air: when it contains a dash, each dash
    ''' becomes a space if the sum of the callsign's character codes is even, and is
    ''' dropped if it is odd. A reference without a dash is returned unchanged.</summary>
    Public ReadOnly Property KeyedReference As String
        Get
            ' A null Reference is treated as empty, so this property never returns Nothing.
            Dim r = If(Reference, "")
            ' A reference without a dash returns here, before the callsign is read, so it is keyed
            ' exactly as stored.
            If Not r.Contains("-"c) Then Return r
            Dim sum As Integer = 0
            ' A null Callsign sums to 0, which is even, so each dash becomes a space.
            For Each ch As Char In If(Callsign, "")
                sum += AscW(ch)
            Next
            ' Parity of the summed character codes fixes one keyed form per callsign, so a given
            ' station always keys its reference the same way. For example, "K1A" sums to 75 + 49 +
            ' 65 = 189, which is odd, so "NA-045" is keyed as "NA045". An even sum would give "NA
            ' 045".
            Return r.Replace("-", If(sum Mod 2 = 0, " ", ""))
        End Get
    End Property

    ''' <summary>Canonical comparison form of a set reference, so the keyed
    ''' forms all match: "NA-045", "NA 045" and "NA045" -> "NA045".
    ''' A decoded reference is matched against the station's reference by this key,
    ''' never by the spoken form.</summary>
    Public Shared Function ReferenceKey(reference As String) As String
        ' Dropping both dashes and spaces makes every form KeyedReference can produce give the
        ' same key as Reference. Upper-casing lets "na 045" and "NA-045" both map to "NA045". A
        ' null reference gives "", so two null or empty references compare equal.
        Return If(reference, "").ToUpperInvariant().Replace("-", "").Replace(" ", "")
    End Function

    ' Transmitted frequency (Hz). 0 = no frequency spot.
    Public Property SpotFrequencyHz As Long = 0
    ''' <summary>The cycling member record this persona was built from (arena-pool
    ''' stations only).</summary>
    Friend Property SetMember As ArenaStationMember = Nothing

    ''' <summary>Returns a copy with its own serial pinned.</summary>
    Friend Function WithSerial(serial As Integer) As QsoPersona
        ' MemberwiseClone is shallow, so the copy shares the same SetMember object with this
        ' persona. Strings are immutable, so sharing them between copies has no effect.
        Dim c = DirectCast(MemberwiseClone(), QsoPersona)
        ' Only the copy's serial changes. This persona keeps its own SerialGiven, so one template
        ' can hand out a different serial to each QSO.
        c.SerialGiven = serial
        Return c
    End Function

    ' Outgoing serial number + zones.
    Public Property CqZone As Integer = 14
    Public Property ItuZone As Integer = 28
    ''' <summary>
    ''' This stays at 1 unless it is set directly or WithSerial pins it on a copy.
    ''' </summary>
    Public Property SerialGiven As Integer = 1
    ' CWT roll-number: this station's personal CWT member number.
    Public Property MemberNumber As Integer = 1

    ' --- Advanced model parameters. Defaults keep personas built directly
    ' at no added variation.
    Public Property FistVariationPercent As Double = 0   ' dot-length cadence wander (%)
    Public Property QsbPercent As Double = 0             ' slow fade depth (%)
    Public Property FlutterPercent As Double = 0         ' fast irregular amp jitter (%)
    Public Property QsbRateHz As Double = 0              ' fade rate (Hz); 0 = rig default
    Public Property FlutterRateHz As Double = 0          ' flutter rate (Hz); 0 = rig default
    Public Property FlutterPropensity As Double = 0.3    ' how often the engine enables flutter
    Public Property PathKm As Double = 0                  ' propagation path (km); 0 = rig default
    Public Property AmplitudeFactor As Double = 1        ' rig-quality amplitude scale
    Public Property KeyEnvelopeMs As Double = 2          ' key rise/fall time (ms); ideal = 2
    Public Property KeyClickPercent As Double = 0        ' sharp rise/fall impulse depth under the envelope (%)
    Public Property ChirpShiftHz As Double = 0           ' onset frequency bump (Hz); 0 = rig default
    Public Property HumPercent As Double = 0             ' mains-hum amp modulation (% at 100 Hz)
    Public Property DotDashRatio As Double = 3.0         ' DAH/DIT length ratio (3.0 = ideal/ITU)
    Public Property Verbosity As Integer = 1     ' 0 Beyond-Terse .. 3 Beyond-Verbose
    Public Property Chattiness As Double = 0.3   ' 0 terse .. 1 chatty (digression odds per slot)
    Public Property ReactionSpeedFactor As Double = 1.0  ' turn-around: 1 = instant, higher = slower
    Public Property PrefersCutNumbers As Boolean = True  ' send serial/zone digits cut (T->N, 9->N)
    ''' <summary>CUT sender's numeral style (0, 1 or 2).</summary>
    Public Property CutNumberStyle As Integer = 1
    Public Property ZoneLeadingZero As Boolean = False   ' send the zone (CQ/ITU) with its leading 0 (01-40)
    Public Property SendsEnnRst As Boolean = False

    ' --- Operating-procedure signals (reference: studio_signals_reference.md) ---

    ''' <summary>True = club member station. Off = a non-member station.</summary>
    Public Property ClubMember As Boolean = True

    ''' <summary>A non-member station's sign-off tagline (e.g. "GM 2 73
    ''' from Glasgow").</summary>
    Public Property CwtNonMemberText As String = ""

    ''' <summary>IARU HQ exchange text. Empty for non-HQ stations.</summary>
    Public Property IaruHqText As String = ""

    ''' <summary>Number of transmitters of this station.</summary>
    Public Property Transmitters As Integer = 1

    ' Contest exchange fields: the fixed ARRL DX exchange text,
    ' the RDXC oblast (the country part is the shared Country field).
    Public Property ArrlDxText As String = ""
    Public Property RdxcOblast As String = ""
    ' IOTA: the reference (e.g. "NA-045"); DOK: the dokcode (e.g. "K17");
    ' a Maidenhead LOCATOR.
    Public Property IotaRef As String = ""
    Public Property Dok As String = ""
    Public Property Locator As String = ""

    ''' <summary>DXCC prefix shown with the keyed callsign in ordinary QSOs.
    ''' Empty when not used.</summary>
    Public Property DxccPrefix As String = ""

    ' Phrase repetition: how many times this station repeats the callsign word
    ' and repeatable sent numbers. 1 = no repetition; 2 = each sent twice.
    Public Property RepeatCount As Integer = 2
    Public Property UsesSeparators As Boolean = True
    ' End the sign-off with a run of dits.
    Public Property SignOffDits As Boolean = False

    ' --- Report-section markers ---
    ' These words determine how each section of the report is introduced:
    '   NameIntro  : intro to the NAME field (typically "NAME").
    '   QthIntro   : intro to the QTH field (typically "QTH").
    '   HwPhrase   : intro to the rig+antenna+power sentence ("HW?" "RIG" "HW"…).
    '   ThanksWord : sign-off "thanks" word ("TU" "TKS" "TNX" "BCNU").
    '   CopyWord   : "copy" word in a report segment ("CPI" "CPY").
    '   DearWord   : the "DR"/"DEAR" word before a narrative field.
    '   ForWord    : join word between the name-intro and the QTH ("FER"/"FOR").
    Public Property NameIntro As String = "NAME"
    Public Property QthIntro As String = "QTH"
    Public Property HwPhrase As String = "HW?"

    ''' <summary>True = this correspondent is a German speaker.</summary>
    Public Property SpeaksGerman As Boolean = False
    Public Property ThanksWord As String = "TNX"
    Public Property CopyWord As String = "CPI"
    Public Property DearWord As String = "DR"
    Public Property ForWord As String = "FER"

    ' --- Adaptive break-in behaviour ---

    ''' <summary>True = the operator aborts under QRM.</summary>
    Public Property AbortsUnderQrm As Boolean = False


    ''' <summary>The operator's name under its short name.</summary>
    Public Property Name As String
        Get
            Return OpName
        End Get
        Set(value As String)
            OpName = value
        End Set
    End Property

    ''' <summary>True when the persona has a name to send.</summary>
    Public ReadOnly Property HasName As Boolean
        Get
            Return Not String.IsNullOrEmpty(OpName)
        End Get
    End Property

    ''' <summary>The persona's town, Nothing when it has none.</summary>
    Public ReadOnly Property City As String
        Get
            Return If(String.IsNullOrEmpty(Qth), Nothing, Qth)
        End Get
    End Property

    ''' <summary>The language the operator keys in: "DE" for a German speaker, else "EN".</summary>
    Public ReadOnly Property Language As String
        Get
            Return If(SpeaksGerman, "DE", "EN")
        End Get
    End Property

    Private Shared ReadOnly SerialRandom As New Random()

    ''' <summary>A copy with a serial of its own, drawn from 1 to 499.</summary>
    Public ReadOnly Property WithRandomSerial As QsoPersona
        Get
            Dim serial As Integer
            SyncLock SerialRandom
                serial = SerialRandom.Next(1, 500)
            End SyncLock
            Return WithSerial(serial)
        End Get
    End Property

    ''' <summary>A member-wise copy of this persona.</summary>
    Public Function Copy() As QsoPersona
        ' This is the same shallow copy as WithSerial, with no field changed. Any later edit to
        ' the copy's SetMember object also shows through the original.
        Return DirectCast(MemberwiseClone(), QsoPersona)
    End Function

End Class
End Namespace
