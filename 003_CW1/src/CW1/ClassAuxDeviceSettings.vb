Namespace CW1
''' <summary>The settings of the aux devices (amplifiers, tuners, antennas, rotators, switches) that a session drives.</summary>
Public Class ClassAuxDeviceSettings
    Public Property SpeAmplifier As New SpeAmplifierConfig()
    Public Property ElecraftKpa500 As New Kpa500Config()
    Public Property ElecraftKat500 As New Kat500Config()
    Public Property ElecraftKpa1500 As New Kpa1500Config()
    Public Property Ultrabeam As New UltrabeamConfig()
    Public Property Rf2ks As New Rf2ksConfig()
    Public Property Juma As New JumaConfig()
    Public Property OmPowerAmps As New List(Of OmPowerConfig)()
    Public Property Du4000Al As New Du4000AlConfig()
    Public Property AcomS As New AcomSConfig()
    Public Property Acom2000A As New Acom2000AConfig()
    Public Property StackMax As New StackMaxConfig()
    Public Property SteppIR As New SteppIRConfig()
    Public Property Rotators As New List(Of RotatorConfig)()
    Public Property UrlSwitcher As New UrlSwitcherConfig()
    Public Property DenkoviRelay As New DenkoviRelayConfig()
    Public Property ShutdownPc As New ShutdownPcConfig()
End Class
End Namespace
