Imports System.Threading.Channels
Imports Newtonsoft.Json

Namespace CW1
''' <summary>
''' The signaling link of a <see cref="ClassRemoteWebRtcSession"/>: both ends of a station
''' channel post <see cref="ClassRemoteSignalingMessage"/>s as JSON (join, beacon, connreq,
''' connaccept, connack, connreject, offer, answer, ice, connreneg, logreq, leave). Outgoing
''' messages go to <see cref="Publisher"/>, the backend's broadcast on the channel; incoming ones
''' arrive through <see cref="Receive"/> and are raised one at a time, in the order they came.
''' </summary>
Public Class ClassRemoteSignalingClient

    Public Event JoinReceived(message As ClassRemoteSignalingMessage)
    Public Event LeaveReceived(message As ClassRemoteSignalingMessage)
    Public Event BeaconReceived(message As ClassRemoteSignalingMessage)
    Public Event ConnReqReceived(message As ClassRemoteSignalingMessage)
    Public Event ConnAcceptReceived(message As ClassRemoteSignalingMessage)
    Public Event ConnAckReceived(message As ClassRemoteSignalingMessage)
    Public Event ConnRejectReceived(message As ClassRemoteSignalingMessage)
    Public Event ConnRenegReceived(message As ClassRemoteSignalingMessage)
    Public Event OfferReceived(message As ClassRemoteSignalingMessage)
    Public Event AnswerReceived(message As ClassRemoteSignalingMessage)
    Public Event IceCandidateReceived(message As ClassRemoteSignalingMessage)
    Public Event LogRequestReceived(message As ClassRemoteSignalingMessage)
    Public Event PresenceReceived(message As ClassRemoteSignalingMessage)
    Public Event AuxDevReceived(message As ClassRemoteSignalingMessage)

    ''' <summary>Posts one JSON message on a channel (channel name, JSON); Nothing while no backend is reachable.</summary>
    Public Property Publisher As Func(Of String, String, Task)

    ''' <summary>
    ''' The signaling backend's broadcast, for every client without its own Publisher. The backend
    ''' hands what arrives on a channel to <see cref="Deliver"/>.
    ''' </summary>
    Public Shared Property Backend As Func(Of String, String, Task)

    Private Shared ReadOnly _connected As New List(Of ClassRemoteSignalingClient)()

    ''' <summary>A message the backend received on a channel, for every client connected to it.</summary>
    Public Shared Sub Deliver(channelName As String, json As String)
        Dim targets As List(Of ClassRemoteSignalingClient)
        SyncLock _connected
            targets = _connected.Where(Function(c) String.Equals(c._channelName, channelName, StringComparison.Ordinal)).ToList()
        End SyncLock
        For Each c In targets
            c.Receive(json)
        Next
    End Sub

    Private _channelName As String = ""
    Private _guestChannelName As String = ""
    Private _localPeerId As String = ""
    Private _inbound As Channel(Of ClassRemoteSignalingMessage)

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _inbound IsNot Nothing
        End Get
    End Property

    Public Function ConnectAsync(channelName As String, localPeerId As String, guestChannelName As String) As Task(Of Boolean)
        _channelName = If(channelName, "")
        _localPeerId = If(localPeerId, "")
        _guestChannelName = If(guestChannelName, "")
        If If(Publisher, Backend) Is Nothing OrElse _channelName.Length = 0 Then Return Task.FromResult(False)
        SyncLock _connected
            If Not _connected.Contains(Me) Then _connected.Add(Me)
        End SyncLock
        If _inbound Is Nothing Then
            _inbound = Channel.CreateUnbounded(Of ClassRemoteSignalingMessage)(New UnboundedChannelOptions With {.SingleReader = True})
            Dim reader = _inbound.Reader
            Task.Run(Function() DispatchAsync(reader))
        End If
        Return Task.FromResult(True)
    End Function

    ''' <summary>Replaces the channel subscription; True when the channel is subscribed again.</summary>
    Public Async Function ReconnectAsync() As Task(Of Boolean)
        Dim inbound = _inbound
        _inbound = Nothing
        inbound?.Writer.TryComplete()
        Return Await ConnectAsync(_channelName, _localPeerId, _guestChannelName).ConfigureAwait(False)
    End Function

    Public Async Function DisconnectAsync() As Task
        If _inbound Is Nothing Then Return
        Try
            Await PostAsync(New ClassRemoteSignalingMessage With {.Kind = "leave"}).ConfigureAwait(False)
        Finally
            _inbound?.Writer.TryComplete()
            _inbound = Nothing
            SyncLock _connected
                _connected.Remove(Me)
            End SyncLock
        End Try
    End Function

    ''' <summary>The host also listens on its guest channel; posting needs nothing more here.</summary>
    Public Function EnsureGuestChannelAsync() As Task
        Return Task.CompletedTask
    End Function

    Public Function SendAuxDevAsync(payload As String, sessionToken As String, seq As Integer) As Task
        Return PostAsync(New ClassRemoteSignalingMessage With {.Kind = "auxdev", .AuxDevPayload = payload, .SessionToken = sessionToken, .Seq = seq})
    End Function

    ''' <summary>Presence: joins the channel and posts this end's presence record on it.</summary>
    Public Async Function StartAsync(channelName As String, presenceJson As String) As Task
        If Not IsConnected AndAlso Not Await ConnectAsync(channelName, _localPeerId, "").ConfigureAwait(False) Then Return
        Await SendPresenceAsync(presenceJson).ConfigureAwait(False)
    End Function

    Public Function StopAsync() As Task
        Return DisconnectAsync()
    End Function

    Public Function SendJoinAsync() As Task
        Return PostAsync(New ClassRemoteSignalingMessage With {.Kind = "join"})
    End Function

    Public Function SendBeaconAsync(beaconJson As String) As Task
        Return PostAsync(New ClassRemoteSignalingMessage With {.Kind = "beacon", .BeaconPayload = beaconJson})
    End Function

    Public Function SendConnReqAsync(payload As String) As Task
        Return PostAsync(New ClassRemoteSignalingMessage With {.Kind = "connreq", .HandshakePayload = payload, .Lane = "main"})
    End Function

    Public Function SendConnAcceptAsync(payload As String) As Task
        Return PostAsync(New ClassRemoteSignalingMessage With {.Kind = "connaccept", .HandshakePayload = payload})
    End Function

    Public Function SendConnAckAsync(payload As String, sessionToken As String) As Task
        Return PostAsync(New ClassRemoteSignalingMessage With {.Kind = "connack", .HandshakePayload = payload, .SessionToken = sessionToken})
    End Function

    Public Function SendConnRejectAsync(reason As String, lane As String) As Task
        Return PostAsync(New ClassRemoteSignalingMessage With {.Kind = "connreject", .HandshakePayload = reason, .Lane = If(lane, "")})
    End Function

    Public Function SendConnRenegAsync(sessionToken As String, seq As Integer) As Task
        Return PostAsync(New ClassRemoteSignalingMessage With {.Kind = "connreneg", .SessionToken = sessionToken, .Seq = seq})
    End Function

    Public Function SendOfferAsync(sdp As String, sessionToken As String, seq As Integer) As Task
        Return PostAsync(New ClassRemoteSignalingMessage With {.Kind = "offer", .Sdp = sdp, .SessionToken = sessionToken, .Seq = seq})
    End Function

    Public Function SendAnswerAsync(sdp As String, sessionToken As String, seq As Integer) As Task
        Return PostAsync(New ClassRemoteSignalingMessage With {.Kind = "answer", .Sdp = sdp, .SessionToken = sessionToken, .Seq = seq})
    End Function

    Public Function SendIceCandidateAsync(candidate As String, sdpMid As String, sdpMLineIndex As Integer, sessionToken As String, seq As Integer) As Task
        Return PostAsync(New ClassRemoteSignalingMessage With {.Kind = "ice", .Candidate = candidate, .SdpMid = sdpMid, .SdpMLineIndex = sdpMLineIndex, .SessionToken = sessionToken, .Seq = seq})
    End Function

    Public Function SendLogRequestAsync(sessionToken As String, seq As Integer) As Task
        Return PostAsync(New ClassRemoteSignalingMessage With {.Kind = "logreq", .SessionToken = sessionToken, .Seq = seq})
    End Function

    ''' <summary>Posts this end's presence record on the channel.</summary>
    Public Function SendPresenceAsync(presenceJson As String) As Task
        Return PostAsync(New ClassRemoteSignalingMessage With {.Kind = "presence", .BeaconPayload = presenceJson})
    End Function

    Private Function PostAsync(message As ClassRemoteSignalingMessage) As Task
        Dim publish = If(Publisher, Backend)
        If publish Is Nothing OrElse _inbound Is Nothing Then Return Task.CompletedTask
        message.Sender = _localPeerId
        message.Ts = DateTime.UtcNow.ToString("o")
        Return publish(_channelName, JsonConvert.SerializeObject(message))
    End Function

    ''' <summary>One message from the channel; the own messages that the broadcast echoes are dropped.</summary>
    Public Sub Receive(json As String)
        Dim inbound = _inbound
        If inbound Is Nothing Then Return
        Dim message As ClassRemoteSignalingMessage
        Try
            message = JsonConvert.DeserializeObject(Of ClassRemoteSignalingMessage)(json)
        Catch
            Return
        End Try
        If message Is Nothing OrElse String.Equals(message.Sender, _localPeerId, StringComparison.OrdinalIgnoreCase) Then Return
        inbound.Writer.TryWrite(message)
    End Sub

    Private Async Function DispatchAsync(reader As ChannelReader(Of ClassRemoteSignalingMessage)) As Task
        While Await reader.WaitToReadAsync().ConfigureAwait(False)
            Dim message As ClassRemoteSignalingMessage = Nothing
            While reader.TryRead(message)
                Select Case If(message.Kind, "").ToLowerInvariant()
                    Case "join" : RaiseEvent JoinReceived(message)
                    Case "leave" : RaiseEvent LeaveReceived(message)
                    Case "beacon" : RaiseEvent BeaconReceived(message)
                    Case "connreq" : RaiseEvent ConnReqReceived(message)
                    Case "connaccept" : RaiseEvent ConnAcceptReceived(message)
                    Case "connack" : RaiseEvent ConnAckReceived(message)
                    Case "connreject" : RaiseEvent ConnRejectReceived(message)
                    Case "connreneg" : RaiseEvent ConnRenegReceived(message)
                    Case "offer" : RaiseEvent OfferReceived(message)
                    Case "answer" : RaiseEvent AnswerReceived(message)
                    Case "ice" : RaiseEvent IceCandidateReceived(message)
                    Case "logreq" : RaiseEvent LogRequestReceived(message)
                    Case "presence" : RaiseEvent PresenceReceived(message)
                    Case "auxdev" : RaiseEvent AuxDevReceived(message)
                End Select
            End While
        End While
    End Function

End Class
End Namespace
