' Stand-in for the SIPSorcery WebRTC package (not served by the registry). It connects two
' peers on this machine: the SDP offer/answer carries a loopback host candidate, connectivity is
' checked with STUN binding requests, and data-channel messages and RTP audio packets go as plain
' UDP datagrams over one socket per peer connection. No DTLS, SCTP or codec negotiation.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace SIPSorcery.Net

    ''' <summary>The UDP socket of a peer connection: STUN, RTP/RTCP and data-channel frames share it.</summary>
    Public Class RtpIceChannel
        Implements IDisposable

        Public ReadOnly Property RtpSocket As Socket
        Public ReadOnly Property RTPPort As Integer
        Public ReadOnly Property Candidates As New List(Of RTCIceCandidate)()
        Public Event OnStunMessageReceived As Action(Of STUNMessage, IPEndPoint, Boolean)
        Friend Event OnOtherPacket As Action(Of Byte(), Integer, IPEndPoint)
        Private _closed As Boolean

        Public Sub New(bindAddress As IPAddress)
            RtpSocket = New Socket(bindAddress.AddressFamily, SocketType.Dgram, ProtocolType.Udp)
            RtpSocket.Bind(New IPEndPoint(bindAddress, 0))
            RTPPort = CType(RtpSocket.LocalEndPoint, IPEndPoint).Port
            Candidates.Add(New RTCIceCandidate(RTCIceProtocol.udp, bindAddress, CUShort(RTPPort), RTCIceCandidateType.host) With {.sdpMid = "0", .sdpMLineIndex = 0US})
            Dim t As New Thread(AddressOf ReceiveLoop) With {.IsBackground = True, .Name = "RtpIceChannel " & RTPPort}
            t.Start()
        End Sub

        Public ReadOnly Property IsDualMode As Boolean
            Get
                Return RtpSocket.AddressFamily = AddressFamily.InterNetworkV6 AndAlso RtpSocket.DualMode
            End Get
        End Property

        Friend Sub Send(data As Byte(), destination As IPEndPoint)
            If _closed OrElse destination Is Nothing Then Return
            Try
                RtpSocket.SendTo(data, destination)
            Catch ex As SocketException
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        Private Sub ReceiveLoop()
            Dim buf(65535) As Byte
            While Not _closed
                Dim from As EndPoint = New IPEndPoint(If(RtpSocket.AddressFamily = AddressFamily.InterNetwork, IPAddress.Any, IPAddress.IPv6Any), 0)
                Dim n As Integer
                Try
                    n = RtpSocket.ReceiveFrom(buf, from)
                Catch ex As SocketException
                    If _closed Then Return
                    Continue While
                Catch ex As ObjectDisposedException
                    Return
                End Try
                Dim ep = CType(from, IPEndPoint)
                Try
                    If n >= 20 AndAlso buf(0) < 2 Then
                        Dim msg = STUNMessage.ParseSTUNMessage(buf, n)
                        If msg Is Nothing Then Continue While
                        If msg.Header.MessageType = STUNMessageTypesEnum.BindingRequest Then
                            Dim reply As New STUNMessage(STUNMessageTypesEnum.BindingSuccessResponse)
                            reply.Header.TransactionId = msg.Header.TransactionId
                            reply.AddXORMappedAddressAttribute(ep)
                            Send(reply.ToByteBuffer(Nothing, True), ep)
                        End If
                        RaiseEvent OnStunMessageReceived(msg, ep, False)
                    ElseIf n > 0 Then
                        Dim copy(n - 1) As Byte
                        Buffer.BlockCopy(buf, 0, copy, 0, n)
                        RaiseEvent OnOtherPacket(copy, n, ep)
                    End If
                Catch
                    ' A handler fault must not end the receive loop.
                End Try
            End While
        End Sub

        Public Sub Close()
            _closed = True
            Try
                RtpSocket.Close()
            Catch
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class RTCDataChannel
        Private ReadOnly _pc As RTCPeerConnection

        Public ReadOnly Property label As String
        Public ReadOnly Property id As UShort?
        Public Property readyState As RTCDataChannelState = RTCDataChannelState.connecting
        Public Event onopen As Action
        Public Event onclose As Action
        Public Event onmessage As Action(Of RTCDataChannel, DataChannelPayloadProtocols, Byte())

        Friend Sub New(pc As RTCPeerConnection, label As String, id As UShort)
            _pc = pc
            Me.label = label
            Me.id = id
        End Sub

        ''' <summary>Bytes waiting to go out: always 0, a datagram is handed to the socket at once.</summary>
        Public ReadOnly Property bufferedAmount As ULong
            Get
                Return 0UL
            End Get
        End Property

        Public Sub send(message As String)
            SendFrame(DataChannelPayloadProtocols.WebRTC_String, Encoding.UTF8.GetBytes(If(message, "")))
        End Sub

        Public Sub send(data As Byte())
            SendFrame(DataChannelPayloadProtocols.WebRTC_Binary, data)
        End Sub

        Private Sub SendFrame(protocol As DataChannelPayloadProtocols, data As Byte())
            If readyState <> RTCDataChannelState.open Then Throw New InvalidOperationException($"Data channel '{label}' is not open.")
            _pc.SendDataChannelFrame(RTCPeerConnection.FrameMessage, id.Value, CByte(protocol), data)
        End Sub

        Public Sub close()
            If readyState = RTCDataChannelState.closed Then Return
            If readyState = RTCDataChannelState.open Then _pc.SendDataChannelFrame(RTCPeerConnection.FrameClose, id.Value, 0, Nothing)
            SetClosed()
        End Sub

        Friend Sub SetOpen()
            If readyState = RTCDataChannelState.open Then Return
            readyState = RTCDataChannelState.open
            RaiseEvent onopen()
        End Sub

        Friend Sub SetClosed()
            If readyState = RTCDataChannelState.closed Then Return
            readyState = RTCDataChannelState.closed
            RaiseEvent onclose()
        End Sub

        Friend Sub Deliver(protocol As Byte, data As Byte())
            RaiseEvent onmessage(Me, CType(protocol, DataChannelPayloadProtocols), data)
        End Sub
    End Class

    Public Class RTCPeerConnection
        Implements IDisposable

        Friend Const FrameOpen As Byte = &HD0, FrameAck As Byte = &HD1, FrameMessage As Byte = &HD2, FrameClose As Byte = &HD3, FrameBye As Byte = &HD4
        Private Const AudioPayloadType As Integer = 111

        Private ReadOnly _channel As RtpIceChannel
        Private ReadOnly _sync As New Object()
        Private ReadOnly _dataChannels As New Dictionary(Of UShort, RTCDataChannel)()
        Private ReadOnly _ssrc As UInteger = CUInt(New Random().Next(1, Integer.MaxValue))
        Private _localDescription As RTCSessionDescriptionInit
        Private _remoteDescription As RTCSessionDescriptionInit
        Private _remoteEndPoint As IPEndPoint
        Private _isOfferer As Boolean
        Private _nextStreamId As Integer = -1
        Private _checking As Boolean
        Private _seq As UShort
        Private _timestamp As UInteger
        Private _received As Long, _highestSeq As Integer = -1

        Public Property connectionState As RTCPeerConnectionState = RTCPeerConnectionState.new
        Public Property iceConnectionState As RTCIceConnectionState = RTCIceConnectionState.new
        Public Event onconnectionstatechange As Action(Of RTCPeerConnectionState)
        Public Event oniceconnectionstatechange As Action(Of RTCIceConnectionState)
        Public Event onicecandidate As Action(Of RTCIceCandidate)
        Public Event ondatachannel As Action(Of RTCDataChannel)
        Public Event OnRtpPacketReceived As Action(Of IPEndPoint, SDPMediaTypesEnum, RTPPacket)
        Public Event OnReceiveReport As Action(Of IPEndPoint, SDPMediaTypesEnum, RTCPCompoundPacket)

        Public Sub New()
            _channel = New RtpIceChannel(IPAddress.Loopback)
            AddHandler _channel.OnStunMessageReceived, AddressOf OnStun
            AddHandler _channel.OnOtherPacket, AddressOf OnPacket
        End Sub

        Public Function GetRtpChannel() As RtpIceChannel
            Return _channel
        End Function

        Public Function createOffer(Optional options As RTCOfferOptions = Nothing) As RTCSessionDescriptionInit
            _isOfferer = True
            Return New RTCSessionDescriptionInit With {.type = RTCSdpType.offer, .sdp = BuildSdp()}
        End Function

        Public Function createAnswer(Optional options As RTCAnswerOptions = Nothing) As RTCSessionDescriptionInit
            Return New RTCSessionDescriptionInit With {.type = RTCSdpType.answer, .sdp = BuildSdp()}
        End Function

        Private Function BuildSdp() As String
            Dim host = _channel.Candidates(0)
            Dim sb As New StringBuilder()
            sb.Append("v=0" & vbCrLf & "o=- " & _ssrc & " 2 IN IP4 " & host.address & vbCrLf & "s=-" & vbCrLf & "t=0 0" & vbCrLf)
            sb.Append("m=audio " & host.port & " RTP/AVP " & AudioPayloadType & vbCrLf & "c=IN IP4 " & host.address & vbCrLf)
            sb.Append("a=rtpmap:" & AudioPayloadType & " opus/48000/2" & vbCrLf & "a=mid:0" & vbCrLf & "a=sendrecv" & vbCrLf)
            sb.Append("a=candidate:" & host.candidate & vbCrLf)
            sb.Append("m=application " & host.port & " UDP/DTLS/SCTP webrtc-datachannel" & vbCrLf & "c=IN IP4 " & host.address & vbCrLf & "a=mid:1" & vbCrLf)
            Return sb.ToString()
        End Function

        Public Function setLocalDescription(init As RTCSessionDescriptionInit) As Task
            _localDescription = init
            ' Gathering: the host candidate, then the end-of-gathering Nothing, raised off the caller's thread.
            Task.Run(Sub()
                         RaiseEvent onicecandidate(_channel.Candidates(0))
                         RaiseEvent onicecandidate(Nothing)
                     End Sub)
            StartChecksIfReady()
            Return Task.CompletedTask
        End Function

        Public Function setRemoteDescription(init As RTCSessionDescriptionInit) As SetDescriptionResultEnum
            If init Is Nothing OrElse String.IsNullOrWhiteSpace(init.sdp) OrElse Not init.sdp.Contains("m=") Then Return SetDescriptionResultEnum.Error
            _remoteDescription = init
            If init.type = RTCSdpType.offer Then _isOfferer = False
            For Each line In init.sdp.Replace(vbCrLf, vbLf).Split(CChar(vbLf))
                If line.StartsWith("a=candidate:") Then
                    Dim c = RTCIceCandidate.Parse(line)
                    If c IsNot Nothing AndAlso c.protocol = RTCIceProtocol.udp AndAlso _remoteEndPoint Is Nothing Then _remoteEndPoint = New IPEndPoint(IPAddress.Parse(c.address), c.port)
                End If
            Next
            StartChecksIfReady()
            Return SetDescriptionResultEnum.OK
        End Function

        Public Sub addIceCandidate(init As RTCIceCandidateInit)
            Dim c = RTCIceCandidate.Parse(init?.candidate)
            If c Is Nothing OrElse c.protocol <> RTCIceProtocol.udp Then Return
            If _remoteEndPoint Is Nothing Then _remoteEndPoint = New IPEndPoint(IPAddress.Parse(c.address), c.port)
            StartChecksIfReady()
        End Sub

        Public Function createDataChannel(label As String, Optional init As RTCDataChannelInit = Nothing) As Task(Of RTCDataChannel)
            Dim dc As RTCDataChannel
            SyncLock _sync
                ' Even stream ids for the offerer, odd for the answerer, so the two never collide.
                If _nextStreamId < 0 Then _nextStreamId = If(_isOfferer OrElse _remoteDescription Is Nothing, 0, 1)
                dc = New RTCDataChannel(Me, label, CUShort(_nextStreamId))
                _nextStreamId += 2
                _dataChannels(dc.id.Value) = dc
            End SyncLock
            If connectionState = RTCPeerConnectionState.connected Then AnnounceChannel(dc)
            Return Task.FromResult(dc)
        End Function

        ''' <summary>Sends one RTP audio packet; the timestamp advances by the duration in RTP units.</summary>
        Public Sub SendAudio(durationRtpUnits As UInteger, sample As Byte())
            If connectionState <> RTCPeerConnectionState.connected OrElse sample Is Nothing Then Return
            Dim p As New RTPPacket With {.Payload = sample}
            SyncLock _sync
                p.Header.PayloadType = AudioPayloadType
                p.Header.SequenceNumber = _seq
                p.Header.Timestamp = _timestamp
                p.Header.SyncSource = _ssrc
                _seq = CUShort((_seq + 1) And &HFFFF)
                _timestamp += durationRtpUnits
            End SyncLock
            _channel.Send(p.GetBytes(), _remoteEndPoint)
        End Sub

        Private Sub StartChecksIfReady()
            SyncLock _sync
                If _checking OrElse _localDescription Is Nothing OrElse _remoteDescription Is Nothing OrElse _remoteEndPoint Is Nothing Then Return
                _checking = True
            End SyncLock
            SetIceState(RTCIceConnectionState.checking)
            SetState(RTCPeerConnectionState.connecting)
            Task.Run(AddressOf RunChecksAsync)
        End Sub

        Private Async Function RunChecksAsync() As Task
            ' One binding request every 100 ms until a success response arrives, for up to 10 s.
            For attempt = 1 To 100
                If iceConnectionState <> RTCIceConnectionState.checking Then Return
                Dim req As New STUNMessage(STUNMessageTypesEnum.BindingRequest)
                Call New Random().NextBytes(req.Header.TransactionId)
                _channel.Send(req.ToByteBuffer(Nothing, True), _remoteEndPoint)
                Await Task.Delay(100).ConfigureAwait(False)
            Next
            If iceConnectionState = RTCIceConnectionState.checking Then
                SetIceState(RTCIceConnectionState.failed)
                SetState(RTCPeerConnectionState.failed)
            End If
        End Function

        Private Sub OnStun(msg As STUNMessage, source As IPEndPoint, relayed As Boolean)
            If msg.Header.MessageType <> STUNMessageTypesEnum.BindingSuccessResponse OrElse iceConnectionState <> RTCIceConnectionState.checking Then Return
            If _remoteEndPoint Is Nothing OrElse Not source.Equals(_remoteEndPoint) Then Return
            SetIceState(RTCIceConnectionState.connected)
            SetState(RTCPeerConnectionState.connected)
            Dim pending As List(Of RTCDataChannel)
            SyncLock _sync
                pending = _dataChannels.Values.ToList()
            End SyncLock
            For Each dc In pending
                AnnounceChannel(dc)
            Next
            Task.Run(AddressOf RunReceiverReportsAsync)
        End Sub

        Private Sub AnnounceChannel(dc As RTCDataChannel)
            SendDataChannelFrame(FrameOpen, dc.id.Value, 0, Encoding.UTF8.GetBytes(dc.label))
        End Sub

        Friend Sub SendDataChannelFrame(kind As Byte, streamId As UShort, protocol As Byte, data As Byte())
            Dim len = If(data Is Nothing, 0, data.Length)
            If len > 65000 Then Throw New InvalidOperationException("Data-channel message too large for one datagram.")
            Dim frame(3 + len) As Byte
            frame(0) = kind : frame(1) = CByte(streamId >> 8) : frame(2) = CByte(streamId And &HFF) : frame(3) = protocol
            If len > 0 Then Buffer.BlockCopy(data, 0, frame, 4, len)
            _channel.Send(frame, _remoteEndPoint)
        End Sub

        Private Sub OnPacket(buf As Byte(), n As Integer, source As IPEndPoint)
            If _remoteEndPoint Is Nothing OrElse Not source.Equals(_remoteEndPoint) Then Return
            If buf(0) >= &HD0 AndAlso buf(0) <= &HD4 Then
                If buf(0) = FrameBye Then
                    SetIceState(RTCIceConnectionState.disconnected)
                    SetState(RTCPeerConnectionState.disconnected)
                    Return
                End If
                If n < 4 Then Return
                Dim streamId = CUShort(buf(1) * 256 + buf(2))
                Dim data(n - 5) As Byte
                Buffer.BlockCopy(buf, 4, data, 0, n - 4)
                Dim dc As RTCDataChannel = Nothing
                SyncLock _sync
                    _dataChannels.TryGetValue(streamId, dc)
                End SyncLock
                Select Case buf(0)
                    Case FrameOpen
                        If dc Is Nothing Then
                            dc = New RTCDataChannel(Me, Encoding.UTF8.GetString(data), streamId)
                            SyncLock _sync
                                _dataChannels(streamId) = dc
                            End SyncLock
                            dc.readyState = RTCDataChannelState.open
                            RaiseEvent ondatachannel(dc)
                        End If
                        SendDataChannelFrame(FrameAck, streamId, 0, Nothing)
                    Case FrameAck
                        dc?.SetOpen()
                    Case FrameMessage
                        dc?.Deliver(buf(3), data)
                    Case FrameClose
                        dc?.SetClosed()
                End Select
            ElseIf n >= 8 AndAlso (buf(0) And &HC0) = &H80 AndAlso buf(1) = 201 Then
                Dim report = RTCPCompoundPacket.Parse(buf, n)
                If report IsNot Nothing Then RaiseEvent OnReceiveReport(source, SDPMediaTypesEnum.audio, report)
            ElseIf n >= 12 AndAlso (buf(0) And &HC0) = &H80 Then
                Dim p = RTPPacket.Parse(buf, n)
                SyncLock _sync
                    _received += 1
                    _highestSeq = p.Header.SequenceNumber
                End SyncLock
                RaiseEvent OnRtpPacketReceived(source, SDPMediaTypesEnum.audio, p)
            End If
        End Sub

        ''' <summary>Every 5 s while connected and audio arrives: a receiver report of what came in.</summary>
        Private Async Function RunReceiverReportsAsync() As Task
            Dim lastReceived As Long = 0, lastHighest As Integer = -1
            While connectionState = RTCPeerConnectionState.connected
                Await Task.Delay(5000).ConfigureAwait(False)
                Dim received As Long, highest As Integer
                SyncLock _sync
                    received = _received : highest = _highestSeq
                End SyncLock
                If highest < 0 OrElse received = lastReceived Then Continue While
                Dim expected = If(lastHighest < 0, received, (highest - lastHighest + 65536) Mod 65536)
                Dim lost = Math.Max(0L, expected - (received - lastReceived))
                Dim fraction = If(expected > 0, CByte(Math.Min(255L, lost * 256 \ expected)), CByte(0))
                lastReceived = received : lastHighest = highest
                Dim rr As New RTCPReceiverReport With {.SSRC = _ssrc}
                rr.ReceptionReports.Add(New ReceptionReportSample With {.FractionLost = fraction, .PacketsLost = CInt(lost), .ExtendedHighestSequenceNumber = CUInt(highest)})
                _channel.Send(New RTCPCompoundPacket With {.ReceiverReport = rr}.GetBytes(), _remoteEndPoint)
            End While
        End Function

        Private Sub SetState(state As RTCPeerConnectionState)
            If connectionState = state Then Return
            connectionState = state
            RaiseEvent onconnectionstatechange(state)
        End Sub

        Private Sub SetIceState(state As RTCIceConnectionState)
            If iceConnectionState = state Then Return
            iceConnectionState = state
            RaiseEvent oniceconnectionstatechange(state)
        End Sub

        Public Sub close()
            If connectionState = RTCPeerConnectionState.closed Then Return
            If connectionState = RTCPeerConnectionState.connected Then _channel.Send(New Byte() {FrameBye}, _remoteEndPoint)
            Dim all As List(Of RTCDataChannel)
            SyncLock _sync
                all = _dataChannels.Values.ToList()
            End SyncLock
            For Each dc In all
                dc.SetClosed()
            Next
            iceConnectionState = RTCIceConnectionState.closed
            SetState(RTCPeerConnectionState.closed)
            _channel.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            close()
        End Sub
    End Class

End Namespace
