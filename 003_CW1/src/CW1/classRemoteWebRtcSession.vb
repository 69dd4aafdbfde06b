' Declares the public events that this partial class, an implementation of IAuxDevCommandSink,
' exposes so other code can react to what the session reports; the imports make concurrent
' collections, WebSockets, the registry and SIPSorcery networking types available to the class.
Imports System.Collections.Concurrent
Imports System.Net.WebSockets
Imports Microsoft.Win32
Imports SIPSorcery.Net

Namespace CW1
Partial Public Class ClassRemoteWebRtcSession
    Implements IAuxDevCommandSink

    ''' <summary>
    ''' Each event is typed by its own handler delegate, so a subscriber attaches with AddHandler or
    ''' Handles and receives the arguments that delegate defines.
    ''' </summary>
    Public Event RemoteOpusPresetStatusChanged As RemoteOpusPresetStatusChangedEventHandler
    Public Event AudioStallDetected As AudioStallDetectedEventHandler
    Public Event AudioDeviceLost As AudioDeviceLostEventHandler
    Public Event CatDataReceived As CatDataReceivedEventHandler
    Public Event RigProxyDataReceived As RigProxyDataReceivedEventHandler
    Public Event DL2CCDataReceived As DL2CCDataReceivedEventHandler
    Public Event ScopeSweepDataReceived As ScopeSweepDataReceivedEventHandler
    Public Event ScopeSweepChannelOpened As ScopeSweepChannelOpenedEventHandler
    Public Event PartnerLogsRequested As PartnerLogsRequestedEventHandler
    Public Event PartnerLogsReceived As PartnerLogsReceivedEventHandler
    Public Event ServiceControlReceived As ServiceControlReceivedEventHandler
    Public Event InboundAudioReceived As InboundAudioReceivedEventHandler
    Public Event PeerBeaconReceived As PeerBeaconReceivedEventHandler
    Public Event PeerIdentityReceived As PeerIdentityReceivedEventHandler
    Public Event PeerClientInfoReceived As PeerClientInfoReceivedEventHandler
    Public Event PeerListenInfoReceived As PeerListenInfoReceivedEventHandler
    Public Event PeerNetworkBoxInfoReceived As PeerNetworkBoxInfoReceivedEventHandler
    ''' <summary>
    ''' In Visual Basic, RaiseEvent on an event with no handlers does nothing, so a listener
    ''' attached after a raise misses that notification.
    ''' </summary>
    Public Event RemoteSessionRejected As RemoteSessionRejectedEventHandler

End Class

End Namespace
