Imports System.IO.Ports

Namespace CW1
Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

#Region "Form Load"

    Private Async Sub FormHardwareSettings_Load(sender As Object, e As EventArgs)

        ' Skip all form load logic in the Designer
        If ClassDesignerHelper.IsInDesignerHost() Then Return

        ' Lock the form size to its designed size before restoring the window state.
        Me.MinimumSize = Me.Size
        ' Minimum and maximum equal to the current size fix the size, so restoring the window
        ' state can move the form but not resize it.
        Me.MaximumSize = Me.Size

        ClassWindowStateManager.RestoreWindowState(Me, Nothing, True)

        ' If another operating form is already open (Keyer/Chat/Remote Connect/
        ' Decode), opening a connection now would fight it for the shared keyer
        ' connection. Show a notice instead and leave the controls disabled.
        Dim lockingOwner As String = Nothing
        ' The first matching form wins; only its caption is shown in the notice.
        For Each frm As Form In Application.OpenForms
            If frm Is Me Then Continue For
            If TypeOf frm Is FormMorseChat OrElse
               TypeOf frm Is FormTX OrElse
               TypeOf frm Is FormRufzXPTX OrElse
               TypeOf frm Is FormChat OrElse
               TypeOf frm Is FormKeyboardSimulator OrElse
               TypeOf frm Is FormChatSelection OrElse
               TypeOf frm Is FormRemoteConnect OrElse
               TypeOf frm Is FormDecoding Then
                lockingOwner = frm.Text
                Exit For
            End If
        Next
        ' Returning here skips everything below, including the COM port list, the log and Wi-Fi
        ' handlers and creation of _xmitTimer.
        If lockingOwner IsNot Nothing Then
            Dim lblOff As New Label() With {
                .Text = $"Cannot connect — ""{lockingOwner}"" is using the keyer connection." & vbCrLf & vbCrLf &
                        "Please close that form first, then reopen OpenShack Box Settings.",
                .Font = New Font("Segoe UI", 11, FontStyle.Regular),
                .ForeColor = ClassRemoteControlV2Theme.LedAmberOn,
                .BackColor = Color.Transparent,
                .AutoSize = False,
                .TextAlign = ContentAlignment.MiddleCenter,
                .Dock = DockStyle.Fill
            }
            tabMain.Visible = False
            Me.Controls.Add(lblOff)
            lblOff.BringToFront()
            btnConnect.Enabled = False
            btnRefresh.Enabled = False
            Return
        End If

        PopulateComPortDropdown()

        ' Load connection type selection from settings
        LoadConnectionSettings()

        ' Update connect button caption based on loaded settings
        UpdateConnectButtonCaption()

        ' Load the CW World CW-PTT out switch
        LoadCwWorldCwPttOutSwitch()

        ' Update status text based on connection type
        _isNetworkMode = ClassGeneralSettingsStore.HardwareConnectThroughNetwork
        ' The box-off setting is checked before the network flag, so it overrides whichever
        ' transport is saved.
        If ClassGeneralSettingsStore.DoNotUseRENREDEXBox Then
            lblStatus.Text = "OpenShack Box disabled"
        ElseIf _isNetworkMode Then
            ' TCP mode - show potential connection string
            lblStatus.Text = $"TCP ({ClassGeneralSettingsStore.HardwareIPAddress}:7373)"
        Else
            ' COM mode - show potential connection string
            lblStatus.Text = $"COM{ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort} @ 115200"
        End If

        PopulateFixedComboItems()
        DetachBoardTabs()

        ' Default the audio route combo to its first entry without firing UI events.
        If cmbAudioRoute.SelectedIndex < 0 Then
            ' Cleared in Finally so a failure while selecting cannot leave UI events suppressed
            ' for the rest of the form's life.
            _suppressUiEvents = True
            Try
                cmbAudioRoute.SelectedIndex = 0
            Finally
                _suppressUiEvents = False
            End Try
        End If

        ' Apply the initial state of the Wi-Fi DHCP switch
        swWifiDhcp_CheckedChanged(Nothing, EventArgs.Empty)

        ' Disable all device tabs until connected
        SetDeviceTabsEnabled(False)

        ' Enable/disable Refresh based on admin mode and connection status
        UpdateRefreshButtonState()

        ' Wire log input key handler
        AddHandler txtLogInput.KeyDown, AddressOf txtLogInput_KeyDown

        ' Wire Wi-Fi scan double-click to connect dialog
        AddHandler lvWifiScan.DoubleClick, AddressOf lvWifiScan_DoubleClick

        ' Initialize the XMIT release timer
        _xmitTimer = New System.Windows.Forms.Timer()
        AddHandler _xmitTimer.Tick, AddressOf XmitTimer_Tick

        ' Box-off mode: don't auto-connect.
        If ClassGeneralSettingsStore.DoNotUseRENREDEXBox Then
            AppendLog($"""{DISABLE_BOX_ITEM}"" is selected — not connecting. Pick a COM port and click SAVE & APPLY to use a box.")
            ' The handlers and timer above are already wired, so a later SAVE & APPLY can connect
            ' without reopening the form.
            Return
        End If

        ' Attempt automatic connect on form load.
        Try
            Await ConnectToDevice()
            ' Give the box a moment to settle before the first query.
            If _isConnected Then
                ' Task.Delay takes this value as milliseconds.
                Await Task.Delay(SIDETONE_MIN_HZ_SOLO)
                Await RefreshAllSettings()
            End If
        Catch ex As Exception
            AppendLog("Auto-connect failed: " & ex.Message)
        End Try

    End Sub

#End Region

#Region "Apply Connection Change"

    Private Async Sub btnApplyConnection_Click(sender As Object, e As EventArgs) _
        Handles btnApplyConnection.Click
        ' Delegate all the save + disconnect + reconnect work to ApplyConnectionChange()
        Await ApplyConnectionChange()
    End Sub

    ''' <summary>
    ''' Saves Connection-tab settings (SaveConnectionSettings), tears down the current
    ''' link, and reconnects using the newly chosen type/port/IP.
    ''' </summary>
    Private Async Function ApplyConnectionChange() As Task
        ' Track the OLD transport mode before we re-resolve _isNetworkMode so the
        ' switching-away-from-network logic below can compare old vs new.
        Dim WasNetworkMode = _isNetworkMode
        ' "Old mode = Ethernet" means we are on TCP AND Ethernet carries the
        ' box's network.
        Dim EthernetSession As Boolean = WasNetworkMode AndAlso EthCarriesNetwork

        ' Always persist connection settings first
        SaveConnectionSettings()

        ' Disconnect from any active connection before switching
        If _isConnected Then
            ' User-initiated apply
            DisconnectFromDevice(True)
        End If

        ' Box-off mode: just overwrite the status text. No connection will
        ' be established.
        If ClassGeneralSettingsStore.DoNotUseRENREDEXBox Then
            ' Returns before _isNetworkMode is re-read, so while the box is disabled that field
            ' keeps the mode from before the save.
            lblStatus.Text = "OpenShack Box disabled"
            AppendLog($"""{DISABLE_BOX_ITEM}"" saved — hardware features are disabled.")
            Return
        End If

        ' Re-evaluate _isNetworkMode after the save - this is the authoritative
        ' post-save value.
        _isNetworkMode = ClassGeneralSettingsStore.HardwareConnectThroughNetwork
        ' Update UI to show which connection was set
        If _isNetworkMode Then
            ' TCP mode - show IP address
            lblStatus.Text = $"TCP ({ClassGeneralSettingsStore.HardwareIPAddress}:7373)"
        Else
            ' COM mode - show potential connection string
            lblStatus.Text = $"COM{ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort} @ 115200"
        End If

        ' Only the reconnect and what follows are guarded; failures here are logged and never
        ' reach the click handler.
        Try
            ' Reconnect with new settings
            Await ConnectToDevice()

            If _isConnected Then
                Await Task.Delay(SIDETONE_MIN_HZ_SOLO)

                ' TCP -> COM: query the Box-2-Box state, then decide whether
                ' WiFi stays as configured, is powered down, or is kept on.
                If WasNetworkMode AndAlso Not _isNetworkMode Then
                    ' Cleared before the query so KeepWifiForEthernet sees only a net name
                    ' reported after this B2B:SHOW, never one left over from an earlier session.
                    _b2bNet = ""
                    Await SendCommand("B2B:SHOW", True)
                    Await Task.Delay(SIDETONE_MIN_HZ_SOLO)
                    ' Order matters: the Ethernet check wins over the Box-2-Box check, so WIFI:OFF
                    ' is sent only when Ethernet does not carry the network and no Box-2-Box
                    ' session is running.
                    If KeepWifiForEthernet(EthernetSession, _b2bNet) Then
                        ' Ethernet carries the box's network: leave WiFi untouched.
                        AppendLog($"Switched network → COM: WiFi left as configured - Ethernet carries the box's network and WiFi is its automatic fallback (Ethernet session: {EthernetSession}, B2B net={If(_b2bNet = "", "-", _b2bNet)}).")
                    ElseIf Not _b2bIsOn Then
                        ' No Box-2-Box session is running: power WiFi down.
                        Await SendCommand("WIFI:OFF", True)
                        AppendLog("Switched WiFi → COM: WiFi powered down (B2B not running).")
                    Else
                        ' Box-2-Box is running - keep WiFi on.
                        AppendLog("Switched WiFi → COM: kept WiFi ON (Box-2-Box is running).")
                    End If
                End If

                ' Re-sync the panel to the new transport.
                Await RefreshAllSettings()
            End If
        Catch ex As Exception
            AppendLog("Reconnect failed: " & ex.Message)
        End Try
    End Function

#End Region

#Region "Connection Methods"

    ''' <summary>
    ''' Connects to device (TCP or Serial based on the saved connection type)
    ''' </summary>
    Private Async Function ConnectToDevice() As Task
        Dim StatusTarget As String = ""

        Try
            If _isNetworkMode Then
                ' TCP mode
                Dim ipAddress = ClassGeneralSettingsStore.HardwareIPAddress
                StatusTarget = $"TCP ({ipAddress}:7373)"

                ' Returns without logging or throwing, so _isConnected keeps its previous value
                ' and callers skip their settle delay and refresh.
                If String.IsNullOrWhiteSpace(ipAddress) Then
                    MessageBox.Show("Please configure the IP address on the Connection tab first.",
                               "Configuration Missing", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If

                ' Create and configure network client
                _network = New ClassNetwork() With {
                    .AuthenticateOnConnect = True
                }

                ' Wire up events
                AddHandler _network.DataReceived, AddressOf OnDataReceived
                AddHandler _network.ConnectionStatusChanged, AddressOf OnNetworkStatusChanged
                AddHandler _network.ErrorOccurred, AddressOf OnNetworkError

                ' Connect to the box; authentication is handled inside ConnectAsync.
                Await _network.ConnectAsync(ipAddress, 7373)

            Else
                ' COM mode
                Dim portSetting = ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort

                ' Same early return as the TCP branch: no port is opened and no log entry is
                ' written.
                If String.IsNullOrWhiteSpace(portSetting) Then
                    MessageBox.Show("Please configure the COM port on the Connection tab first.",
                               "Configuration Missing", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If

                ' The setting holds only the port number, e.g. "3" becomes "COM3".
                Dim PortName As String = "COM" & portSetting
                StatusTarget = PortName

                ' Send the boot wake command at the boot baud rate, then wait.
                Try
                    ' The wake port is only a short-lived helper: any failure here is logged as a
                    ' warning and the real connection is still attempted.
                    Using Port As New SerialPort(PortName, BOOT_BAUD_RATE)
                        Port.Parity = Parity.None
                        Port.DataBits = 8
                        Port.StopBits = StopBits.One
                        Port.Handshake = Handshake.None
                        Port.DtrEnable = False
                        Port.RtsEnable = False
                        Port.ReadTimeout = S3_RESTART_SETTLE_MS
                        Port.WriteTimeout = S3_RESTART_SETTLE_MS
                        ModuleSerialOpenNoReset.OpenWithoutReset(Port)
                        Port.DiscardInBuffer()
                        Port.DiscardOutBuffer()
                        Port.Write(BOOT_WAKE_COMMAND)
                        ' The wait sits inside the Using block, so the wake port stays open for
                        ' the full 500 ms before it is closed and reopened at the working baud
                        ' rate.
                        Await Task.Delay(500)
                    End Using
                Catch exPreCool As Exception
                    AppendLog("Boot wake warning: " & exPreCool.Message)
                End Try

                ' Open the real port WITHOUT DTR toggle.
                _serialPort = New SerialPort(PortName, RENREDEX_BAUD_RATE) With {
                    .Parity = Parity.None,
                    .DataBits = 8,
                    .StopBits = StopBits.One,
                    .Handshake = Handshake.None,
                    .DtrEnable = False,
                    .RtsEnable = False,
                    .ReadTimeout = 500,
                    .WriteTimeout = 500
                }
                ' The DTR and RTS lines are set false on the port before it is opened.
                ModuleSerialOpenNoReset.OpenWithoutReset(_serialPort)
                ' Mono's SerialPort raises no DataReceived: there the port is polled instead.
                If Type.GetType("Mono.Runtime") IsNot Nothing Then PollSerialPort(_serialPort)

                ' In COM mode the link counts as connected as soon as the port opens; no reply
                ' from the box is awaited first.
                _isConnected = True
                lblStatus.Text = $"{PortName} @ 115200"
                UpdateConnectionUi()
                AppendLog("Connected to " & PortName & " (RENREDEX mode)")

            End If
        Catch ex As Exception
            AppendLog("Connection failed: " & ex.Message)
            _isConnected = False
            ' StatusTarget is still empty only if the failure came before a target was resolved;
            ' the status text is then left unchanged.
            If StatusTarget <> "" Then lblStatus.Text = $"{StatusTarget} - cannot connect (see Log)"
            UpdateConnectionUi()
        End Try

    End Function

#End Region

End Class
End Namespace
