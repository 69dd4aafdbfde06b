' Connects the settings form to the keyer box over a serial port or the network, keeps the
' connection choice in ClassGeneralSettingsStore, and turns the box's text replies into control
' updates. Incoming text from the serial DataReceived event, from PollSerialPort or from the
' network DataReceived event goes into ProcessData. ProcessData splits it into lines, ProcessLine
' drops noise and logs, and ParseAndUpdateUi moves onto the UI thread and hands each line to a
' parser chosen by its prefix. _suppressUiEvents is raised whenever code, not the user, writes to
' controls. _disconnecting stops every receive stage while DisconnectFromDevice tears the link
' down. The shared Shared helpers compare the shown connection choice with the saved one; these
' decide the connect button caption and whether the tab has unsaved changes.
Imports System.Text.RegularExpressions

Namespace CW1
Partial Public Class FormHardwareSettings
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents swBluetoothAudio As ClassRemoteControlV2CheckBox
    Friend WithEvents swBle As ClassRemoteControlV2CheckBox
    Friend WithEvents cmbPaddle As ComboBox
    Friend WithEvents cmbOrient As ComboBox
    Friend WithEvents nudWpm As NumericUpDown
    Friend WithEvents nudSwitchpoint As NumericUpDown
    Friend WithEvents nudSwitchpointDash As NumericUpDown
    Friend WithEvents swPauseMemory As ClassRemoteControlV2CheckBox

#Region "Connection"

    Private _showAllPending As Boolean
    Private _network As ClassNetwork
    Private _isNetworkMode As Boolean
    Private _isConnected As Boolean
    Private _lineBuffer As String
    ''' <summary>
    ''' Guards _lineBuffer in ProcessData, because serial chunks arrive on a worker thread while
    ''' network data may come from elsewhere.
    ''' </summary>
    Private ReadOnly _bufferLock As Object
    ''' <summary>
    ''' Raised while code fills controls from saved settings or from device lines, and cleared in a
    ''' Finally so that it cannot stay set after an error.
    ''' </summary>
    Private _suppressUiEvents As Boolean
    ''' <summary>
    ''' Set for the length of DisconnectFromDevice; SerialPort_DataReceived, ProcessData and
    ''' ParseAndUpdateUi all return at once while it is true.
    ''' </summary>
    Private _disconnecting As Boolean
    Private WithEvents _serialPort As IO.Ports.SerialPort
    Private _wifiScanInProgress As Boolean
    Private _wifiEnabled As Boolean
    Private _bluetoothRadioActive As Boolean
    Private _wifiLastStatus As String
    Private _wifiIpv6On As Boolean
    Private _keyerApplyInProgress As Boolean

    ''' <summary>
    ''' While _boxRestartPending is set, a boot line containing "rst:0x" only sets _boxRestartSeen
    ''' instead of starting its own reconnect; _boxRestartCancelled is set by a "&lt;RESTART
    ''' cancelled" line.
    ''' </summary>
    Private _boxRestartPending As Boolean
    Private _boxRestartSeen As Boolean
    Private _boxRestartCancelled As Boolean

    ''' <summary>
    ''' Lines matching either of these two patterns are dropped in ProcessLine before they are
    ''' logged or parsed.
    ''' </summary>
    Private ReadOnly _timingRegex As Regex
    Private ReadOnly _chkRegex As Regex

#End Region

#Region "Persistence"

    ''' <summary>
    ''' Picks the port entry in a fixed order: the saved port number if it is in the list, then the
    ''' auto-detected box, then a placeholder for a saved port that is no longer present, and
    ''' finally entry 1. Entry 0 is the opt-out entry. ConnectionTarget_Changed does not check
    ''' _suppressUiEvents, so the selections made here still refresh the button caption.
    ''' </summary>
    Private Sub LoadConnectionSettings()
        _suppressUiEvents = True

        Try
            ' Entry 0 means the user opted out of using the box.
            If ClassGeneralSettingsStore.DoNotUseRENREDEXBox Then
                ' The early Return skips all port matching, but the Finally below still clears
                ' _suppressUiEvents.
                ComboBoxLocalKeyerComPort.SelectedIndex = 0
                ' Each store read has its own Try, so one property that fails to load does not
                ' stop the next one from loading.
                Try
                    TxtHardwareIP.Text = ClassGeneralSettingsStore.HardwareIPAddress
                Catch
                End Try
                Try
                    ChkConnectNetwork.Checked = ClassGeneralSettingsStore.HardwareConnectThroughNetwork
                Catch
                End Try
                Return
            End If

            ' This holds the saved port number, not a full port name; a failed read leaves it
            ' empty, which sends the code to auto-detect.
            Dim savedComPort As String = ""
            Try
                If ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort IsNot Nothing Then
                    savedComPort = ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort.ToString()
                End If
            Catch
                savedComPort = ""
            End Try

            ' Reselect the last-used COM port if it is present in the list.
            Dim matched As Boolean = False
            If Not String.IsNullOrWhiteSpace(savedComPort) Then
                For i As Integer = 0 To ComboBoxLocalKeyerComPort.Items.Count - 1
                    Dim Entry As ClassComPortHelper.ComPortInfo =
                        TryCast(ComboBoxLocalKeyerComPort.Items(i), ClassComPortHelper.ComPortInfo)
                    ' The first entry whose PortNumber equals the saved value, ignoring case, is
                    ' selected; for example, a saved "5" selects the entry with PortNumber "5".
                    If Entry IsNot Nothing AndAlso
                       String.Equals(Entry.PortNumber, savedComPort, StringComparison.OrdinalIgnoreCase) Then
                        ComboBoxLocalKeyerComPort.SelectedIndex = i
                        matched = True
                        Exit For
                    End If
                Next
            End If

            ' Nothing saved / saved port gone: fall back to the detected box.
            If Not matched Then
                ' A negative index means no box was detected, so matched stays False.
                Dim AutoDetectIndex As Integer = FindAutoDetectComboIndex()
                If AutoDetectIndex >= 0 Then
                    ComboBoxLocalKeyerComPort.SelectedIndex = AutoDetectIndex
                    matched = True
                End If
            End If

            If Not matched Then
                ' No detected box: if a port was saved but is not in the list,
                ' add it as not connected and select it so CONNECT can still
                ' reach the saved target; otherwise select the second entry.
                If Not String.IsNullOrWhiteSpace(savedComPort) Then
                    ' The placeholder's PortName is "COM" followed by the saved number, so a saved
                    ' "7" appears as COM7 marked not connected. Items.Add returns the new index,
                    ' and that index is selected straight away.
                    Dim Placeholder As New ClassComPortHelper.ComPortInfo With {
                        .PortName = $"COM{savedComPort}",
                        .Description = "not connected"}
                    ComboBoxLocalKeyerComPort.SelectedIndex = ComboBoxLocalKeyerComPort.Items.Add(Placeholder)
                Else
                    ComboBoxLocalKeyerComPort.SelectedIndex = 1
                End If
            End If

            ' The IP address and the network flag are loaded here whatever happened with the port
            ' match.
            Try
                TxtHardwareIP.Text = ClassGeneralSettingsStore.HardwareIPAddress
            Catch
            End Try
            Try
                ChkConnectNetwork.Checked = ClassGeneralSettingsStore.HardwareConnectThroughNetwork
            Catch
            End Try
        Finally
            _suppressUiEvents = False
        End Try
    End Sub

    ''' <summary>
    ''' Selecting entry 0 stores the opt-out and leaves the saved port number untouched. Any other
    ''' entry stores its PortNumber, or "" when the selected item is not a ComPortInfo. The IP is
    ''' trimmed before it is stored. Errors are shown in a message box and are not rethrown.
    ''' </summary>
    Private Sub SaveConnectionSettings()
        Try
            Dim Box As Boolean = (ComboBoxLocalKeyerComPort.SelectedIndex = 0)
            ClassGeneralSettingsStore.DoNotUseRENREDEXBox = Box
            If Not Box Then
                Dim ComPort As String = ""
                Dim Entry As ClassComPortHelper.ComPortInfo =
                    TryCast(ComboBoxLocalKeyerComPort.SelectedItem, ClassComPortHelper.ComPortInfo)
                If Entry IsNot Nothing Then ComPort = Entry.PortNumber
                ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort = ComPort
            End If
            ClassGeneralSettingsStore.HardwareIPAddress = TxtHardwareIP.Text.Trim()
            ClassGeneralSettingsStore.HardwareConnectThroughNetwork = ChkConnectNetwork.Checked
            ClassGeneralSettingsStore.Save()
        Catch ex As Exception
            MessageBox.Show("Error saving connection settings: " & ex.Message, "Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Checks in order: opt-out state, then network mode, then the address or port. When both sides
    ''' are opted out the result is False, whatever the IP or port. In network mode only the IPs are
    ''' compared, trimmed and ignoring case, with Nothing treated as "". In COM mode an empty shown
    ''' port counts as unchanged; for example, a shown " 3 " against a saved "3" gives False.
    ''' </summary>
    Public Shared Function ShownConnectionDiffersFromSaved(
        shownOptOut As Boolean, savedOptOut As Boolean,
        shownNetwork As Boolean, savedNetwork As Boolean,
        shownIp As String, savedIp As String,
        shownPortNumber As String, savedPortNumber As String) As Boolean
        If shownOptOut <> savedOptOut Then Return True
        If shownOptOut Then Return False
        If shownNetwork <> savedNetwork Then Return True
        If shownNetwork Then
            Return Not String.Equals((If(shownIp, "").Trim()), (If(savedIp, "").Trim()), StringComparison.OrdinalIgnoreCase)
        End If
        Dim NewCom As String = (If(shownPortNumber, "").Trim())
        If NewCom = "" Then Return False
        Return Not String.Equals(NewCom, (If(savedPortNumber, "").Trim()), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A live connection always gives DISCONNECT. In COM mode an empty shown port falls back to the
    ''' saved port, but only when the saved mode was COM too. Example: shown port "", saved port
    ''' "4", saved mode not opt-out and not network, gives "CONNECT COM4"; a shown "12" gives
    ''' "CONNECT COM12".
    ''' </summary>
    Public Shared Function ConnectButtonCaption(
        connected As Boolean,
        shownOptOut As Boolean, savedOptOut As Boolean,
        shownNetwork As Boolean, savedNetwork As Boolean,
        shownPortNumber As String, savedPortNumber As String) As String
        If connected Then Return "DISCONNECT"
        If shownOptOut Then Return "CONNECT"
        If shownNetwork Then Return "CONNECT TCP"
        Dim NewCom As String = (If(shownPortNumber, "").Trim())
        If NewCom = "" AndAlso Not savedOptOut AndAlso Not savedNetwork Then
            NewCom = (If(savedPortNumber, "").Trim())
        End If
        If NewCom = "" Then Return "CONNECT"
        Return "CONNECT COM" & NewCom
    End Function

    ''' <summary>
    ''' Any exception leaves the current caption as it was.
    ''' </summary>
    Private Sub UpdateConnectButtonCaption()
        Try
            Dim Entry As ClassComPortHelper.ComPortInfo =
                TryCast(ComboBoxLocalKeyerComPort.SelectedItem, ClassComPortHelper.ComPortInfo)
            Dim Caption As String = ConnectButtonCaption(
                _isConnected,
                (ComboBoxLocalKeyerComPort.SelectedIndex = 0),
                ClassGeneralSettingsStore.DoNotUseRENREDEXBox,
                ChkConnectNetwork.Checked,
                ClassGeneralSettingsStore.HardwareConnectThroughNetwork,
                If(Entry IsNot Nothing, Entry.PortNumber, ""),
                ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort)
            ' Text is assigned only when it actually changes, so repeated calls cause no redundant
            ' control updates.
            If btnConnect.Text <> Caption Then btnConnect.Text = Caption
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs for both controls, including the selection changes made by LoadConnectionSettings.
    ''' </summary>
    Private Sub ConnectionTarget_Changed(sender As Object, e As EventArgs) Handles _
        ComboBoxLocalKeyerComPort.SelectedIndexChanged, ChkConnectNetwork.CheckedChanged
        UpdateConnectButtonCaption()
    End Sub

    ''' <summary>
    ''' An exception is reported as False, so a failed read never counts as an unsaved change.
    ''' </summary>
    Private Function ConnectionTabDiffersFromSaved() As Boolean
        Try
            Dim Entry As ClassComPortHelper.ComPortInfo =
                TryCast(ComboBoxLocalKeyerComPort.SelectedItem, ClassComPortHelper.ComPortInfo)
            Return ShownConnectionDiffersFromSaved(
                (ComboBoxLocalKeyerComPort.SelectedIndex = 0),
                ClassGeneralSettingsStore.DoNotUseRENREDEXBox,
                ChkConnectNetwork.Checked,
                ClassGeneralSettingsStore.HardwareConnectThroughNetwork,
                TxtHardwareIP.Text,
                ClassGeneralSettingsStore.HardwareIPAddress,
                If(Entry IsNot Nothing, Entry.PortNumber, ""),
                ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True only when the selected item is a ComPortInfo; no selection or any other item type gives
    ''' False.
    ''' </summary>
    Private Function HasUsableComPort() As Boolean
        Return TypeOf ComboBoxLocalKeyerComPort.SelectedItem Is ClassComPortHelper.ComPortInfo
    End Function

    ''' <summary>
    ''' Reads only the saved store, not the form. Opt-out gives False; network mode needs a
    ''' non-blank IP; COM mode needs a non-blank port number. Any store exception also gives False.
    ''' </summary>
    Public Shared Function HasValidConnectionSettings() As Boolean
        Try
            If IsBoxDisabledByUser() Then Return False
            If ClassGeneralSettingsStore.HardwareConnectThroughNetwork Then
                Return Not String.IsNullOrWhiteSpace(ClassGeneralSettingsStore.HardwareIPAddress)
            End If

            Dim ComPort As String = ""
            If ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort IsNot Nothing Then
                ComPort = ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort.ToString()
            End If
            Return Not String.IsNullOrWhiteSpace(ComPort)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A store read failure is treated as "not opted out".
    ''' </summary>
    Public Shared Function IsBoxDisabledByUser() As Boolean
        Try
            Return ClassGeneralSettingsStore.DoNotUseRENREDEXBox
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A store read failure is treated as disabled.
    ''' </summary>
    Public Shared Function IsCwWorldCwPttOutEnabled() As Boolean
        Try
            Return ClassGeneralSettingsStore.CwWorldAppsCwPttOutEnabled
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The switch is set from the store with _suppressUiEvents raised, and the Finally restores the
    ''' flag.
    ''' </summary>
    Private Sub LoadCwWorldCwPttOutSwitch()
        _suppressUiEvents = True
        Try
            swCwWorldCwPttOut.Checked = IsCwWorldCwPttOutEnabled()
        Finally
            _suppressUiEvents = False
        End Try
    End Sub

#End Region

#Region "Packet Processing"

    ''' <summary>
    ''' _disconnecting is set first so that data arriving during teardown is dropped. In network
    ''' mode the handlers are detached before Disconnect, so no callbacks arrive afterwards. In
    ''' serial mode the field is cleared before the port closes; this ends PollSerialPort's
    ''' ReferenceEquals loop and makes SerialPort_DataReceived return. Errors are swallowed, and the
    ''' Finally always resets the connected state.
    ''' </summary>
    Private Sub DisconnectFromDevice(Optional restoreWinkeyMode As Boolean = True)
        _disconnecting = True
        StopIpv6AddressWatch()
        Try
            If _isNetworkMode Then
                If _network IsNot Nothing Then
                    RemoveHandler _network.DataReceived, AddressOf OnDataReceived
                    RemoveHandler _network.ConnectionStatusChanged, AddressOf OnNetworkStatusChanged
                    RemoveHandler _network.ErrorOccurred, AddressOf OnNetworkError
                    _network.Disconnect()
                    _network = Nothing
                End If
            Else
                If _serialPort IsNot Nothing Then
                    ' Working through a local copy lets the field be cleared at once while this
                    ' method still closes and disposes the real port.
                    Dim p As IO.Ports.SerialPort = _serialPort
                    _serialPort = Nothing

                    If p.IsOpen Then
                        If restoreWinkeyMode Then
                            Try
                                ' Sends MODE:WINKEY ended by CR LF, then waits 150 ms before Close
                                ' so that the bytes have time to leave the port.
                                p.Write("MODE:WINKEY" & ChrW(13) & ChrW(10))
                                Threading.Thread.Sleep(150)
                            Catch
                            End Try
                        End If
                        ' Called only when the port was still open, before it is closed.
                        ClassHardware.Instance.ResetBootWakeState()
                        Try
                            p.Close()
                        Catch
                        End Try
                    End If
                    Try
                        p.Dispose()
                    Catch
                    End Try
                End If
            End If
        Catch ex As Exception
        Finally
            _isConnected = False
            _disconnecting = False
            ' The UI reset is skipped when the form is disposed or has no handle, because touching
            ' controls then would throw.
            If Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
                UpdateConnectionUi()
                lblFirmwareVersion.Text = ""
                lblMacAddress.Text = ""
                ResetBoardDetection()
                UpdateBatteryLabel()
                AppendLog("Disconnected")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Network data goes into the same ProcessData path as serial data.
    ''' </summary>
    Private Sub OnDataReceived(data As String)
        ProcessData(data)
    End Sub

    ''' <summary>
    ''' _disconnecting is checked again after ReadExisting because a disconnect may start while the
    ''' read runs. Any read error drops the chunk silently.
    ''' </summary>
    Private Sub SerialPort_DataReceived(sender As Object, e As IO.Ports.SerialDataReceivedEventArgs) Handles _serialPort.DataReceived
        If _disconnecting Then Return
        If _serialPort Is Nothing OrElse Not _serialPort.IsOpen Then Return

        Try
            Dim data As String = _serialPort.ReadExisting()
            If _disconnecting Then Return
            ProcessData(data)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Fallback reader: it keeps running while the field still refers to this same port and the
    ''' port is open. When bytes are waiting it calls the DataReceived handler directly with no
    ''' event args; otherwise it waits 10 ms. Closing or replacing the port ends the loop;
    ''' InvalidOperationException and IOException from a closed port end it quietly.
    ''' </summary>
    Private Async Sub PollSerialPort(port As IO.Ports.SerialPort)
        Try
            While ReferenceEquals(_serialPort, port) AndAlso port.IsOpen
                If port.BytesToRead > 0 Then SerialPort_DataReceived(port, Nothing) Else Await Task.Delay(10)
            End While
        Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IO.IOException
        End Try
    End Sub

    ''' <summary>
    ''' Adds the chunk to the buffer, then splits off each line ending in LF; Trim removes a CR and
    ''' any spaces. An unfinished tail stays in the buffer for the next chunk. Example: "AB\r\nC"
    ''' processes "AB" and leaves "C" in the buffer. The lock is held while ProcessLine runs, so
    ''' lines are handled in arrival order.
    ''' </summary>
    Private Sub ProcessData(data As String)
        If _disconnecting Then Return

        SyncLock _bufferLock
            _lineBuffer &= data

            While _lineBuffer.Contains(vbLf)
                Dim idx As Integer = _lineBuffer.IndexOf(vbLf)
                Dim line As String = _lineBuffer.Substring(0, idx).Trim()
                _lineBuffer = _lineBuffer.Substring(idx + 1)

                If Not String.IsNullOrEmpty(line) Then
                    ProcessLine(line)
                End If
            End While
        End SyncLock
    End Sub

    ''' <summary>
    ''' Timing and check-pattern matches, blank lines, and lines starting with TX: or PTT: are
    ''' dropped without logging. A "&lt;AUDIOKEY" line for which TakeAudioKeyPollReply returns True
    ''' is parsed but not logged; because of AndAlso, TakeAudioKeyPollReply is called only for such
    ''' lines. Every other line is both logged and parsed.
    ''' </summary>
    Private Sub ProcessLine(line As String)
        If _timingRegex.IsMatch(line) Then Return
        If _chkRegex.IsMatch(line) Then Return
        If String.IsNullOrWhiteSpace(line) Then Return
        If line.StartsWith("TX:") OrElse line.StartsWith("PTT:") Then Return
        If line.StartsWith("<AUDIOKEY") AndAlso TakeAudioKeyPollReply() Then
            ParseAndUpdateUi(line)
            Return
        End If
        AppendLog(line)
        ParseAndUpdateUi(line)
    End Sub

    ''' <summary>
    ''' When called off the UI thread it posts itself with BeginInvoke and returns. On the UI thread
    ''' it tests the prefixes in order, and the first match wins. ReconcileRadioStatus runs after
    ''' every branch; the Bluetooth-unavailable branch calls it itself before its early Return. The
    ''' Finally clears _suppressUiEvents on every path.
    ''' </summary>
    Private Sub ParseAndUpdateUi(line As String)
        If _disconnecting Then Return
        If Me.IsDisposed Then Return

        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() ParseAndUpdateUi(line))
            Return
        End If

        Try
            _suppressUiEvents = True

            ' "<RESTART in" reconnects with False. A boot banner containing "rst:0x" is acted on
            ' only on a serial link: if a restart is already pending it is just noted; otherwise
            ' it starts a reconnect with True.
            If line.StartsWith("<RESTART in ") Then
                ReconnectAfterBoxRestart(False)
            ElseIf line.StartsWith("<RESTART cancelled") Then
                _boxRestartCancelled = True
            ElseIf line.Contains("rst:0x") AndAlso Not _isNetworkMode Then
                If _boxRestartPending Then
                    _boxRestartSeen = True
                Else
                    ReconnectAfterBoxRestart(True)
                End If
            ElseIf line.StartsWith("<WIFI unavailable while Bluetooth is on") Then
                _wifiScanInProgress = False
                btnWifiScan.Enabled = True
                _bluetoothRadioActive = True
                ReconcileRadioStatus()
                lblWifiStatus.Text = "WiFi: paused - the Box is in Bluetooth mode (switch Bluetooth off to return)"
                Return
            ElseIf line.StartsWith("<WIFI stays off: Bluetooth") Then
                _bluetoothRadioActive = True
            ElseIf line = "<WIFI stopped for BT>" OrElse line = "<WIFI stopped for BLE>" Then
                _wifiEnabled = False
                swWifiOnOff.Checked = False
                lblWifiStatus.Text = "WiFi: paused - switching to Bluetooth"
            ElseIf line.StartsWith("<WIFI standby") OrElse line.StartsWith("<WIFI stopped for Ethernet") OrElse line.StartsWith("<WIFI stays off: Ethernet") Then
                HandleWifiEthernetNote(line)
            ElseIf line.StartsWith("<FW ") Then
                ParseFirmwareVersionLine(line)
            ElseIf line.StartsWith("<BOARD ") Then
                ParseBoardLine(line)
            ElseIf line.StartsWith("<MAP ") Then
                ParseMapLine(line)
            ElseIf line.StartsWith("<MAC ") Then
                ParseMacLine(line)
            ElseIf line.StartsWith("<USB ") Then
                ParseUsbLine(line)
            ElseIf line.StartsWith("<USB:UPDATE ") Then
                ParseUsbUpdateLine(line)
            ElseIf line.StartsWith("<USB:AUDIO ") OrElse
                   line.StartsWith("<USB:AUDIO:MIC ") OrElse
                   line.StartsWith("<USB:AUDIO:DIAG ") Then
                ParseUsbAudioLine(line)
            ElseIf line.StartsWith("<AUDIO:BENCH ") Then
                ParseAudioBenchLine(line)
            ElseIf line.StartsWith("<LED ") Then
                ParseLedLine(line)
            ElseIf line.StartsWith("<BATTERY ") Then
                ParseBatteryLine(line)
            ElseIf line.StartsWith("<ETH ") Then
                ParseEthLine(line)
            ElseIf line.StartsWith("<ERR ") Then
                ParseS3ErrorLine(line)
            ElseIf line.StartsWith("<KEYER ") Then
                ' A KEYER line that carries SPK= goes to the full-dump parser; any other KEYER
                ' line goes to ParseKeyerLine.
                If line.Contains("SPK=") Then
                    ParseKeyerFullDump(line)
                Else
                    ParseKeyerLine(line)
                End If
            ElseIf line.StartsWith("<AUDIO ") Then
                ParseAudioLine(line)
            ElseIf line.StartsWith("<AUDIOKEY ") Then
                ParseAudioKeyLine(line)
            ElseIf line.StartsWith("<AUDIOKEY:STATS ") Then
                ParseAudioKeyStatsLine(line)
            ElseIf line.StartsWith("<BT ") Then
                ParseBtLine(line)
            ElseIf line.StartsWith("<BLE ") Then
                ParseBleLine(line)
            ElseIf line.StartsWith("<CTRL ") Then
                ParseCtrlLine(line)
            ElseIf line.StartsWith("<SIDETONE ") Then
                ParseSidetoneLine(line)
            ElseIf line.StartsWith("<RUNTIME ") Then
                ParseRuntimeLine(line)
            ElseIf line.StartsWith("<PTT ") Then
                ParsePttLine(line)
            ElseIf line.StartsWith("<FS ") Then
                ParseFsLine(line)
            ElseIf line.StartsWith("<KEY3=") OrElse line.StartsWith("<KEY4=") OrElse
                   line.StartsWith("<KEY5=") OrElse line.StartsWith("<KEY6=") Then
                ParseKeyConfigLine(line)
            ElseIf line.StartsWith("<KEY:CONFIG error") Then
                ApplyKeyMacroUi()
            ElseIf line.StartsWith("<MACRO:") Then
                ParseMacroLine(line)
            ElseIf line.StartsWith("<B2B config-takeover") Then
                ShowB2bConfigTakeover()
            ElseIf line.StartsWith("<B2B ") AndAlso line.Contains("state=") Then
                ParseB2bLine(line)
                ' A B2B line with state= also completes a pending show-all request.
                If _showAllPending Then OnShowAllCompleted()
            ElseIf line.StartsWith("<WIFI ") AndAlso line.Contains("enabled=") Then
                ParseWifiStatusLine(line)
            ElseIf line = "<WIFI enabled>" Then
                _wifiEnabled = True
                swWifiOnOff.Checked = True
            ElseIf line = "<WIFI disabled>" Then
                _wifiEnabled = False
                swWifiOnOff.Checked = False
                lblWifiStatus.Text = "WiFi: OFF"
                StopIpv6AddressWatch()
                ' The IPv6 display is reset while keeping the last known IPv6 on/off choice.
                UpdateWifiIpv6Ui(If(_wifiIpv6On, "on", "off"), "", False, False)
            ElseIf line.StartsWith("<WIFI scan count") Then
                _wifiScanInProgress = False
                ' Clears both scan lists but keeps whatever SSID text is typed in. Later lines
                ' that carry SSID= and RSSI= are handled by the last branch.
                Dim CurrentText As String = cmbWifiSsid.Text
                cmbWifiSsid.Items.Clear()
                cmbWifiSsid.Text = CurrentText
                lvWifiScan.Items.Clear()
                btnWifiScan.Enabled = True
            ElseIf line.StartsWith("<") AndAlso line.Contains("SSID=") AndAlso line.Contains("RSSI=") Then
                ParseWifiScanLine(line)
            End If

            ReconcileRadioStatus()

        Finally
            _suppressUiEvents = False
        End Try
    End Sub

    ''' <summary>
    ''' Once _bluetoothRadioActive is set, WiFi is forced off in the UI after every parsed line,
    ''' even after "&lt;WIFI enabled&gt;". In this file only ResetRadioStatus clears it.
    ''' </summary>
    Private Sub ReconcileRadioStatus()
        If _bluetoothRadioActive Then
            _wifiEnabled = False
            swWifiOnOff.Checked = False
            lblWifiStatus.Text = "WiFi: paused - Bluetooth radio active (restart required to return to WiFi)"
        End If
    End Sub

    ''' <summary>
    ''' The previous _suppressUiEvents value is restored instead of set to False, so calling this
    ''' inside another suppressed block does not end that suppression early.
    ''' </summary>
    Private Sub ResetRadioStatus()
        _bluetoothRadioActive = False
        _wifiEnabled = False
        _wifiLastStatus = ""
        Dim WasSuppressed As Boolean = _suppressUiEvents
        _suppressUiEvents = True
        Try
            swWifiOnOff.Checked = False
            swBle.Checked = False
            swBluetoothAudio.Checked = False
            lblWifiStatus.Text = "WiFi: unknown"
        Finally
            _suppressUiEvents = WasSuppressed
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing while _keyerApplyInProgress is set, so device replies do not overwrite form
    ''' values during that time. Each setting is applied only when its key is present; a missing key
    ''' leaves its control unchanged.
    ''' </summary>
    Private Sub ParseKeyerLine(line As String)
        If _keyerApplyInProgress Then Return

        ' wpm
        SetNudValue(nudWpm, GetValue(line, "wpm"))

        ' paddle
        Dim paddleStr As String = GetValue(line, "paddle")
        Dim paddleNum As Integer
        ' Paddle values 1 to 4 map to indexes 0 to 3, so paddle=3 selects index 2; out-of-range or
        ' non-numeric values are ignored.
        If Not String.IsNullOrEmpty(paddleStr) AndAlso Integer.TryParse(paddleStr, paddleNum) Then
            If paddleNum >= 1 AndAlso paddleNum <= 4 Then
                cmbPaddle.SelectedIndex = paddleNum - 1
            End If
        End If

        ' orient
        Dim orientStr As String = GetValue(line, "orient")
        If Not String.IsNullOrEmpty(orientStr) Then
            ' "R" in any case selects index 1; any other non-empty value selects index 0.
            If orientStr.Equals("R", StringComparison.OrdinalIgnoreCase) Then
                cmbOrient.SelectedIndex = 1
            Else
                cmbOrient.SelectedIndex = 0
            End If
        End If

        ' Farnsworth
        Dim farnStr As String = GetValue(line, "farnsworth")
        If String.IsNullOrEmpty(farnStr) Then
            farnStr = GetValue(line, "FARN")
        End If
        If Not String.IsNullOrEmpty(farnStr) Then
            ' "OFF" or "0" turns Farnsworth off and leaves its number alone; any other value turns
            ' it on and sets the number.
            If farnStr.Equals("OFF", StringComparison.OrdinalIgnoreCase) OrElse farnStr = "0" Then
                swFarnsworth.Checked = False
            Else
                swFarnsworth.Checked = True
                SetNudValue(nudFarnsworth, farnStr)
            End If
        End If

        ' Switchpoint
        Dim swpDotStr As String = GetValue(line, "dot")
        Dim swpDashStr As String = GetValue(line, "dash")

        ' Aliases are tried in order and the first non-empty value wins for each side.
        If String.IsNullOrEmpty(swpDotStr) Then swpDotStr = GetValue(line, "SWPT_DOT")
        If String.IsNullOrEmpty(swpDotStr) Then swpDotStr = GetValue(line, "SWPTDOT")
        If String.IsNullOrEmpty(swpDashStr) Then swpDashStr = GetValue(line, "SWPT_DASH")
        If String.IsNullOrEmpty(swpDashStr) Then swpDashStr = GetValue(line, "SWPTDASH")
        If String.IsNullOrEmpty(swpDashStr) Then swpDashStr = GetValue(line, "dah")
        If String.IsNullOrEmpty(swpDashStr) Then swpDashStr = GetValue(line, "SWPT_DAH")
        If String.IsNullOrEmpty(swpDashStr) Then swpDashStr = GetValue(line, "SWPTDAH")

        Dim swptStr As String = GetValue(line, "switchpoint")
        If String.IsNullOrEmpty(swptStr) Then swptStr = GetValue(line, "SWPT")

        ' A single switchpoint value fills only the side that is still empty. For example,
        ' switchpoint=55% with dash=60 gives dot 55 and dash 60; the "%" is removed before the
        ' value is set.
        If Not String.IsNullOrEmpty(swptStr) Then
            If String.IsNullOrEmpty(swpDotStr) Then swpDotStr = swptStr
            If String.IsNullOrEmpty(swpDashStr) Then swpDashStr = swptStr
        End If

        If Not String.IsNullOrEmpty(swpDotStr) Then SetNudValue(nudSwitchpoint, swpDotStr.Replace("%", ""))
        If Not String.IsNullOrEmpty(swpDashStr) Then SetNudValue(nudSwitchpointDash, swpDashStr.Replace("%", ""))

        ' Weight
        Dim weightStr As String = GetValue(line, "weight")
        If String.IsNullOrEmpty(weightStr) Then weightStr = GetValue(line, "wgt")
        If Not String.IsNullOrEmpty(weightStr) Then SetNudValue(nudWeight, weightStr)

        ' Ratio
        Dim ratioStr As String = GetValue(line, "ratio")
        If Not String.IsNullOrEmpty(ratioStr) Then SetNudValue(nudRatio, ratioStr)

        ' Comp
        Dim compStr As String = GetValue(line, "comp")
        ' An "ms" suffix is removed, so comp=5ms sets 5.
        If Not String.IsNullOrEmpty(compStr) Then SetNudValue(nudComp, compStr.Replace("ms", ""))

        ' Watchdog
        Dim wdogStr As String = GetValue(line, "wdog")
        ' "OFF" turns the watchdog off; any other value turns it on and sets the number after
        ' every "s" is removed. The number box is enabled only while the switch is on.
        If Not String.IsNullOrEmpty(wdogStr) Then
            If wdogStr.Equals("OFF", StringComparison.OrdinalIgnoreCase) Then
                swWatchdog.Checked = False
            Else
                swWatchdog.Checked = True
                SetNudValue(nudWatchdog, wdogStr.Replace("s", ""))
            End If
            nudWatchdog.Enabled = swWatchdog.Checked
        End If

        ' For the watchdog key, the seconds are taken from a "watchdog ON <n>s" phrase anywhere in
        ' the line, ignoring case. If that phrase is absent, the switch is turned on but the
        ' number is left unchanged.
        Dim watchdogStr As String = GetValue(line, "watchdog")
        If Not String.IsNullOrEmpty(watchdogStr) Then
            If watchdogStr.Equals("OFF", StringComparison.OrdinalIgnoreCase) Then
                swWatchdog.Checked = False
            Else
                swWatchdog.Checked = True
                If line.Contains("watchdog") Then
                    Dim wdMatch = System.Text.RegularExpressions.Regex.Match(line, "watchdog\s+ON\s+(\d+)s", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    If wdMatch.Success Then SetNudValue(nudWatchdog, wdMatch.Groups(1).Value)
                End If
            End If
            nudWatchdog.Enabled = swWatchdog.Checked
        End If

        ' Priority (UPRIO)
        Dim prioStr As String = GetValue(line, "uprio")
        If String.IsNullOrEmpty(prioStr) Then prioStr = GetValue(line, "UPRIO")
        If String.IsNullOrEmpty(prioStr) Then prioStr = GetValue(line, "priority")
        If Not String.IsNullOrEmpty(prioStr) Then
            ' The value is upper-cased and DIT becomes DOT, DAH becomes DASH; it is selected only
            ' when the combo holds that exact item text.
            Dim p As String = prioStr.ToUpper()
            If p = "DIT" Then p = "DOT"
            If p = "DAH" Then p = "DASH"
            Dim idx As Integer = cmbUltiPriority.Items.IndexOf(p)
            If idx >= 0 Then cmbUltiPriority.SelectedIndex = idx
        End If

        ' Polarity (OUTPUT)
        Dim outputStr As String = GetValue(line, "output")
        If Not String.IsNullOrEmpty(outputStr) Then
            ' Only the exact, case-sensitive ACTIVE-HIGH or ACTIVEHIGH checks the switch; any
            ' other value, including lower case, unchecks it.
            swCwPolarity.Checked = (outputStr = "ACTIVE-HIGH" Or outputStr = "ACTIVEHIGH")
        End If

        ' AutoSpace
        Dim autospaceStr As String = GetValue(line, "autospace")
        If Not String.IsNullOrEmpty(autospaceStr) Then
            ' ON in any case checks the switch; any other non-empty value unchecks it.
            swAutospace.Checked = autospaceStr.Equals("ON", StringComparison.OrdinalIgnoreCase)
        End If

        ' Pause Memory
        Dim pauseStr As String = GetValue(line, "pausememory")
        ' Same rule as autospace: ON in any case checks it, and any other value unchecks it.
        If Not String.IsNullOrEmpty(pauseStr) Then swPauseMemory.Checked = pauseStr.Equals("ON", StringComparison.OrdinalIgnoreCase)
    End Sub

#End Region

End Class
End Namespace
