Imports System.Threading

Namespace CW1
''' <summary>
''' No-op <see cref="IListenPublisher"/>. Acts as a black hole: PCM frames
''' are dropped, and every state transition is emitted as a synthetic event
''' without any network I/O.
''' </summary>
Public Class ClassListenNullPublisher
    Implements IListenPublisher

    Public Event StateChanged(ByVal newState As ListenPublisherState, ByVal detail As String) Implements IListenPublisher.StateChanged
    Public Event Diagnostic(ByVal message As String) Implements IListenPublisher.Diagnostic
    Public Event AudienceChanged(ByVal count As Integer) Implements IListenPublisher.AudienceChanged

    Public ReadOnly Property ListenerCount As Integer Implements IListenPublisher.ListenerCount
        Get
            ' Always reports one listener; AudienceChanged is never raised here.
            Return 1
        End Get
    End Property

    Private _state As ListenPublisherState = ListenPublisherState.Idle
    Private _frameCount As Long = 0
    Private _dataCount As Long = 0
    Private _lastFrameLogUtc As Date = Date.UtcNow

    Public ReadOnly Property State As ListenPublisherState Implements IListenPublisher.State
        Get
            Return _state
        End Get
    End Property

    Private Sub SetState(ByVal newState As ListenPublisherState, ByVal detail As String)
        ' State is updated before the event fires, so handlers reading State see the new value.
        _state = newState
        RaiseEvent StateChanged(newState, detail)
    End Sub

    ''' <summary>
    ''' Log the request and fabricate a terminal Connected transition. No
    ''' network I/O happens. Only the first characters of the token are
    ''' reported.
    ''' </summary>
    Public Function StartAsync(ByVal serverUrl As String, ByVal token As String) As Task Implements IListenPublisher.StartAsync
        ' A null or empty token logs "(none)"; otherwise at most the first 12 characters are
        ' shown, so a 5-character token appears whole with "…" appended.
        Dim tokenHint As String = If(String.IsNullOrEmpty(token), "(none)", $"{token.Substring(0, Math.Min(12, token.Length))}…")
        RaiseEvent Diagnostic($"NullPublisher.StartAsync server='{serverUrl}', token={tokenHint}. No network I/O — logging only.")
        ' Both transitions are raised synchronously before the completed task returns, so handlers
        ' see Connecting then Connected within this call.
        SetState(ListenPublisherState.Connecting, "Null publisher starting.")
        SetState(ListenPublisherState.Connected, "Null publisher connected (no SFU).")
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Drop the frame and throttle per-frame logs to once every five seconds.
    ''' </summary>
    Public Sub PushPcmFrame(ByVal pcm16Mono48k() As Byte) Implements IListenPublisher.PushPcmFrame
        If pcm16Mono48k Is Nothing Then Exit Sub
        Interlocked.Increment(_frameCount)
        Dim now As Date = Date.UtcNow
        ' The first log comes five seconds after construction at the earliest, and the count is
        ' cumulative, not since the previous log.
        If (now - _lastFrameLogUtc).TotalSeconds >= 5 Then
            RaiseEvent Diagnostic($"NullPublisher discarded {_frameCount} mixed frames (last frame {pcm16Mono48k.Length} bytes).")
            _lastFrameLogUtc = now
        End If
    End Sub

    ''' <summary>
    ''' Decode the JSON payload as UTF-8 and emit a one-line diagnostic.
    ''' </summary>
    Public Sub PublishData(ByVal jsonUtf8() As Byte) Implements IListenPublisher.PublishData
        ' Empty or null payloads are neither counted nor logged.
        If jsonUtf8 Is Nothing OrElse jsonUtf8.Length = 0 Then Exit Sub
        Interlocked.Increment(_dataCount)
        Dim s As String
        Try
            s = System.Text.Encoding.UTF8.GetString(jsonUtf8)
        Catch
            s = $"({jsonUtf8.Length} bytes)"
        End Try
        RaiseEvent Diagnostic($"NullPublisher data #{_dataCount}: {s}")
    End Sub

    Public Function StopAsync() As Task Implements IListenPublisher.StopAsync
        SetState(ListenPublisherState.Stopping, "Null publisher stopping.")
        ' Counters are never reset, so totals span every start/stop cycle.
        RaiseEvent Diagnostic($"NullPublisher.StopAsync. Total frames discarded={_frameCount}, data messages={_dataCount}.")
        SetState(ListenPublisherState.Idle, "Null publisher idle.")
        Return Task.CompletedTask
    End Function
End Class
End Namespace
