' Holds snapshots of an amplifier's and a tuner's state as plain mutable properties. Each class
' can force itself into an unreachable state that records a link-fault reason. Each can also
' compare itself field by field against another snapshot, using small tolerances for
' floating-point readings, and make a copy of itself. Clone copies every property that
' HasChangedFrom compares, so a fresh clone reports no change until one of its properties is
' modified. When adding a property, update both methods, or changes to it will go unnoticed or be
' lost in copies.
Namespace CW1
''' <summary>
''' Amplifier snapshot; Fault starts as "OK" and AntActive as 1, so a new instance compares as
''' changed against one whose values were left blank or zero.
''' </summary>
Public Class AuxAmpModel

    Public Property ModelId As String = ""
    Public Property DeviceName As String = ""
    Public Property OutputPower As Integer = 0
    Public Property RatedPower As Integer = 0
    Public Property StandingWaveRatio As Single = 0.0F
    Public Property Band As String = ""
    Public Property FrequencyKhz As Integer = 0

    Public Property Temp As Integer = 0
    Public Property Fault As String = "OK"
    Public Property Standby As Boolean = False
    Public Property AntActive As Integer = 1
    Public Property AntCount As Integer = 0
    Public Property PowerLevel As String = ""
    Public Property PaVoltage As Single = 0.0F
    Public Property PaCurrent As Single = 0.0F
    Public Property SupportedBands As String = ""
    Public Property IsTransmitting As Boolean = False
    Public Property InputChannel As Integer = 0

    Public Property CanPowerOn As Boolean = True
    Public Property CanTune As Boolean = False
    Public Property LinkFault As String = ""

    ''' <summary>
    ''' Anchored, case-insensitive pattern for statuses that describe a passing phase. It matches
    ''' "HEATING", "COOLING 45s", "HEATING 60°C", "TUNING", "TUNING - anything", "TUNE OK", "TUNE
    ''' FAILED reason" and "STARTING". Because of the anchors, "PREHEATING" or "TUNINGX" do not
    ''' match. "HEATING 45" also fails, since a number must carry an "s" or "°C" suffix.
    ''' </summary>
    Private Shared ReadOnly TransitionStatusPattern As New System.Text.RegularExpressions.Regex(
        "^(?:(?:HEATING|COOLING)(?: \d+(?:s|°C))?|TUNING(?: - .*)?|TUNE (?:OK|FAILED|ABORTED|FINISHED)(?: .*)?|STARTING)$",
        System.Text.RegularExpressions.RegexOptions.IgnoreCase Or
        System.Text.RegularExpressions.RegexOptions.CultureInvariant)

    ''' <summary>
    ''' A reason that is only whitespace counts as no fault, so MarkUnreachable("  ") zeroes the
    ''' readings but still leaves this False.
    ''' </summary>
    Public ReadOnly Property HasLinkFault As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(LinkFault)
        End Get
    End Property

    ''' <summary>
    ''' Clears live readings and forces Fault to "OFF" and Standby on. Identity and configuration
    ''' values such as ModelId, RatedPower, Band, FrequencyKhz and Temp keep their last values. A
    ''' Nothing reason is stored as an empty string.
    ''' </summary>
    Public Sub MarkUnreachable(ByVal reason As String)
        LinkFault = If(reason, "")
        Fault = "OFF"
        Standby = True
        OutputPower = 0
        StandingWaveRatio = 0.0F
        IsTransmitting = False
    End Sub

    Public Shared Function IsTransitionStatus(ByVal status As String) As Boolean
        ' Trims before matching, so "  tune ok  " is accepted; Nothing returns False instead of
        ' throwing.
        Return status IsNot Nothing AndAlso TransitionStatusPattern.IsMatch(status.Trim())
    End Function

    ''' <summary>
    ''' Returns True at the first differing property and True when other is Nothing. Strings are
    ''' compared ordinally, so "ok" and "OK" count as a change.
    ''' </summary>
    Public Function HasChangedFrom(ByVal other As AuxAmpModel) As Boolean
        If other Is Nothing Then Return True
        If Not String.Equals(ModelId, other.ModelId, StringComparison.Ordinal) Then Return True
        If Not String.Equals(DeviceName, other.DeviceName, StringComparison.Ordinal) Then Return True
        If OutputPower <> other.OutputPower Then Return True
        If RatedPower <> other.RatedPower Then Return True
        ' SWR changes under 0.01 are ignored: 1.50 against 1.505 is unchanged, 1.50 against 1.52
        ' is changed.
        If Math.Abs(StandingWaveRatio - other.StandingWaveRatio) > 0.01F Then Return True
        If Not String.Equals(Band, other.Band, StringComparison.Ordinal) Then Return True
        If FrequencyKhz <> other.FrequencyKhz Then Return True
        If Temp <> other.Temp Then Return True
        If Not String.Equals(Fault, other.Fault, StringComparison.Ordinal) Then Return True
        If Standby <> other.Standby Then Return True
        If AntActive <> other.AntActive Then Return True
        If AntCount <> other.AntCount Then Return True
        If Not String.Equals(PowerLevel, other.PowerLevel, StringComparison.Ordinal) Then Return True
        ' PA voltage and current use a wider 0.05 band: 13.80 against 13.84 is unchanged, 13.80
        ' against 13.90 is changed.
        If Math.Abs(PaVoltage - other.PaVoltage) > 0.05F Then Return True
        If Math.Abs(PaCurrent - other.PaCurrent) > 0.05F Then Return True
        If Not String.Equals(SupportedBands, other.SupportedBands, StringComparison.Ordinal) Then Return True
        If IsTransmitting <> other.IsTransmitting Then Return True
        If InputChannel <> other.InputChannel Then Return True
        If CanPowerOn <> other.CanPowerOn Then Return True
        If CanTune <> other.CanTune Then Return True
        If Not String.Equals(LinkFault, other.LinkFault, StringComparison.Ordinal) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Copies each property one by one; strings are shared, but they are immutable, so later edits
    ''' to either object do not affect the other.
    ''' </summary>
    Public Function Clone() As AuxAmpModel
        Return New AuxAmpModel With {
            .ModelId = ModelId,
            .DeviceName = DeviceName,
            .OutputPower = OutputPower,
            .RatedPower = RatedPower,
            .StandingWaveRatio = StandingWaveRatio,
            .Band = Band,
            .FrequencyKhz = FrequencyKhz,
            .Temp = Temp,
            .Fault = Fault,
            .Standby = Standby,
            .AntActive = AntActive,
            .AntCount = AntCount,
            .PowerLevel = PowerLevel,
            .PaVoltage = PaVoltage,
            .PaCurrent = PaCurrent,
            .SupportedBands = SupportedBands,
            .IsTransmitting = IsTransmitting,
            .InputChannel = InputChannel,
            .CanPowerOn = CanPowerOn,
            .CanTune = CanTune,
            .LinkFault = LinkFault
        }
    End Function

End Class

''' <summary>
''' Tuner snapshot; unlike the amplifier, Fault starts empty rather than "OK".
''' </summary>
Public Class AuxTunerModel

    Public Property ModelId As String = ""
    Public Property DeviceName As String = ""
    Public Property StandingWaveRatio As Single = 0.0F
    Public Property AntActive As Integer = 1
    Public Property AntCount As Integer = 0
    Public Property Standby As Boolean = False
    Public Property Bypass As Boolean = False
    Public Property Tuned As Boolean = False
    Public Property InTune As Boolean = False
    Public Property Mode As String = ""
    Public Property SupportedBands As String = ""
    Public Property FrequencyKhz As Integer = 0
    Public Property ForwardPower As Single = 0.0F
    Public Property ReflectedPower As Single = 0.0F
    Public Property Temperature As Single = 0.0F
    Public Property Passive As Boolean = False
    Public Property SwitchPosition As Integer = 0
    Public Property SwitchBank As String = ""
    Public Property FanMode As Integer = 0
    Public Property Fault As String = ""
    Public Property AntennaName As String = ""
    Public Property MatchState As String = ""
    Public Property FirmwareVersion As String = ""
    Public Property SerialNumber As String = ""
    Public Property LinkFault As String = ""

    Public ReadOnly Property HasLinkFault As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(LinkFault)
        End Get
    End Property

    ''' <summary>
    ''' Unlike the amplifier version, this leaves Fault and Tuned untouched and only clears InTune
    ''' and the three power/SWR readings. Bypass, Mode and switch settings also keep their last
    ''' values.
    ''' </summary>
    Public Sub MarkUnreachable(ByVal reason As String)
        LinkFault = If(reason, "")
        Standby = True
        InTune = False
        StandingWaveRatio = 0.0F
        ForwardPower = 0.0F
        ReflectedPower = 0.0F
    End Sub

    ''' <summary>
    ''' Same first-difference rule as the amplifier. All four Single readings, including
    ''' Temperature, use a 0.01 tolerance, so 41.000 against 41.005 is unchanged. Ordinal string
    ''' comparison makes case changes in Mode, MatchState or AntennaName count as a change.
    ''' </summary>
    Public Function HasChangedFrom(ByVal other As AuxTunerModel) As Boolean
        If other Is Nothing Then Return True
        If Not String.Equals(ModelId, other.ModelId, StringComparison.Ordinal) Then Return True
        If Not String.Equals(DeviceName, other.DeviceName, StringComparison.Ordinal) Then Return True
        If Math.Abs(StandingWaveRatio - other.StandingWaveRatio) > 0.01F Then Return True
        If AntActive <> other.AntActive Then Return True
        If AntCount <> other.AntCount Then Return True
        If Standby <> other.Standby Then Return True
        If Bypass <> other.Bypass Then Return True
        If Tuned <> other.Tuned Then Return True
        If InTune <> other.InTune Then Return True
        If Not String.Equals(Mode, other.Mode, StringComparison.Ordinal) Then Return True
        If Not String.Equals(SupportedBands, other.SupportedBands, StringComparison.Ordinal) Then Return True
        If FrequencyKhz <> other.FrequencyKhz Then Return True
        If Math.Abs(ForwardPower - other.ForwardPower) > 0.01F Then Return True
        If Math.Abs(ReflectedPower - other.ReflectedPower) > 0.01F Then Return True
        If Math.Abs(Temperature - other.Temperature) > 0.01F Then Return True
        If Passive <> other.Passive Then Return True
        If SwitchPosition <> other.SwitchPosition Then Return True
        If Not String.Equals(SwitchBank, other.SwitchBank, StringComparison.Ordinal) Then Return True
        If FanMode <> other.FanMode Then Return True
        If Not String.Equals(Fault, other.Fault, StringComparison.Ordinal) Then Return True
        If Not String.Equals(AntennaName, other.AntennaName, StringComparison.Ordinal) Then Return True
        If Not String.Equals(MatchState, other.MatchState, StringComparison.Ordinal) Then Return True
        If Not String.Equals(FirmwareVersion, other.FirmwareVersion, StringComparison.Ordinal) Then Return True
        If Not String.Equals(SerialNumber, other.SerialNumber, StringComparison.Ordinal) Then Return True
        If Not String.Equals(LinkFault, other.LinkFault, StringComparison.Ordinal) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Copies each property one by one; every property checked by HasChangedFrom is included, so
    ''' the copy compares as unchanged against its source.
    ''' </summary>
    Public Function Clone() As AuxTunerModel
        Return New AuxTunerModel With {
            .ModelId = ModelId,
            .DeviceName = DeviceName,
            .StandingWaveRatio = StandingWaveRatio,
            .AntActive = AntActive,
            .AntCount = AntCount,
            .Standby = Standby,
            .Bypass = Bypass,
            .Tuned = Tuned,
            .InTune = InTune,
            .Mode = Mode,
            .SupportedBands = SupportedBands,
            .FrequencyKhz = FrequencyKhz,
            .ForwardPower = ForwardPower,
            .ReflectedPower = ReflectedPower,
            .Temperature = Temperature,
            .Passive = Passive,
            .SwitchPosition = SwitchPosition,
            .SwitchBank = SwitchBank,
            .FanMode = FanMode,
            .Fault = Fault,
            .AntennaName = AntennaName,
            .MatchState = MatchState,
            .FirmwareVersion = FirmwareVersion,
            .SerialNumber = SerialNumber,
            .LinkFault = LinkFault
        }
    End Function

End Class
End Namespace
