' Holds one CW channel's decode state as a snapshot for rendering: decoded words, provisional
' text, keying marks, callsigns and lane flags, plus sender clusters. Word and provisional text
' methods prefer word-boundary consensus text over the raw decoded text when it is present.
' IsVisibleLane combines the flag properties into one filter. CopyForDisplay returns a shallow
' copy, so lists and word objects stay shared with the source.
Imports System.Text

Namespace CW1
    ''' <summary>Snapshot of a single CW channel for rendering.</summary>
    Public Class CwChannelSnapshot
        Public Property CarrierMarks As List(Of CwCarrierMark)
        Public Property DecoderFrequencyHz As Double
        Public Property CarrierId As Integer
        Public Property IsDecoderHypothesis As Boolean
        Public Property SourceDecoderId As Integer
        Public Property SupersededLaneIds As New List(Of Integer)
        Public Property CorrectedWords As List(Of CwDecodedWord)
        Public Property RecoveryWords As List(Of CwDecodedWord)
        Public Property RecoveryProvisionalWord As CwDecodedWord
        Public Property RecoveryProvisionalDisplayText As String = ""
        Public Property CorrectedProvisionalDisplayText As String = ""
        Public Property CorrectedCarrierMarks As List(Of CwCarrierMark)
        Public Property CorrectedWpm As Double
        Public Property CorrectedProvisionalWord As CwDecodedWord
        Public Property IsLivePreview As Boolean
        Public Function CopyForDisplay() As CwChannelSnapshot
            ' MemberwiseClone copies only references, so every List and CwDecodedWord is shared
            ' with the original, and adding to a list on the copy also changes the source
            ' snapshot.
            Return DirectCast(MemberwiseClone(), CwChannelSnapshot)
        End Function

        Public Property Id As Integer
        Public Property FrequencyHz As Double
        Public Property Wpm As Double
        Public Property SnrDb As Double
        Public Property IsActive As Boolean
        Public Property Words As List(Of CwDecodedWord)
        Public Property ProvisionalDisplayGlyphs As List(Of CwDecodedGlyph)
        Public Property ProvisionalText As String = ""
        Public Property ProvisionalDisplayText As String = ""
        Public Property ProvisionalStartSec As Double = Double.NaN
        Public Property ProvisionalEndSec As Double = Double.NaN
        Public Property DetectedCallsigns As List(Of String) = New List(Of String)
        Public Property DisplayCallsigns As List(Of String) = Nothing
        Public Property HasSubstantialContent As Boolean
        Public Property FailsPhysicalLaneEvidence As Boolean
        ''' <summary>
        ''' Zero means the lane is not a duplicate; any other value hides it through IsVisibleLane.
        ''' </summary>
        Public Property DuplicateOfId As Integer = 0
        Public Property IsBandEnvelope As Boolean
        Public Property IsPinned As Boolean
        Public ReadOnly Property IsVisibleLane As Boolean
            Get
                ' All six conditions must hold, so one flag is enough to hide a lane: for example,
                ' HasSubstantialContent = True with DuplicateOfId = 7 still gives False.
                Return Not IsDecoderHypothesis AndAlso
                       Not IsLivePreview AndAlso
                       HasSubstantialContent AndAlso
                       Not FailsPhysicalLaneEvidence AndAlso
                       DuplicateOfId = 0 AndAlso
                       Not IsBandEnvelope
            End Get
        End Property
        Public Property MarkStarts As List(Of Double)
        Public Property MarkDurations As List(Of Double)
        Public Property MarkOffsets As List(Of Double)
        Public Property KeyingRhythm As Double = -1.0

        Public Property MarkToneConf As List(Of Double)
        Public Property CleanToneProfile As Double = -1.0
        Public Property SenderClusters As List(Of CwSenderCluster) = Nothing
        Public Property WordBoundaryConsensusWords As List(Of String) = Nothing
        Public Property ProvisionalBoundaryConsensusText As String = Nothing
        Public Function DisplayWordText(index As Integer) As String
            ' The consensus entry is used only when the list exists and the index is inside it;
            ' with three consensus words, index 4 falls through to Words(4).
            If WordBoundaryConsensusWords IsNot Nothing AndAlso index >= 0 AndAlso index < WordBoundaryConsensusWords.Count Then
                Return WordBoundaryConsensusWords(index)
            End If
            ' This fallback needs Words to be non-Nothing and the index to be valid, or it throws.
            Return Words(index).Text
        End Function
        Public Function DisplayProvisionalText() As String
            ' The order of precedence is a non-empty ProvisionalDisplayText, then consensus text,
            ' then ProvisionalText. The If coalesce checks only for Nothing, so an empty consensus
            ' string still wins over ProvisionalText.
            If Not String.IsNullOrEmpty(ProvisionalDisplayText) Then Return ProvisionalDisplayText
            Return If(ProvisionalBoundaryConsensusText, ProvisionalText)
        End Function

        Public Function FullText() As String
            Dim sb As New StringBuilder()
            ' Words must not be Nothing. Separators are added only after existing text, so there
            ' is no leading space.
            For i As Integer = 0 To Words.Count - 1
                If sb.Length > 0 Then sb.Append(" "c)
                sb.Append(DisplayWordText(i))
            Next
            ' ProvisionalText decides whether anything is appended, but consensus text replaces it
            ' when present. ProvisionalDisplayText is ignored here, unlike in
            ' DisplayProvisionalText.
            If Not String.IsNullOrEmpty(ProvisionalText) Then
                If sb.Length > 0 Then sb.Append(" "c)
                sb.Append(If(ProvisionalBoundaryConsensusText, ProvisionalText))
            End If
            Return sb.ToString()
        End Function
    End Class

    ''' <summary>
    ''' Holds one sender's frequency, word count and callsigns. OwnCallsign stays Nothing until it
    ''' is assigned.
    ''' </summary>
    Public Class CwSenderCluster
        Public Property FrequencyHz As Double
        Public Property WordCount As Integer
        Public Property Callsigns As List(Of String)
        Public Property OwnCallsign As String = Nothing
    End Class

End Namespace
