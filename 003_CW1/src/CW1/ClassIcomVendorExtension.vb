Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace CW1
''' <summary>
''' Icom vendor extension: CI-V frames sent through rigctld's raw command (W) for what Hamlib does
''' not reach: the advanced noise blanker (1A 05), DIGI-SEL (16 4E / 14 13), IP+ (16 65), the main
''' antenna (29 00 12) and VFO B's frequency (25 01) on the models whose guide lists them.
''' </summary>
Public Class ClassIcomVendorExtension
    Inherits ClassRigVendorExtensionBase

    Private Const Controller As Byte = &HE0
    Private Const TimeoutMs As Integer = 1500
    Private Const Lf As String = ChrW(10)
    Public Const DigiSelSubCommand As Byte = &H4E
    Public Const IpPlusSubCommand As Byte = &H65

    ''' <summary>1A 05 addresses of NB depth and width, and the depth style (0: depth 1..10 sent as 0..9, 1: as 1..10).</summary>
    Private Shared ReadOnly NoiseBlankerMap As New Dictionary(Of String, (DepthHigh As Byte, DepthLow As Byte, WidthHigh As Byte, WidthLow As Byte, DepthStyle As Integer)) From {
        {"IC-7760", (&H3, &H63, &H3, &H64, 0)},
        {"IC-7610", (&H2, &H90, &H2, &H91, 0)}}
    Private Shared ReadOnly DigiSelModels As String() = {"IC-7610", "IC-7760"}
    Private Shared ReadOnly IpPlusModels As String() = {"IC-7300", "IC-7300MK2", "IC-7610", "IC-7760"}
    Private Shared ReadOnly VfoBFrequencyModels As String() = {"IC-705", "IC-7300", "IC-7300MK2", "IC-7610", "IC-7760"}
    ''' <summary>The factory CI-V address of each model.</summary>
    Private Shared ReadOnly DefaultCivAddress As New Dictionary(Of String, Byte) From {
        {"IC-705", &HA4}, {"IC-7300", &H94}, {"IC-7300MK2", &HB6}, {"IC-7610", &H98}, {"IC-7760", &HB2}, {"IC-9700", &HA2}}

    Private _model As String = ""
    Private _hub As ClassRigctldCommandHub
    Private _civAddr As Byte?
    Private _civEchoBack As Boolean?

    Public Overrides ReadOnly Property ExtensionKey As String
        Get
            Return "Icom-CIV"
        End Get
    End Property

    Public Overrides ReadOnly Property Priority As Integer
        Get
            Return 10
        End Get
    End Property

    Public Overrides Function Matches(dumpCaps As ClassDumpCapsInfo) As Boolean
        _hub = Nothing
        _civAddr = Nothing
        _civEchoBack = Nothing
        _model = If(MatchManufacturer(dumpCaps, "Icom"), If(dumpCaps.ModelName, "").Trim(), "")
        Return MatchManufacturer(dumpCaps, "Icom")
    End Function

    Public Overrides ReadOnly Property SupportsNoiseBlankerShape As Boolean
        Get
            Return NoiseBlankerMap.ContainsKey(_model)
        End Get
    End Property

    Public ReadOnly Property SupportsDigiSel As Boolean
        Get
            Return DigiSelModels.Contains(_model)
        End Get
    End Property

    Public ReadOnly Property SupportsIpPlus As Boolean
        Get
            Return IpPlusModels.Contains(_model)
        End Get
    End Property

    Public ReadOnly Property SupportsVfoBFrequency As Boolean
        Get
            Return VfoBFrequencyModels.Contains(_model)
        End Get
    End Property

    ''' <summary>Only the IC-7760's guide lets both VFOs be written while it transmits.</summary>
    Public ReadOnly Property WritesVfosWhileTransmitting As Boolean
        Get
            Return _model = "IC-7760"
        End Get
    End Property

#Region "Hub hooks"

    ''' <summary>Learns the CI-V address and whether the bus echoes, with one frequency read.</summary>
    Public Overrides Async Function PrimeCacheAsync(hub As ClassRigctldCommandHub) As Task
        If hub Is Nothing Then Return
        _hub = hub
        Dim address As Byte
        If Not DefaultCivAddress.TryGetValue(_model, address) Then Return
        _civAddr = address
        Dim reply = Await SendFrameAsync(hub, New Byte() {&HFE, &HFE, address, Controller, &H3, &HFD}, 17).ConfigureAwait(False)
        If reply Is Nothing OrElse reply.Length = 0 Then Return
        _civEchoBack = reply.Length >= 6 AndAlso reply(2) = address AndAlso reply(3) = Controller
        hub.LogVendorExtensionEvent(ExtensionKey, "EXT-PRIME", $"{_model} at CI-V {address:X2}, echo {If(_civEchoBack.Value, "on", "off")}")
    End Function

    ''' <summary>VFO B with 25 01 while receiving; both VFOs while transmitting where the guide allows it.</summary>
    Public Overrides Function ClaimsHubCommand(semanticCommand As String) As Boolean
        Dim target As Byte, hz As Long
        If Not TryParseVfoFrequencySet(semanticCommand, target, hz) Then Return False
        If _hub Is Nothing OrElse Not _civAddr.HasValue OrElse Not _civEchoBack.HasValue OrElse Not SupportsVfoBFrequency Then Return False
        If _hub.IsTransmitting Then Return WritesVfosWhileTransmitting
        Return target = 1
    End Function

    Public Overrides Async Function HandleHubCommandAsync(semanticCommand As String, extended As Boolean,
                                                          hub As ClassRigctldCommandHub) As Task(Of String)
        Dim target As Byte, hz As Long
        If hub Is Nothing OrElse Not _civAddr.HasValue OrElse Not TryParseVfoFrequencySet(semanticCommand, target, hz) Then Return Nothing
        Dim request = BuildVfoFrequencyFrame(_civAddr.Value, target, hz)
        Dim reply = Await SendFrameAsync(hub, request, If(_civEchoBack.GetValueOrDefault(), request.Length, 0) + 6).ConfigureAwait(False)
        Dim ok = reply IsNot Nothing AndAlso IsCivAcknowledged(reply)
        hub.LogVendorExtensionEvent(ExtensionKey, "EXT-SET", $"{semanticCommand} → 25 {target:X2} {If(ok, "acknowledged", "FAILED")}")
        Dim header = If(extended, If(target = 1, "set_split_freq: ", "set_freq: ") & hz.ToString(CultureInfo.InvariantCulture) & Lf, "")
        Return header & If(ok, "RPRT 0", "RPRT -1") & Lf
    End Function

    Public Overrides Async Function TrySetNoiseBlankerSettingAsync(setting As RigExtensionNoiseBlankerSetting, value As Integer,
                                                                   hub As ClassRigctldCommandHub) As Task(Of Boolean)
        Dim map As (DepthHigh As Byte, DepthLow As Byte, WidthHigh As Byte, WidthLow As Byte, DepthStyle As Integer)
        If hub Is Nothing OrElse Not _civAddr.HasValue OrElse Not NoiseBlankerMap.TryGetValue(_model, map) Then Return False
        Dim data As Byte()
        If setting = RigExtensionNoiseBlankerSetting.Depth Then
            Dim raw As Byte
            If Not TryEncodeNoiseBlankerDepth(value, map.DepthStyle, raw) Then Return False
            data = {map.DepthHigh, map.DepthLow, raw}
        Else
            Dim high, low As Byte
            If Not TryEncodeNoiseBlankerWidth(value, high, low) Then Return False
            data = {map.WidthHigh, map.WidthLow, high, low}
        End If
        Dim request = Frame(_civAddr.Value, New Byte() {&H1A, &H5}.Concat(data).ToArray())
        Dim reply = Await SendFrameAsync(hub, request, request.Length + 6).ConfigureAwait(False)
        Return reply IsNot Nothing AndAlso IsCivAcknowledged(reply)
    End Function

    Public Overrides Async Function ReadNoiseBlankerSettingAsync(setting As RigExtensionNoiseBlankerSetting,
                                                                 hub As ClassRigctldCommandHub) As Task(Of Integer?)
        Dim map As (DepthHigh As Byte, DepthLow As Byte, WidthHigh As Byte, WidthLow As Byte, DepthStyle As Integer)
        If hub Is Nothing OrElse Not _civAddr.HasValue OrElse Not NoiseBlankerMap.TryGetValue(_model, map) Then Return Nothing
        Dim depth = setting = RigExtensionNoiseBlankerSetting.Depth
        Dim high = If(depth, map.DepthHigh, map.WidthHigh), low = If(depth, map.DepthLow, map.WidthLow)
        Dim request = Frame(_civAddr.Value, {&H1A, &H5, high, low})
        Dim reply = Await SendRawAsync(hub, request, request.Length + 11).ConfigureAwait(False)
        If reply Is Nothing Then Return Nothing
        Dim value As Integer
        If depth Then
            Dim raw As Byte
            If TryParseOneByte1A05Reply(reply, high, low, raw) AndAlso TryDecodeNoiseBlankerDepth(raw, map.DepthStyle, value) Then Return value
        Else
            Dim rawHigh, rawLow As Byte
            If TryParseTwoByte1A05Reply(reply, high, low, rawHigh, rawLow) AndAlso TryDecodeNoiseBlankerWidth(rawHigh, rawLow, value) Then Return value
        End If
        Return Nothing
    End Function

    ''' <summary>The main receiver's antenna (1 or 2) and whether its RX antenna is on.</summary>
    Public Async Function ReadMainAntennaAsync(hub As ClassRigctldCommandHub) As Task(Of (Antenna As Integer, Rx As Boolean)?)
        If hub Is Nothing OrElse Not _civAddr.HasValue Then Return Nothing
        Dim request = Frame(_civAddr.Value, {&H29, &H0, &H12})
        Return ParseMainAntennaReply(Await SendRawAsync(hub, request, request.Length + 10).ConfigureAwait(False), _civAddr.Value)
    End Function

    Public Async Function SetMainAntennaAsync(hub As ClassRigctldCommandHub, antenna As Integer, rx As Boolean) As Task(Of Boolean)
        If hub Is Nothing OrElse Not _civAddr.HasValue OrElse antenna < 1 OrElse antenna > 2 Then Return False
        Dim request = Frame(_civAddr.Value, {&H29, &H0, &H12, CByte(antenna - 1), If(rx, CByte(1), CByte(0))})
        Dim reply = Await SendFrameAsync(hub, request, request.Length + 6).ConfigureAwait(False)
        Return reply IsNot Nothing AndAlso IsCivAcknowledged(reply)
    End Function

    Public Function SetDigiSelEnabledAsync(hub As ClassRigctldCommandHub, enabled As Boolean) As Task(Of Boolean)
        Return SetFunctionSwitchAsync(hub, DigiSelSubCommand, enabled)
    End Function

    Public Function SetIpPlusAsync(hub As ClassRigctldCommandHub, enabled As Boolean) As Task(Of Boolean)
        Return SetFunctionSwitchAsync(hub, IpPlusSubCommand, enabled)
    End Function

    Public Function ReadIpPlusAsync(hub As ClassRigctldCommandHub) As Task(Of Boolean?)
        Return ReadFunctionSwitchAsync(hub, IpPlusSubCommand)
    End Function

    ''' <summary>DIGI-SEL on or off and its shift; Nothing unless the radio answered both.</summary>
    Public Async Function ReadDigiSelAsync(hub As ClassRigctldCommandHub) As Task(Of (Enabled As Boolean, Shift As Integer)?)
        Dim enabled = Await ReadFunctionSwitchAsync(hub, DigiSelSubCommand).ConfigureAwait(False)
        If Not enabled.HasValue Then Return Nothing
        Dim request = Frame(_civAddr.Value, {&H14, &H13})
        Dim shift = ParseDigiSelShiftReply(Await SendRawAsync(hub, request, request.Length + 9).ConfigureAwait(False), _civAddr.Value)
        If Not shift.HasValue Then Return Nothing
        Return (enabled.Value, shift.Value)
    End Function

    Public Async Function SetDigiSelShiftAsync(hub As ClassRigctldCommandHub, center As Integer) As Task(Of Boolean)
        If hub Is Nothing OrElse Not _civAddr.HasValue Then Return False
        Dim request = BuildDigiSelShiftFrame(_civAddr.Value, center)
        If request Is Nothing Then Return False
        Dim reply = Await SendFrameAsync(hub, request, request.Length + 6).ConfigureAwait(False)
        Return reply IsNot Nothing AndAlso IsCivAcknowledged(reply)
    End Function

    ''' <summary>Switches a 16 xx function (DIGI-SEL, IP+) and returns whether the rig acknowledged it.</summary>
    Private Async Function SetFunctionSwitchAsync(hub As ClassRigctldCommandHub, subCommand As Byte, switchOn As Boolean) As Task(Of Boolean)
        If hub Is Nothing OrElse Not _civAddr.HasValue Then Return False
        Dim request = BuildFunctionSwitchFrame(_civAddr.Value, subCommand, switchOn)
        Dim reply = Await SendFrameAsync(hub, request, request.Length + 6).ConfigureAwait(False)
        Return reply IsNot Nothing AndAlso IsCivAcknowledged(reply)
    End Function

    Private Async Function ReadFunctionSwitchAsync(hub As ClassRigctldCommandHub, subCommand As Byte) As Task(Of Boolean?)
        If hub Is Nothing OrElse Not _civAddr.HasValue Then Return Nothing
        Dim request = Frame(_civAddr.Value, {&H16, subCommand})
        Return ParseFunctionSwitchReply(Await SendRawAsync(hub, request, request.Length + 8).ConfigureAwait(False), _civAddr.Value, subCommand)
    End Function

    ''' <summary>Sends a frame as rigctld escapes (\0xFE...) and returns rigctld's reply text as bytes.</summary>
    Private Async Function SendRawAsync(hub As ClassRigctldCommandHub, request As Byte(), replyBytes As Integer) As Task(Of Byte())
        Dim escaped = String.Concat(request.Select(Function(b) "\0x" & b.ToString("X2")))
        Try
            Return Await hub.SendRigctldAsciiCommandAsync(ExtensionKey, escaped, True, replyBytes, TimeoutMs).ConfigureAwait(False)
        Catch ex As Exception
            hub.LogVendorExtensionEvent(ExtensionKey, "EXT-CIV", $"{escaped} failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>As SendRawAsync, with the reply turned into the CI-V bytes it carries.</summary>
    Private Async Function SendFrameAsync(hub As ClassRigctldCommandHub, request As Byte(), replyBytes As Integer) As Task(Of Byte())
        Dim reply = Await SendRawAsync(hub, request, replyBytes).ConfigureAwait(False)
        Return If(reply Is Nothing, Nothing, CivBytes(reply))
    End Function

#End Region

#Region "Frames"

    Private Shared Function Frame(radio As Byte, body As Byte()) As Byte()
        Return New Byte() {&HFE, &HFE, radio, Controller}.Concat(body).Concat({CByte(&HFD)}).ToArray()
    End Function

    Private Shared Function ToBcd(value As Integer) As Byte
        Return CByte(((value \ 10) << 4) Or (value Mod 10))
    End Function

    Private Shared Function TryFromBcd(value As Byte, ByRef result As Integer) As Boolean
        If (value >> 4) > 9 OrElse (value And &HF) > 9 Then Return False
        result = (value >> 4) * 10 + (value And &HF)
        Return True
    End Function

    ''' <summary>The CI-V bytes of a rigctld reply: its \0xNN escapes, or the bytes themselves when it has none.</summary>
    Private Shared Function CivBytes(reply As Byte()) As Byte()
        Dim text = Encoding.ASCII.GetString(reply)
        Dim escapes = Regex.Matches(text, "\\0x([0-9A-Fa-f]{2})")
        If escapes.Count = 0 Then Return reply
        Return escapes.Cast(Of Match)().Select(Function(m) Convert.ToByte(m.Groups(1).Value, 16)).ToArray()
    End Function

    ''' <summary>The body (after FE FE E0 radio, before FD) of each frame the radio sent to the controller.</summary>
    Private Shared Function RepliesFrom(reply As Byte(), radio As Byte) As IEnumerable(Of Byte())
        Dim bytes = CivBytes(If(reply, New Byte() {}))
        Dim bodies As New List(Of Byte())
        For start = 0 To bytes.Length - 5
            If bytes(start) <> &HFE OrElse bytes(start + 1) <> &HFE OrElse bytes(start + 2) <> Controller OrElse bytes(start + 3) <> radio Then Continue For
            Dim ending = Array.IndexOf(bytes, CByte(&HFD), start + 4)
            If ending > 0 Then bodies.Add(bytes.Skip(start + 4).Take(ending - start - 4).ToArray())
        Next
        Return bodies
    End Function

    Private Shared Function BodyAfter(reply As Byte(), radio As Byte, prefix As Byte()) As Byte()
        Return RepliesFrom(reply, radio).FirstOrDefault(Function(b) b.Length >= prefix.Length AndAlso b.Take(prefix.Length).SequenceEqual(prefix))?.Skip(prefix.Length).ToArray()
    End Function

    Public Shared Function BuildFunctionSwitchFrame(radio As Byte, subCommand As Byte, switchOn As Boolean) As Byte()
        Return Frame(radio, {&H16, subCommand, If(switchOn, CByte(1), CByte(0))})
    End Function

    ''' <summary>DIGI-SEL shift (14 13) as 2-byte BCD; Nothing outside 0..255.</summary>
    Public Shared Function BuildDigiSelShiftFrame(radio As Byte, center As Integer) As Byte()
        If center < 0 OrElse center > 255 Then Return Nothing
        Return Frame(radio, {&H14, &H13, ToBcd(center \ 100), ToBcd(center Mod 100)})
    End Function

    ''' <summary>25 00 (VFO A / main) or 25 01 (VFO B / sub) with the frequency in 5 BCD bytes, lowest first.</summary>
    Public Shared Function BuildVfoFrequencyFrame(radio As Byte, target As Byte, hz As Long) As Byte()
        If hz <= 0 OrElse target > 1 Then Return Nothing
        Dim body As New List(Of Byte) From {&H25, target}
        Dim rest = hz
        For i = 1 To 5
            body.Add(ToBcd(CInt(rest Mod 100)))
            rest \= 100
        Next
        Return Frame(radio, body.ToArray())
    End Function

    Public Shared Function ParseFunctionSwitchReply(reply As Byte(), radio As Byte, subCommand As Byte) As Boolean?
        Dim data = BodyAfter(reply, radio, {&H16, subCommand})
        If data Is Nothing OrElse data.Length <> 1 OrElse data(0) > 1 Then Return Nothing
        Return data(0) = 1
    End Function

    Public Shared Function ParseDigiSelShiftReply(reply As Byte(), radio As Byte) As Integer?
        Dim data = BodyAfter(reply, radio, {&H14, &H13})
        Dim high, low As Integer
        If data Is Nothing OrElse data.Length <> 2 OrElse Not TryFromBcd(data(0), high) OrElse Not TryFromBcd(data(1), low) Then Return Nothing
        Dim value = high * 100 + low
        Return If(value > 255, CType(Nothing, Integer?), value)
    End Function

    ''' <summary>29 00 12 reply: the main receiver's antenna counted from 1, and its RX antenna switch.</summary>
    Public Shared Function ParseMainAntennaReply(reply As Byte(), radio As Byte) As (Antenna As Integer, Rx As Boolean)?
        Dim data = BodyAfter(reply, radio, {&H29, &H0, &H12})
        If data Is Nothing OrElse data.Length <> 2 OrElse data(1) > 1 Then Return Nothing
        Return (data(0) + 1, data(1) = 1)
    End Function

    Public Shared Function TryParseOneByte1A05Reply(reply As Byte(), high As Byte, low As Byte, ByRef raw As Byte) As Boolean
        Dim data = BodyAfter(reply, RadioOf(reply), {&H1A, &H5, high, low})
        If data Is Nothing OrElse data.Length <> 1 Then Return False
        raw = data(0)
        Return True
    End Function

    Public Shared Function TryParseTwoByte1A05Reply(reply As Byte(), high As Byte, low As Byte, ByRef rawHigh As Byte, ByRef rawLow As Byte) As Boolean
        Dim data = BodyAfter(reply, RadioOf(reply), {&H1A, &H5, high, low})
        If data Is Nothing OrElse data.Length <> 2 Then Return False
        rawHigh = data(0)
        rawLow = data(1)
        Return True
    End Function

    ''' <summary>The radio address of the first frame sent to the controller.</summary>
    Private Shared Function RadioOf(reply As Byte()) As Byte
        Dim bytes = CivBytes(If(reply, New Byte() {}))
        For start = 0 To bytes.Length - 4
            If bytes(start) = &HFE AndAlso bytes(start + 1) = &HFE AndAlso bytes(start + 2) = Controller Then Return bytes(start + 3)
        Next
        Return 0
    End Function

    ''' <summary>True when the radio answered OK (FB); an echo alone, NG (FA) or silence is not.</summary>
    Public Shared Function IsCivAcknowledged(reply As Byte()) As Boolean
        Return RepliesFrom(reply, RadioOf(reply)).Any(Function(b) b.Length = 1 AndAlso b(0) = &HFB)
    End Function

    ''' <summary>"I hz" (VFO B) or "F hz" (VFO A) with one whole positive frequency and nothing else.</summary>
    Public Shared Function TryParseVfoFrequencySet(command As String, ByRef target As Byte, ByRef hz As Long) As Boolean
        Dim parts = If(command, "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length <> 2 OrElse (parts(0) <> "I" AndAlso parts(0) <> "F") Then Return False
        Dim value As Double
        If Not Double.TryParse(parts(1), NumberStyles.Float, CultureInfo.InvariantCulture, value) OrElse value < 1 OrElse value <> Math.Floor(value) Then Return False
        target = If(parts(0) = "I", CByte(1), CByte(0))
        hz = CLng(value)
        Return True
    End Function

#End Region

#Region "Noise blanker scales"

    ''' <summary>NB depth 1..10 as the rig's BCD byte: style 0 sends 0..9, style 1 sends 1..10.</summary>
    Public Shared Function TryEncodeNoiseBlankerDepth(depth As Integer, style As Integer, ByRef raw As Byte) As Boolean
        If depth < 1 OrElse depth > 10 Then Return False
        raw = ToBcd(If(style = 0, depth - 1, depth))
        Return True
    End Function

    Public Shared Function TryDecodeNoiseBlankerDepth(raw As Byte, style As Integer, ByRef depth As Integer) As Boolean
        Dim value As Integer
        If Not TryFromBcd(raw, value) Then Return False
        value = If(style = 0, value + 1, value)
        If value < 1 OrElse value > 10 Then Return False
        depth = value
        Return True
    End Function

    ''' <summary>NB width 1..100 as shown, on the rig's 0..255 scale in 2-byte BCD.</summary>
    Public Shared Function TryEncodeNoiseBlankerWidth(width As Integer, ByRef high As Byte, ByRef low As Byte) As Boolean
        If width < 1 OrElse width > 100 Then Return False
        Dim raw = CInt(Math.Round((width - 1) * 255 / 99.0, MidpointRounding.AwayFromZero))
        high = ToBcd(raw \ 100)
        low = ToBcd(raw Mod 100)
        Return True
    End Function

    Public Shared Function TryDecodeNoiseBlankerWidth(high As Byte, low As Byte, ByRef width As Integer) As Boolean
        Dim hundreds, rest As Integer
        If Not TryFromBcd(high, hundreds) OrElse Not TryFromBcd(low, rest) Then Return False
        Dim raw = hundreds * 100 + rest
        If raw > 255 Then Return False
        width = CInt(Math.Round(raw * 99 / 255.0, MidpointRounding.AwayFromZero)) + 1
        Return True
    End Function

#End Region

End Class
End Namespace
