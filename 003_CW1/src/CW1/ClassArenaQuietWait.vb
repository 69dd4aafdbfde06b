Namespace CW1
''' <summary>Cancellable waits for the playback chain, built on plain delays.</summary>
Friend NotInheritable Class ClassArenaQuietWait

    Private Sub New()
    End Sub

    ''' <summary>True once <paramref name="ms"/> elapsed; false when
    ''' <paramref name="ct"/> is cancelled first.</summary>
    Friend Shared Function Slept(ms As Integer, ct As Threading.CancellationToken) As Task(Of Boolean)
        If ct.IsCancellationRequested Then Return Task.FromResult(False)
        ' A cancelled delay ends Canceled, not Faulted, so this yields false without throwing. The
        ' continuation takes no token, so it always runs.
        Return Task.Delay(ms, ct).ContinueWith(
            Function(t As Task) t.Status = TaskStatus.RanToCompletion,
            Threading.CancellationToken.None,
            TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default)
    End Function

    ''' <summary>Waits <paramref name="ms"/>; once <paramref name="ct"/> is
    ''' cancelled the returned task never completes.</summary>
    Friend Shared Function Pause(ms As Integer, ct As Threading.CancellationToken) As Task
        ' A token that can never be cancelled cannot halt, so a plain delay is enough.
        If Not ct.CanBeCanceled Then Return Task.Delay(ms)
        Dim completion As New TaskCompletionSource(Of Boolean)()
        ' Only completion sets the result. After cancellation awaiters stay suspended and never
        ' see an exception.
        Task.Delay(ms, ct).ContinueWith(Sub(t As Task)
                                            If t.Status = TaskStatus.RanToCompletion Then
                                                completion.TrySetResult(True)
                                            End If
                                        End Sub, Threading.CancellationToken.None,
                                        TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default)
        Return completion.Task
    End Function

    ''' <summary>A task that never completes once <paramref name="ct"/> is
    ''' cancelled; otherwise an already completed task.</summary>
    Friend Shared Function Halt(ct As Threading.CancellationToken) As Task
        ' A fresh source that nothing ever completes.
        If ct.IsCancellationRequested Then Return New TaskCompletionSource(Of Boolean)().Task
        Return Task.CompletedTask
    End Function

    ''' <summary>Waits for a semaphore slot for up to <paramref name="ms"/>;
    ''' true unless <paramref name="ct"/> was cancelled.</summary>
    Friend Shared Async Function Waited(signal As Threading.SemaphoreSlim, ms As Integer,
                                        ct As Threading.CancellationToken) As Task(Of Boolean)
        If ct.IsCancellationRequested Then Return False
        Dim wanted As Task(Of Boolean) = signal.WaitAsync(ms)
        If wanted.IsCompleted AndAlso Not ct.IsCancellationRequested Then Return True
        ' Asynchronous continuations keep the rest of this method off the thread that calls
        ' Cancel.
        Dim halted As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        ' Disposing the registration drops the callback once the wait ends.
        Using ct.Register(Sub() halted.TrySetResult(True))
            Await Task.WhenAny(wanted, halted.Task).ConfigureAwait(False)
        End Using
        ' Checked again because cancellation may land after WhenAny returns.
        If Not ct.IsCancellationRequested Then Return True
        ' A cancelled wait hands back the slot it took or takes later, so no permit is lost.
        wanted.ContinueWith(Sub(t As Task(Of Boolean)) If t.Result Then signal.Release(),
                            TaskContinuationOptions.ExecuteSynchronously)
        Return False
    End Function

End Class
End Namespace
