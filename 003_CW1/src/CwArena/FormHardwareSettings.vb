Imports System.IO.Ports
Imports System.Text.RegularExpressions

Namespace CW1
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>
    ''' Audio-key polling constants. At most 4 polls 1000 ms apart span 4 × 1000 = 4000 ms, so
    ''' changing either value changes that window.
    ''' </summary>
    Private Const AUDIO_KEY_POLL_MS As Integer = 1000
    Private Const AUDIO_KEY_MAX_PENDING_POLLS As Integer = 4
    Private _audioKeyReported As Boolean
    Private _audioKeyStatsReported As Boolean
    Private _audioKeyLastTone As Integer
    Private _audioKeyFieldsUserEdited As Boolean
    Private _audioKeyPollsPending As Integer
    ''' <summary>
    ''' Because this field is WithEvents, assigning a new Timer to it moves any Handles-bound
    ''' handlers from the old instance to the new one. Setting it to Nothing detaches them.
    ''' </summary>
    Friend WithEvents _audioKeyPollTimer As Timer
    Private _b2bIsOn As Boolean
    Private _b2bNet As String

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' These three, and lblWifiStatus below, are declared as TextBox and not Label despite the
    ''' prefix. Code that touches them gets TextBox members.
    ''' </summary>
    Friend WithEvents lblS3LedInfo As Label
    Friend WithEvents btnS3LedRed As ClassRemoteControlV2RigButton
    Friend WithEvents btnS3LedGreen As ClassRemoteControlV2RigButton
    Friend WithEvents btnS3LedBlue As ClassRemoteControlV2RigButton
    Friend WithEvents btnS3LedRestore As ClassRemoteControlV2RigButton
    Friend WithEvents lblS3LedHint As Label
    Friend WithEvents lblS3UsbAudioHeader As Label
    Friend WithEvents lblS3UsbAudioInfo As Label
    Friend WithEvents lblS3UsbAudioNote As Label
    Friend WithEvents lblS3AudioFxInfo As Label
    Friend WithEvents lblS3BenchHeader As Label
    Friend WithEvents lblS3BenchInfo As Label
    Friend WithEvents lblS3BenchNote As Label
    Friend WithEvents lblS3Reply As Label
    Friend WithEvents btnS3Refresh As ClassRemoteControlV2RigButton

    ''' <summary>
    ''' Board identifiers are plain strings, so any comparison against them must match their exact
    ''' case and spelling.
    ''' </summary>
    Private Const BOARD_A1S As String = "A1S"
    Private Const BOARD_S3 As String = "S3"
    Private Const BOARD_SOLO_PLUS As String = "SOLO-PLUS"
    Private Const SOLO_PLUS_FS_TOOLTIP As String = "Needs the foot switch breakout cable: a normal TRS cable can hold this input closed and key PTT."
    Private _boardId As String
    ''' <summary>
    ''' ReadOnly only fixes the reference, which can be assigned just in the declaration or a
    ''' constructor. The set's contents still change, so reset it by clearing it, not by assigning a
    ''' new set.
    ''' </summary>
    Private ReadOnly _boardFeatures As HashSet(Of String)
    Private _boardSource As BoardDetectionSource
    Private _boardName As String
    Private _boardOutputs As String
    Private _boardMixMode As String
    ''' <summary>
    ''' These two hold the tone range in effect for the detected board, presumably taken from one of
    ''' the SIDETONE_*_HZ pairs further down.
    ''' </summary>
    Private _boardToneMinHz As Integer
    Private _boardToneMaxHz As Integer
    Private _boardCheckGeneration As Integer
    Private _boardTabsDetached As Boolean
    Private _fwName As String
    Private _fwVersion As String
    Private _fwBuilt As String
    Private _fwCommit As String
    Private _boxMac As String
    Private _mapKeyOut As String
    Private _mapTxIn As String
    Private _mapFoot As String
    Private _mapKey5 As String
    Private _mapKey6 As String
    Private _usbLinkText As String
    Private _usbUpdateText As String
    Private _usbAudioSpeakerText As String
    Private _usbAudioMicText As String
    Private _usbAudioDiagText As String
    Private _benchPa As String
    Private _benchFault As String
    Private _ledText As String
    Private _s3RefreshRunning As Boolean
    Private _lastLivePa As String
    Private _paOverrideOn As Boolean
    Private _paForcedOnSeen As Boolean
    Private _ethReported As Boolean
    Private _ethEnabledOnBox As Boolean
    Private _ethNet As String
    Private _ethLastStatus As String
    Private _ethRefreshGeneration As Integer
    Private _ethFieldsUserEdited As Boolean
    ''' <summary>
    ''' A ReadOnly list must be emptied with Clear, because it cannot be replaced after
    ''' construction.
    ''' </summary>
    Private ReadOnly _ethReplies As List(Of String)
    ''' <summary>
    ''' ETH_REPLY_LINES is the line count that _ethReplies is measured against.
    ''' </summary>
    Private Const ETH_REPLY_LINES As Integer = 3
    Private Const LED_TEST_LEVEL As Integer = 40
    Private Const LED_RESTORE_COMMAND As String = "LED:SET:0,12,0"
    ''' <summary>
    ''' With a 20000 ms limit and a 250 ms poll, a restart wait makes at most 20000 / 250 = 80
    ''' polls. Up to 2000 ms of settling time can add to that, so a full wait can reach about 22 s.
    ''' </summary>
    Private Const S3_RESTART_TIMEOUT_MS As Integer = 20000
    Private Const S3_RESTART_POLL_MS As Integer = 250
    Private Const S3_RESTART_SETTLE_MS As Integer = 2000
    Private Const S3_OUTPUTS_TOOLTIP As String = "S3 outputs are active-high only"
    Private Const S3_MIX_TOOLTIP As String = "S3 mixes digitally only"
    ''' <summary>
    ''' Two sidetone ranges: 550 to 750 Hz and 300 to 1500 Hz. Each pair must keep its minimum below
    ''' its maximum, or any range check built from it can never pass.
    ''' </summary>
    Private Const SIDETONE_MIN_HZ_BOX As Integer = 550
    Private Const SIDETONE_MAX_HZ_BOX As Integer = 750
    Private Const SIDETONE_MIN_HZ_SOLO As Integer = 300
    Private Const SIDETONE_MAX_HZ_SOLO As Integer = 1500
    Private _keyConfigReportsKey56 As Boolean
    Private _macroReportsSlots34 As Boolean
    ''' <summary>
    ''' ReadOnly dictionary keyed by an Integer; entries are added, replaced or cleared, but the map
    ''' itself is never swapped.
    ''' </summary>
    Private ReadOnly _reportedKeyFunctions As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Control tops are stored together with the DPI they were taken at. A value in this map only
    ''' makes sense next to _pttPageDesignerDpi, so update both together.
    ''' </summary>
    Private ReadOnly _pttPageDesignerTops As Dictionary(Of Control, Integer)
    Private _pttPageDesignerDpi As Integer
    ''' <summary>
    ''' Keyed by String. The two constants below are parenthesised key strings, not values.
    ''' </summary>
    Private ReadOnly _boxAudioEnhancementLog As Dictionary(Of String, String)
    Private Const NO_BOX_SOUND_CARD_KEY As String = "(no box sound card)"
    Private Const ENDPOINT_LIST_KEY As String = "(endpoint list)"
    Private _batteryStatus As ClassBoxBatteryStatus

    Private Const FORM_TITLE As String = "OpenShack Box Settings"

    ''' <summary>
    ''' SerialPort raises DataReceived and ErrorReceived on a secondary thread, not the UI thread.
    ''' Handlers on this field must marshal to the form before touching any control.
    ''' </summary>
    ''' <summary>
    ''' A String is immutable, so each append creates a new instance. Locking on _lineBuffer itself
    ''' would lock a different object each time, which is why a separate lock object exists.
    ''' </summary>
    ''' <summary>
    ''' ReadOnly keeps the lock object's identity fixed for the form's lifetime. Every read and
    ''' write of _lineBuffer must take this same lock.
    ''' </summary>
    Private _wifiSsidUserPicked As Boolean
    Private _bleReported As Boolean
    Private _bleCheckGeneration As Integer
    Private _ctrlText As String
    Private _bleDiagText As String
    Private _pttStateBeforeXmit As Boolean
    ''' <summary>
    ''' Unlike the other timers, this one is not WithEvents. Its Tick handler has to be wired with
    ''' AddHandler and removed with RemoveHandler when the instance changes.
    ''' </summary>
    Private _xmitTimer As Timer
    ''' <summary>
    ''' ReadOnly, so these Regex instances are created once, in the declaration or a constructor,
    ''' and reused for every match.
    ''' </summary>
    ''' <summary>
    ''' The two baud rates differ by a factor of 96 (115200 / 1200). A port opened at one rate sees
    ''' the other side's bytes as garbage, so the rate must match the box's current mode.
    ''' </summary>
    Private Const BOOT_BAUD_RATE As Integer = 1200
    Private Const RENREDEX_BAUD_RATE As Integer = 115200
    Private Const BOOT_WAKE_COMMAND As String = "+++RENREDEX+++"
    ''' <summary>
    ''' These two strings are literal combo-box item texts. Any code that compares the selected item
    ''' against them depends on this exact wording.
    ''' </summary>
    Private Const DISABLE_BOX_ITEM As String = "Do not use OpenShack Box"
    Private Const NO_PORT_ITEM As String = "-------"
    Private _chromeBar As ClassRemoteControlV2ChromeBar
    Private _reportedSidetoneShape As String
    Friend WithEvents _ipv6WatchTimer As Timer
    Private _ipv6WatchTriesLeft As Integer
    ''' <summary>
    ''' Six tries 2500 ms apart give the IPv6 watch a total of 6 × 2500 = 15000 ms.
    ''' </summary>
    Private Const IPV6_WATCH_INTERVAL_MS As Integer = 2500
    Private Const IPV6_WATCH_TRIES As Integer = 6
    ''' <summary>
    ''' Three rounds with 8000 ms between them add up to 3 × 8000 = 24000 ms for a full network
    ''' refresh cycle.
    ''' </summary>
    Private Const NETWORK_REFRESH_DELAY_MS As Integer = 8000
    Private Const NETWORK_REFRESH_MAX_ROUNDS As Integer = 3
    Private _wifiRefreshGeneration As Integer

End Class
End Namespace
