' Plain data holders: timed events built from tone-tagged text pieces, numbered groups pairing a
' reference string with character states, sent pieces and error labels, and display tiles; only
' the event class has behaviour, joining its pieces' text.
Namespace CW1
Public Class TxLiveText
    Public Property Text As String = ""
    Public Property Tone As TxLiveTone
End Class

Public Class TxLiveEvent
    ''' <summary>
    ''' Nullable, so an event can carry no time at all.
    ''' </summary>
    Public Property Time As TimeSpan?
    Public Property Pieces As New List(Of TxLiveText)
    Public Overrides Function ToString() As String
        ' Joins pieces in list order with no separator; an empty list gives an empty string.
        Return String.Concat(Pieces.Select(Function(piece) piece.Text))
    End Function
End Class

Public Class TxLiveSentPiece
    Public Property Text As String = ""
    Public Property Kind As TxLiveSentKind
End Class

Public Class TxLiveGroup
    Public Property Number As Integer
    Public Property Reference As String = ""
    Public Property States As New List(Of TxLiveCharState)
    Public Property Sent As New List(Of TxLiveSentPiece)
    Public Property ErrorLabels As New List(Of String)
    Public Property Corrections As Integer
    ''' <summary>
    ''' Starts at -1 rather than 0, so an assigned 0 stays distinct from the unset default.
    ''' </summary>
    Public Property CutBefore As Integer = -1
    Public Property HasCursor As Boolean
End Class

Public Class TxLiveTile
    Public Property Caption As String = ""
    Public Property Value As String = ""
    Public Property Detail As String = ""
    Public Property Alert As Boolean
End Class
End Namespace
