' Plain data holders for assessing a transmitted attempt: an alignment step pairing a reference
' index with a sent index, replay mark counts, and the overall assessment. The overview's
' CreateEntry reads the assessment's ruleset to pick between DTM and HST figures, and copies its
' credited marks, scored errors and space counts.
Namespace CW1
Public Class TxAlignmentStep
    Public Property Operation As Char
    Public Property ReferenceIndex As Integer
    Public Property SentIndex As Integer
End Class

Public Class TxReplayCredit
    Public Property BeforeRestartMarks As Integer
    Public Property WithdrawnMarks As Integer
    Public Property ReplayedMarks As Integer
    Public Property RequiredReplayMarks As Integer
    Public Property CompletedReplayMarks As Integer
    Public Property CorrectUnfinishedMarks As Integer
End Class

Public Class TxAssessment
    Public Property Ruleset As TxRuleset
    Public Property Comparison As CompareResult
    Public Property DurationSeconds As Integer
    Public Property DtmScore As Double
    Public Property CreditedMarks As Integer
    Public Property ScoredErrors As Integer
    Public Property ReferencePosition As Integer
    Public Property LastValidReferencePosition As Integer
    Public Property LastSentReferencePosition As Integer
    Public Property FourthErrorCutoff As Boolean
    ''' <summary>
    ''' Defaults to -1, which lies outside any zero-based step index.
    ''' </summary>
    Public Property CutoffStepIndex As Integer = -1
    ''' <summary>
    ''' Created with each assessment, so CreateEntry's space counts are filled unless this is set to
    ''' Nothing.
    ''' </summary>
    Public Property Spaces As New TxSpaceMeasurements()
    Public Property Timings As New TxTimingMeasurements()
    Public Property KeyedMarks As Integer
End Class
End Namespace
