Imports System.Globalization

Namespace CW1

''' <summary>Serialization and parsing of the aux device payloads between host and client.
''' Wire format: ModelId:STATUS:KEY=value,KEY=value,...,NAME=name (RESULT for the answer to a
''' button). Free-text values percent-encode the three delimiters ("%", ",", "="), as the
''' AuxStack payload does. Parsing is lenient: a missing key keeps the model default, so the
''' STATUS of an older host still reads.</summary>
Public NotInheritable Class ClassAuxDevicePayload

    Private Sub New()
    End Sub

    Public Shared Function SerializeAmp(m As AuxAmpModel) As String
        If m Is Nothing Then Return ""
        Return $"{m.ModelId}:STATUS:PWR={m.OutputPower},RATED={m.RatedPower},SWR={F(m.StandingWaveRatio)}" &
            $",BAND={Enc(m.Band)},FREQ={m.FrequencyKhz},TEMP={m.Temp},FAULT={Enc(m.Fault)},STBY={B(m.Standby)}" &
            $",ANT={m.AntActive},ANTS={m.AntCount},LVL={Enc(m.PowerLevel)},VPA={F(m.PaVoltage)},IPA={F(m.PaCurrent)}" &
            $",BANDS={Enc(m.SupportedBands)},TX={B(m.IsTransmitting)},IN={m.InputChannel}" &
            $",PON={B(m.CanPowerOn)},TUNE={B(m.CanTune)},LINKFAULT={Enc(m.LinkFault)},NAME={Enc(m.DeviceName)}"
    End Function

    Public Shared Function ParseAmp(payload As String) As AuxAmpModel
        Dim id As String = Nothing
        Dim kv = Split(payload, "STATUS", id)
        If kv Is Nothing Then Return Nothing
        Dim m As New AuxAmpModel With {.ModelId = id}
        m.OutputPower = Int(kv, "PWR", m.OutputPower)
        m.RatedPower = Int(kv, "RATED", m.RatedPower)
        m.StandingWaveRatio = Sng(kv, "SWR", m.StandingWaveRatio)
        m.Band = Txt(kv, "BAND", m.Band)
        m.FrequencyKhz = Int(kv, "FREQ", m.FrequencyKhz)
        m.Temp = Int(kv, "TEMP", m.Temp)
        m.Fault = Txt(kv, "FAULT", m.Fault)
        m.Standby = Int(kv, "STBY", If(m.Standby, 1, 0)) = 1
        m.AntActive = Int(kv, "ANT", m.AntActive)
        m.AntCount = Int(kv, "ANTS", m.AntCount)
        m.PowerLevel = Txt(kv, "LVL", m.PowerLevel)
        m.PaVoltage = Sng(kv, "VPA", m.PaVoltage)
        m.PaCurrent = Sng(kv, "IPA", m.PaCurrent)
        m.SupportedBands = Txt(kv, "BANDS", m.SupportedBands)
        m.IsTransmitting = Int(kv, "TX", If(m.IsTransmitting, 1, 0)) = 1
        m.InputChannel = Int(kv, "IN", m.InputChannel)
        m.CanPowerOn = Int(kv, "PON", If(m.CanPowerOn, 1, 0)) = 1
        m.CanTune = Int(kv, "TUNE", If(m.CanTune, 1, 0)) = 1
        m.LinkFault = Txt(kv, "LINKFAULT", m.LinkFault)
        m.DeviceName = Txt(kv, "NAME", m.DeviceName)
        Return m
    End Function

    Public Shared Function SerializeTuner(m As AuxTunerModel) As String
        If m Is Nothing Then Return ""
        Return $"{m.ModelId}:STATUS:SWR={F(m.StandingWaveRatio)},ANT={m.AntActive},ANTS={m.AntCount}" &
            $",STBY={B(m.Standby)},BYP={B(m.Bypass)},TUNED={B(m.Tuned)},INTUNE={B(m.InTune)},MODE={Enc(m.Mode)}" &
            $",BANDS={Enc(m.SupportedBands)},FREQ={m.FrequencyKhz},FWD={F(m.ForwardPower)},RFL={F(m.ReflectedPower)}" &
            $",TEMP={F(m.Temperature)},PASSIVE={B(m.Passive)},SWPOS={m.SwitchPosition},SWBANK={Enc(m.SwitchBank)}" &
            $",FAN={m.FanMode},FAULT={Enc(m.Fault)},ANTNAME={Enc(m.AntennaName)},MATCH={Enc(m.MatchState)}" &
            $",VER={Enc(m.FirmwareVersion)},SN={Enc(m.SerialNumber)},LINKFAULT={Enc(m.LinkFault)},NAME={Enc(m.DeviceName)}"
    End Function

    Public Shared Function ParseTuner(payload As String) As AuxTunerModel
        Dim id As String = Nothing
        Dim kv = Split(payload, "STATUS", id)
        If kv Is Nothing Then Return Nothing
        Dim m As New AuxTunerModel With {.ModelId = id}
        m.StandingWaveRatio = Sng(kv, "SWR", m.StandingWaveRatio)
        m.AntActive = Int(kv, "ANT", m.AntActive)
        m.AntCount = Int(kv, "ANTS", m.AntCount)
        m.Standby = Int(kv, "STBY", 0) = 1
        m.Bypass = Int(kv, "BYP", 0) = 1
        m.Tuned = Int(kv, "TUNED", 0) = 1
        m.InTune = Int(kv, "INTUNE", 0) = 1
        m.Mode = Txt(kv, "MODE", m.Mode)
        m.SupportedBands = Txt(kv, "BANDS", m.SupportedBands)
        m.FrequencyKhz = Int(kv, "FREQ", m.FrequencyKhz)
        m.ForwardPower = Sng(kv, "FWD", m.ForwardPower)
        m.ReflectedPower = Sng(kv, "RFL", m.ReflectedPower)
        m.Temperature = Sng(kv, "TEMP", m.Temperature)
        m.Passive = Int(kv, "PASSIVE", 0) = 1
        m.SwitchPosition = Int(kv, "SWPOS", m.SwitchPosition)
        m.SwitchBank = Txt(kv, "SWBANK", m.SwitchBank)
        m.FanMode = Int(kv, "FAN", m.FanMode)
        m.Fault = Txt(kv, "FAULT", m.Fault)
        m.AntennaName = Txt(kv, "ANTNAME", m.AntennaName)
        m.MatchState = Txt(kv, "MATCH", m.MatchState)
        m.FirmwareVersion = Txt(kv, "VER", m.FirmwareVersion)
        m.SerialNumber = Txt(kv, "SN", m.SerialNumber)
        m.LinkFault = Txt(kv, "LINKFAULT", m.LinkFault)
        m.DeviceName = Txt(kv, "NAME", m.DeviceName)
        Return m
    End Function

    Public Shared Function SerializeAntenna(m As AuxAntennaModel) As String
        If m Is Nothing Then Return ""
        Return $"{m.ModelId}:STATUS:FREQ={m.FrequencyKhz},BAND={m.Band},ORI={m.Orientation},OFF={m.Offset}" &
            $",MOT={m.MotorsMoving},PTOT={m.ProgressTotal},PCUR={m.ProgressCurrent},BANDS={Enc(m.SupportedBands)}" &
            $",FAULT={Enc(m.Fault)},NAME={Enc(m.DeviceName)}"
    End Function

    Public Shared Function ParseAntenna(payload As String) As AuxAntennaModel
        Dim id As String = Nothing
        Dim kv = Split(payload, "STATUS", id)
        If kv Is Nothing Then Return Nothing
        Return New AuxAntennaModel With {
            .ModelId = id,
            .FrequencyKhz = Int(kv, "FREQ", 0),
            .Band = Int(kv, "BAND", 0),
            .Orientation = Int(kv, "ORI", 0),
            .Offset = Int(kv, "OFF", 0),
            .MotorsMoving = Int(kv, "MOT", 0),
            .ProgressTotal = Int(kv, "PTOT", 0),
            .ProgressCurrent = Int(kv, "PCUR", 0),
            .SupportedBands = Txt(kv, "BANDS", ""),
            .Fault = Txt(kv, "FAULT", ""),
            .DeviceName = Txt(kv, "NAME", "")}
    End Function

    ''' <summary>TURN, LIMIT and MOVE go out only while set, so an idle rotator keeps the
    ''' older two-key format.</summary>
    Public Shared Function SerializeRotator(m As AuxRotatorModel) As String
        If m Is Nothing Then Return ""
        Dim az = If(m.HasAzimuth, m.Azimuth.ToString("F1", CultureInfo.InvariantCulture), "")
        Dim s = $"{m.ModelId}:STATUS:AZ={az},NAME={Enc(m.DeviceName)}"
        If Direction(m.TurnDirection).Length > 0 Then s &= ",TURN=" & Direction(m.TurnDirection)
        If Direction(m.LimitDirection).Length > 0 Then s &= ",LIMIT=" & Direction(m.LimitDirection)
        If Direction(m.MoveDirection).Length > 0 Then s &= ",MOVE=" & Direction(m.MoveDirection)
        Return s
    End Function

    Public Shared Function ParseRotator(payload As String) As AuxRotatorModel
        Dim id As String = Nothing
        Dim kv = Split(payload, "STATUS", id)
        If kv Is Nothing Then Return Nothing
        Dim m As New AuxRotatorModel With {
            .ModelId = id,
            .DeviceName = Txt(kv, "NAME", ""),
            .TurnDirection = Direction(Txt(kv, "TURN", "")),
            .LimitDirection = Direction(Txt(kv, "LIMIT", "")),
            .MoveDirection = Direction(Txt(kv, "MOVE", ""))}
        Dim az As Double
        If Double.TryParse(Txt(kv, "AZ", ""), NumberStyles.Float, CultureInfo.InvariantCulture, az) Then
            m.Azimuth = az
            m.HasAzimuth = True
        End If
        Return m
    End Function

    ''' <summary>ST, the readback of the outputs, goes out only for a device that has one.</summary>
    Public Shared Function SerializeSwitch(m As AuxSwitchModel) As String
        If m Is Nothing Then Return ""
        Dim labels = {m.Label1, m.Label2, m.Label3, m.Label4, m.Label5, m.Label6, m.Label7, m.Label8, m.Label9, m.Label10}
        Dim s = $"{m.ModelId}:STATUS:NAME={Enc(m.DeviceName)}"
        For i = 0 To 9
            s &= $",L{i + 1}={Enc(labels(i))}"
        Next
        If Not String.IsNullOrEmpty(m.States) Then s &= ",ST=" & Enc(m.States)
        Return s
    End Function

    Public Shared Function ParseSwitch(payload As String) As AuxSwitchModel
        Dim id As String = Nothing
        Dim kv = Split(payload, "STATUS", id)
        If kv Is Nothing Then Return Nothing
        Return New AuxSwitchModel With {
            .ModelId = id,
            .DeviceName = Txt(kv, "NAME", ""),
            .Label1 = Txt(kv, "L1", ""), .Label2 = Txt(kv, "L2", ""), .Label3 = Txt(kv, "L3", ""),
            .Label4 = Txt(kv, "L4", ""), .Label5 = Txt(kv, "L5", ""), .Label6 = Txt(kv, "L6", ""),
            .Label7 = Txt(kv, "L7", ""), .Label8 = Txt(kv, "L8", ""), .Label9 = Txt(kv, "L9", ""),
            .Label10 = Txt(kv, "L10", ""),
            .States = Txt(kv, "ST", "")}
    End Function

    ''' <summary>The answer to BTN_n: the button number and a status text.</summary>
    Public Shared Function SerializeSwitchResult(modelId As String, buttonNr As Integer, status As String) As String
        Return $"{modelId}:RESULT:BTN={buttonNr},MSG={Enc(status)}"
    End Function

    Public Shared Function ParseSwitchResult(payload As String) As (Integer, String)
        Dim id As String = Nothing
        Dim kv = Split(payload, "RESULT", id)
        If kv Is Nothing Then Return (0, "")
        Return (Int(kv, "BTN", 0), Txt(kv, "MSG", ""))
    End Function

    Public Shared Function ParseShutdown(payload As String) As AuxShutdownModel
        Dim id As String = Nothing
        Dim kv = Split(payload, "STATUS", id)
        If kv Is Nothing Then Return Nothing
        Return New AuxShutdownModel With {
            .ModelId = id,
            .DeviceName = Txt(kv, "NAME", ""),
            .Pending = Int(kv, "PEND", 0) = 1,
            .RemainingSeconds = Int(kv, "REM", 0)}
    End Function

    Public Shared Function ParseShutdownResult(payload As String) As String
        Dim id As String = Nothing
        Dim kv = Split(payload, "RESULT", id)
        Return If(kv Is Nothing, "", Txt(kv, "MSG", ""))
    End Function

    ''' <summary>Splits "ModelId:KIND:k=v,..." into its pairs; Nothing when the payload is not
    ''' of that kind.</summary>
    Private Shared Function Split(payload As String, kind As String, ByRef modelId As String) As Dictionary(Of String, String)
        If String.IsNullOrEmpty(payload) Then Return Nothing
        Dim parts = payload.Split(New Char() {":"c}, 3)
        If parts.Length < 3 OrElse parts(0).Length = 0 OrElse
           Not String.Equals(parts(1), kind, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        modelId = parts(0)
        Dim kv As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each pair In parts(2).Split(","c)
            Dim eq = pair.IndexOf("="c)
            If eq > 0 Then kv(pair.Substring(0, eq).Trim()) = pair.Substring(eq + 1)
        Next
        Return kv
    End Function

    ''' <summary>Only CW and CCW are directions; anything else reads as none.</summary>
    Private Shared Function Direction(value As String) As String
        Dim d = If(value, "").Trim().ToUpperInvariant()
        Return If(d = "CW" OrElse d = "CCW", d, "")
    End Function

    Private Shared Function B(value As Boolean) As String
        Return If(value, "1", "0")
    End Function

    Private Shared Function F(value As Single) As String
        Return value.ToString("0.0##", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Enc(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("%", "%25").Replace(",", "%2C").Replace("=", "%3D")
    End Function

    Private Shared Function Txt(kv As Dictionary(Of String, String), key As String, fallback As String) As String
        Dim s As String = Nothing
        If Not kv.TryGetValue(key, s) OrElse s Is Nothing Then Return fallback
        Return s.Replace("%3D", "=").Replace("%2C", ",").Replace("%25", "%")
    End Function

    Private Shared Function Int(kv As Dictionary(Of String, String), key As String, fallback As Integer) As Integer
        Dim s As String = Nothing, v As Integer
        If kv.TryGetValue(key, s) AndAlso Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, v) Then Return v
        Return fallback
    End Function

    Private Shared Function Sng(kv As Dictionary(Of String, String), key As String, fallback As Single) As Single
        Dim s As String = Nothing, v As Single
        If kv.TryGetValue(key, s) AndAlso Single.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Return v
        Return fallback
    End Function

End Class

End Namespace
