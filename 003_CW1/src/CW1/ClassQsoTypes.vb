Namespace CW1

    ''' <summary>The shape of the QSO being logged: which exchange fields apply, and the
    ''' sent-exchange template used for the quick message buttons.</summary>
    Partial Public Class QsoStyleDefinition
        Public Property Id As String = ""
        Public Property DisplayName As String = ""
        ''' <summary>Operator's name — false for RST-only kinds (e.g. SOTA).</summary>
        Public Property ShowName As Boolean
        ''' <summary>QTH (or a contest section) — false for the RST-only kind.</summary>
        Public Property ShowQth As Boolean
        ''' <summary>Free-text comment — on for the casual kinds, off for contests.</summary>
        Public Property ShowComment As Boolean
        Public Property NameLabel As String = "NAME"
        Public Property QthLabel As String = "QTH"
        Public Property ShowRst As Boolean = True
        ''' <summary>True when the QTH column holds a structured reference (SOTA / WWFF / POTA /
        ''' IOTA) rather than a free-text location.</summary>
        Public Property QthIsReference As Boolean = False
        ''' <summary>Set for contests.</summary>
        Public Property Contest As ClassContestDefinition = Nothing
        ''' <summary>Sent-exchange template with {SENTRST} et al.</summary>
        Public Property ExchangeTemplate As String = ""

        ''' <summary>What the window lists the style under: the contest's id for a contest style, else its own.</summary>
        Public ReadOnly Property StyleKey As String
            Get
                Return If(Contest IsNot Nothing, Contest.Id, Id)
            End Get
        End Property

        Public ReadOnly Property IsContest As Boolean
            Get
                ' A style is a contest exactly when Contest is set. The casual built-ins leave it
                ' Nothing.
                Return Contest IsNot Nothing
            End Get
        End Property

        ''' <summary>How the arena's stations behave in this style: conversational or contest.</summary>
        Public ReadOnly Property StationPolicy As ClassArenaStationPolicy
            Get
                Return ClassArenaStationPolicy.ForStyle(Me)
            End Get
        End Property

        ''' <summary>A style wrapping a contest definition.</summary>
        Public Shared Function FromContest(def As ClassContestDefinition) As QsoStyleDefinition
            ' The contest's first field takes the name column and its second the QTH column, using
            ' the contest's own labels. Contests never show the comment field. def must not be
            ' Nothing.
            Return New QsoStyleDefinition() With {
                .Id = def.Id,
                .DisplayName = def.DisplayName,
                .ShowName = def.UsesField1,
                .NameLabel = def.Field1Label,
                .ShowQth = def.UsesField2,
                .QthLabel = def.Field2Label,
                .ShowRst = def.UsesRst,
                .ShowComment = False,
                .Contest = def,
                .ExchangeTemplate = def.SentExchangeTemplate}
        End Function

        ''' <summary>The always-available QSO styles, followed by the contests (in catalogue order).</summary>
        Public Shared Function BuiltInStyles() As List(Of QsoStyleDefinition)
            ' Only the standard style spells out name and QTH in its template. Ragchew shows those
            ' fields but sends only the report, and the SOTA style relabels QTH as REF.
            Dim r As New List(Of QsoStyleDefinition) From {
                New QsoStyleDefinition() With {.Id = "rst", .DisplayName = "First QSO (RST only)",
                    .ShowName = False, .ShowQth = False, .ShowComment = False,
                    .ExchangeTemplate = "{SENTRST}"},
                New QsoStyleDefinition() With {.Id = "standard", .DisplayName = "Standard QSO (RST + Name + QTH)",
                    .ShowName = True, .ShowQth = True, .ShowComment = True,
                    .ExchangeTemplate = "RST {SENTRST} NAME {NAME} QTH {QTH}"},
                New QsoStyleDefinition() With {.Id = "ragchew", .DisplayName = "Ragchew (name, QTH, rig, WX, age)",
                    .ShowName = True, .ShowQth = True, .ShowComment = True,
                    .ExchangeTemplate = "{SENTRST}"},
                New QsoStyleDefinition() With {.Id = "sota", .DisplayName = "SOTA / POTA (chase a reference)",
                    .ShowName = False, .ShowQth = True, .ShowComment = False,
                    .QthLabel = "REF", .QthIsReference = True,
                    .ExchangeTemplate = "{SENTRST}"}
            }
            ' Contests always follow the four casual styles, in the order
            ' ClassContestDefinition.BuiltIns returns them.
            For Each c In ClassContestDefinition.BuiltIns()
                r.Add(FromContest(c))
            Next
            Return r
        End Function
    End Class

    ''' <summary>A simulation level: how accurately and how many of the artificial non-player
    ''' stations behave. The level supplies the probabilities the engine consults.</summary>
    Public Class QsoLevelPreset
        Public Const BeginnerId As String = "beginner"
        Public Const RealisticId As String = "realistic"

        Public Property Id As String = ""
        Public Property DisplayName As String = ""

        ''' <summary>+/- WPM spread around the player's speed for the non-players' pool.</summary>
        Public Property WpmSpread As Integer
        ''' <summary>Chance a non-player copies a heard callsign correctly.</summary>
        Public Property CopyProbability As Double
        ''' <summary>Chance a non-player answers.</summary>
        Public Property AnswerProbability As Double
        ''' <summary>Calls a non-player waits before it gives up and moves on.</summary>
        Public Property Patience As Integer
        ''' <summary>True when stations always send 599; False allows other signal reports.</summary>
        Public Property AlwaysGive599 As Boolean
        ''' <summary>How many characters of what you send can be misheard while still
        ''' matching: 0 exact, 1 forgives one slip, 2 forgives two, and so on.</summary>
        Public Property FuzzyLeniency As Integer = 1
        ''' <summary>True when the simulation waits for your cue after you send.</summary>
        Public Property PoliteHalfDuplex As Boolean
        ''' <summary>How far a station's character speed and spacing drift, as a percentage.</summary>
        Public Property FistVariationPercent As Double = 0
        ''' <summary>The chance, per QSO, that a QSO runs chattily.</summary>
        Public Property ChattinessPercent As Integer = 40

        ''' <summary>The built-in levels: a forgiving beginner level, and a realistic level.</summary>
        Public Shared Function BuiltInLevels() As List(Of QsoLevelPreset)
            ' A WpmSpread of 4 around a 20 WPM player gives a pool of 16 to 24 WPM. Beginner uses
            ' 0, so every station matches the player's speed.
            Return New List(Of QsoLevelPreset) From {
                New QsoLevelPreset() With {.Id = BeginnerId, .DisplayName = "Beginner",
                    .WpmSpread = 0, .CopyProbability = 1.0, .AnswerProbability = 0.95,
                    .Patience = 8, .AlwaysGive599 = True, .FuzzyLeniency = 2, .PoliteHalfDuplex = True,
                    .FistVariationPercent = 2, .ChattinessPercent = 20},
                New QsoLevelPreset() With {.Id = RealisticId, .DisplayName = "Realistic",
                    .WpmSpread = 4, .CopyProbability = 0.88, .AnswerProbability = 0.85,
                    .Patience = 5, .AlwaysGive599 = False, .FuzzyLeniency = 1, .PoliteHalfDuplex = False,
                    .FistVariationPercent = 9, .ChattinessPercent = 60}}
        End Function

        ''' <summary>Map anything to a known built-in level id — the beginner level for
        ''' anything unrecognised.</summary>
        Public Shared Function NormalizeLevelId(levelId As String) As String
            ' A Nothing id becomes an empty string here and so falls through to the beginner
            ' level.
            Dim l = If(levelId, "").Trim().ToLowerInvariant()
            ' The older names "intermediate" and "advanced" both map to the realistic level.
            ' Matching ignores case and surrounding spaces, so " Realistic " is accepted.
            If l = RealisticId OrElse l = "intermediate" OrElse l = "advanced" Then Return RealisticId
            Return BeginnerId
        End Function
    End Class

    ''' <summary>One function key: its button text and the message it sends.</summary>
    Public Class QsoFunctionKey
        ''' <summary>Button text.</summary>
        Public Property Label As String = ""
        ''' <summary>The message text the key sends.</summary>
        Public Property Message As String = ""

        Public Sub New()
        End Sub

        Public Sub New(keyLabel As String, keyMessage As String)
            Label = keyLabel
            Message = keyMessage
        End Sub
    End Class

    ''' <summary>One level's whole function-key layout.</summary>
    Public Class QsoFunctionKeySet
        ''' <summary>
        ''' Starts as an empty list rather than Nothing, so callers can add keys straight away.
        ''' </summary>
        Public Property Keys As New List(Of QsoFunctionKey)
        ''' <summary>The exchange send, built as one whole; empty for the built-in template.</summary>
        Public Property ExchangeOverride As String = ""
    End Class

    ''' <summary>How serial numbers are sent: leading zeros and CW cut numbers (letters that
    ''' replace digits). By default serials keep three digits — 1 is sent as 001, cut.</summary>
    Public NotInheritable Class QsoCutNumberStyle
        Public Property LeadingZeros As Boolean = True
        ''' <summary>0 sent as T.</summary>
        Public Property ZeroAsT As Boolean = True
        ''' <summary>9 sent as N.</summary>
        Public Property NineAsN As Boolean = True
        ''' <summary>1 sent as A.</summary>
        Public Property OneAsA As Boolean = False

        ''' <summary>The digits after substitution.</summary>
        Public Function Cut(digits As String) As String
            ' A Nothing input gives an empty string, never Nothing.
            If digits Is Nothing Then Return ""
            Dim s = digits
            ' T, N and A are not digits, so no replacement can feed another, and each switch works
            ' on its own whatever the order.
            If ZeroAsT Then s = s.Replace("0"c, "T"c)
            If NineAsN Then s = s.Replace("9"c, "N"c)
            If OneAsA Then s = s.Replace("1"c, "A"c)
            Return s
        End Function

        ''' <summary>A serial as it will be sent: with leading zeros on, three digits (1 as 001),
        ''' then cut; with them off, a single digit is sent plain and longer serials are cut.</summary>
        Public Function FormatSerial(serial As Integer) As String
            ' Zero or negative serials are sent as 1, so with the defaults 0 and 1 both go out as
            ' TT1.
            Dim n = Math.Max(1, serial)
            ' With leading zeros off, a single digit is never cut: 9 stays 9, while 90 becomes NT.
            If Not LeadingZeros AndAlso n < 10 Then Return n.ToString()
            ' The "000" format pads only up to three digits, so 1234 stays four digits; with the
            ' defaults 9 becomes 009 and then TTN.
            Return Cut(If(LeadingZeros, n.ToString("000"), n.ToString()))
        End Function
    End Class

End Namespace
