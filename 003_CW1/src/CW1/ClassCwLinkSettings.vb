' Holds the settings tree for the CW link: a root object with the PC location and scenario, plus
' one sub-object per link or keyer role. Calling Normalize on the root replaces any missing
' sub-object with a default instance and then normalizes each one. Child Normalize methods turn
' null strings into empty ones, trim them, send out-of-range ports back to their defaults and
' clamp timing and volume values. A shared helper module normalizes the mode and auth-key values
' used by several children. Every property is public and settable, so values are only consistent
' after the root Normalize has run.
Option Strict On
Option Explicit On

Namespace CW1
''' <summary>
''' Root of the settings tree. Each sub-object property starts as a fresh instance, but assignment
''' or loading can set any of them to Nothing, which Normalize repairs.
''' </summary>
Public Class ClassCwLinkSettings
    Public Property PcLocation As String = "station"

    Public Property Scenario As String = "Host — Box"

    Public Property Box2WinFlex As New ClassCwLinkBox2WinFlexSettings()
    Public Property Box2WinBox As New ClassCwLinkBox2WinBoxSettings()
    Public Property ClientLink As New ClassCwLinkClientSettings()
    Public Property Win2Box As New ClassCwLinkWin2BoxSettings()
    Public Property FlexKeyer As New ClassCwLinkFlexKeyerSettings()
    Public Property Box2WinK4 As New ClassCwLinkBox2WinK4Settings()
    Public Property K4Keyer As New ClassCwLinkK4KeyerSettings()

    Public Sub Normalize()
        ' PcLocation is trimmed and lower-cased, and then only "station", "operator" or "config"
        ' is kept. For example, " Operator " becomes "operator", while "desk" or Nothing becomes
        ' "station".
        If PcLocation Is Nothing Then PcLocation = "station"
        PcLocation = PcLocation.Trim().ToLowerInvariant()
        If PcLocation <> "station" AndAlso PcLocation <> "operator" AndAlso PcLocation <> "config" Then PcLocation = "station"

        ' Scenario is trimmed but not case-folded or checked against a list. The only rewrite is
        ' the older "Box-2-Box" value, in any letter case, which maps to the standalone scenario
        ' name.
        If Scenario Is Nothing Then Scenario = "Host — Box"
        Scenario = Scenario.Trim()
        If Scenario = "" Then Scenario = "Host — Box"

        If Scenario.Equals("Box-2-Box", StringComparison.OrdinalIgnoreCase) Then
            Scenario = "Standalone Box — Host"
        End If

        ' Each child is created if missing before its Normalize is called, so the calls below
        ' never run on Nothing. The children do not read each other, so the order of these pairs
        ' does not matter.
        If Box2WinFlex Is Nothing Then Box2WinFlex = New ClassCwLinkBox2WinFlexSettings()
        Box2WinFlex.Normalize()
        If Box2WinBox Is Nothing Then Box2WinBox = New ClassCwLinkBox2WinBoxSettings()
        Box2WinBox.Normalize()
        If ClientLink Is Nothing Then ClientLink = New ClassCwLinkClientSettings()
        ClientLink.Normalize()
        If Win2Box Is Nothing Then Win2Box = New ClassCwLinkWin2BoxSettings()
        Win2Box.Normalize()
        If FlexKeyer Is Nothing Then FlexKeyer = New ClassCwLinkFlexKeyerSettings()
        FlexKeyer.Normalize()
        If Box2WinK4 Is Nothing Then Box2WinK4 = New ClassCwLinkBox2WinK4Settings()
        Box2WinK4.Normalize()
        If K4Keyer Is Nothing Then K4Keyer = New ClassCwLinkK4KeyerSettings()
        K4Keyer.Normalize()
    End Sub
End Class

Friend Module CwLinkSettingsHelpers
    ''' <summary>
    ''' Only "relay", after trimming and lower-casing, survives. Nothing, empty or any other text
    ''' gives "direct", and " RELAY " gives "relay".
    ''' </summary>
    Friend Function NormalizeMode(mode As String) As String
        Dim value = If(mode, "").Trim().ToLowerInvariant()
        Return If(value = "relay", "relay", "direct")
    End Function

    ''' <summary>
    ''' A null key becomes empty, and the key is trimmed and then cut to at most 64 characters. A
    ''' 70-character key keeps its first 64 characters, while a key of 64 or fewer is returned as
    ''' trimmed.
    ''' </summary>
    Friend Function NormalizeAuthKey(key As String) As String
        Dim value = If(key, "").Trim()
        If value.Length <= 64 Then Return value
        Return value.Substring(0, 64)
    End Function
End Module

''' <summary>
''' Settings for a listener combined with a Flex radio connection. It has the same listener fields
''' as the box variant plus Flex host, port and station.
''' </summary>
Public Class ClassCwLinkBox2WinFlexSettings
    Public Property ListenPort As Integer = 7373
    Public Property AuthKey As String = ""
    Public Property JitterFloorMs As Integer = 200
    Public Property Mode As String = "direct"
    Public Property Relays As String = ""

    Public Property FlexHost As String = ""
    Public Property FlexPort As Integer = 4992
    Public Property FlexStation As String = ""

    Public Sub Normalize()
        ' Ports outside 1..65535 go back to their default instead of being clamped. The jitter
        ' floor is clamped to 20..1000 ms, so 5 becomes 20 and 1500 becomes 1000.
        If ListenPort < 1 OrElse ListenPort > 65535 Then ListenPort = 7373
        AuthKey = CwLinkSettingsHelpers.NormalizeAuthKey(AuthKey)
        If JitterFloorMs < 20 Then JitterFloorMs = 20
        If JitterFloorMs > 1000 Then JitterFloorMs = 1000
        Mode = CwLinkSettingsHelpers.NormalizeMode(Mode)
        ' Relays stays a single trimmed string and is not split or validated here.
        If Relays Is Nothing Then Relays = ""
        Relays = Relays.Trim()
        If FlexHost Is Nothing Then FlexHost = ""
        FlexHost = FlexHost.Trim()
        If FlexPort < 1 OrElse FlexPort > 65535 Then FlexPort = 4992
        If FlexStation Is Nothing Then FlexStation = ""
        FlexStation = FlexStation.Trim()
    End Sub
End Class

''' <summary>
''' Listener settings without a radio connection; they are normalized with the same rules as the
''' Flex variant.
''' </summary>
Public Class ClassCwLinkBox2WinBoxSettings
    Public Property ListenPort As Integer = 7373
    Public Property AuthKey As String = ""
    Public Property JitterFloorMs As Integer = 200
    Public Property Mode As String = "direct"
    Public Property Relays As String = ""

    Public Sub Normalize()
        If ListenPort < 1 OrElse ListenPort > 65535 Then ListenPort = 7373
        AuthKey = CwLinkSettingsHelpers.NormalizeAuthKey(AuthKey)
        If JitterFloorMs < 20 Then JitterFloorMs = 20
        If JitterFloorMs > 1000 Then JitterFloorMs = 1000
        Mode = CwLinkSettingsHelpers.NormalizeMode(Mode)
        If Relays Is Nothing Then Relays = ""
        Relays = Relays.Trim()
    End Sub
End Class

''' <summary>
''' Settings for the connecting side: the target endpoint, credentials, mode, jitter minimum and
''' what kind of remote station is expected.
''' </summary>
Public Class ClassCwLinkClientSettings
    Public Property TargetHost As String = ""
    Public Property TargetPort As Integer = 7373
    Public Property AuthKey As String = ""
    Public Property Mode As String = "direct"
    Public Property Relays As String = ""
    Public Property JitterMinMs As Integer = 200
    Public Property RemoteIsFlex As Boolean = False
    Public Property RemoteStationType As String = ""
    Public Property RemoteStation As String = ""

    Public Sub Normalize()
        If TargetHost Is Nothing Then TargetHost = ""
        TargetHost = TargetHost.Trim()
        If TargetPort < 1 OrElse TargetPort > 65535 Then TargetPort = 7373
        AuthKey = CwLinkSettingsHelpers.NormalizeAuthKey(AuthKey)
        Mode = CwLinkSettingsHelpers.NormalizeMode(Mode)
        If Relays Is Nothing Then Relays = ""
        Relays = Relays.Trim()
        If JitterMinMs < 20 Then JitterMinMs = 20
        If JitterMinMs > 1000 Then JitterMinMs = 1000
        ' RemoteStationType must be one of four values. An unknown or empty type falls back to
        ' "windows-flex" or "standalone-box" depending on RemoteIsFlex, and then RemoteIsFlex is
        ' recomputed from the type so the two always agree. For example, an empty type with the
        ' flag True becomes "windows-flex" and the flag stays True, while "windows-k4" with the
        ' flag True turns the flag False.
        RemoteStationType = If(RemoteStationType, "").Trim().ToLowerInvariant()
        If RemoteStationType <> "standalone-box" AndAlso
           RemoteStationType <> "windows-box" AndAlso
           RemoteStationType <> "windows-flex" AndAlso
           RemoteStationType <> "windows-k4" Then
            RemoteStationType = If(RemoteIsFlex, "windows-flex", "standalone-box")
        End If
        RemoteIsFlex = (RemoteStationType = "windows-flex")
        If RemoteStation Is Nothing Then RemoteStation = ""
        RemoteStation = RemoteStation.Trim()
    End Sub
End Class

''' <summary>
''' Flex keyer connection settings. RelayFootswitchPtt is a Boolean, so Normalize leaves it as it
''' is.
''' </summary>
Public Class ClassCwLinkFlexKeyerSettings
    Public Property FlexHost As String = ""
    Public Property FlexPort As Integer = 4992
    Public Property FlexStation As String = ""
    Public Property RelayFootswitchPtt As Boolean = True

    Public Sub Normalize()
        If FlexHost Is Nothing Then FlexHost = ""
        FlexHost = FlexHost.Trim()
        If FlexPort < 1 OrElse FlexPort > 65535 Then FlexPort = 4992
        If FlexStation Is Nothing Then FlexStation = ""
        FlexStation = FlexStation.Trim()
    End Sub
End Class

''' <summary>
''' Listener settings combined with a K4 connection; the listener fields follow the same rules as
''' the other listener variants.
''' </summary>
Public Class ClassCwLinkBox2WinK4Settings
    Public Property ListenPort As Integer = 7373
    Public Property AuthKey As String = ""
    Public Property JitterFloorMs As Integer = 200
    Public Property Mode As String = "direct"
    Public Property Relays As String = ""
    Public Property K4Host As String = ""
    Public Property K4Port As Integer = 9205
    Public Property K4Password As String = ""

    Public Sub Normalize()
        If ListenPort < 1 OrElse ListenPort > 65535 Then ListenPort = 7373
        AuthKey = CwLinkSettingsHelpers.NormalizeAuthKey(AuthKey)
        If JitterFloorMs < 20 Then JitterFloorMs = 20
        If JitterFloorMs > 1000 Then JitterFloorMs = 1000
        Mode = CwLinkSettingsHelpers.NormalizeMode(Mode)
        If Relays Is Nothing Then Relays = ""
        Relays = Relays.Trim()
        If K4Host Is Nothing Then K4Host = ""
        K4Host = K4Host.Trim()
        If K4Port < 1 OrElse K4Port > 65535 Then K4Port = 9205
        ' K4Password only has Nothing replaced with an empty string and is not trimmed, so
        ' surrounding spaces are kept.
        If K4Password Is Nothing Then K4Password = ""
    End Sub
End Class

''' <summary>
''' K4 keyer connection settings, normalized like the K4 fields of the listener variant.
''' </summary>
Public Class ClassCwLinkK4KeyerSettings
    Public Property K4Host As String = ""
    Public Property K4Port As Integer = 9205
    Public Property K4Password As String = ""
    Public Property RelayFootswitchPtt As Boolean = True

    Public Sub Normalize()
        If K4Host Is Nothing Then K4Host = ""
        K4Host = K4Host.Trim()
        If K4Port < 1 OrElse K4Port > 65535 Then K4Port = 9205
        If K4Password Is Nothing Then K4Password = ""
    End Sub
End Class

''' <summary>
''' Local keying output settings: the serial port name, sidetone and audio output device.
''' </summary>
Public Class ClassCwLinkWin2BoxSettings
    Public Property ComPort As String = ""
    Public Property SidetoneEnabled As Boolean = True
    Public Property SidetoneVolumePercent As Integer = 20
    Public Property OutputDeviceId As String = ""
    Public Property OutputDeviceName As String = ""

    Public Sub Normalize()
        If ComPort Is Nothing Then ComPort = ""
        ComPort = ComPort.Trim()
        ' Sidetone volume is clamped to 0..100 percent, so -5 becomes 0 and 150 becomes 100.
        ' SidetoneEnabled is left unchanged.
        If SidetoneVolumePercent < 0 Then SidetoneVolumePercent = 0
        If SidetoneVolumePercent > 100 Then SidetoneVolumePercent = 100
        If OutputDeviceId Is Nothing Then OutputDeviceId = ""
        OutputDeviceId = OutputDeviceId.Trim()
        If OutputDeviceName Is Nothing Then OutputDeviceName = ""
        OutputDeviceName = OutputDeviceName.Trim()
    End Sub
End Class
End Namespace
