' Holds one complete set of remote-connection settings as auto-properties, with a default on each
' so that a new instance is usable at once. The class covers host and client audio, CAT, rigctld,
' emulator, WaveLog, serial keying and auxiliary-device options. It is read and written as JSON
' through Newtonsoft.Json, with the schema number stored under the "_version" key. When Newtonsoft
' populates an object, it only sets keys that are present in the JSON, so a key missing from a
' stored file keeps the default written here. ToAuxDeviceSettings copies the auxiliary-device
' subset into a ClassAuxDeviceSettings.
Namespace CW1
Public Class ClassRemoteConnectSettings

    ''' <summary>
    ''' The schema number stamped on new instances through the default of Version. It is 3 for this
    ''' class layout.
    ''' </summary>
    Public Const CurrentSchemaVersion As Integer = 3

    ''' <summary>
    ''' Maps Version to the JSON key "_version". A file without that key deserializes with Version
    ''' equal to CurrentSchemaVersion, not 0, because the initializer has already run.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("_version")>
    Public Property Version As Integer = CurrentSchemaVersion
    Public Property HostOrClient As String = ""
    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so code can add host entries to a new instance
    ''' without a null check.
    ''' </summary>
    Public Property Hosts As New List(Of ClassRemoteHostEntry)()
    Public Property ActiveHostId As String = ""
    Public Property OperatorCallsign As String = ""
    Public Property OperatorNote As String = ""

    ' Session Always On / Hold session
    Public Property SessionAlwaysOn As Boolean = False

    ''' <summary>
    ''' The delay is in seconds, and the default of 0 means no delay is configured.
    ''' </summary>
    Public Property StartupDelaySeconds As Integer = 0

    Public Property AudioDecoderMode As String = "Single"
    Public Property AudioCodec As String = ""
    Public Property OpusSetting As String = ""
    Public Property AudioSource As String = ""
    Public Property AudioSourceName As String = ""
    Public Property AudioTarget As String = ""
    Public Property AudioTargetName As String = ""

    Public Property AutoDigitalAudio As Boolean = True
    Public Property DigitalAudioSource As String = ""
    Public Property DigitalAudioSourceName As String = ""
    Public Property DigitalAudioTarget As String = ""
    Public Property DigitalAudioTargetName As String = ""

    ''' <summary>
    ''' Volumes are plain integers with a default of 100. Nothing in this class clamps them to a
    ''' range.
    ''' </summary>
    Public Property RxVolume As Integer = 100
    Public Property MuteRxDuringTx As Boolean = False
    Public Property TxVolume As Integer = 100

    Public Property MonitorDeviceId As String = ""
    Public Property MonitorDeviceName As String = ""
    Public Property MonitorTxEnabled As Boolean = False
    Public Property MonitorRxEnabled As Boolean = False
    Public Property MonitorTxVolume As Integer = 80
    Public Property MonitorRxVolume As Integer = 80

    Public Property EmulatorSidetoneEnabled As Boolean = True
    Public Property EmulatorSidetoneVolume As Integer = 20
    Public Property EmulatorSidetoneWithBox As Boolean = False

    Public Property AudioSourceMode As String = "SingleDevice"
    Public Property AudioSourceB As String = ""
    Public Property AudioSourceBName As String = ""
    ''' <summary>
    ''' Single-precision value with a default of 0.0F.
    ''' </summary>
    Public Property ClientMonoBlend As Single = 0.0F

    ' Binaural downmix (client side).
    Public Property ClientBinauralEnabled As Boolean = False
    Public Property ClientBinauralCenterHz As Single = 620.0F
    Public Property ClientBinauralPanRangeHz As Single = 150.0F
    Public Property ClientBinauralStereoWidth As Single = 1.0F
    Public Property ClientBinauralSwapLR As Boolean = False

    Public Property HostCatTransport As String = "(none)"
    Public Property HostRadioCOMPort As String = ""
    ''' <summary>
    ''' Baud rates use ULong, and TCP ports use UInteger, so neither can hold a negative value.
    ''' </summary>
    Public Property HostRadioCOMBaudrate As ULong = 115200
    Public Property HostRadioTCPIP As String = ""
    Public Property HostRadioTCPPort As UInteger = 9700

    Public Property ClientCOMPort As String = ""
    Public Property ClientCOMBaudrate As ULong = 115200
    Public Property ClientCATTransport As String = "TCP"
    Public Property ClientCATTCPIP As String = "127.0.0.1"
    ''' <summary>
    ''' The client defaults for CAT, the TRX emulator and the WaveLog QSO listener are 4573, 4574
    ''' and 4575. These differ from each other and from the rigctld default of 4532.
    ''' </summary>
    Public Property ClientCATTCPPort As UInteger = 4573

    Public Property RigctldCommandLine As String = ""
    Public Property RigctldAutoLaunch As Boolean = False
    Public Property UseExternalRigctld As Boolean = False
    Public Property RigctldPowerOnEnabled As Boolean = False
    Public Property RigctldPowerOffEnabled As Boolean = False
    Public Property CustomStartupCatString As String = ""
    Public Property CustomEndCatString As String = ""

    Public Property RigctldCivAddr As String = ""

    Public Property HostRigCtldIP As String = ""
    ''' <summary>
    ''' The host and client rigctld ports both default to 4532, the same number on each side.
    ''' </summary>
    Public Property HostRigCtldPort As UInteger = 4532

    Public Property ClientRigCtldTCPIP As String = "127.0.0.1"
    Public Property ClientRigCtldTCPPort As UInteger = 4532

    Public Property TrxEmulatorTransport As String = "TCP"
    Public Property TrxEmulatorCOMPort As String = ""
    Public Property TrxEmulatorCOMBaudrate As ULong = 9600
    Public Property TrxEmulatorTCPIP As String = "127.0.0.1"
    Public Property TrxEmulatorTCPPort As UInteger = 4574
    ''' <summary>
    ''' The emulator and the client rigctld, audio and COM auto-start flags all default to True. A
    ''' new profile therefore has them enabled until they are switched off.
    ''' </summary>
    Public Property TrxEmulatorAutostart As Boolean = True

    Public Property ClientRigCtlDAutoStart As Boolean = True
    Public Property ClientAudioAutoStart As Boolean = True
    Public Property ClientCOMAutoStart As Boolean = True

    ' Minimum jitter buffer and jitter optimization (client side).
    Public Property RENREDEXMinimumJitterBuffer As UInteger = 0
    Public Property RENREDEXJitterOptimization As String = "Balanced"

    Public Property BrowserNetworkBoxDirectEnabled As Boolean = True
    Public Property BrowserNetworkBoxRelayEnabled As Boolean = True
    Public Property HostAudioPttTransport As String = "RigctldCat"
    Public Property HostAudioPttDataInput As Boolean = False
    ''' <summary>
    ''' The timeout is in seconds, so the default of 120 is two minutes.
    ''' </summary>
    Public Property HostAudioPttTimeoutSeconds As Integer = 120
    Public Property ClientMicPolicy As String = ""

    Public Property ForceP2pNoRelay As Boolean = False

    Public Property RelayTlsOnly As Boolean = False

    ' WaveLog URL
    Public Property WaveLogURL As String = ""
    Public Property WaveLogAPIKey As String = ""
    Public Property WaveLogSyncONOFF As Boolean = False

    Public Property HostWaveLogSyncONOFF As Boolean = False

    ' WaveLog QSO upload
    Public Property WaveLogQsoUploadEnabled As Boolean = False
    Public Property WaveLogQsoUdpPort As Integer = 4575
    Public Property WaveLogQsoListenIp As String = "localhost"
    Public Property WaveLogQsoStationProfileId As String = ""
    Public Property WaveLogQsoStationProfileName As String = ""

    ' Spectrum display / waterfall settings.
    Public Property Waterfall As New WaterfallConfig()

    ' Rotator configuration.
    Public Property Rotators As New List(Of RotatorConfig)()

    ' Park rotators on idle.
    Public Property RotatorParkOnIdleEnabled As Boolean = False
    ''' <summary>
    ''' Measured in minutes, with a default of 30.
    ''' </summary>
    Public Property RotatorParkOnIdleMinutes As Integer = 30

    ' Winkey proxy
    Public Property WinkeyProxyEnabled As Boolean = False
    Public Property WinkeyProxyComPort As String = ""

    Public Property SerialFootswitchEnabled As Boolean = False
    Public Property SerialFootswitchComPort As String = ""
    ''' <summary>
    ''' The footswitch input and supply lines are stored as line names, defaulting to "CTS" and
    ''' "DTR". The keying lines default to "DTR" for CW and "RTS" for PTT.
    ''' </summary>
    Public Property SerialFootswitchInputLine As String = "CTS"
    Public Property SerialFootswitchSupplyLine As String = "DTR"
    Public Property HostSerialKeyingCwEnabled As Boolean = False
    Public Property HostSerialKeyingPttEnabled As Boolean = False
    Public Property HostSerialKeyingComPort As String = ""
    Public Property HostSerialKeyingCwLine As String = "DTR"
    Public Property HostSerialKeyingPttLine As String = "RTS"

    ' Footswitch polarity.
    Public Property SerialFootswitchNormallyClosed As Boolean = False

    ' Aux device settings, pre-allocated with defaults.
    Public Property SpeAmplifier As New SpeAmplifierConfig()
    Public Property ElecraftKpa500 As New Kpa500Config()
    Public Property ElecraftKat500 As New Kat500Config()
    Public Property ElecraftKpa1500 As New Kpa1500Config()
    Public Property Ultrabeam As New UltrabeamConfig()
    Public Property Rf2ks As New Rf2ksConfig()
    Public Property Juma As New JumaConfig()
    ''' <summary>
    ''' Unlike the single-device configs around it, OM Power amplifiers are held as a list, so
    ''' several can be configured. The list starts empty.
    ''' </summary>
    Public Property OmPowerAmps As New List(Of OmPowerConfig)()
    Public Property Du4000Al As New Du4000AlConfig()
    Public Property AcomS As New AcomSConfig()
    Public Property Acom2000A As New Acom2000AConfig()
    Public Property StackMax As New StackMaxConfig()
    Public Property SteppIR As New SteppIRConfig()
    Public Property UrlSwitcher As New UrlSwitcherConfig()
    Public Property DenkoviRelay As New DenkoviRelayConfig()
    Public Property ShutdownPc As New ShutdownPcConfig()
    ''' <summary>
    ''' InactivityShutdown is not among the properties that ToAuxDeviceSettings passes on, so it is
    ''' read only from this class.
    ''' </summary>
    Public Property InactivityShutdown As New InactivityShutdownConfig()

    ' AUX slot assignment and device names of the host.
    Public Property HostOpenAuxSlots As New List(Of String)()
    Public Property HostClosedAuxSlots As New List(Of String)()
    Public Property HostAuxDeviceNames As New Dictionary(Of String, String)()

    ''' <summary>
    ''' Builds a ClassAuxDeviceSettings from the device properties of this instance. The Rotators
    ''' and OmPowerAmps lists are handed over as the same list objects, so adding to or removing
    ''' from either list through the returned object also changes this instance.
    ''' </summary>
    Public Function ToAuxDeviceSettings() As ClassAuxDeviceSettings
        Return New ClassAuxDeviceSettings With {
            .SpeAmplifier = Me.SpeAmplifier,
            .ElecraftKpa500 = Me.ElecraftKpa500,
            .ElecraftKat500 = Me.ElecraftKat500,
            .ElecraftKpa1500 = Me.ElecraftKpa1500,
            .Ultrabeam = Me.Ultrabeam,
            .Rf2ks = Me.Rf2ks,
            .Juma = Me.Juma,
            .OmPowerAmps = Me.OmPowerAmps,
            .Du4000Al = Me.Du4000Al,
            .AcomS = Me.AcomS,
            .Acom2000A = Me.Acom2000A,
            .StackMax = Me.StackMax,
            .SteppIR = Me.SteppIR,
            .Rotators = Me.Rotators,
            .UrlSwitcher = Me.UrlSwitcher,
            .DenkoviRelay = Me.DenkoviRelay,
            .ShutdownPc = Me.ShutdownPc
        }
    End Function

End Class
End Namespace
