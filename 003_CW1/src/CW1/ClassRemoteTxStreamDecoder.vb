Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' Decodes the operator's own keying from the Box's relayed listen stream (the TX: key edges
''' read by ClassListenTxEdgeParser) for the Audio Decoder's sent text. The speed comes from the
''' keyer's reports (KEYER:SHOW, a speed-button change), from a SEND reply while its text is
''' keyed, or else from the shortest element heard. Tick closes a character and a word once the
''' silence since the last edge is long enough, and sends the keyer-settings query when asked.
''' Characters come out through SignDecoded, sent prosigns as keyed ("&lt;KN&gt;"), &lt;AR&gt; as "+".
''' </summary>
Public Class ClassRemoteTxStreamDecoder
    Public Event SignDecoded(sign As String)

    Private Const QueryRepeatSeconds As Double = 5
    Private Const QueryMaxSends As Integer = 3
    Private Const SendSeedIdleSeconds As Double = 3
    Private Const SendSeedUnkeyedSeconds As Double = 60

    ' Prosigns keyed from the send box read as written; the rest goes through the Morse table.
    Private Shared ReadOnly Prosigns As New Dictionary(Of String, String) From {
        {"-.--.", "<KN>"}, {"...-.-", "<SK>"}, {"-...-.-", "<BK>"}}
    Private Shared ReadOnly WpmPattern As New Regex("\bWPM[= ](\d+)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly PaddlePattern As New Regex("\bPADDLE=(\d+)", RegexOptions.IgnoreCase)

    Private ReadOnly _sync As New Object()
    Private WithEvents _parser As New ClassListenTxEdgeParser()
    Private ReadOnly _marksUs As New List(Of Double)
    Private _shortestUs As Double
    Private _lastEdgeUtc As DateTime
    Private _wordOpen As Boolean
    Private _straightKey As Boolean
    Private _sendWpm As Integer
    Private _sendSeedUtc As DateTime
    Private _sendKeyed As Boolean
    Private _queryArmed As Boolean
    Private _querySends As Integer
    Private _lastQueryUtc As DateTime

    ''' <summary>The time source; tests set a clock of their own.</summary>
    Public Property Clock As Func(Of DateTime) = Function() DateTime.UtcNow
    ''' <summary>Sends the keyer-settings query; True when it went out.</summary>
    Public Property KeyerSettingsQuery As Func(Of Boolean)
    ''' <summary>The keyer speed the Box last reported, 0 before a report.</summary>
    Public Property BoxKeyerWpm As Integer

    ''' <summary>True while a keyer report seeds the speed (not for a straight key).</summary>
    Public Function IsPretrainedFromKeyer() As Boolean
        Return BoxKeyerWpm > 0 AndAlso Not _straightKey
    End Function

    ''' <summary>The speed the keying is read at: a running SEND's, the keyer's, else the one
    ''' measured from the shortest element; 0 when none is known.</summary>
    Public ReadOnly Property CurrentWpm As Integer
        Get
            SyncLock _sync
                If SendSeedActive() Then Return _sendWpm
                If IsPretrainedFromKeyer() Then Return BoxKeyerWpm
                Return If(_shortestUs > 0, CInt(Math.Round(1200000 / _shortestUs)), 0)
            End SyncLock
        End Get
    End Property

    Public Sub PushEdgesRaw(bytes As Byte())
        _parser.Push(bytes)
    End Sub

    ''' <summary>Drops the keying heard so far; the keyer's seed stays.</summary>
    Public Sub Reset()
        SyncLock _sync
            _marksUs.Clear()
            _shortestUs = 0
            _wordOpen = False
            _sendWpm = 0
        End SyncLock
        _parser.Reset()
    End Sub

    ''' <summary>Asks for the keyer's settings: the query goes out on the next tick and again every
    ''' 5 s, at most three times, until a keyer report arrives.</summary>
    Public Sub RequestKeyerSettings()
        SyncLock _sync
            _queryArmed = True
            _querySends = 0
            _lastQueryUtc = Nothing
        End SyncLock
    End Sub

    Public Sub CancelKeyerSettingsRequest()
        SyncLock _sync
            _queryArmed = False
        End SyncLock
    End Sub

    ''' <summary>Closes the character and the word the silence has ended, and sends a due query.</summary>
    Public Sub Tick()
        Dim now As DateTime = Clock.Invoke()
        Dim signs As New List(Of String)
        Dim query As Func(Of Boolean) = Nothing
        SyncLock _sync
            If _lastEdgeUtc <> Nothing Then CloseOnGap((now - _lastEdgeUtc).TotalMilliseconds * 1000, signs)
            If _queryArmed AndAlso _querySends < QueryMaxSends AndAlso
                    (_lastQueryUtc = Nothing OrElse (now - _lastQueryUtc).TotalSeconds >= QueryRepeatSeconds) Then
                query = KeyerSettingsQuery
            End If
        End SyncLock
        For Each sign In signs
            RaiseEvent SignDecoded(sign)
        Next
        If query IsNot Nothing AndAlso query() Then
            SyncLock _sync
                _querySends += 1
                _lastQueryUtc = now
            End SyncLock
        End If
    End Sub

    Private Sub Parser_KeyEdge(isKeyDown As Boolean, completedDurationMs As Double) Handles _parser.KeyEdge
        Dim signs As New List(Of String)
        SyncLock _sync
            _lastEdgeUtc = Clock.Invoke()
            If _sendWpm > 0 Then _sendKeyed = True
            Dim us As Double = completedDurationMs * 1000
            If isKeyDown Then
                ' The key went down: a gap ended. Element gaps (one unit) help find the unit.
                If _marksUs.Count > 0 Then NoteShortest(us)
                CloseOnGap(us, signs)
            Else
                _marksUs.Add(us)
                NoteShortest(us)
            End If
        End SyncLock
        For Each sign In signs
            RaiseEvent SignDecoded(sign)
        Next
    End Sub

    Private Sub Parser_OtherLine(line As String) Handles _parser.OtherLine
        Dim text As String = line.Trim()
        SyncLock _sync
            If text.StartsWith("<KEYER", StringComparison.OrdinalIgnoreCase) Then
                Dim paddle = PaddlePattern.Match(text)
                If paddle.Success Then _straightKey = paddle.Groups(1).Value = "1"
                If text.IndexOf("mode=STRAIGHT", StringComparison.OrdinalIgnoreCase) >= 0 Then _straightKey = True
                Dim wpm = WpmPattern.Match(text)
                If wpm.Success Then BoxKeyerWpm = CInt(wpm.Groups(1).Value)
                If wpm.Success OrElse paddle.Success Then _queryArmed = False
            ElseIf text.StartsWith("<SEND ", StringComparison.OrdinalIgnoreCase) Then
                Dim wpm = WpmPattern.Match(text)
                If wpm.Success Then
                    _sendWpm = CInt(wpm.Groups(1).Value)
                    _sendSeedUtc = Clock.Invoke()
                    _sendKeyed = False
                End If
            End If
        End SyncLock
    End Sub

    Private Sub NoteShortest(us As Double)
        If us > 0 AndAlso (_shortestUs <= 0 OrElse us < _shortestUs) Then _shortestUs = us
    End Sub

    Private Function SendSeedActive() As Boolean
        If _sendWpm <= 0 Then Return False
        Dim now As DateTime = Clock.Invoke()
        If If(_sendKeyed, (now - _lastEdgeUtc).TotalSeconds >= SendSeedIdleSeconds,
                          (now - _sendSeedUtc).TotalSeconds >= SendSeedUnkeyedSeconds) Then _sendWpm = 0
        Return _sendWpm > 0
    End Function

    ' A gap of two units closes the character, one of five the word.
    Private Sub CloseOnGap(gapUs As Double, signs As List(Of String))
        Dim wpm As Integer = CurrentWpm
        If wpm <= 0 Then Return
        Dim unitUs As Double = 1200000.0 / wpm
        If _marksUs.Count > 0 AndAlso gapUs >= 2 * unitUs Then
            Dim pattern As String = String.Concat(_marksUs.Select(Function(us) If(us < 2 * unitUs, "."c, "-"c)))
            _marksUs.Clear()
            Dim sign As String = Nothing
            If Not Prosigns.TryGetValue(pattern, sign) Then sign = If(ClassCwMorseCode.CharForPattern(pattern), "*")
            signs.Add(sign)
            _wordOpen = True
        End If
        If _wordOpen AndAlso gapUs >= 5 * unitUs Then
            signs.Add(" ")
            _wordOpen = False
        End If
    End Sub
End Class
End Namespace
