' Declares part of a designer-generated form that derives from ClassRemoteControlV2FormBase: its
' tooltip, scenario group-box controls and the private fields that hold its services, settings and
' runtime state, with no methods of its own.
Imports System.Net.WebSockets
Imports System.Text.Json


Imports System.Net.Sockets

Namespace CW1
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
Partial Public Class FormCwLink
    Inherits ClassRemoteControlV2FormBase

#Disable Warning

    'required by designer

    Friend WithEvents Tips As ToolTip
    ''' <summary>
    ''' WithEvents lets Handles clauses attach to these controls, and assigning a new instance moves
    ''' those handlers to it; the surrounding #Disable Warning region hides compiler warnings for
    ''' these declarations only.
    ''' </summary>
    Friend WithEvents GrpScenario As ClassRemoteControlV2GroupBox
    Friend WithEvents LblLocationCaption As Label
    Friend WithEvents CmbLocation As ComboBox
    Friend WithEvents RbSetupOperator As ClassRemoteControlV2RadioButton
    Friend WithEvents RbSetupStation As ClassRemoteControlV2RadioButton
    Friend WithEvents RbSetupStandalone As ClassRemoteControlV2RadioButton
    Friend WithEvents LblScenarioCaption As Label

#Enable Warning


    ''' <summary>
    ''' ReadOnly fields without an initializer can be assigned only in a constructor and otherwise
    ''' stay Nothing; this also holds for the other ReadOnly fields below.
    ''' </summary>
    Private ReadOnly _scenarios As ScenarioInfo()

    Private _settings As ClassCwLinkSettings
    Private _installerWinkeyOpenShackPort As String
    Private _installerWinkeyLoggerPort As String
    Private _suppressEvents As Boolean
    Private _uiScenario As ScenarioInfo
    Private _b2b As ClassB2bHostService
    Private _client As ClassB2bClientService
    Private _flex As ClassFlexKeyerService
    Private _k4 As ClassK4KeyerService
    Private _hostRadioRecovery As ClassCwLinkRadioRecovery
    Private _hostFlexLinkUp As Boolean
    ''' <summary>
    ''' Because the field is ReadOnly, any SyncLock on it always locks the same instance after
    ''' construction.
    ''' </summary>
    Private ReadOnly _hostStationListLock As Object
    Private _lastHostStationList As String
    Private _emulator As ClassRenredexBoxEmulatorService
    Private _winkeyProxy As ClassWinkeyProxyService
    Private _boxStateConnected As Boolean
    Private _boxStateMessage As String
    Private _winkeyProxyStateText As String
    Private _running As Boolean
    Private _activeScenario As ScenarioInfo
    Private _peerShowUntilTick As Long
    Private ReadOnly _emulatorOutputDeviceIds As List(Of String)
    Private ReadOnly _emulatorOutputDeviceNames As List(Of String)
    Private ReadOnly _scenarioImages As Dictionary(Of String, Image)
    Private _boxOpenedByUs As Boolean
    Private _boxSendChain As Task
    Private ReadOnly _boxSendLock As Object
    Private _boxSinkSeq As Integer
    Private _lastTxCacheMs As Integer
    Private _hostRttMs As Integer
    Private _hostJbMs As Integer
    Private _hostSentAppSummary As Boolean
    Private ReadOnly _remoteStationsPending As List(Of String)
    Private _tuneWarned As Boolean
    Private _hostFlexSinkDiagShown As Boolean
    Private _hostK4SinkDiagShown As Boolean
    Private _flexPreview As ClassFlexKeyerService
    Private _flexPreviewKey As String
    Private _flexPreviewBusy As Boolean
    ''' <summary>
    ''' A Const value is fixed when compiled, so changing the 120-second limit (two minutes) means
    ''' rebuilding rather than changing settings.
    ''' </summary>
    Private Const PttMaxSeconds As Integer = 120
    Private _pttOn As Boolean
    Private _pttViaButton As Boolean
    Private _pttTimer As Timer
    Private _pttRemainingSeconds As Integer
    Private _passiveDecoder As FormDecoding
    Private _decoderSeq As Integer
    Private _keyer As FormKeyer


    Private _uiTimer As Timer
    Private _BoxService As ClassRenredexBoxService
    Private _b2bWifiState As String
    Private _b2bBoxIp As String
    Private _b2bNetState As String
    Private _b2bSavePending As Boolean
    Private ReadOnly _networkBoxOnly As Boolean

    Private _chromeBar As ClassRemoteControlV2ChromeBar

End Class
End Namespace
