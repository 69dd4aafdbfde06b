Namespace CW1
''' <summary>
''' Holds the keyed timings received from each sender until playback takes them, in arrival
''' order. Durations are in microseconds. A sender that lags more than maxDelayMs behind loses its
''' oldest timings (0: no limit).
''' </summary>
Public Class TimingJitterBuffer
    Private ReadOnly _maxDelayUs As Long
    Private ReadOnly _queues As New Dictionary(Of String, LinkedList(Of ClassTiming))(StringComparer.OrdinalIgnoreCase)

    Public Sub New(maxDelayMs As Integer)
        _maxDelayUs = CLng(maxDelayMs) * 1000
    End Sub

    Public Sub Push(sender As String, timings As List(Of ClassTiming))
        SyncLock _queues
            Dim queue As LinkedList(Of ClassTiming) = Nothing
            If Not _queues.TryGetValue(sender, queue) Then
                queue = New LinkedList(Of ClassTiming)()
                _queues(sender) = queue
            End If
            For Each timing In timings
                If timing IsNot Nothing Then queue.AddLast(timing)
            Next
            While _maxDelayUs > 0 AndAlso queue.Count > 1 AndAlso Duration(queue) > _maxDelayUs
                queue.RemoveFirst()
            End While
        End SyncLock
    End Sub

    Public Function GetSenders() As List(Of String)
        SyncLock _queues
            Return _queues.Keys.ToList()
        End SyncLock
    End Function

    ''' <summary>The queued duration of a sender in microseconds.</summary>
    Public Function GetBufferedDuration(sender As String) As Long
        SyncLock _queues
            Dim queue As LinkedList(Of ClassTiming) = Nothing
            Return If(_queues.TryGetValue(sender, queue), Duration(queue), 0L)
        End SyncLock
    End Function

    Public Function HasTone(sender As String) As Boolean
        SyncLock _queues
            Dim queue As LinkedList(Of ClassTiming) = Nothing
            Return _queues.TryGetValue(sender, queue) AndAlso queue.Any(Function(t) t.TimingType = 0)
        End SyncLock
    End Function

    ''' <summary>Drops the pauses before a sender's first tone, so playback starts on a tone.</summary>
    Public Sub SkipLeadingPauses(sender As String)
        SyncLock _queues
            Dim queue As LinkedList(Of ClassTiming) = Nothing
            If Not _queues.TryGetValue(sender, queue) Then Return
            While queue.Count > 0 AndAlso queue.First.Value.TimingType <> 0
                queue.RemoveFirst()
            End While
        End SyncLock
    End Sub

    ''' <summary>Takes a sender's timings from the front until they last maxUs (at least one).</summary>
    Public Function PopChunk(sender As String, maxUs As Long) As List(Of ClassTiming)
        Dim chunk As New List(Of ClassTiming)
        SyncLock _queues
            Dim queue As LinkedList(Of ClassTiming) = Nothing
            If Not _queues.TryGetValue(sender, queue) Then Return chunk
            Dim total As Long = 0
            While queue.Count > 0 AndAlso (chunk.Count = 0 OrElse total + Math.Max(0, queue.First.Value.TimingMicroSeconds) <= maxUs)
                total += Math.Max(0, queue.First.Value.TimingMicroSeconds)
                chunk.Add(queue.First.Value)
                queue.RemoveFirst()
            End While
        End SyncLock
        Return chunk
    End Function

    Public Sub Reset(sender As String)
        SyncLock _queues
            _queues.Remove(sender)
        End SyncLock
    End Sub

    Private Shared Function Duration(queue As LinkedList(Of ClassTiming)) As Long
        Return queue.Sum(Function(t) Math.Max(0, t.TimingMicroSeconds))
    End Function
End Class
End Namespace
