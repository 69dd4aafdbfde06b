Imports Supabase.Realtime.Interfaces
Imports Supabase.Realtime.Socket

Namespace CW1
''' <summary>
''' Waits for the server's reply to one pushed broadcast, matched by topic and ref.
''' </summary>
Friend NotInheritable Class MessageAcknowledgement
    Private ReadOnly _topic As String
    Private ReadOnly _reference As String
    Private ReadOnly _reply As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)

    Public Sub New(topic As String, reference As String)
        _topic = topic
        _reference = reference
    End Sub

    Public Sub OnMessageReceived(sender As IRealtimeSocket, message As SocketResponse)
        If message.Event <> "phx_reply" OrElse message.Ref <> _reference OrElse message.Topic <> _topic Then Return
        _reply.TrySetResult(CStr(message.Payload("status")) = "ok")
    End Sub

    ''' <summary>True when the server confirmed the push within the time; False on a refusal or timeout.</summary>
    Public Async Function WaitAsync(timeoutMs As Integer) As Task(Of Boolean)
        If Await Task.WhenAny(_reply.Task, Task.Delay(timeoutMs)).ConfigureAwait(False) IsNot _reply.Task Then Return False
        Return _reply.Task.Result
    End Function
End Class
End Namespace
