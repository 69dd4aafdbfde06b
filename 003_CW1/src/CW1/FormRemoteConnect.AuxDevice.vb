' Builds the fixed-size aux-device window for one slot. It links the window to a command sink and
' an optional rig frequency source, whose events drive band-panel tracking. The constructor stores
' this state and subscribes to the source's events. When the form is shown, it refreshes the band
' panel, updates hub polling, seeds the cached frequency and lays out the amp button row, in that
' order. The parameterless constructor leaves slot, session and source unset.
Namespace CW1
Partial Public Class FormRemoteConnectAuxDevice
    Inherits ClassRemoteControlV2FormBase

    Private _commandedFreqKhz As Integer = 0

    ' ===== Band Panel tracking state =====
    Private _bandTrackMode As BandTrackMode = BandTrackMode.Remote
    Private _lastTrackedBandIndex As Integer = -1
    Private _lastTrackedFreqKhz As Integer = 0
    Private _lastFreqDisplayUtc As DateTime = DateTime.MinValue
    ' Source of the rig frequency, passed in through the optional third
    ' constructor parameter. May be Nothing.
    ' Set when the source is the rigctld command hub; this device uses the
    ' consumer ID "AuxDevice_<slot>" with it.
    ' Set when the source is the host rig frequency tap; the constructor
    ' subscribes to its ObservedFrequencyChanged event.
    Private _hubPollingActive As Boolean = False
    Private _bandPanelDeviceType As BandDeviceType = BandDeviceType.None
    Private _linkFaultShown As Boolean = False

    Public Sub New(slotNr As Integer, session As IAuxDevCommandSink, Optional rigFreqSource As IRigFrequencySource = Nothing)
        InitializeComponent()
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            InitializeV2Shell()
            ' Setting the minimum and maximum to the current size locks the window at its designed
            ' size.
            MinimumSize = Me.Size
            MaximumSize = Me.Size
            _slotNr = slotNr
            _session = session
            _rigFreqSource = rigFreqSource
            ' TryCast gives Nothing for any other source type, so _rigctldHub is only set when the
            ' source is the hub.
            _rigctldHub = TryCast(rigFreqSource, ClassRigctldCommandHub)
            _hubConsumerId = String.Format("AuxDevice_{0}", slotNr)
            Text = "Aux Devices"
            If _rigFreqSource IsNot Nothing Then
                AddHandler _rigFreqSource.FrequencyChanged, AddressOf OnRigFrequencyChanged
            End If
            ' A tap is also handled through the interface above, so it receives both
            ' FrequencyChanged and ObservedFrequencyChanged.
            _hostRigFreqTap = TryCast(rigFreqSource, ClassHostRigFrequencyTap)
            If _hostRigFreqTap IsNot Nothing Then
                AddHandler _hostRigFreqTap.ObservedFrequencyChanged, AddressOf OnRigFrequencyObserved
            End If
            ClassWindowStateManager.RestoreWindowState(Me, WindowStateKey(), True)
        End If
    End Sub

    Private Function WindowStateKey() As String
        ' The "HOST_" prefix keeps window state separate per sink type, so slot 3 saves as
        ' "HOST_3" for a host sink and as "3" otherwise.
        Dim prefix As String = If(TypeOf _session Is ClassAuxDevHostCommandSink, "HOST_", "")
        Return prefix & _slotNr.ToString()
    End Function

    Private Sub FormRemoteConnectAuxDevice_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        RefreshBandPanel()
        UpdateHubPollingState()
        SeedCachedFrequency()
        LayoutSpeAmpRow()
    End Sub

    Private Sub LayoutSpeAmpRow()
        Dim buttons As ClassRemoteControlV2RigButton() = {btnSpeOperate, btnSpeStandby, btnSpeInput, btnSpePwrCycle, btnSpePowerOn}
        Dim startLeft As Integer = buttons(0).Left
        Dim x As Integer = startLeft
        Dim lastButton As ClassRemoteControlV2RigButton
        ' The buttons are packed left to right from the first button's position with an 8 px gap,
        ' and Nothing entries are skipped.
        For Each btn As ClassRemoteControlV2RigButton In buttons
            If btn IsNot Nothing Then
                btn.Left = x
                x = btn.Right + 8
            End If
        Next
        lastButton = btnSpePowerOn
        If lastButton?.Parent IsNot Nothing Then
            ' The last button stretches so its right margin matches startLeft. For example, a
            ' parent width of 400, startLeft 10 and Left 300 give a width of 90, and a width that
            ' is not positive is ignored.
            Dim width As Integer = lastButton.Parent.ClientSize.Width - startLeft - lastButton.Left
            If width > 0 Then
                lastButton.Width = width
            End If
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            InitializeV2Shell()
        End If
    End Sub

End Class
End Namespace
