' Handles command entry, the spotter continent and skimmer filter, and host-only mode for the
' cluster form. Enter in the command box sends the trimmed text through _clusterService, unless
' the active server is a receive-only feed or no session is ready. Saving the continent checkboxes
' either rebuilds the local list (feed server) or sends accept/clear and skimmer commands, and
' otherwise defers them to the next connection. Host-only mode drops the feed and non-HOST spots
' and hides the settings tab; leaving it restores the tab and may reconnect.
Namespace CW1
Partial Public Class FormDXCluster
    Inherits ClassRemoteControlV2FormBase


    ' ── Command input ─────────────────────────────────────────────────────────

    Private Async Sub TxtCommand_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtCommand.KeyDown
        ' Only Enter sends, and marking the key handled and suppressed keeps it from also reaching
        ' the text box as a key press.
        If e.KeyCode <> Keys.Enter Then Return
        e.Handled = True
        e.SuppressKeyPress = True
        Await SendCurrentCommandAsync()
    End Sub

    Private Async Function SendCurrentCommandAsync() As Task
        Dim cmd As String = TxtCommand.Text.Trim()
        ' Blank or whitespace-only input sends nothing and leaves the box as it was.
        If String.IsNullOrWhiteSpace(cmd) Then Return
        If _activeServer IsNot Nothing AndAlso _activeServer.IsOpenShackFeed Then
            SetStatus("The OpenShack Server is receive-only — cluster commands need a telnet node.")
            Return
        End If
        If Not _clusterService.IsSessionReady Then
            SetStatus("Not connected.")
            Return
        End If
        Await _clusterService.SendCommandAsync(cmd)
        ' Cleared only after the send completes without throwing, so a failed send leaves the text
        ' for another try.
        TxtCommand.Text = ""
    End Function

    Private Async Function SendSpotterContinentFilterAsync() As Task
        'this sends the needed commands to filter the spotter continent.
        If _activeServer IsNot Nothing AndAlso _activeServer.IsOpenShackFeed Then Return
        If Not _clusterService.IsConnected Then Return

        ' Codes are gathered in fixed AF to SA order; with EU and NA checked, ContinentsToZones
        ' receives EU then NA.
        Dim selected As New List(Of String)
        If ChkContAF.Checked Then selected.Add("AF")
        If ChkContAS.Checked Then selected.Add("AS")
        If ChkContEU.Checked Then selected.Add("EU")
        If ChkContNA.Checked Then selected.Add("NA")
        If ChkContOC.Checked Then selected.Add("OC")
        If ChkContSA.Checked Then selected.Add("SA")

        If selected.Count > 0 Then
            Dim zoneCsv As String = ContinentsToZones(selected)
            Await _clusterService.SendCommandAsync($"accept/spots by_zone {zoneCsv}")
        Else
            ' With no continent checked, spot filters are cleared instead of accepting nothing.
            Await _clusterService.SendCommandAsync("clear/spots all")
        End If

        'sends the skimmer filter commands as needed.
        If ChkSkimmerEnable.Checked OrElse ChkSkimmerOnly.Checked Then
            Await _clusterService.SendCommandAsync("set/skimmer")
        Else
            Await _clusterService.SendCommandAsync("unset/skimmer")
        End If
    End Function

    Private Async Sub SaveAndApplyContinentFilter()
        ' Saves the selected continent checkboxes (ChkCont*) as the spotter's
        ' continent filter and pushes it to the cluster live.
        SaveSettingsFromUi()

        If _activeServer IsNot Nothing AndAlso _activeServer.IsOpenShackFeed Then
            ' A feed server takes no commands, so the filter is applied by rebuilding the local
            ' list.
            RebuildSpotListView()
            SetStatus("Spotter continent filter applied.")
        Else

            If _clusterService.IsSessionReady Then
                Await SendSpotterContinentFilterAsync()
                SetStatus("Spotter continent filter applied.")
            Else
                SetStatus("Filter saved — will be applied on next connection.")
            End If
        End If
    End Sub

    Private Async Sub ApplyHostOnlyMode()
        'when host-only mode is active, this stops the spot feed and hides the settings tab.
        Try
            If _hostOnlyMode Then
                _userDisconnected = True
                ' The timer is stopped before awaiting the disconnect so it cannot tick during the
                ' await.
                _reconnectTimer.Stop()
                If IsSourceConnected OrElse _linkState <> DXClusterLinkState.Disconnected Then
                    Await DisconnectActiveSourceAsync()
                End If
                ' The form may have closed while the disconnect was awaited.
                If Me.IsDisposed Then Return
                ' Only spots whose Source is HOST, compared case-insensitively, survive.
                Dim removed As Integer = _allSpots.RemoveAll(Function(s) s IsNot Nothing AndAlso
                                                                         Not String.Equals(s.Source, "HOST", StringComparison.OrdinalIgnoreCase))
                RebuildSpotListView()
                ' Listeners are told of a reset only when spots were actually removed.
                If removed > 0 Then RaiseEvent SpotFeedReset()
                BtnConnect.Enabled = False
                If TabMain.TabPages.Contains(TabSettings) Then
                    ' Selecting the spots tab first keeps the tab being removed from being the
                    ' selected one.
                    TabMain.SelectedTab = TabSpots
                    TabMain.TabPages.Remove(TabSettings)
                    TabSelector.Invalidate()
                End If
                SetStatus("Host simulator: only the demo station's spots are shown; the spot feed is off for this session.")
            Else
                BtnConnect.Enabled = True
                If Not TabMain.TabPages.Contains(TabSettings) Then
                    TabMain.TabPages.Add(TabSettings)
                    TabSelector.Invalidate()
                End If
                SetStatus("Demo session ended; the spot feed is available again.")
                ' Reconnects only with AutoReconnect on and at least one server, resetting
                ' attempts and interval to their starting values.
                If _settings IsNot Nothing AndAlso _settings.AutoReconnect AndAlso _settings.Servers.Count > 0 Then
                    _userDisconnected = False
                    _reconnectAttempts = 0
                    _reconnectTimer.Interval = ReconnectBaseMs
                    Await ConnectToSelectedServerAsync()
                End If
            End If
        Catch ex As Exception
            ' Exceptions would otherwise escape this Async Sub; the form may be disposed by the
            ' time one arrives.
            If Not Me.IsDisposed Then SetStatus($"Host-only mode change failed: {ex.Message}")
        End Try
    End Sub

    Friend Delegate Sub SpotFeedRawUpdatedEventHandler(spot As DXSpot)
    Friend Delegate Sub SpotFeedResetEventHandler()
    Friend Delegate Sub SpotFeedUpdatedEventHandler(spot As DXSpot)
    Friend Delegate Sub SpotFiltersChangedEventHandler()

End Class
End Namespace
