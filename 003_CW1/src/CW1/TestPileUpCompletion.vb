' Runs self-checks for the pile-up Morse player using an in-memory IWavePlayer that never opens a
' sound device. Each scenario gives a player a PlaybackFactory that returns an OfflineOutput, or
' counts how often it is asked for one. It then starts PlayTextAsync with a probe task that stands
' for the moment the call is copied, and drives the outcome by resolving the probe, cancelling a
' token or calling Finish. RunTests blocks on the async scenarios and records a PASS line per
' check; the first failing check throws and ends the run. A five-second WaitAsync guards each
' await, so a hung player raises TimeoutException instead of stalling.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.Threading
Imports NAudio.Wave

Namespace CW1
Friend Module TestPileUpCompletion
    ''' <summary>
    ''' Records what the player does to it: Started completes on the first Play, StopCount counts
    ''' Stop calls, Disposed is set by Dispose, and ReadToEnd drains the provider so rendered
    ''' samples can be compared. Nothing pulls from the provider by itself, so playback ends only
    ''' when Finish or Stop raises PlaybackStopped.
    ''' </summary>
    Private Class OfflineOutput
        Implements IWavePlayer

        ''' <summary>
        ''' RunContinuationsAsynchronously keeps awaiting test code from running inline inside Play,
        ''' so the player's Play call returns before the test resumes.
        ''' </summary>
        Public ReadOnly Started As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        ''' <summary>
        ''' Interlocked keeps the count correct if Stop arrives on another thread.
        ''' </summary>
        Public StopCount As Integer
        Public Disposed As Boolean

        Private _provider As IWaveProvider
        Private _state As PlaybackState
        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs) Implements IWavePlayer.PlaybackStopped
        Public Property Volume As Single Implements IWavePlayer.Volume
        Public ReadOnly Property OutputWaveFormat As WaveFormat Implements IWavePlayer.OutputWaveFormat
            Get
                ' Valid only after Init; before it _provider is Nothing.
                Return _provider.WaveFormat
            End Get
        End Property

        Public ReadOnly Property PlaybackState As PlaybackState Implements IWavePlayer.PlaybackState
            Get
                Return _state
            End Get
        End Property

        Public Sub Init(provider As IWaveProvider) Implements IWavePlayer.Init
            _provider = provider
        End Sub

        Public Sub Play() Implements IWavePlayer.Play
            _state = PlaybackState.Playing
            Started.TrySetResult(True)
        End Sub

        Public Sub Pause() Implements IWavePlayer.Pause
            _state = PlaybackState.Paused
        End Sub

        Public Sub [Stop]() Implements IWavePlayer.Stop
            ' Stop both counts and ends playback, while Finish alone ends it without counting. The
            ' tests use this difference to tell an interruption from a natural end.
            Interlocked.Increment(StopCount)
            Finish()
        End Sub

        Public Sub Finish()
            _state = PlaybackState.Stopped
            ' A StoppedEventArgs with no exception reports a stop without error.
            RaiseEvent PlaybackStopped(Me, New StoppedEventArgs(Nothing))
        End Sub

        ''' <summary>
        ''' Reads 4096-byte chunks until the provider returns 0, so it ends only for a finite
        ''' provider. For example, 100000 bytes arrive as 24 full chunks plus one of 1696.
        ''' </summary>
        Public Function ReadToEnd() As Byte()
            Using buffer As New IO.MemoryStream()
                Dim chunk(4095) As Byte
                Dim count As Integer = _provider.Read(chunk, 0, chunk.Length)
                While count > 0
                    buffer.Write(chunk, 0, count)
                    count = _provider.Read(chunk, 0, chunk.Length)
                End While
                Return buffer.ToArray()
            End Using
        End Function

        Public Sub Dispose() Implements IWavePlayer.Dispose
            Disposed = True
        End Sub
    End Class

    Public Function RunTests() As String
        Dim ok = 0
        Dim sb As New StringBuilder()
        ' A false result throws with the check's name, so ok counts only passes and the "0 failed"
        ' line is reached only when every check passed.
        Dim check =
            Sub(passed As Boolean, name As String)
                If Not passed Then Throw New InvalidOperationException(name)
                ok += 1
                sb.AppendLine("PASS " & name)
            End Sub
        ' GetAwaiter().GetResult() blocks and rethrows the original exception rather than wrapping
        ' it in an AggregateException.
        CheckPlaybackAsync(check).GetAwaiter().GetResult()
        sb.AppendLine($"{ok} passed, 0 failed.")
        Return sb.ToString()
    End Function

    Private Async Function CheckPlaybackAsync(check As Action(Of Boolean, String)) As Task
        Dim startedSamples As Byte() = Nothing
        ' Runs the same scenario twice, first leaving the probe pending and then resolving it
        ' mid-playback. The second pass's bytes must equal the first's exactly, so copying may
        ' neither shorten nor alter the waveform.
        For Each copied In {False, True}

            Dim outputA As New OfflineOutput()
            Dim player As New ClassPileUpMorsePlayer() With {.PlaybackFactory = Function() outputA}
            Dim leadProbe As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            Dim first = player.PlayTextAsync("RENREDEX", New ClassPileUpParameter(), leadProbe.Task, Nothing)
            ' If PlayTextAsync ends before Play is ever called, awaiting it here surfaces its
            ' exception instead of waiting out the timeout.
            If (Await Task.WhenAny(outputA.Started.Task, first)) Is first Then Await first
            Await outputA.Started.Task.WaitAsync(TimeSpan.FromSeconds(5))
            If copied Then leadProbe.TrySetResult(True)
            ' The 25 ms pause gives the player time to react to the probe before the check that it
            ' neither stopped nor completed.
            Await Task.Delay(25)
            check(Not first.IsCompleted AndAlso outputA.StopCount = 0,
                  "Copy does not interrupt current playback: " & copied)
            Dim playedSegment = outputA.ReadToEnd()
            If startedSamples Is Nothing Then
                startedSamples = playedSegment
            Else
                ' The length bound rules out a trivially short waveform.
                check(startedSamples.SequenceEqual(playedSegment) AndAlso playedSegment.Length > 44100,
                      "Correct copy retains every sample of the complete waveform")
            End If
            ' Finish mimics the output reaching its end, which should let PlayTextAsync complete
            ' and dispose the output.
            outputA.Finish()
            Await first.WaitAsync(TimeSpan.FromSeconds(5))
            check(outputA.Disposed, "Natural end disposes output: " & copied)
        Next

        ' WaitTimeMs of 60000 keeps the player in its leading wait when the probe resolves, either
        ' before the call or just after it. In both cases the call must finish within five seconds
        ' without asking the factory for an output.
        For Each leadingWait In {False, True}
            Dim queuedStarts As Integer = 0
            Dim player As New ClassPileUpMorsePlayer() With {.PlaybackFactory = Function()
                                                                                   Interlocked.Increment(queuedStarts)
                                                                                   Return New OfflineOutput()
                                                                               End Function}
            Dim queued As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            If leadingWait Then queued.TrySetResult(True)
            Dim queuedPlayback = player.PlayTextAsync("RENREDEX", New ClassPileUpParameter() With {.WaitTimeMs = 60000}, queued.Task, Nothing)
            ' For leadingWait False this completes the probe after PlayTextAsync has started; for
            ' True it does nothing because the probe is already done.
            queued.TrySetResult(True)
            Await queuedPlayback.WaitAsync(TimeSpan.FromSeconds(5))
            check(queuedStarts = 0, "Copied during/before leading wait never opens output: " & leadingWait)
        Next

        ' Copying in the gap after one transmission cancels the repeat.
        Dim repeatWait = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        ' Resolving the copy task during a 60000 ms wait must make the helper return False well
        ' inside the five-second limit.
        Dim repeatTask = ClassPileUpMorsePlayer.WaitBeforeTransmissionAsync(60000, repeatWait.Task, CancellationToken.None)
        repeatWait.SetResult(True)
        check(Not Await repeatTask.WaitAsync(TimeSpan.FromSeconds(5)),
                  "Copy during repeat gap suppresses the next transmission")

        ' With zero wait and no copy task, the helper returns True.
        check(Await ClassPileUpMorsePlayer.WaitBeforeTransmissionAsync(0, Nothing, CancellationToken.None),
                  "Uncopied transmission can start")

        Using abortRun As New CancellationTokenSource()
            Dim output As New OfflineOutput()
            Dim player As New ClassPileUpMorsePlayer() With {.PlaybackFactory = Function() output}
            Dim leadProbe As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            Dim firstPlayback = player.PlayTextAsync("RENREDEX", New ClassPileUpParameter(), leadProbe.Task, abortRun.Token)

            ' The first copy sounds and then abort cancels the same call.
            Await output.Started.Task.WaitAsync(TimeSpan.FromSeconds(5))
            leadProbe.SetResult(True)
            ' Cancelling after the probe has resolved checks that the abort still reaches an
            ' already copied, sounding call: Stop must be called and the output disposed.
            abortRun.Cancel()
            Await firstPlayback.WaitAsync(TimeSpan.FromSeconds(5))
            check(output.StopCount > 0 AndAlso output.Disposed,
                  "Abort still stops a correctly copied sounding call")
        End Using

        Using abortRun As New CancellationTokenSource()
            Dim starts As Integer = 0
            Dim player As New ClassPileUpMorsePlayer() With {.PlaybackFactory = Function()
                                                                                   Interlocked.Increment(starts)
                                                                                   Return New OfflineOutput()
                                                                               End Function}

            ' No output may open after Abort cancels the leading wait.
            Dim leadWait = player.PlayTextAsync("RENREDEX",
                                                New ClassPileUpParameter() With {.WaitTimeMs = 60000},
                                                Nothing,
                                                abortRun.Token)
            ' Cancelling during the 60-second leading wait must end the call before the factory is
            ' ever invoked.
            abortRun.Cancel()
            Await leadWait.WaitAsync(TimeSpan.FromSeconds(5))
            check(starts = 0, "Abort cancels a pending leading wait")

            ' The token is already cancelled, so the helper must throw OperationCanceledException
            ' rather than return a value.
            Dim repeatGap = ClassPileUpMorsePlayer.WaitBeforeTransmissionAsync(60000, Nothing, abortRun.Token)
            Try
                Await repeatGap
                check(False, "Cancelled run must reject repeats")
            Catch ex As OperationCanceledException
                check(True, "Retired run token rejects every new repeat")
            End Try
        End Using

        ' Two independent stations must not stop each other when one
        ' transmission is corrected.
        Dim outputB As New OfflineOutput()
        Dim outputC As New OfflineOutput()
        Dim playerB As New ClassPileUpMorsePlayer() With {.PlaybackFactory = Function() outputB}
        Dim playerC As New ClassPileUpMorsePlayer() With {.PlaybackFactory = Function() outputC}
        Dim leadProbe2 As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        ' Each player has its own output, and only B's call receives a copy probe, so any stop on
        ' C would mean one copy leaked across players.
        Dim copiedPlayback = playerB.PlayTextAsync("RENREDEX", New ClassPileUpParameter(), leadProbe2.Task, Nothing)
        Dim otherPlayback = playerC.PlayTextAsync("OE1ABC", New ClassPileUpParameter(), Nothing, Nothing)
        Await Task.WhenAll(outputB.Started.Task, outputC.Started.Task).WaitAsync(TimeSpan.FromSeconds(5))
        leadProbe2.SetResult(True)
        Await Task.Delay(25)
        check(Not copiedPlayback.IsCompleted AndAlso
              Not otherPlayback.IsCompleted AndAlso
              outputB.StopCount = 0 AndAlso
              outputC.StopCount = 0,
              "Copying one station leaves both current transmissions playing")
        outputB.Finish()
        Await copiedPlayback.WaitAsync(TimeSpan.FromSeconds(5))
        check(Not otherPlayback.IsCompleted,
              "Other station still plays after copied station finishes")
        ' StopPlayback ends C's call so that no playback outlives the scenario.
        playerC.StopPlayback()
        Await otherPlayback.WaitAsync(TimeSpan.FromSeconds(5))
    End Function
End Module
End Namespace
