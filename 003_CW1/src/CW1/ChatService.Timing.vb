Namespace CW1
Partial Public Class ChatService

    ''' <summary>Sends the operator's keyed edges to the room: each with its sequence number, its
    ''' type (0 a mark, 1 the pause after it) and its length in µs.</summary>
    Public Function SendTimingsAsync(timings As List(Of ClassTiming)) As Task
        If timings Is Nothing OrElse timings.Count = 0 Then Return Task.CompletedTask
        Dim edges = timings.Select(Function(t) New Dictionary(Of String, Object) From {
            {"seq", t.SequenceNumber}, {"type", t.TimingType}, {"us", t.TimingMicroSeconds}}).ToList()
        Return BroadcastAsync(_channel, "timing", New Dictionary(Of String, Object) From {
            {"seqStart", timings(0).SequenceNumber}, {"timings", edges}}, "Timing")
    End Function

End Class
End Namespace
