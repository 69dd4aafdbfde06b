Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports Newtonsoft.Json

Namespace CW1
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FormDXCluster
    Inherits ClassRemoteControlV2FormBase

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents TabSelector As ClassRemoteControlV2TabStrip
    Friend WithEvents TabMain As ClassRemoteControlV2TabHost
    Friend WithEvents TabSpots As TabPage
    Friend WithEvents TlpSpots As TableLayoutPanel
    Friend WithEvents TlpStatusRow As TableLayoutPanel
    Friend WithEvents LblStatus As Label
    Friend WithEvents CmbServer As ComboBox
    Friend WithEvents BtnConnect As ClassRemoteControlV2RigButton
    Friend WithEvents TlpFilter As TableLayoutPanel
    Friend WithEvents TxtFilterFreq As TextBox
    Friend WithEvents TxtFilterDXCall As TextBox
    Friend WithEvents TxtFilterSpotter As TextBox
    Friend WithEvents TxtFilterComment As TextBox
    Friend WithEvents LvSpots As ListView
    Friend WithEvents ColFreq As ColumnHeader
    Friend WithEvents ColDXCall As ColumnHeader
    Friend WithEvents ColSpotter As ColumnHeader
    Friend WithEvents ColComment As ColumnHeader
    Friend WithEvents ColTime As ColumnHeader
    Friend WithEvents ColQSY As ColumnHeader
    Friend WithEvents TxtRawOutput As TextBox
    Friend WithEvents TlpCommandRow As TableLayoutPanel
    Friend WithEvents TxtCommand As TextBox
    Friend WithEvents BtnSend As ClassRemoteControlV2RigButton
    Friend WithEvents TabSettings As TabPage
    Friend WithEvents TlpSettings As TableLayoutPanel
    Friend WithEvents LblCallsign As Label
    Friend WithEvents TxtCallsign As TextBox
    Friend WithEvents LblServersTitle As Label
    Friend WithEvents LvServers As ListView
    Friend WithEvents ColServerName As ColumnHeader
    Friend WithEvents ColServerHost As ColumnHeader
    Friend WithEvents ColServerPort As ColumnHeader
    Friend WithEvents LblServerName As Label
    Friend WithEvents TxtServerName As TextBox
    Friend WithEvents LblServerHost As Label
    Friend WithEvents TxtServerHost As TextBox
    Friend WithEvents LblServerPort As Label
    Friend WithEvents TxtServerPort As TextBox
    Friend WithEvents FlpServerButtons As FlowLayoutPanel
    Friend WithEvents BtnAdd As ClassRemoteControlV2RigButton
    Friend WithEvents BtnUpdate As ClassRemoteControlV2RigButton
    Friend WithEvents BtnDelete As ClassRemoteControlV2RigButton
    Friend WithEvents LblOptionsTitle As Label
    Friend WithEvents ChkAutoReconnect As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkBlockBeacon As ClassRemoteControlV2CheckBox
    Friend WithEvents FlpMaxAge As FlowLayoutPanel
    Friend WithEvents ChkMaxAge As ClassRemoteControlV2CheckBox
    Friend WithEvents NumMaxAge As NumericUpDown
    Friend WithEvents LblMaxAgeUnit As Label
    Friend WithEvents LblRawOutput As Label
    Friend WithEvents LblSpotFilterTitle As Label
    Friend WithEvents FlpContinents As FlowLayoutPanel
    Friend WithEvents ChkContAF As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkContAS As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkContEU As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkContNA As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkContOC As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkContSA As ClassRemoteControlV2CheckBox
    Friend WithEvents FlpSkimmer As FlowLayoutPanel
    Friend WithEvents ChkSkimmerEnable As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkSkimmerOnly As ClassRemoteControlV2CheckBox
    Friend WithEvents LblRigFreq As Label
    Friend WithEvents ChkBandFilter As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkModeRangeFilter As ClassRemoteControlV2CheckBox

    ' ── Core Services ───────────────────────────────────────────────────────────

    Friend WithEvents _clusterService As ClassDXClusterService
    ''' <summary>
    ''' Because these fields are WithEvents, assigning a new instance moves any Handles-clause
    ''' handlers onto it and detaches them from the old one. Setting the field to Nothing unhooks
    ''' them entirely.
    ''' </summary>
    Friend WithEvents _spotFeedService As ClassOpenShackSpotFeedService

    Private _activeServer As DXClusterServer
    Private _linkState As DXClusterLinkState
    Private _settings As DXClusterSettings

    ' All spots kept in memory for instant local filtering
    Private ReadOnly _allSpots As List(Of DXSpot)

    ' Timer used to apply filter with slight debounce as user types
    Friend WithEvents _filterTimer As Timer

    ' Timer to track rig VFO and update button state
    Friend WithEvents _rigFreqTimer As Timer
    ''' <summary>
    ''' The frequency is held in hertz as a Long. Integer tops out near 2.147 GHz, and a 10 GHz dial
    ''' frequency is 10,000,000,000 Hz, which would overflow it.
    ''' </summary>
    Private _currentRigVfoHz As Long
    Private _currentRigBand As String
    Private _currentRigBandEntry As BandPlanEntry  ' Cached band entry for current frequency

    ' ── Auto-Reconnect State ─────────────────────────────────────────────────────
    Friend WithEvents _reconnectTimer As Timer
    ''' <summary>
    ''' These reconnect times are in milliseconds: 10,000 ms is 10 s and 60,000 ms is 60 s.
    ''' </summary>
    Private Const ReconnectBaseMs As Integer = 10000
    Private Const ReconnectMaxMs As Integer = 60000
    Private _reconnectAttempts As Integer
    Private _userDisconnected As Boolean

    ' Track raw line count so we can trim the output box periodically.
    Private Const MaxRawLines As Integer = 500
    ''' <summary>
    ''' Keeping a running count avoids recounting the lines in the output box's text on every
    ''' append.
    ''' </summary>
    Private _rawLineCount As Integer

    ' Sort state
    Private _sortColumn As Integer
    Private _sortAscending As Boolean
    Private _suppressFilterUpdate As Boolean

    ' Timer that checks for aged-out spots.
    Friend WithEvents _ageExpiryTimer As Timer

    ' ── Spot Feed Events ───────────────────────────────────────────────────────
    Public Event SpotFeedUpdated As SpotFeedUpdatedEventHandler
    Public Event SpotFeedRawUpdated As SpotFeedRawUpdatedEventHandler
    Public Event SpotFiltersChanged As SpotFiltersChangedEventHandler
    Public Event SpotFeedReset As SpotFeedResetEventHandler

    ' ── OpenShack Host ───────────────────────────────────────────────────────────

    Private ReadOnly _hostSpots As Dictionary(Of String, DXSpot)
    Private _hostOnlyMode As Boolean
    Private _chromeBar As ClassRemoteControlV2ChromeBar

    ''' <summary>
    ''' Debuggers that use Just My Code step over this method instead of into it.
    ''' </summary>
    <Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            ' The components container stays Nothing when the designer added no non-visual
            ' components, so it must be checked first. It is disposed only when disposing is True,
            ' because on the finalizer path other managed objects may already be gone.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' This sits in Finally so the base form always releases its window handle and child
            ' controls, even if disposing the container throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
End Namespace
