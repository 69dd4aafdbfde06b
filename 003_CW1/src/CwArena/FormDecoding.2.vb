' Sends text commands to the Box through a decoder command writer and, for some requests, waits
' for replies. SendCommandAsync is the shared send path. It does nothing once the session is
' closed or a timing failure is recorded, and it swallows write errors. RequestBoxReplyAsync
' watches BoxDiagnosticReceived for a regex match. SetKeyerWpmAsync instead parks one pending
' waiter in _boxWpmWaiter under _boxReplyLock. The training-mode methods form a pair, and the
' flags they set let the disable path undo only what the enable path turned off.
Imports System.Text.RegularExpressions

Namespace CW1
Partial Public Class FormDecoding
    Inherits ClassRemoteControlV2FormBase

    Public Async Function RequestBoxReplyAsync(
        command As String,
        pattern As String) As Task(Of String)

        ' The first matching message wins, and later matches are ignored by TrySetResult.
        ' Asynchronous continuations keep the caller's code off the thread that raises the event.
        Dim waiter As New TaskCompletionSource(Of String)(
            TaskCreationOptions.RunContinuationsAsynchronously)
        Dim handler As BoxDiagnosticReceivedEventHandler =
            Sub(message)
                If Regex.IsMatch(message, pattern) Then
                    waiter.TrySetResult(message)
                End If
            End Sub

        ' The handler is subscribed before sending, so a reply that arrives during the send still
        ' completes the waiter.
        AddHandler BoxDiagnosticReceived, handler
        Try
            ' The send and the reply each get their own 1500 ms limit, so a call can take about
            ' 3000 ms before TimeoutException reaches the caller.
            Await SendCommandAsync(command).WaitAsync(TimeSpan.FromMilliseconds(1500)) _
                .ConfigureAwait(False)

            Return Await waiter.Task.WaitAsync(TimeSpan.FromMilliseconds(1500)) _
                .ConfigureAwait(False)
        Finally
            ' The handler is removed on success, timeout and failure alike.
            RemoveHandler BoxDiagnosticReceived, handler
        End Try
    End Function

    Public Async Function SendCommandAsync(command As String) As Task
        If _boxSessionClosed OrElse _boxTimingFailure IsNot Nothing Then Exit Function

        ' The bare Catch below swallows write faults, timeouts and cancellation, so callers cannot
        ' tell whether the command went out.
        Dim commandWriter As Func(Of String, Task) = CaptureDecoderCommandWriter()
        NoteSentWpmCommand(command)
        Try
            Await commandWriter(command).WaitAsync(
                TimeSpan.FromMilliseconds(1500), _boxSessionCancellation.Token) _
                .ConfigureAwait(False)
        Catch
        End Try
    End Function

    Public Async Function SetKeyerWpmAsync(wpm As Integer) As Task(Of Integer)
        If wpm < 5 OrElse wpm > 100 Then
            Throw New ArgumentOutOfRangeException(NameOf(wpm),
                "Box speed must be between 5 and 100 WPM.")
        End If

        If Not IsHardwareConnected OrElse _boxSessionClosed OrElse _boxTimingFailure IsNot Nothing Then
            Throw New IO.IOException("Connect the Box before changing its speed.")
        End If

        ' The generation and token are captured now, so a reconnect during the wait is detected
        ' after the await.
        Dim sessionGeneration As Integer = _boxSessionGeneration
        Dim sessionCancellation As System.Threading.CancellationToken =
            _boxSessionCancellation.Token
        Dim commandWriter As Func(Of String, Task) = CaptureDecoderCommandWriter()
        Dim pending As New TaskCompletionSource(Of Integer)(
            TaskCreationOptions.RunContinuationsAsynchronously)

        SyncLock _boxReplyLock
            ' Only one speed change may be in flight at a time.
            If _boxWpmWaiter IsNot Nothing Then
                Throw New InvalidOperationException("Wait for the previous Box speed change.")
            End If
            ' This skips sending when nothing would change. For example, a request for 20 with
            ' LastKnownKeyerWpm 20 and paddle mode 2 returns 20 at once.
            If LastKnownKeyerWpm = wpm AndAlso
               LastKnownPaddleMode >= 1 AndAlso LastKnownPaddleMode <= 4 Then _
                Return wpm
            _boxWpmWaiter = pending
            _boxWpmTarget = wpm
        End SyncLock

        Try
            ' Both the write and the confirmation must finish within 1500 ms, or before the
            ' session token cancels.
            Await Task.WhenAll(Task.Run(Function() commandWriter("KEYER_WPM:" & CStr(wpm))),
                pending.Task).WaitAsync(TimeSpan.FromMilliseconds(1500), sessionCancellation) _
                .ConfigureAwait(False)
            If sessionGeneration <> _boxSessionGeneration OrElse Not IsHardwareConnected Then
                Throw New IO.IOException("The Box connection changed during the speed request.")
            End If
            Return Await pending.Task.ConfigureAwait(False)
        Catch ex As TimeoutException
            Throw New TimeoutException("Box speed confirmation timed out.", ex)
        Finally
            SyncLock _boxReplyLock
                ' The waiter is cleared only if it is still this call's own waiter.
                If ReferenceEquals(_boxWpmWaiter, pending) Then _boxWpmWaiter = Nothing
            End SyncLock
        End Try
    End Function

    Public Async Function EnableTrainingModeAsync() As Task
        Await ClassBox2BoxGuard.EnsureOffViaDecoderAsync(Me).ConfigureAwait(False)
        ' Outputs are gated only when CW PTT out is disabled, and _rigOutputsGated records that
        ' for DisableTrainingModeAsync.
        If Not FormHardwareSettings.IsCwWorldCwPttOutEnabled() Then
            Await SendCommandAsync("KEYOUT:OFF").ConfigureAwait(False)
            Await SendCommandAsync("PTT:OFF").ConfigureAwait(False)
            _rigOutputsGated = True
        End If
        Await SendCommandAsync("AUTOSAVE:OFF").ConfigureAwait(False)
        _autosaveDisabledForTraining = True
    End Function

    Public Async Function DisableTrainingModeAsync() As Task
        ' This throws before any command is sent, so nothing changes.
        If ReceivedAudioActive Then Throw New InvalidOperationException("Stop received Box audio before releasing training mode.")
        If _rigOutputsGated Then
            Await SendCommandAsync("KEYOUT:ON").ConfigureAwait(False)
            Await SendCommandAsync("PTT:ON").ConfigureAwait(False)
            _rigOutputsGated = False
        End If
        Await SendCommandAsync("AUTOSAVE:ON").ConfigureAwait(False)
        _autosaveDisabledForTraining = False
    End Function

End Class
End Namespace
