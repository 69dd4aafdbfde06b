Imports System.Globalization

Namespace CW1
''' <summary>
''' Speed-dependent text strategy for RX Groups.
''' Text is generated for the selected character set and speed, with enough
''' candidate groups to fill the HST minute. This keeps RX evaluation plain text
''' rather than adding a new message bank.
''' </summary>
Public NotInheritable Class ClassRxGroupsText

    Public Const GroupLength As Integer = 5
    Public Const GroupsPerRow As Integer = 5
    Public Const MinSpeed As Integer = 50
    Public Const MaxSpeed As Integer = 400
    Public Const SpeedStep As Integer = 10
    Public Const DefaultSpeed As Integer = 80

    ''' <summary>
    ''' The faster box is capped by the natural Letters RX Paris WPM.
    ''' </summary>
    Public Const BoxMaxWpm As Integer = 99

    Public Const BoxMinWpm As Integer = 5

    Public Shared ReadOnly Categories As String() = {"Letters", "Figures", "Mixed"}

    Private Sub New()
    End Sub

    Public Shared Function NormalizeCategory(category As String) As String
        For Each item As String In Categories
            ' A null category is compared as empty; empty or unrecognised names fall back to
            ' Letters below.
            If String.Equals(item, If(category, "").Trim, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next
        Return Categories(0)
    End Function

    Public Shared Function CharacterSet(category As String) As String
        Return ClassTxScoring.HstCharacterSet(NormalizeCategory(category))
    End Function

    Public Shared Function ClampSpeed(speed As Integer) As Integer
        ' Rounds to the nearest step of 10 with halves going up, then clamps. For example, 85
        ' gives 90, 84 gives 80, and 455 gives 400.
        Dim rounded As Integer = CInt(Math.Round(speed / CDbl(SpeedStep), MidpointRounding.AwayFromZero)) * SpeedStep
        Return Math.Max(MinSpeed, Math.Min(MaxSpeed, rounded))
    End Function

    Public Shared Function GroupCount(speedMarks As Integer) As Integer
        ' Rounds up to whole rows of five and never goes below one, so 83 marks give 17.
        Return Math.Max(1, CInt(Math.Ceiling(speedMarks / CDbl(GroupsPerRow))))
    End Function

    ''' <summary>
    ''' Number of candidate text groups generated for one HST minute.
    ''' </summary>
    Public Shared Function CandidateGroupCount(speedMarks As Integer) As Integer
        ' Generates more groups than the speed needs. At 80 marks this is ceiling(16 x 1.6) + 4 =
        ' 30 groups.
        Return CInt(Math.Ceiling(GroupCount(speedMarks) * 1.6)) + 4
    End Function

    Public Shared Function GenerateMessage(category As String, speedMarks As Integer, rnd As Random) As String
        ' A missing Random gets a fresh one rather than failing.
        Return ClassTexts.GenerateGroups(CharacterSet(category), CandidateGroupCount(speedMarks), If(rnd, New Random())).Trim
    End Function

    Public Shared Function UnitsPerMark(category As String) As Double
        Dim units As Double? = ClassTxScoring.HstUnitsPerMark(NormalizeCategory(category))
        ' Used when the normalised category has no units value of its own.
        Return If(units, ClassTxScoring.HstUnitsPerMark("Letters").Value)
    End Function

    Public Shared Function DotMilliseconds(category As String, speedMarks As Integer) As Double
        ' A speed below 1 is treated as 1, so the division never hits zero.
        Return 60000.0 / (Math.Max(1, speedMarks) * UnitsPerMark(category))
    End Function

    Public Shared Function ParisWpm(category As String, speedMarks As Integer) As Double
        Return 1200.0 / DotMilliseconds(category, speedMarks)
    End Function

    Public Shared Function ParisCpm(category As String, speedMarks As Integer) As Double
        Return 5.0 * ParisWpm(category, speedMarks)
    End Function

    Public Shared Function MarksPerMinute(category As String, parisWpm As Double) As Double
        ' This is the inverse of ParisWpm. Substituting a dot of 1200 / wpm ms into 60000 / (marks
        ' x units) gives marks = wpm x 50 / units.
        Return parisWpm * 50.0 / UnitsPerMark(category)
    End Function

    Public Shared Function SpeedLabel(speedMarks As Integer) As String
        ' WPM here is marks divided by five, not the Paris conversion used by ParisWpm.
        Return String.Format(CultureInfo.InvariantCulture, "{0} CpM   {1:0.#} WPM", speedMarks, speedMarks / 5.0)
    End Function

    Public Shared Function FarnsworthLabel(effectiveMarks As Integer) As String
        Return String.Format(CultureInfo.InvariantCulture, "{0} CpM / {1:0.#} WPM", effectiveMarks, effectiveMarks / 5.0)
    End Function

    ''' <summary>
    ''' The top box shows a faster Paris-Wpm marker only within the box range.
    ''' </summary>
    Public Shared Function BoxWpm(category As String, speedMarks As Integer) As Integer?
        ' CInt rounds to the nearest integer with halves going to even. Results outside
        ' BoxMinWpm..BoxMaxWpm yield Nothing.
        Dim wpm As Integer = CInt(ParisWpm(category, speedMarks))
        If wpm < BoxMinWpm OrElse wpm > BoxMaxWpm Then Return Nothing
        Return wpm
    End Function

    Public Shared Function BoxMarksPerMinute(category As String, boxWpm As Integer) As Double
        Return MarksPerMinute(category, boxWpm)
    End Function

End Class
End Namespace
