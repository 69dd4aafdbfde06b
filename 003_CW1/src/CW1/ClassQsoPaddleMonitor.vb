Imports System.Threading

Namespace CW1
''' <summary>
''' Watches the operator's paddle keying through a TX Decoder and tells when an over starts and
''' ends. The over ends a TX delay after the last element: TxDelayOverrideMs when set, else AUTO,
''' eight dot-lengths at the live speed and at least 200 ms (at most IdleGapMs). Its decoded text
''' is handed on once the keying has been idle MinimumIdleGapMs, or at once when the next over
''' starts first.
''' </summary>
Public NotInheritable Class ClassQsoPaddleMonitor
    Implements IDisposable

    Public Delegate Sub KeyingActivityChangedEventHandler(active As Boolean)
    Public Delegate Sub OverCompletedEventHandler(tokens As List(Of CwToken), raw As String, hadError As Boolean)

    Public Event KeyingActivityChanged As KeyingActivityChangedEventHandler
    Public Event OverCompleted As OverCompletedEventHandler

    Public Property FallbackWpm As Integer = 20
    Public Property TxDelayOverrideMs As Integer
    Public Property MinimumIdleGapMs As Integer = 450
    Public Property IdleGapMs As Integer = 2000

    Private ReadOnly _sync As New Object()
    Private ReadOnly _clock As Stopwatch = Stopwatch.StartNew()
    Private ReadOnly _overText As New System.Text.StringBuilder()
    Private _decoder As FormDecoding
    Private _timer As Timer
    Private _reportedWpm As Integer
    Private _active As Boolean
    Private _overPending As Boolean
    Private _lastSignalMs As Double

    ''' <summary>The keyer's reported speed, else FallbackWpm.</summary>
    Public Function LiveWpm() As Integer
        Return If(_reportedWpm > 0, _reportedWpm, FallbackWpm)
    End Function

    Public Sub AttachDecoder(decoder As FormDecoding)
        DetachDecoder()
        _decoder = decoder
        _timer = New Timer(AddressOf Timer_Tick, Nothing, Timeout.Infinite, Timeout.Infinite)
        AddHandler decoder.KeyPeriodReceived, AddressOf Decoder_KeyPeriodReceived
        AddHandler decoder.TextDecoded, AddressOf Decoder_TextDecoded
        AddHandler decoder.KeyerWpmReported, AddressOf Decoder_KeyerWpmReported
    End Sub

    Public Sub DetachDecoder()
        If _decoder Is Nothing Then Return
        RemoveHandler _decoder.KeyPeriodReceived, AddressOf Decoder_KeyPeriodReceived
        RemoveHandler _decoder.TextDecoded, AddressOf Decoder_TextDecoded
        RemoveHandler _decoder.KeyerWpmReported, AddressOf Decoder_KeyerWpmReported
        _decoder = Nothing
        _timer?.Dispose()
        _timer = Nothing
    End Sub

    Private Function TxDelayMs() As Double
        If TxDelayOverrideMs > 0 Then Return TxDelayOverrideMs
        Return Math.Min(IdleGapMs, Math.Max(200.0, 8 * 1200.0 / Math.Max(1, LiveWpm())))
    End Function

    Private Sub Decoder_KeyerWpmReported(wpm As Integer)
        _reportedWpm = wpm
    End Sub

    ''' <summary>Every keying line counts: a pause line means the key went down again, so a word
    ''' gap inside the over does not end it while the next element is still being keyed.</summary>
    Private Sub Decoder_KeyPeriodReceived(keyDown As Boolean, durationUs As Long)
        Dim started As Boolean
        SyncLock _sync
            _lastSignalMs = _clock.Elapsed.TotalMilliseconds
            started = Not _active
            _active = True
        End SyncLock
        If started Then
            CompleteOver()
            RaiseEvent KeyingActivityChanged(True)
        End If
        _timer?.Change(CLng(TxDelayMs()), Timeout.Infinite)
    End Sub

    Private Sub Decoder_TextDecoded(text As String, newSign As String)
        SyncLock _sync
            If _active OrElse _overPending Then _overText.Append(newSign)
        End SyncLock
    End Sub

    ''' <summary>Ends the over once the TX delay has passed, then hands its text on after the idle gap.</summary>
    Private Sub Timer_Tick(state As Object)
        Dim idleMs As Double
        Dim ended As Boolean
        SyncLock _sync
            idleMs = _clock.Elapsed.TotalMilliseconds - _lastSignalMs
            If _active AndAlso idleMs >= TxDelayMs() - 1 Then
                _active = False
                _overPending = True
                ended = True
            End If
        End SyncLock
        If ended Then RaiseEvent KeyingActivityChanged(False)
        If _active Then
            _timer?.Change(CLng(Math.Max(1, TxDelayMs() - idleMs)), Timeout.Infinite)
        ElseIf idleMs >= MinimumIdleGapMs Then
            CompleteOver()
        Else
            _timer?.Change(CLng(MinimumIdleGapMs - idleMs), Timeout.Infinite)
        End If
    End Sub

    Private Sub CompleteOver()
        Dim raw As String
        SyncLock _sync
            If Not _overPending Then Return
            _overPending = False
            raw = _overText.ToString().Trim()
            _overText.Clear()
        End SyncLock
        If raw = "" Then Return
        Dim tokens = raw.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(w) New CwToken(w, "")).ToList()
        RaiseEvent OverCompleted(tokens, raw, raw.Contains("*"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DetachDecoder()
    End Sub

End Class
End Namespace
