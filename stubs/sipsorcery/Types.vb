' Stand-in for the SIPSorcery WebRTC package (not served by the registry): the enums and small
' value types that OpenShack's remote session uses, with SIPSorcery's names.
Imports System.Net
Imports System.Net.Sockets

Namespace SIPSorcery.Net

    Public Enum RTCSdpType
        offer
        answer
    End Enum

    Public Enum SetDescriptionResultEnum
        OK
        [Error]
    End Enum

    Public Enum RTCPeerConnectionState
        [new]
        connecting
        connected
        disconnected
        failed
        closed
    End Enum

    Public Enum RTCIceConnectionState
        [new]
        checking
        connected
        completed
        disconnected
        failed
        closed
    End Enum

    Public Enum RTCIceCandidateType
        host
        srflx
        prflx
        relay
    End Enum

    Public Enum RTCIceProtocol
        udp
        tcp
    End Enum

    Public Enum RTCDataChannelState
        connecting
        open
        closing
        closed
    End Enum

    Public Enum DataChannelPayloadProtocols
        WebRTC_String = 51
        WebRTC_Binary = 53
    End Enum

    Public Enum SDPMediaTypesEnum
        audio
        video
        application
    End Enum

    Public Class RTCOfferOptions
    End Class

    Public Class RTCAnswerOptions
    End Class

    Public Class RTCSessionDescriptionInit
        Public Property type As RTCSdpType
        Public Property sdp As String
    End Class

    Public Class RTCDataChannelInit
        Public Property ordered As Boolean? = True
    End Class

    Public Class RTCIceServer
        ''' <summary>One or more comma-separated stun:/turn: URLs.</summary>
        Public Property urls As String
        Public Property username As String
        Public Property credential As String
    End Class

    Public Class RTCIceCandidateInit
        Public Property candidate As String
        Public Property sdpMid As String
        Public Property sdpMLineIndex As UShort
    End Class

    ''' <summary>An ICE candidate: "foundation component protocol priority address port typ type".</summary>
    Public Class RTCIceCandidate
        Public Property sdpMid As String
        Public Property sdpMLineIndex As UShort
        Public Property foundation As String = "1"
        Public Property protocol As RTCIceProtocol
        Public Property priority As UInteger
        Public Property address As String
        Public Property port As UShort
        Public Property type As RTCIceCandidateType
        ''' <summary>The STUN/TURN server a reflexive or relay candidate came from (Nothing for host).</summary>
        Public Property IceServer As STUNUri

        Public Sub New(protocol As RTCIceProtocol, address As IPAddress, port As UShort, type As RTCIceCandidateType)
            Me.protocol = protocol
            Me.address = address.ToString()
            Me.port = port
            Me.type = type
            Me.priority = CUInt((126 - CInt(type) * 26) * 16777216L + 65535L * 256 + 255)
        End Sub

        Public ReadOnly Property candidate As String
            Get
                Return $"{foundation} 1 {protocol} {priority} {address} {port} typ {type}"
            End Get
        End Property

        Public Function IsEquivalent(other As RTCIceCandidate) As Boolean
            Return other IsNot Nothing AndAlso other.protocol = protocol AndAlso other.type = type AndAlso
                   other.port = port AndAlso String.Equals(other.address, address, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Reads a candidate attribute value (with or without the "candidate:" prefix); Nothing when malformed.</summary>
        Public Shared Function Parse(text As String) As RTCIceCandidate
            If String.IsNullOrWhiteSpace(text) Then Return Nothing
            Dim t = text.Trim()
            If t.StartsWith("a=") Then t = t.Substring(2)
            If t.StartsWith("candidate:") Then t = t.Substring(10)
            Dim parts = t.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length < 8 OrElse parts(6) <> "typ" Then Return Nothing
            Dim ip As IPAddress = Nothing, prt As UShort, proto As RTCIceProtocol, typ As RTCIceCandidateType
            If Not IPAddress.TryParse(parts(4), ip) OrElse Not UShort.TryParse(parts(5), prt) OrElse
               Not [Enum].TryParse(parts(2).ToLowerInvariant(), proto) OrElse Not [Enum].TryParse(parts(7), typ) Then Return Nothing
            Dim c As New RTCIceCandidate(proto, ip, prt, typ) With {.foundation = parts(0)}
            Dim pri As UInteger
            If UInteger.TryParse(parts(3), pri) Then c.priority = pri
            Return c
        End Function

        Public Overrides Function ToString() As String
            Return candidate
        End Function
    End Class

    Public Class RTPHeader
        Public Property Version As Integer = 2
        Public Property PayloadType As Integer
        Public Property SequenceNumber As UShort
        Public Property Timestamp As UInteger
        Public Property SyncSource As UInteger
    End Class

    ''' <summary>An RTP packet: the 12-byte header and the payload.</summary>
    Public Class RTPPacket
        Public Property Header As New RTPHeader()
        Public Property Payload As Byte()

        Public Function GetBytes() As Byte()
            Dim buf(11 + Payload.Length) As Byte
            buf(0) = &H80
            buf(1) = CByte(Header.PayloadType And &H7F)
            buf(2) = CByte(Header.SequenceNumber >> 8) : buf(3) = CByte(Header.SequenceNumber And &HFF)
            WriteUInt32(buf, 4, Header.Timestamp)
            WriteUInt32(buf, 8, Header.SyncSource)
            Buffer.BlockCopy(Payload, 0, buf, 12, Payload.Length)
            Return buf
        End Function

        Public Shared Function Parse(buf As Byte(), length As Integer) As RTPPacket
            Dim p As New RTPPacket()
            p.Header.PayloadType = buf(1) And &H7F
            p.Header.SequenceNumber = CUShort(buf(2) * 256 + buf(3))
            p.Header.Timestamp = ReadUInt32(buf, 4)
            p.Header.SyncSource = ReadUInt32(buf, 8)
            ReDim p.Payload(length - 13)
            Buffer.BlockCopy(buf, 12, p.Payload, 0, length - 12)
            Return p
        End Function

        Friend Shared Sub WriteUInt32(buf As Byte(), offset As Integer, value As UInteger)
            buf(offset) = CByte(value >> 24) : buf(offset + 1) = CByte((value >> 16) And &HFF)
            buf(offset + 2) = CByte((value >> 8) And &HFF) : buf(offset + 3) = CByte(value And &HFF)
        End Sub

        Friend Shared Function ReadUInt32(buf As Byte(), offset As Integer) As UInteger
            Return (CUInt(buf(offset)) << 24) Or (CUInt(buf(offset + 1)) << 16) Or (CUInt(buf(offset + 2)) << 8) Or buf(offset + 3)
        End Function
    End Class

    Public Class ReceptionReportSample
        Public Property SSRC As UInteger
        Public Property FractionLost As Byte
        Public Property PacketsLost As Integer
        Public Property ExtendedHighestSequenceNumber As UInteger
    End Class

    Public Class RTCPReceiverReport
        Public Property SSRC As UInteger
        Public Property ReceptionReports As New List(Of ReceptionReportSample)()
    End Class

    Public Class RTCPSenderReport
        Public Property SSRC As UInteger
        Public Property ReceptionReports As New List(Of ReceptionReportSample)()
    End Class

    ''' <summary>An RTCP compound packet; this stand-in carries one receiver report (RFC 3550 type 201).</summary>
    Public Class RTCPCompoundPacket
        Public Property ReceiverReport As RTCPReceiverReport
        Public Property SenderReport As RTCPSenderReport

        Public Function GetBytes() As Byte()
            Dim rr = ReceiverReport
            Dim buf(7 + 24 * rr.ReceptionReports.Count) As Byte
            buf(0) = CByte(&H80 Or rr.ReceptionReports.Count)
            buf(1) = 201
            Dim words = buf.Length \ 4 - 1
            buf(2) = CByte(words >> 8) : buf(3) = CByte(words And &HFF)
            RTPPacket.WriteUInt32(buf, 4, rr.SSRC)
            For i = 0 To rr.ReceptionReports.Count - 1
                Dim r = rr.ReceptionReports(i), o = 8 + 24 * i
                RTPPacket.WriteUInt32(buf, o, r.SSRC)
                RTPPacket.WriteUInt32(buf, o + 4, (CUInt(r.FractionLost) << 24) Or (CUInt(Math.Max(0, r.PacketsLost)) And &HFFFFFFUI))
                RTPPacket.WriteUInt32(buf, o + 8, r.ExtendedHighestSequenceNumber)
            Next
            Return buf
        End Function

        Public Shared Function Parse(buf As Byte(), length As Integer) As RTCPCompoundPacket
            If length < 8 OrElse buf(1) <> 201 Then Return Nothing
            Dim rr As New RTCPReceiverReport With {.SSRC = RTPPacket.ReadUInt32(buf, 4)}
            For i = 0 To (buf(0) And &H1F) - 1
                Dim o = 8 + 24 * i
                If o + 12 > length Then Exit For
                rr.ReceptionReports.Add(New ReceptionReportSample With {
                    .SSRC = RTPPacket.ReadUInt32(buf, o), .FractionLost = buf(o + 4),
                    .PacketsLost = CInt(RTPPacket.ReadUInt32(buf, o + 4) And &HFFFFFFUI),
                    .ExtendedHighestSequenceNumber = RTPPacket.ReadUInt32(buf, o + 8)})
            Next
            Return New RTCPCompoundPacket With {.ReceiverReport = rr}
        End Function
    End Class

End Namespace
