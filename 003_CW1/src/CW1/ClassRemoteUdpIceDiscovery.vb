Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Threading
Imports SIPSorcery.Net

Namespace CW1
''' <summary>
''' Class representing remote Udp Ice Discovery in the client.
''' </summary>
Friend NotInheritable Class ClassRemoteUdpIceDiscovery
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Checks whether the candidate is server-reflexive over TCP.
    ''' </summary>
    Friend Shared Function IsStreamReflexive(candidate As RTCIceCandidate) As Boolean
        Return candidate.type = RTCIceCandidateType.srflx AndAlso
               candidate.IceServer IsNot Nothing AndAlso
               candidate.IceServer.Protocol = ProtocolType.Tcp
    End Function


    ''' <summary>
    ''' Removes from the SDP the server-reflexive TCP candidate lines that are not also
    ''' among the other candidates. Does not rebuild the SDP. Only skips candidate lines.
    ''' </summary>
    ''' <param name="sdp">SDP from the browser.</param>
    ''' <param name="candidates">Real sender candidates.</param>
    ''' <param name="discovered">Candidate discovered over UDP, kept in the SDP if present.</param>
    Friend Shared Function FilterLocalSdp(sdp As String, candidates As IEnumerable(Of RTCIceCandidate), Optional discovered As RTCIceCandidate = Nothing) As String
        Dim presente As New HashSet(Of String)(StringComparer.Ordinal)
        Dim aAjouter As New HashSet(Of String)(StringComparer.Ordinal)

        For Each candidate As RTCIceCandidate In candidates
            Dim ligne As String = "a=candidate:" & candidate.candidate
            If IsStreamReflexive(candidate) Then
                presente.Add(ligne)
            Else
                aAjouter.Add(ligne)
            End If
        Next

        If discovered IsNot Nothing Then aAjouter.Add("a=candidate:" & discovered.candidate)
        ' A TCP srflx line that is identical to a kept line or to the discovered candidate stays
        ' in the SDP.
        presente.ExceptWith(aAjouter)

        ' Returning early keeps the original line endings when nothing is removed.
        If presente.Count = 0 Then Return sdp
        ' Lines are compared exactly, and the result always uses CRLF, even for LF-only input.
        Return String.Join(vbCrLf, sdp.Replace(vbCrLf, vbLf).Split(CChar(vbLf)).Where(Function(line) Not presente.Contains(line)))
    End Function

    ''' <summary>
    ''' Tries each STUN server over UDP, the first responding server provides
    ''' the srflx candidate containing our public IP address and port.
    ''' </summary>
    ''' <returns>The srflx candidate, Nothing if no server responds.</returns>
    Friend Shared Async Function DiscoverAsync(channel As RtpIceChannel, servers As IEnumerable(Of RTCIceServer), token As CancellationToken) As Task(Of RTCIceCandidate)
        ' Building the list of udp STUN URIs
        Dim uris As New List(Of STUNUri)()
        For Each server As RTCIceServer In servers
            ' A urls entry may hold several comma-separated URIs; each one is trimmed before
            ' parsing.
            For Each urlBrut As String In server.urls.Split(CChar(","))
                Dim uri As STUNUri = Nothing
                If STUNUri.TryParse(urlBrut.Trim(), uri) _
                    AndAlso uri.Scheme = STUNSchemesEnum.stun _
                    AndAlso uri.Protocol = ProtocolType.Udp Then
                    uris.Add(uri)
                End If
            Next
        Next

        For Each uri As STUNUri In uris.Distinct()
            token.ThrowIfCancellationRequested()
            Dim ep As IPEndPoint
            Try
                ' Each server gets 2 s to resolve. Cancellation is not caught here and propagates
                ' to the caller.
                ep = Await STUNDns.Resolve(uri, False).WaitAsync(TimeSpan.FromSeconds(2), token).ConfigureAwait(False)
            Catch ex As TimeoutException
                Continue For
            Catch ex As SocketException
                Continue For
            End Try
            If ep Is Nothing Then Continue For

            Dim srflxEndPoint As IPEndPoint = Await QueryAsync(channel, ep, token).ConfigureAwait(False)
            If srflxEndPoint IsNot Nothing Then
                ' The candidate is attached to the first media line.
                Return New RTCIceCandidate(RTCIceProtocol.udp, srflxEndPoint.Address, CUShort(srflxEndPoint.Port), RTCIceCandidateType.srflx) With {
                    .sdpMid = "0", .sdpMLineIndex = 0US
                }
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends an RFC 5389 binding request over UDP to a STUN server and waits for the XOR-MAPPED-ADDRESS.
    ''' Waits 500 ms for the response, then retransmits and waits 1 s, then retransmits and waits 1.5 s.
    ''' </summary>
    ''' <returns>Our public IP address and port seen by the server, Nothing if the three attempts fail.</returns>
    Private Shared Async Function QueryAsync(channel As RtpIceChannel, server As IPEndPoint, token As CancellationToken) As Task(Of IPEndPoint)
        ' Binding request with a random transaction id (RFC 5389).
        '
        ' The response arrives through the channel's OnStunMessageReceived event. It is accepted only if it is a
        ' binding success response, not relayed, carries our transaction id and comes from the queried server.
        '
        ' The request is sent from the RTP socket of the channel. On a dual-mode socket an IPv4 server address
        ' is mapped to IPv6 before sending, so that it matches the address family of the socket.
        Dim bindingRequest As New STUNMessage(STUNMessageTypesEnum.BindingRequest)
        bindingRequest.Header.TransactionId = RandomBytes(12)
        Dim buffer As Byte() = bindingRequest.ToByteBuffer(Nothing, True)
        ' Continuations run asynchronously so the awaiting code does not run inline inside the
        ' channel's event handler.
        Dim completion As New TaskCompletionSource(Of IPEndPoint)(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim onResponse As Action(Of STUNMessage, IPEndPoint, Boolean) =
        Sub(message, source, relayed)
            If relayed OrElse message.Header.MessageType <> STUNMessageTypesEnum.BindingSuccessResponse Then Return
            If Not message.Header.TransactionId.SequenceEqual(bindingRequest.Header.TransactionId) Then Return
            ' Both sides are mapped to IPv6 so that an IPv4 server and its IPv4-mapped form on a
            ' dual-mode socket compare equal.
            If source.Port <> server.Port OrElse Not source.Address.MapToIPv6().Equals(server.Address.MapToIPv6()) Then Return

            Dim xorAddr As STUNXORAddressAttribute =
            TryCast((message.Attributes.FirstOrDefault(Function(a) a.AttributeType = STUNAttributeTypesEnum.XORMappedAddress)), STUNXORAddressAttribute)
            If xorAddr IsNot Nothing Then
                ' TrySetResult because retransmissions can bring several matching responses; only
                ' the first one counts.
                completion.TrySetResult(xorAddr.GetIPEndPoint())
            End If
        End Sub

        AddHandler channel.OnStunMessageReceived, onResponse
        Try
            Dim destination As IPEndPoint = server
            If channel.IsDualMode AndAlso server.AddressFamily = AddressFamily.InterNetwork Then
                destination = New IPEndPoint(server.Address.MapToIPv6(), server.Port)
            End If

            For Each delayMs As Integer In {500, 1000, 1500}
                token.ThrowIfCancellationRequested()
                channel.RtpSocket.SendTo(buffer, destination)
                Try
                    ' The same completion is awaited after each send, so a late answer to an
                    ' earlier send is still accepted. The total wait is 0.5 + 1 + 1.5 = 3 s per
                    ' server.
                    Return Await completion.Task.WaitAsync(TimeSpan.FromMilliseconds(delayMs), token).ConfigureAwait(False)
                Catch ex As TimeoutException
                End Try
            Next
        Catch ex As SocketException
        Finally
            ' Runs on every exit, cancellation included, so no handler stays attached to the
            ' channel.
            RemoveHandler channel.OnStunMessageReceived, onResponse
        End Try
        Return Nothing
    End Function
End Class
End Namespace
