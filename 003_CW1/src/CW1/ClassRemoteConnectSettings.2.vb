' Holds the waterfall and spectrum settings for each radio family, plus result and station records
' for Wavelog. WaterfallConfig creates one config object per family as soon as it is built, so its
' sub-configs start out non-null. IcomWaterfallConfig.MigrateEndpoint fills in an unset Icom
' source from the host's CAT settings, moving the TCP address or COM port into this config and
' blanking it on the host settings.
Namespace CW1
Public Class WaterfallConfig
    ''' <summary>
    ''' Each family keeps its own config object, so settings for one radio type never overwrite
    ''' another's.
    ''' </summary>
    Public Property Icom As New IcomWaterfallConfig
    Public Property Kenwood As New KenwoodWaterfallConfig
    Public Property Flex As New FlexWaterfallConfig
    Public Property K4 As New K4WaterfallConfig
    Public Property SpectrumPanelHeightPx As Integer = 80
    Public Property OperatorPreferredBandwidthHz As Integer = 25000
    Public Property ShowAllSpots As Boolean = False
    Public Property SpotOverlayMaxAgeMinutes As Integer = 30
End Class

Public Class IcomWaterfallConfig
    Public Property Source As String = ""        ' "" = not configured, "Dedicated COM", "CI-V over TCP", "rigctld"
    Public Property ComPort As String = ""
    Public Property TcpEndpoint As String = ""
    Public Property BaudRate As Integer = 115200
    Public Property SpectrumUdpPort As Integer = 30578
    Public Property Enabled As Boolean = False
    Public Property ModelName As String = ""
    Public Property CivAddress As String = ""

    ' Turns an unconfigured source into an explicit config,
    ' using the host's current CAT transport and hostRadioTCPIP / hostRadioCOMPort / baudrate.
    Friend Sub MigrateEndpoint(settings As ClassRemoteConnectSettings)
        ' Runs only while Source is blank, so once a value has been written, later calls change
        ' nothing.
        If String.IsNullOrWhiteSpace(Source) Then
            ' Falls back to rigctld when the waterfall is disabled or the host has no usable TCP
            ' or COM transport.
            Source = "rigctld"
            If Enabled Then
                If settings.HostCatTransport = "TCP" AndAlso Not String.IsNullOrWhiteSpace(settings.HostRadioTCPIP) Then
                    Source = "CI-V over TCP"
                    ' With host IP "rig" and port 50001, TcpEndpoint becomes "rig:50001".
                    TcpEndpoint = $"{settings.HostRadioTCPIP}:{settings.HostRadioTCPPort}"
                    ' Blanking the host IP moves the endpoint to this config, so the host and the
                    ' waterfall don't both claim it.
                    settings.HostRadioTCPIP = ""
                ElseIf settings.HostCatTransport = "COM" AndAlso Not String.IsNullOrWhiteSpace(settings.HostRadioCOMPort) AndAlso settings.HostRadioCOMPort <> "(none)" Then
                    Source = "Dedicated COM"
                    ComPort = settings.HostRadioCOMPort
                    ' Caps the baud rate at 115200. A host rate of 230400 becomes 115200, while
                    ' 9600 stays 9600, so the cast to Integer cannot overflow.
                    BaudRate = CType(Math.Min(settings.HostRadioCOMBaudrate, 115200UL), Integer)
                    settings.HostRadioCOMPort = ""
                End If
            End If
        End If
    End Sub
End Class

Public Class KenwoodWaterfallConfig
    Public Property Enabled As Boolean = False
    Public Property ModelName As String = ""
    Public Property HostIp As String = ""
    Public Property Port As Integer = 60000
    Public Property KnsAccount As String = ""
    Public Property KnsPassword As String = ""
End Class

Public Class FlexWaterfallConfig
    Public Property Enabled As Boolean = False
    Public Property HostIp As String = ""
    Public Property Port As Integer = 4992
    Public Property DefaultBandwidthHz As Integer = 25000
End Class

Public Class K4WaterfallConfig
    Public Property Enabled As Boolean = False
    Public Property HostIp As String = ""
    Public Property Port As Integer = 9205
    Public Property Password As String = ""
End Class

Public Class WavelogQsoResult
    Public Property Success As Boolean
    Public Property Reason As String = ""
    Public Property [Call] As String = ""
    Public Property Band As String = ""
    Public Property Mode As String = ""
    Public Property RstSent As String = ""
    Public Property RstRcvd As String = ""
    Public Property TimeOn As String = ""
End Class

Public Class WavelogStation
    Public Property Id As String = ""
    Public Property Name As String = ""
    Public Property Callsign As String = ""
    Public Property GridSquare As String = ""
    Public Property Active As Boolean = True
    Public Overrides Function ToString() As String
        ' An empty or whitespace Name falls back to Callsign.
        Return If(String.IsNullOrWhiteSpace(Name), Callsign, Name)
    End Function
End Class
End Namespace
