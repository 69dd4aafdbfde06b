Imports System.Threading

Namespace CW1
''' <summary>The run's clock: a timed run ends by itself when its time is up.</summary>
Partial Public Class ClassContestArenaEngine

    ''' <summary>Watches the deadline of a timed run: when it comes, the own transmission is cut,
    ''' what waits to go out is dropped and the session stops as a completed run.</summary>
    Private Sub StartRunWatch()
        Dim deadline = _sessionDeadlineUtc
        Dim cts = _sessionCts
        If deadline = DateTime.MinValue OrElse cts Is Nothing Then Return
        Dim ct = cts.Token
        Task.Run(Async Function()
                     Dim left = deadline - DateTime.UtcNow
                     If left > TimeSpan.Zero Then
                         Try
                             Await Task.Delay(left, ct)
                         Catch ex As OperationCanceledException
                             Return
                         End Try
                     End If
                     If Not ct.IsCancellationRequested Then Post(Sub() EndRunAtDeadline(ct))
                 End Function)
    End Sub

    ''' <summary>The time is up: TX cut, the queue dropped, the session stopped.</summary>
    Private Sub EndRunAtDeadline(ct As CancellationToken)
        If Not _IsRunning OrElse ct.IsCancellationRequested Then Return
        LogLine("··", "TIME IS UP — THE RUN ENDS")
        AbortTransmissions()
        StopSession()
    End Sub

End Class
End Namespace
