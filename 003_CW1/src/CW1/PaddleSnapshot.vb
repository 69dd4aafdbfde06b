Namespace CW1
Public Structure PlayedElement
    Public StartUs As Long
    Public EndUs As Long
    Public IsDah As Boolean
    Public Kind As ClassTrainerKeyingAnalysis.ElementKind

    Public ReadOnly Property DurationUs As Long
        Get
            ' Unlike HeldUs, this is not clamped.
            Return EndUs - StartUs
        End Get
    End Property
End Structure
Public Structure DecodedChar
    Public StartUs As Long
    Public EndUs As Long
    Public Pattern As String
    Public Text As String
    Public IsPending As Boolean   ' 是否为 Analysis 预览的临时结果 (ended with gap, but not yet glued into final text)
    Public WordGapBefore As Boolean   ' 与前一个已完成字母之间隔着一个单词间隙
    Public ReadOnly Property IsDecodable As Boolean
        Get
            Return Not String.IsNullOrEmpty(Text)
        End Get
    End Property
End Structure

''' <summary>
''' A play interval for one paddle: a Down→Up contact.
''' Up = long.MaxValue means "still being held" (open contact waiting for closure)
''' </summary>
Public Structure ContactInterval
    Public Paddle As Integer
    Public DownUs As Long
    Public UpUs As Long
    Public ReadOnly Property IsOpen As Boolean
        Get
            Return UpUs = Long.MaxValue
        End Get
    End Property
    Public Function HeldUs(nowUs As Long) As Long
        ' How long the contact has lasted (takes a current time in for open)
        Dim effectiveUp As Long = If(UpUs = Long.MaxValue, nowUs, UpUs)
        ' Clamped at zero, so a nowUs earlier than DownUs gives 0 rather than a negative: DownUs
        ' 1000, nowUs 800 gives 0.
        Return Math.Max(0L, effectiveUp - DownUs)
    End Function
End Structure
Public NotInheritable Class PaddleSnapshot
    ' ---- Raw events -------------------

    Public ReadOnly PaddleEdges As IReadOnlyList(Of PaddleEdge)
    Public ReadOnly KeyEdges As IReadOnlyList(Of KeyEdge)

    ' ---- Derived data for preview ----------------------------------

    ''' <summary>
    ''' Contact intervals: Down event → Up event (or nowUs if unclosed)
    ''' </summary>
    Public ReadOnly Contacts As IReadOnlyList(Of ContactInterval)

    ''' <summary>
    ''' Played Elements, each tagged with its ElementKind.
    ''' </summary>
    Public ReadOnly Elements As IReadOnlyList(Of PlayedElement)

    ''' <summary>
    ''' Decode results
    ''' </summary>
    Public ReadOnly DecodedChars As IReadOnlyList(Of DecodedChar)

    ''' <summary>The dit duration used for the slice display (snapshot here)</summary>
    Public ReadOnly DitUs As Long

    Public ReadOnly Wpm As Integer
    Public ReadOnly NowUs As Long  ' "现在"的虚拟时间（用于展示 any open contacts/Elements）

    Public Sub New(paddleEdges As List(Of PaddleEdge), keyEdges As List(Of KeyEdge),
                   contacts As List(Of ContactInterval),
                   elements As List(Of PlayedElement),
                   decodedChars As List(Of DecodedChar),
                   ditUs As Long, wpm As Integer, nowUs As Long)
        ' The lists are kept by reference, so the caller must not change them afterwards.
        Me.PaddleEdges = paddleEdges
        Me.KeyEdges = keyEdges
        Me.Contacts = contacts
        Me.Elements = elements
        Me.DecodedChars = decodedChars
        Me.DitUs = ditUs
        Me.Wpm = wpm
        Me.NowUs = nowUs
    End Sub

    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' Only raw edges count; derived lists are not checked.
            Return PaddleEdges.Count = 0 AndAlso KeyEdges.Count = 0
        End Get
    End Property

    ''' <summary>Earliest time in snapshot (for rendering initial value)</summary>
    Public ReadOnly Property FirstUs As Long
        Get
            Dim v As Long = Long.MaxValue
            ' Index 0 is taken as the earliest, so each edge list must be kept in time order.
            If PaddleEdges.Count > 0 Then v = Math.Min(v, PaddleEdges(0).VirtUs)
            If KeyEdges.Count > 0 Then v = Math.Min(v, KeyEdges(0).VirtUs)

            ' With no edges at all, 0 is returned instead of the Long.MaxValue sentinel.
            If v <> Long.MaxValue Then Return v
            Return 0L
        End Get
    End Property
End Class
End Namespace
