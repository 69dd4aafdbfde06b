' Runs the form's lifecycle and its connection control. On load it restores window state, loads
' settings into the UI, enables list double buffering, starts the age-expiry and rig-frequency
' timers and, outside host-only mode, may auto-connect. Connecting uses the feed service or the
' cluster service depending on the selected server's IsOpenShackFeed flag, and disconnecting is
' routed by the remembered _activeServer. _userDisconnected is shared with the reconnect timer so
' that a manual disconnect stops automatic reconnection.
Namespace CW1
Partial Public Class FormDXCluster
    Inherits ClassRemoteControlV2FormBase

    Partial Private Class SpotListViewComparer
        Implements IComparer


        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
            Dim lv1 = TryCast(x, ListViewItem)
            Dim lv2 = TryCast(y, ListViewItem)
            If lv1 Is Nothing OrElse lv2 Is Nothing Then Return 0

            ' A row with too few subitems compares as empty text.
            Dim t1 = If(lv1.SubItems.Count > _column, lv1.SubItems(_column).Text, "")
            Dim t2 = If(lv2.SubItems.Count > _column, lv2.SubItems(_column).Text, "")

            Dim result As Integer
            If _column = 0 Then
                ' First column — numeric sort
                Dim f1 As Double = 0, f2 As Double = 0
                ' A failed parse leaves 0, so unparseable text sorts as 0. The invariant culture
                ' makes "14025.5" parse in any locale. For example, "7010" sorts before "14025.5"
                ' numerically, whereas a text compare would put "14025.5" first.
                Double.TryParse(t1, Globalization.NumberStyles.Float,
                            Globalization.CultureInfo.InvariantCulture, f1)
                Double.TryParse(t2, Globalization.NumberStyles.Float,
                            Globalization.CultureInfo.InvariantCulture, f2)
                result = f1.CompareTo(f2)
            Else
                result = String.Compare(t1, t2, StringComparison.OrdinalIgnoreCase)
            End If

            ' Negating the result reverses the order for descending sorts.
            Return If(_ascending, result, -result)
        End Function
    End Class

    Private Async Sub FormDXCluster_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If ClassDesignerHelper.IsInDesignerHost() Then Return

        ClassWindowStateManager.RestoreWindowState(Me, Nothing, True)

        ClassBandPlan.LoadOrReset()

        _settings = ClassDXClusterSettingsStore.LoadSettings()
        ApplySettingsToUi()
        MergePredefinedServers()
        RefreshServerComboBox()
        WireFilterHandlers()
        UpdateTransportUi()

        ' DoubleBuffered is non-public on ListView, so it is set through reflection, and the
        ' null-conditional call skips it if the property is not found.
        Dim dblBuff = GetType(ListView).GetProperty("DoubleBuffered",
    Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        dblBuff?.SetValue(Me.LvSpots, True)

        _ageExpiryTimer.Start()

        _rigFreqTimer.Start()

        ' Host-only mode returns before the auto-reconnect logic runs.
        If _hostOnlyMode Then
            ApplyHostOnlyMode()
            Return
        End If
        If _settings.AutoReconnect AndAlso _settings.Servers.Count > 0 Then
            Dim savedSrv = TryCast(CmbServer.SelectedItem, DXClusterServer)
            ' A callsign is required only when the selected server is not a feed.
            If (savedSrv Is Nothing OrElse Not savedSrv.IsOpenShackFeed) AndAlso String.IsNullOrWhiteSpace(_settings.Callsign) Then
                SetStatus("Auto-reconnect is enabled but no callsign set. Please enter callsign in Settings.")

                TabMain.SelectedTab = TabSettings
                TxtCallsign.Focus()
            Else
                ' An Async Sub has no caller to report to, so connection failures are swallowed
                ' here.
                Try
                    Await ConnectToSelectedServerAsync()
                Catch
                End Try
            End If
        End If
    End Sub

    Private Async Sub FormDXCluster_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ClassWindowStateManager.SaveWindowState(Me, Nothing)
        ' Stopping the reconnect timer first keeps a tick from starting a new connection while the
        ' form closes.
        _filterTimer.Stop()
        _reconnectTimer.Stop()
        _ageExpiryTimer.Stop()
        _rigFreqTimer.Stop()

        SaveSettingsFromUi()

        Try
            If _clusterService.IsConnected Then Await _clusterService.DisconnectAsync()
        Catch
        End Try
        Try
            If _spotFeedService.IsConnected Then Await _spotFeedService.DisconnectAsync()
        Catch
        End Try
        ' Both services are disposed whether or not their disconnects succeeded.
        _clusterService.Dispose()
        _spotFeedService.Dispose()
    End Sub

    Private Async Sub ReconnectTimer_Tick(sender As Object, e As EventArgs) Handles _reconnectTimer.Tick
        ' Each scheduled attempt runs once, and it reconnects only if the source is still down and
        ' the user has not disconnected on purpose.
        _reconnectTimer.Stop()
        If Not IsSourceConnected AndAlso Not _userDisconnected Then
            Try
                Await ConnectToSelectedServerAsync()
            Catch
            End Try
        End If
    End Sub

    Private Async Sub BtnConnect_Click(sender As Object, e As EventArgs) Handles BtnConnect.Click
        ' The button toggles, so any state other than Disconnected is treated as a disconnect
        ' request. _userDisconnected is set first so that reconnect logic stays idle.
        If _linkState <> DXClusterLinkState.Disconnected Then
            _userDisconnected = True
            _reconnectTimer.Stop()
            Await DisconnectActiveSourceAsync()
            Return
        End If

        ' A manual connect resets the backoff count and interval.
        _reconnectAttempts = 0
        _reconnectTimer.Interval = ReconnectBaseMs
        Await ConnectToSelectedServerAsync()
    End Sub


    Private Async Function DisconnectActiveSourceAsync() As Task
        ' Routing uses _activeServer rather than the combo selection, which may have changed since
        ' the connection was made.
        If _activeServer IsNot Nothing AndAlso _activeServer.IsOpenShackFeed Then
            Await _spotFeedService.DisconnectAsync()
        Else
            Await _clusterService.DisconnectAsync()
        End If
    End Function

    Private Async Function ConnectToSelectedServerAsync() As Task
        Dim server = TryCast(CmbServer.SelectedItem, DXClusterServer)
        If server Is Nothing Then
            SetStatus("Select a server first.")
            Return
        End If

        Dim callsign = TxtCallsign.Text.Trim()

        If Not server.IsOpenShackFeed AndAlso String.IsNullOrWhiteSpace(callsign) Then
            SetStatus("Enter your callsign in Settings first.")
            TabMain.SelectedTab = TabSettings
            TxtCallsign.Focus()
            Return
        End If

        If _activeServer IsNot Nothing AndAlso _activeServer.IsOpenShackFeed <> server.IsOpenShackFeed Then
            _userDisconnected = True
            Await DisconnectActiveSourceAsync()
        End If

        _userDisconnected = False
        _activeServer = server
        ' LastUsedServer is saved before connecting, so it persists even if the connect fails.
        _settings.LastUsedServer = server.Name
        SaveSettingsFromUi()
        UpdateTransportUi()

        If server.IsOpenShackFeed Then
            Await _spotFeedService.ConnectAsync(server.FeedUrl)
        Else
            Await _clusterService.ConnectAsync(server.Host, server.Port, callsign)
        End If
    End Function

    Private Async Sub BtnSend_Click(sender As Object, e As EventArgs) Handles BtnSend.Click
        Await SendCurrentCommandAsync()
    End Sub

End Class
End Namespace
