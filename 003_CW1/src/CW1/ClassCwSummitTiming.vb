Namespace CW1
''' <summary>The pauses of CW Summit between an answer and the next token.</summary>
Public Module ClassCwSummitTiming

    ''' <summary>Waits until the feedback sound has played and the answer pause has passed;
    ''' returns early, without throwing, when the run is stopped.</summary>
    Public Async Function WaitForFeedbackAsync(feedback As Task, pauseMs As Integer, ct As Threading.CancellationToken) As Task
        Try
            Await Task.WhenAll(If(feedback, Task.CompletedTask), Task.Delay(Math.Max(0, pauseMs), ct))
        Catch ex As OperationCanceledException
        End Try
    End Function

End Module
End Namespace
