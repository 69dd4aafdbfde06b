' Stand-in for the SIPSorcery WebRTC package (not served by the registry): the STUN pieces
' (RFC 5389 binding request/response with XOR-MAPPED-ADDRESS and FINGERPRINT), URI and DNS.
Imports System.Net
Imports System.Net.Sockets

Namespace SIPSorcery.Net

    Public Enum STUNMessageTypesEnum As UShort
        BindingRequest = &H1
        BindingSuccessResponse = &H101
        BindingErrorResponse = &H111
    End Enum

    Public Enum STUNAttributeTypesEnum As UShort
        MappedAddress = &H1
        XORMappedAddress = &H20
        FingerPrint = &H8028
    End Enum

    Public Enum STUNSchemesEnum
        stun
        stuns
        turn
        turns
    End Enum

    Public Class STUNHeader
        Public Const MAGIC_COOKIE As UInteger = &H2112A442UI
        Public Property MessageType As STUNMessageTypesEnum
        Public Property TransactionId As Byte() = New Byte(11) {}
    End Class

    Public Class STUNAttribute
        Public Property AttributeType As STUNAttributeTypesEnum
        Public Property Value As Byte()

        Public Sub New(type As STUNAttributeTypesEnum, value As Byte())
            AttributeType = type
            Me.Value = value
        End Sub
    End Class

    ''' <summary>XOR-MAPPED-ADDRESS: the address the server saw, XORed with the magic cookie (and transaction id for IPv6).</summary>
    Public Class STUNXORAddressAttribute
        Inherits STUNAttribute

        Private ReadOnly _endPoint As IPEndPoint

        Public Sub New(endPoint As IPEndPoint, transactionId As Byte())
            MyBase.New(STUNAttributeTypesEnum.XORMappedAddress, Nothing)
            _endPoint = endPoint
            Dim addr = endPoint.Address.GetAddressBytes()
            Dim v(3 + addr.Length) As Byte
            v(1) = If(addr.Length = 4, 1, 2)
            Dim xport = endPoint.Port Xor (STUNHeader.MAGIC_COOKIE >> 16)
            v(2) = CByte(xport >> 8) : v(3) = CByte(xport And &HFF)
            Dim mask = XorMask(transactionId)
            For i = 0 To addr.Length - 1
                v(4 + i) = addr(i) Xor mask(i)
            Next
            Value = v
        End Sub

        Friend Shared Function FromValue(v As Byte(), transactionId As Byte()) As STUNXORAddressAttribute
            Dim port = ((v(2) * 256 + v(3)) Xor (STUNHeader.MAGIC_COOKIE >> 16))
            Dim mask = XorMask(transactionId)
            Dim addr(v.Length - 5) As Byte
            For i = 0 To addr.Length - 1
                addr(i) = v(4 + i) Xor mask(i)
            Next
            Return New STUNXORAddressAttribute(New IPEndPoint(New IPAddress(addr), CInt(port)), transactionId)
        End Function

        Private Shared Function XorMask(transactionId As Byte()) As Byte()
            Dim m(15) As Byte
            m(0) = &H21 : m(1) = &H12 : m(2) = &HA4 : m(3) = &H42
            Buffer.BlockCopy(transactionId, 0, m, 4, 12)
            Return m
        End Function

        Public Function GetIPEndPoint() As IPEndPoint
            Return _endPoint
        End Function
    End Class

    Public Class STUNMessage
        Public Property Header As New STUNHeader()
        Public Property Attributes As New List(Of STUNAttribute)()

        Public Sub New(type As STUNMessageTypesEnum)
            Header.MessageType = type
        End Sub

        Public Sub AddXORMappedAddressAttribute(endPoint As IPEndPoint)
            Attributes.Add(New STUNXORAddressAttribute(endPoint, Header.TransactionId))
        End Sub

        ''' <summary>The wire form; no MESSAGE-INTEGRITY is written (the key is not used here).</summary>
        Public Function ToByteBuffer(messageIntegrityKey As Byte(), addFingerprint As Boolean) As Byte()
            Dim body As New List(Of Byte)()
            For Each a In Attributes
                AppendAttribute(body, a.AttributeType, a.Value)
            Next
            Dim len = body.Count + If(addFingerprint, 8, 0)
            Dim buf As New List(Of Byte) From {CByte(CUShort(Header.MessageType) >> 8), CByte(CUShort(Header.MessageType) And &HFF), CByte(len >> 8), CByte(len And &HFF), &H21, &H12, &HA4, &H42}
            buf.AddRange(Header.TransactionId)
            buf.AddRange(body)
            If addFingerprint Then
                Dim crc = Crc32(buf.ToArray()) Xor &H5354554EUI
                AppendAttribute(buf, STUNAttributeTypesEnum.FingerPrint, New Byte() {CByte(crc >> 24), CByte((crc >> 16) And &HFF), CByte((crc >> 8) And &HFF), CByte(crc And &HFF)})
            End If
            Return buf.ToArray()
        End Function

        Private Shared Sub AppendAttribute(buf As List(Of Byte), type As STUNAttributeTypesEnum, value As Byte())
            buf.Add(CByte(CUShort(type) >> 8)) : buf.Add(CByte(CUShort(type) And &HFF))
            buf.Add(CByte(value.Length >> 8)) : buf.Add(CByte(value.Length And &HFF))
            buf.AddRange(value)
            While buf.Count Mod 4 <> 0
                buf.Add(0)
            End While
        End Sub

        ''' <summary>Reads a STUN message; Nothing when the buffer holds none.</summary>
        Public Shared Function ParseSTUNMessage(buf As Byte(), length As Integer) As STUNMessage
            If length < 20 OrElse buf(4) <> &H21 OrElse buf(5) <> &H12 OrElse buf(6) <> &HA4 OrElse buf(7) <> &H42 Then Return Nothing
            Dim msg As New STUNMessage(CType(CUShort(buf(0) * 256 + buf(1)), STUNMessageTypesEnum))
            Buffer.BlockCopy(buf, 8, msg.Header.TransactionId, 0, 12)
            Dim pos = 20
            Dim [end] = Math.Min(length, 20 + buf(2) * 256 + buf(3))
            While pos + 4 <= [end]
                Dim type = CType(CUShort(buf(pos) * 256 + buf(pos + 1)), STUNAttributeTypesEnum)
                Dim len = buf(pos + 2) * 256 + buf(pos + 3)
                If pos + 4 + len > [end] Then Exit While
                Dim v(len - 1) As Byte
                Buffer.BlockCopy(buf, pos + 4, v, 0, len)
                If type = STUNAttributeTypesEnum.XORMappedAddress AndAlso len >= 8 Then
                    msg.Attributes.Add(STUNXORAddressAttribute.FromValue(v, msg.Header.TransactionId))
                Else
                    msg.Attributes.Add(New STUNAttribute(type, v))
                End If
                pos += 4 + ((len + 3) And Not 3)
            End While
            Return msg
        End Function

        Private Shared Function Crc32(data As Byte()) As UInteger
            Dim crc = &HFFFFFFFFUI
            For Each b In data
                crc = crc Xor b
                For k = 0 To 7
                    crc = If((crc And 1UI) <> 0, (crc >> 1) Xor &HEDB88320UI, crc >> 1)
                Next
            Next
            Return Not crc
        End Function
    End Class

    ''' <summary>A stun:/turn: URI, e.g. "stun:127.0.0.1:3478" or "turn:host?transport=tcp".</summary>
    Public Class STUNUri
        Public Property Scheme As STUNSchemesEnum
        Public Property Host As String
        Public Property Port As Integer
        Public Property Protocol As ProtocolType = ProtocolType.Udp

        Public Shared Function TryParse(text As String, ByRef uri As STUNUri) As Boolean
            uri = Nothing
            If String.IsNullOrWhiteSpace(text) OrElse Not text.Contains(":") Then Return False
            Dim colon = text.IndexOf(":"c)
            Dim scheme As STUNSchemesEnum
            If Not [Enum].TryParse(text.Substring(0, colon).ToLowerInvariant(), scheme) Then Return False
            Dim rest = text.Substring(colon + 1)
            Dim proto = If(scheme = STUNSchemesEnum.stuns OrElse scheme = STUNSchemesEnum.turns, ProtocolType.Tcp, ProtocolType.Udp)
            Dim q = rest.IndexOf("?"c)
            If q >= 0 Then
                If rest.Substring(q).ToLowerInvariant().Contains("transport=tcp") Then proto = ProtocolType.Tcp
                rest = rest.Substring(0, q)
            End If
            Dim port = If(scheme = STUNSchemesEnum.stuns OrElse scheme = STUNSchemesEnum.turns, 5349, 3478)
            Dim host = rest
            Dim pc = rest.LastIndexOf(":"c)
            If pc > 0 AndAlso rest.IndexOf("]"c) < pc Then
                If Not Integer.TryParse(rest.Substring(pc + 1), port) Then Return False
                host = rest.Substring(0, pc)
            End If
            If host.Length = 0 Then Return False
            uri = New STUNUri With {.Scheme = scheme, .Host = host.Trim("["c, "]"c), .Port = port, .Protocol = proto}
            Return True
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim o = TryCast(obj, STUNUri)
            Return o IsNot Nothing AndAlso o.Scheme = Scheme AndAlso o.Port = Port AndAlso o.Protocol = Protocol AndAlso String.Equals(o.Host, Host, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return (If(Host, "").ToLowerInvariant() & ":" & Port & ":" & Protocol).GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return $"{Scheme}:{Host}:{Port}"
        End Function
    End Class

    Public NotInheritable Class STUNDns
        Private Sub New()
        End Sub

        Public Shared Async Function Resolve(uri As STUNUri, Optional preferIPv6 As Boolean = False) As Task(Of IPEndPoint)
            Dim ip As IPAddress = Nothing
            If Not IPAddress.TryParse(uri.Host, ip) Then
                Dim all = Await Dns.GetHostAddressesAsync(uri.Host).ConfigureAwait(False)
                ip = all.FirstOrDefault(Function(a) a.AddressFamily = If(preferIPv6, AddressFamily.InterNetworkV6, AddressFamily.InterNetwork))
                If ip Is Nothing Then ip = all.FirstOrDefault()
            End If
            Return If(ip Is Nothing, Nothing, New IPEndPoint(ip, uri.Port))
        End Function
    End Class

End Namespace
