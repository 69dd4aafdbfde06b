' Plain data holders for the pile-up challenge: event data for a finished attempt, time spans in
' seconds, per-transmission records and a per-item points breakdown. None of the types has
' methods, so every value is set and read by other code.
Namespace CW1
''' <summary>
''' An instance created without setting either property reports attempt 1 with a score of 0.
''' </summary>
Public Class PileUpAttemptCompletedEventArgs : Inherits EventArgs
    Public Property Attempt As Integer = 1
    Public Property Score As Integer = 0
End Class

Public Class PileUpChallengeTimeRange
    Public Property StartSeconds As Double
    Public Property EndSeconds As Double
End Class

Public Class PileUpChallengeTransmission
    Public Property ResultId As Guid
    Public Property Callsign As String = ""
    Public Property RepetitionNumber As Integer
    Public Property FrequencyHz As Double
    Public Property Parameters As ClassPileUpParameter
    Public Property StartSeconds As Double
    Public Property EndSeconds As Double
    Public Property EffectiveEndSeconds As Double
    ''' <summary>
    ''' Both range lists start empty rather than Nothing, so callers can add items right away.
    ''' </summary>
    Public Property CharacterRanges As New List(Of PileUpChallengeTimeRange)()
    Public Property KeyedRanges As New List(Of PileUpChallengeTimeRange)()
End Class

Public Class PileUpChallengeBreakdown
    Public Property CharacterCount As Integer
    Public Property MorseUnits As Integer
    Public Property AverageOtherCallers As Double
    ''' <summary>
    ''' Nullable, so these spacing values may stay unset.
    ''' </summary>
    Public Property AverageNearestSpacingHz As Double?
    Public Property MinimumSpacingHz As Double?
    Public Property SignalStrengthDb As Double
    Public Property SignalDifficultyPercent As Integer
    Public Property SignalDescription As String = "Clean"
    Public Property RepetitionNumber As Integer = 1
    Public Property LengthPoints As Integer
    Public Property OverlapPoints As Integer
    Public Property SeparationPoints As Integer
    Public Property SignalPoints As Integer
    Public Property FistAndSpeedPoints As Integer
    Public Property RepeatFactor As Double = 1.0
    Public Property DifficultyBonusPoints As Integer
    Public Property TotalPoints As Integer
End Class
End Namespace
