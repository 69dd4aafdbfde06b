Imports System.Threading

Namespace CW1
''' <summary>
''' Auto-reconnect supervision for one connected session.
'''
''' <para>While supervision runs (between <see cref="Start"/> and <see cref="Stop"/>), a lost or
''' failed session is retried after a delay that starts at <see cref="FirstDelayMs"/> and doubles
''' up to <see cref="MaxDelayMs"/>; retries never give up on their own. <see cref="HoldRetries"/>
''' cancels the pending retry and arms no new one until the backoff is reset by
''' <see cref="NotifySessionUp"/>, <see cref="Start"/> or <see cref="ReconnectNowIfDown"/>.</para>
'''
''' <para>Every public method is safe to call from any thread (the state is guarded by a lock).
''' Never more than one connect attempt is in flight: every attempt goes through
''' <see cref="BeginAttempt"/>, which drops calls while an attempt is running.</para>
''' </summary>
Public Class ClassSessionReconnector

    ''' <summary>
    ''' Backoff runs 5 s, 10 s, 20 s, then stays at 30 s for every later retry.
    ''' </summary>
    Public Const FirstDelayMs As Integer = 5000
    Public Const MaxDelayMs As Integer = 30000

    Private ReadOnly _attemptAsync As Func(Of Task(Of Boolean))
    Private ReadOnly _isSessionUp As Func(Of Boolean)
    Private ReadOnly _closeAsync As Func(Of Task)
    Private ReadOnly _status As Action(Of String)
    Private ReadOnly _sessionName As String

    Private ReadOnly _lock As New Object
    Private _running As Boolean = False
    Private _delayMs As Integer = FirstDelayMs
    Private _pendingRetry As CancellationTokenSource = Nothing
    Private _held As Boolean = False
    ''' <summary>
    ''' 1 while an attempt runs and 0 otherwise. It is an Integer so that Interlocked.Exchange can
    ''' claim it atomically.
    ''' </summary>
    Private _attemptInProgress As Integer = 0

    ''' <param name="sessionName">A leading word for the status lines; "session" when Nothing.</param>
    ''' <param name="attemptAsync">Connect, return whether the session came up; runs on worker
    ''' threads. An exception counts as failure.</param>
    ''' <param name="isSessionUp">Is the session currently connected?</param>
    ''' <param name="closeAsync">Closes a link that an attempt brought up after supervision had
    ''' already ended.</param>
    ''' <param name="status">Receives the status lines; may be Nothing.</param>
    Public Sub New(sessionName As String, attemptAsync As Func(Of Task(Of Boolean)),
                   isSessionUp As Func(Of Boolean), closeAsync As Func(Of Task), status As Action(Of String))
        _sessionName = If(sessionName, "session")
        _attemptAsync = attemptAsync
        _isSessionUp = isSessionUp
        _closeAsync = closeAsync
        _status = status
    End Sub

    ''' <summary>Whether a supervision period is active (between <see cref="Start"/>
    ''' and <see cref="Stop"/>).</summary>
    Public ReadOnly Property IsRunning As Boolean
        Get
            Return Volatile.Read(_running)
        End Get
    End Property

    ''' <summary>Begin the supervision period: clears any hold, resets the backoff and makes a
    ''' connect attempt right away.</summary>
    Public Sub Start()
        SyncLock _lock
            _running = True
            _held = False
            _delayMs = FirstDelayMs
        End SyncLock
        BeginAttempt()
    End Sub

    ''' <summary>End the supervision period: cancel the pending retry and make no further
    ''' attempts until the next <see cref="Start"/>. Idempotent.</summary>
    Public Sub [Stop]()
        SyncLock _lock
            _running = False
            _pendingRetry?.Cancel()
            _pendingRetry = Nothing
        End SyncLock
    End Sub

    ''' <summary>The session is (re)connected: reset the backoff so a later drop retries promptly,
    ''' and clear any hold.</summary>
    Public Sub NotifySessionUp()
        SyncLock _lock
            _delayMs = FirstDelayMs
            _held = False
        End SyncLock
    End Sub

    ''' <summary><paramref name="reason"/> names what broke, so the retry status says why.
    ''' Ignored while an attempt is in flight; that attempt schedules its own retry.</summary>
    Public Sub NotifySessionLost(reason As String)
        ' This is read outside the lock. A loss reported during an attempt is dropped, because
        ' that attempt checks the session itself when it finishes.
        If Volatile.Read(_attemptInProgress) <> 1 Then ScheduleRetry(reason)
    End Sub

    ''' <summary>Cancel the pending retry and arm no new one until the hold is cleared. Only
    ''' holds a live supervision period; idempotent.</summary>
    Public Sub HoldRetries(reason As String)
        SyncLock _lock
            ' With no live supervision there is nothing to hold. If retries are already held,
            ' returning here avoids repeating the status line.
            If Not _running OrElse _held Then Return
            _held = True
            _pendingRetry?.Cancel()
            _pendingRetry = Nothing
        End SyncLock
        _status?.Invoke($"{_sessionName}: {reason} — not retrying until the settings change or an operator connects.")
    End Sub

    ''' <summary>Reconnect right now if supervision is active, the session is down and no attempt
    ''' is in flight: cancel the pending retry, clear any hold, reset the backoff and make an
    ''' attempt immediately.</summary>
    Public Sub ReconnectNowIfDown()
        ' The flags are read without the lock, but BeginAttempt re-checks both, so a racing caller
        ' cannot start a second attempt.
        If Volatile.Read(_running) AndAlso Not _isSessionUp() AndAlso Volatile.Read(_attemptInProgress) <> 1 Then
            SyncLock _lock
                _pendingRetry?.Cancel()
                _pendingRetry = Nothing
                _held = False
                _delayMs = FirstDelayMs
            End SyncLock
            _status?.Invoke($"{_sessionName}: reconnecting now…")
            BeginAttempt()
        End If
    End Sub

    ''' <summary>Arm the next backoff step's retry, unless one is already armed, supervision has
    ''' ended, or retries are held.</summary>
    Private Sub ScheduleRetry(reason As String)
        Dim delay As Integer
        Dim cts As CancellationTokenSource
        SyncLock _lock
            ' Only one retry can be armed at a time. A second loss while one is armed neither
            ' re-arms the retry nor advances the backoff.
            If Not _running OrElse _held OrElse _pendingRetry IsNot Nothing Then Return
            delay = _delayMs
            ' The delay is taken before doubling, so the first retry waits FirstDelayMs. After
            ' 20000 the next value is Min(30000, 40000) = 30000.
            _delayMs = Math.Min(MaxDelayMs, _delayMs * 2)
            cts = New CancellationTokenSource()
            _pendingRetry = cts
        End SyncLock
        _status?.Invoke($"{_sessionName} down ({reason}) — reconnecting in {delay \ 1000} s…")
        Task.Run(Async Function()
                     ' ContinueWith turns a cancelled delay into True instead of an exception. The
                     ' continuation runs on the thread pool.
                     Dim cancelled As Boolean = Await Task.Delay(delay, cts.Token).ContinueWith(Function(t) t.IsCanceled, TaskScheduler.Default)
                     If Not cancelled Then
                         SyncLock _lock
                             If _pendingRetry IsNot cts Then Return   ' superseded or cleared
                             ' The slot is cleared before the attempt, so a failed attempt can arm
                             ' the next retry.
                             _pendingRetry = Nothing
                             If Not _running Then Return   ' supervision ended while the delay ran
                         End SyncLock
                         _status?.Invoke($"{_sessionName}: reconnecting…")
                         BeginAttempt()
                     End If
                 End Function)
    End Sub

    ''' <summary>Start a connect attempt, unless one is already in flight or supervision has
    ''' ended. A failed attempt, or one whose session is not up afterwards, schedules the next
    ''' retry; an exception from the attempt counts as failure.</summary>
    Private Sub BeginAttempt()
        ' Exchange returns the previous value, so only the caller that flips 0 to 1 starts an
        ' attempt.
        If Volatile.Read(_running) AndAlso Interlocked.Exchange(_attemptInProgress, 1) <> 1 Then
            Task.Run(Async Function()
                         Dim connected As Boolean = False
                         Try
                             connected = Await _attemptAsync()
                         Catch ex As Exception
                         Finally
                             ' The flag is released before the result is examined, so a loss
                             ' reported from here on is no longer ignored.
                             Interlocked.Exchange(_attemptInProgress, 0)
                         End Try
                         If connected AndAlso Not Volatile.Read(_running) Then
                             ' Supervision ended while the attempt ran: close the link it brought up.
                             Try
                                 Await _closeAsync()
                             Catch
                             End Try
                         Else
                             ' Connected but down by now means the link dropped between the
                             ' attempt returning and this check.
                             If Not connected OrElse Not _isSessionUp() Then ScheduleRetry(If(connected, "connection lost", "connect failed"))
                         End If
                     End Function)
        End If
    End Sub

End Class
End Namespace
