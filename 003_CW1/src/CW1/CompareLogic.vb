' Plain data holders for the outcome of comparing a reference text with sent text: alignment
' steps, counts by category, progress ratios and withdrawn spans. Neither class has any logic, so
' the code that fills them sets every value.
Namespace CW1
Public Class CompareResult
    ''' <summary>
    ''' Collections start as empty instances rather than Nothing, so callers can add to or loop over
    ''' them without a null check.
    ''' </summary>
    Property Alignment As New List(Of TxAlignmentStep)
    Property ComparedText As String = ""
    Property ComparedSourcePositions As New List(Of Integer)
    ''' <summary>
    ''' Unlike the collections, this has no initializer and stays Nothing until assigned.
    ''' </summary>
    Property IncompleteReplay As TxReplayCredit

    Property ReferenceNonSpaceCount As Integer
    Property SentNonSpaceCount As Integer

    Property MatchedCount As Integer
    Property Mismatches As Integer
    Property Missing As Integer
    Property Extra As Integer
    Property Malformed As Integer
    Property Errors As Integer
    Property FirstLength As Integer
    Property SecondLength As Integer
    Property SentProgress As Double
    Property CoveredRatio As Double
    Property LastCorrectPosition As Integer
    Property AdditionalSentCount As Integer
    Property Corrections As Integer
    Property Repeats As Integer
    Property AlignmentDetails As String = ""
    Property WithdrawnSpans As New List(Of TxWithdrawnSpan)
    Property ErrorSignalsReadAsCharacters As New Dictionary(Of Integer, Integer)
End Class

Public Class TxWithdrawnSpan
    Property ComparedIndex As Integer
    Property Text As String = ""
    Property IsSignal As Boolean
End Class
End Namespace
