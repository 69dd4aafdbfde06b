Imports Newtonsoft.Json.Linq

Namespace CW1
''' <summary>
''' Watches the presence channels of the station roster: on each channel it keeps who is present
''' (_rosters), and where this station's own presence is tracked it announces itself under its
''' Operator-ID. A changed target list is applied channel by channel (<see cref="DescribeChannelRefresh"/>).
''' </summary>
Public Class ClassRemoteHostPresenceMonitor

    Public Event Log(message As String)

    Private ReadOnly _sync As New Object()
    Private ReadOnly _rosters As New Dictionary(Of String, Dictionary(Of String, ClassRemoteStationPresence))(StringComparer.Ordinal)
    Private ReadOnly _watches As New Dictionary(Of String, (Target As ClassRemotePresenceWatchTarget, Client As ClassRemoteSignalingClient))(StringComparer.Ordinal)
    Private _operatorId As String = ""

    ''' <summary>True when a signaling backend carries the presence channels.</summary>
    Public ReadOnly Property IsConfigured As Boolean
        Get
            Return ClassRemoteSignalingClient.Backend IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' What must happen on a channel whose target changed from the old row, track flag and
    ''' Operator-ID to the new ones: "" when nothing, else the reason to leave and join it again.
    ''' The own presence is tracked only with an Operator-ID; IDs compare without case and spaces.
    ''' </summary>
    Public Shared Function DescribeChannelRefresh(oldRowId As String, oldTrack As Boolean, oldOperatorId As String,
                                                  newRowId As String, newTrack As Boolean, newOperatorId As String) As String
        Dim oldOp = If(oldOperatorId, "").Trim().ToUpperInvariant()
        Dim newOp = If(newOperatorId, "").Trim().ToUpperInvariant()
        Dim oldTracked = oldTrack AndAlso oldOp.Length > 0
        Dim newTracked = newTrack AndAlso newOp.Length > 0
        If Not String.Equals(oldRowId, newRowId, StringComparison.Ordinal) Then Return $"row {oldRowId} -> {newRowId}"
        If oldTracked <> newTracked Then Return If(newTracked, "own presence now tracked", "own presence no longer tracked")
        If newTracked AndAlso oldOp <> newOp Then Return $"Operator-ID {oldOp} -> {newOp}"
        Return ""
    End Function

    Public Function StartAsync(targets As List(Of ClassRemotePresenceWatchTarget), operatorId As String) As Task
        Return UpdateTargetsAsync(targets, operatorId)
    End Function

    Public Async Function UpdateTargetsAsync(targets As List(Of ClassRemotePresenceWatchTarget), operatorId As String) As Task
        Dim wanted = If(targets, New List(Of ClassRemotePresenceWatchTarget)()).Where(Function(t) t IsNot Nothing AndAlso t.ChannelName.Length > 0).
            GroupBy(Function(t) t.ChannelName).ToDictionary(Function(g) g.Key, Function(g) g.First())
        Dim oldOp = _operatorId
        _operatorId = If(operatorId, "").Trim()
        Dim current As List(Of String)
        SyncLock _sync
            current = _watches.Keys.ToList()
        End SyncLock
        For Each channel In current
            Dim watch = _watches(channel)
            Dim target As ClassRemotePresenceWatchTarget = Nothing
            If Not wanted.TryGetValue(channel, target) Then
                RaiseEvent Log($"Presence channel {channel} no longer watched — leaving it.")
                Await LeaveAsync(channel).ConfigureAwait(False)
                Continue For
            End If
            Dim reason = DescribeChannelRefresh(watch.Target.RowId, watch.Target.TrackOwnPresence, oldOp, target.RowId, target.TrackOwnPresence, _operatorId)
            If reason.Length > 0 Then
                RaiseEvent Log($"Presence channel {channel}: {reason} — leaving it and joining it again.")
                Await LeaveAsync(channel).ConfigureAwait(False)
                Await JoinAsync(target).ConfigureAwait(False)
            End If
            wanted.Remove(channel)
        Next
        For Each target In wanted.Values
            Await JoinAsync(target).ConfigureAwait(False)
        Next
    End Function

    Public Async Function StopAsync() As Task
        Dim channels As List(Of String)
        SyncLock _sync
            channels = _watches.Keys.ToList()
        End SyncLock
        For Each channel In channels
            Await LeaveAsync(channel).ConfigureAwait(False)
        Next
    End Function

    Private ReadOnly Property OwnPresenceJson As String
        Get
            Return New JObject From {{"id", _operatorId}, {"role", "online"}}.ToString(Newtonsoft.Json.Formatting.None)
        End Get
    End Property

    Private Async Function JoinAsync(target As ClassRemotePresenceWatchTarget) As Task
        Dim tracked = target.TrackOwnPresence AndAlso _operatorId.Length > 0
        Dim client As New ClassRemoteSignalingClient()
        Dim channel = target.ChannelName
        SyncLock _sync
            _watches(channel) = (target, client)
            _rosters(channel) = New Dictionary(Of String, ClassRemoteStationPresence)(StringComparer.Ordinal)
        End SyncLock
        AddHandler client.PresenceReceived, Sub(m) OnPresence(channel, m)
        AddHandler client.LeaveReceived, Sub(m)
                                             SyncLock _sync
                                                 Dim roster As Dictionary(Of String, ClassRemoteStationPresence) = Nothing
                                                 If _rosters.TryGetValue(channel, roster) Then roster.Remove(m.Sender)
                                             End SyncLock
                                         End Sub
        ' A newcomer asks with a join; tracked members answer with their presence.
        If tracked Then AddHandler client.JoinReceived, Sub(m) client.SendPresenceAsync(OwnPresenceJson)
        If Not Await client.ConnectAsync(channel, Guid.NewGuid().ToString("N"), "").ConfigureAwait(False) Then
            RaiseEvent Log($"Presence channel {channel}: no signaling backend.")
            Return
        End If
        Await client.SendJoinAsync().ConfigureAwait(False)
        If tracked Then Await client.SendPresenceAsync(OwnPresenceJson).ConfigureAwait(False)
        RaiseEvent Log($"Presence channel {channel} joined ({If(tracked, "tracking " & _operatorId, "read-only")}).")
    End Function

    Private Sub OnPresence(channel As String, message As ClassRemoteSignalingMessage)
        Try
            Dim o = JObject.Parse(message.BeaconPayload)
            SyncLock _sync
                Dim roster As Dictionary(Of String, ClassRemoteStationPresence) = Nothing
                If _rosters.TryGetValue(channel, roster) Then
                    roster(message.Sender) = New ClassRemoteStationPresence With {.Id = If(o("id")?.ToString(), ""), .Role = If(o("role")?.ToString(), "")}
                End If
            End SyncLock
        Catch
        End Try
    End Sub

    Private Async Function LeaveAsync(channel As String) As Task
        Dim watch As (Target As ClassRemotePresenceWatchTarget, Client As ClassRemoteSignalingClient)
        SyncLock _sync
            If Not _watches.TryGetValue(channel, watch) Then Return
            _watches.Remove(channel)
            _rosters.Remove(channel)
        End SyncLock
        Await watch.Client.DisconnectAsync().ConfigureAwait(False)
    End Function

End Class
End Namespace
