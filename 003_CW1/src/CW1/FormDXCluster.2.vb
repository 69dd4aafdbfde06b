' Filters, displays and tunes to DX spots, merges spots decoded by the host into the same list,
' and saves the filter, sort and server settings. Every spot lives in _allSpots. Filter controls
' restart a debounce timer, and its tick rebuilds LvSpots by running PassesFilter on each spot.
' The rig timer tracks the VFO band, which the band and mode-range filters read. Host spots are
' also indexed by callsign in _hostSpots so that later snapshots can replace or drop them.
' _suppressFilterUpdate is raised while settings load into the controls, so the checkbox handlers
' do not save settings that are only partly loaded.
Imports System.ComponentModel

Namespace CW1
Partial Public Class FormDXCluster
    Inherits ClassRemoteControlV2FormBase

#Region "Spot Feed"

    ''' <summary>
    ''' Drops every spot with the same DX call (case-insensitive) and the same band string, first
    ''' from _allSpots and then from the visible rows. Both loops run backwards, so RemoveAt never
    ''' shifts an index that is still to be visited. Example: a new K1ABC spot on 20m removes an
    ''' older k1abc 20m entry but keeps K1ABC on 40m.
    ''' </summary>
    Private Sub RemoveDuplicateSpots(newSpot As DXSpot, Optional skipListView As Boolean = False)
        Dim spotBand As String = newSpot.Band

        For i As Integer = _allSpots.Count - 1 To 0 Step -1
            Dim existing As DXSpot = _allSpots(i)
            If String.Equals(existing.DXCall, newSpot.DXCall, StringComparison.OrdinalIgnoreCase) AndAlso
               existing.Band = spotBand Then
                _allSpots.RemoveAt(i)
            End If
        Next

        ' With skipListView set, only the master list changes and the rows already shown stay as
        ' they are.
        If skipListView Then Return

        For i As Integer = LvSpots.Items.Count - 1 To 0 Step -1
            ' Rows whose Tag is not a DXSpot give Nothing here and are left in place.
            Dim existing As DXSpot = TryCast(LvSpots.Items(i).Tag, DXSpot)
            If existing IsNot Nothing AndAlso
               String.Equals(existing.DXCall, newSpot.DXCall, StringComparison.OrdinalIgnoreCase) AndAlso
               existing.Band = spotBand Then
                LvSpots.Items.RemoveAt(i)
            End If
        Next
    End Sub

    Private Sub LvSpots_MouseClick(sender As Object, e As MouseEventArgs) Handles LvSpots.MouseClick
        Dim hti As ListViewHitTestInfo = LvSpots.HitTest(e.Location)
        ' A click on blank space or outside any cell gives no item or sub-item, so there is
        ' nothing to tune.
        If hti.Item Is Nothing OrElse hti.SubItem Is Nothing Then Exit Sub

        Dim subItemIndex As Integer = hti.Item.SubItems.IndexOf(hti.SubItem)
        ' Only a click on sub-item index 5, the sixth column, tunes the rig. Clicks on other
        ' columns just select the row.
        If subItemIndex = 5 Then
            Dim spot As DXSpot = TryCast(hti.Item.Tag, DXSpot)
            If spot IsNot Nothing Then PerformQSY(spot)
        End If
    End Sub

    Private Sub LvSpots_DoubleClick(sender As Object, e As EventArgs) Handles LvSpots.DoubleClick
        ' A double-click tunes to the first selected row. It does nothing when no row is selected.
        If LvSpots.SelectedItems.Count = 0 Then Exit Sub

        Dim spot As DXSpot = TryCast(LvSpots.SelectedItems(0).Tag, DXSpot)
        If spot IsNot Nothing Then PerformQSY(spot)
    End Sub

    Private Sub PerformQSY(spot As DXSpot)
        ' TryQSY reports success as a Boolean, and the status line shows either the tuned
        ' frequency and call or the failure text.
        If FormRemoteConnect.TryQSY(spot.FrequencyHz) Then
            SetStatus($"QSY to {spot.FrequencyDisplay} kHz ({spot.DXCall})")
        Else
            SetStatus("QSY failed — Remote Control is not active.")
        End If
    End Sub

    ''' <summary>
    ''' Maps continent codes to a sorted, duplicate-free, comma-separated list of zone numbers.
    ''' Unknown codes add nothing, and empty input returns an empty string. Example: {"EU","af"}
    ''' gives "14,15,16,33,34,35,36,37,38", because SortedSet keeps the numbers ascending.
    ''' </summary>
    Private Shared Function ContinentsToZones(continents As IEnumerable(Of String)) As String
        Dim zones As New SortedSet(Of Integer)
        For Each c In continents
            Select Case c.ToUpperInvariant()
                Case "AF" : zones.UnionWith({33, 34, 35, 36, 37, 38})
                Case "AS" : zones.UnionWith({17, 18, 20, 21, 22, 23, 24, 25, 26, 27})
                Case "EU" : zones.UnionWith({14, 15, 16})
                Case "NA" : zones.UnionWith({1, 2, 3, 4, 5, 6, 7, 8})
                Case "OC" : zones.UnionWith({28, 29, 30, 31, 32})
                Case "SA" : zones.UnionWith({9, 10, 11, 12})
            End Select
        Next
        Return String.Join(",", zones)
    End Function

    Private Sub ChkSkimmerOnly_CheckedChanged(sender As Object, e As EventArgs) Handles ChkSkimmerOnly.CheckedChanged
        ' Skimmer-only forces skimmer on and locks that box. It then sets the spotter filter to
        ' "-#", which has no * or ?, so it is a substring match that passes only spotters
        ' containing "-#", such as the host spotters built below.
        If ChkSkimmerOnly.Checked Then
            ChkSkimmerEnable.Checked = True
            ChkSkimmerEnable.Enabled = False
            TxtFilterSpotter.Text = "-#"
        Else
            ChkSkimmerEnable.Enabled = True
            ' Clears the spotter filter only if it still holds the value set above, so a filter
            ' the user typed is kept.
            If TxtFilterSpotter.Text = "-#" Then TxtFilterSpotter.Text = ""
        End If
        UpdateTransportUi()
        If Not _suppressFilterUpdate Then SaveAndApplyContinentFilter()
    End Sub

    Private Sub ChkSkimmerEnable_CheckedChanged(sender As Object, e As EventArgs) Handles ChkSkimmerEnable.CheckedChanged
        ' Turning skimmer off also unchecks skimmer-only. That fires
        ' ChkSkimmerOnly_CheckedChanged, which re-enables this box and also saves, so the save can
        ' run twice.
        If Not ChkSkimmerEnable.Checked Then ChkSkimmerOnly.Checked = False
        If Not _suppressFilterUpdate Then SaveAndApplyContinentFilter()
    End Sub

    Private Sub ContinentFilterChanged(sender As Object, e As EventArgs)
        If Not _suppressFilterUpdate Then SaveAndApplyContinentFilter()
    End Sub

    ''' <summary>
    ''' Text boxes, the age value and the band, mode and beacon boxes go through the debounce. The
    ''' max-age box also toggles the numeric control. The continent boxes skip the debounce and save
    ''' at once. AddHandler stacks, so a second call would run every handler twice.
    ''' </summary>
    Private Sub WireFilterHandlers()
        AddHandler TxtFilterFreq.TextChanged, AddressOf FilterTextChanged
        AddHandler TxtFilterDXCall.TextChanged, AddressOf FilterTextChanged
        AddHandler TxtFilterSpotter.TextChanged, AddressOf FilterTextChanged
        AddHandler TxtFilterComment.TextChanged, AddressOf FilterTextChanged
        AddHandler ChkMaxAge.CheckedChanged, AddressOf MaxAgeCheckedChanged
        AddHandler NumMaxAge.ValueChanged, AddressOf FilterTextChanged
        AddHandler ChkBandFilter.CheckedChanged, AddressOf FilterTextChanged
        AddHandler ChkModeRangeFilter.CheckedChanged, AddressOf FilterTextChanged
        AddHandler ChkBlockBeacon.CheckedChanged, AddressOf FilterTextChanged
        AddHandler ChkContAF.CheckedChanged, AddressOf ContinentFilterChanged
        AddHandler ChkContAS.CheckedChanged, AddressOf ContinentFilterChanged
        AddHandler ChkContEU.CheckedChanged, AddressOf ContinentFilterChanged
        AddHandler ChkContNA.CheckedChanged, AddressOf ContinentFilterChanged
        AddHandler ChkContOC.CheckedChanged, AddressOf ContinentFilterChanged
        AddHandler ChkContSA.CheckedChanged, AddressOf ContinentFilterChanged
    End Sub

    Private Sub MaxAgeCheckedChanged(sender As Object, e As EventArgs)
        NumMaxAge.Enabled = ChkMaxAge.Checked
        FilterTextChanged(sender, e)
    End Sub

    Private Sub FilterTextChanged(sender As Object, e As EventArgs)
        ' Stop followed by Start restarts the interval, so a burst of keystrokes leads to one
        ' rebuild after the last change.
        _filterTimer.Stop()
        _filterTimer.Start()
    End Sub

    Private Sub FilterTimer_Tick(sender As Object, e As EventArgs) Handles _filterTimer.Tick
        ' Stopping first makes the timer fire once per burst instead of repeating.
        _filterTimer.Stop()
        RebuildSpotListView()
    End Sub

    ''' <summary>
    ''' Runs the tests in order and rejects the spot at the first one that fails. A filter box that
    ''' is empty or unchecked imposes nothing.
    ''' </summary>
    Private Function PassesFilter(spot As DXSpot) As Boolean
        ' Host spots are exempt from the age limit. Their timestamp is set when the host snapshot
        ' creates them, and a later snapshot removes the ones that are gone.
        If ChkMaxAge.Checked AndAlso Not IsHostSpot(spot) Then
            Dim maxAgeMinutes As Integer = Convert.ToInt32(NumMaxAge.Value)
            ' TotalMinutes keeps fractions. With a limit of 15, a spot 15.5 minutes old is already
            ' hidden.
            If (DateTime.UtcNow - spot.SpotTimeUtc).TotalMinutes > maxAgeMinutes Then Return False
        End If
        If ChkBlockBeacon.Checked AndAlso spot.Comment.StartsWith("DXF ", StringComparison.OrdinalIgnoreCase) Then Return False
        ' A spot with no spotter continent is never rejected by the continent boxes.
        If spot.SpotterContinent.Length > 0 AndAlso Not PassesContinentFilter(spot.SpotterContinent) Then Return False
        Dim freqFilter As String = TxtFilterFreq.Text.Trim()
        Dim dxCallFilter As String = TxtFilterDXCall.Text.Trim()
        Dim spotterFilter As String = TxtFilterSpotter.Text.Trim()
        Dim commentFilter As String = TxtFilterComment.Text.Trim()
        If freqFilter.Length > 0 AndAlso Not MatchesFilter(spot.FrequencyDisplay, freqFilter) Then Return False
        If dxCallFilter.Length > 0 AndAlso Not MatchesFilter(spot.DXCall, dxCallFilter) Then Return False
        If spotterFilter.Length > 0 AndAlso Not MatchesFilter(spot.Spotter, spotterFilter) Then Return False
        If commentFilter.Length > 0 AndAlso Not MatchesFilter(spot.Comment, commentFilter) Then Return False
        ' The band filter applies only while the rig reports a frequency and that frequency maps
        ' to a band. Otherwise every band passes.
        If ChkBandFilter.Checked AndAlso _currentRigVfoHz > 0 AndAlso _currentRigBand.Length > 0 Then
            If spot.Band <> _currentRigBand Then Return False
        End If
        If ChkModeRangeFilter.Checked AndAlso _currentRigBandEntry IsNot Nothing Then
            ' The mode-range filter tests the spot's kHz against the narrowest band-plan entry
            ' that contains the rig frequency.
            If Not _currentRigBandEntry.ContainsFreq(spot.FrequencyKHz) Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' When no continent box is checked, every continent passes. A code outside the six known ones,
    ''' such as "XX", also passes.
    ''' </summary>
    Private Function PassesContinentFilter(continent As String) As Boolean
        If Not (ChkContAF.Checked OrElse ChkContAS.Checked OrElse ChkContEU.Checked OrElse
                ChkContNA.Checked OrElse ChkContOC.Checked OrElse ChkContSA.Checked) Then Return True
        Select Case continent.ToUpperInvariant()
            Case "AF" : Return ChkContAF.Checked
            Case "AS" : Return ChkContAS.Checked
            Case "EU" : Return ChkContEU.Checked
            Case "NA" : Return ChkContNA.Checked
            Case "OC" : Return ChkContOC.Checked
            Case "SA" : Return ChkContSA.Checked
            Case Else : Return True
        End Select
    End Function

    Private Shared Function MatchesFilter(value As String, filter As String) As Boolean
        ' With * or ? present, VB Like matches the whole value, and # and [ ] also become pattern
        ' characters. Without them, the filter is a case-insensitive substring match.
        ' A malformed pattern, such as an unclosed [, matches nothing.
        If filter.IndexOfAny({"*"c, "?"c}) >= 0 Then
            Try
                Return UCase(value) Like UCase(filter)
            Catch ex As ArgumentException
                Return False
            End Try
        End If
        ' Example: the filter "14025" matches a display of "14025.0", because any position in the
        ' value counts.
        Return value.IndexOf(filter, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Records the frequency of the top visible row, then refills the list with
    ''' BeginUpdate/EndUpdate suspended so there is no repaint per item. The Finally block ensures
    ''' EndUpdate runs even if a filter test throws. _allSpots is walked from last to first before
    ''' pruning and sorting.
    ''' </summary>
    Private Sub RebuildSpotListView()
        Dim anchorFreq As Double = CaptureTopAnchorFrequency()

        LvSpots.BeginUpdate()
        Try
            LvSpots.Items.Clear()
            For i As Integer = _allSpots.Count - 1 To 0 Step -1
                Dim spot As DXSpot = _allSpots(i)
                If PassesFilter(spot) Then AddSpotToListView(spot)
            Next
            PruneListView()
            If _sortColumn >= 0 Then
                ' A new comparer is assigned so the current column and direction apply to the rows
                ' just added.
                LvSpots.ListViewItemSorter = New SpotListViewComparer(_sortColumn, _sortAscending)
                LvSpots.Sort()
            End If
        Finally
            LvSpots.EndUpdate()
        End Try

        ' The scroll anchor is restored once the rows are back and sorted, and listeners hear
        ' about the new filtered set only after that.
        RestoreTopAnchorFrequency(anchorFreq)
        RaiseEvent SpotFiltersChanged()
    End Sub

    Private Sub LvSpots_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles LvSpots.ColumnClick
        ' Column 5 is the tune column, and clicking its header never sorts.
        If e.Column = 5 Then Exit Sub
        ' In a single-line If, both statements after Else belong to Else. A new column starts
        ' ascending, and a repeated click flips the direction.
        If e.Column = _sortColumn Then _sortAscending = Not _sortAscending Else _sortColumn = e.Column : _sortAscending = True
        LvSpots.ListViewItemSorter = New SpotListViewComparer(_sortColumn, _sortAscending)
        LvSpots.Sort()
        _settings.SortColumn = _sortColumn
        _settings.SortAscending = _sortAscending
        ' The sort choice is saved straight away, so it applies on the next load through
        ' ApplySettingsToUi.
        ClassDXClusterSettingsStore.SaveSettings(_settings)
    End Sub

    Private Sub RigFreqTimer_Tick(sender As Object, e As EventArgs) Handles _rigFreqTimer.Tick
        ' A value of zero or less means no rig frequency is known. Example: 14025000 Hz shows
        ' "Rig: 14025.0 kHz".
        Dim vfoHz As Long = FormRemoteConnect.GetCurrentVfoHz()
        Dim vfoKhz As Double = vfoHz / 1000
        If vfoHz <= 0 Then LblRigFreq.Text = "Rig: —" Else LblRigFreq.Text = $"Rig: {vfoKhz:F1} kHz"
        ' Band state is recomputed only when the VFO changes. A rebuild follows only if a filter
        ' that uses that state is on, so a steady rig causes no rebuilds.
        If vfoHz <> _currentRigVfoHz Then
            _currentRigVfoHz = vfoHz
            _currentRigBand = If(vfoHz > 0, ClassBandPlan.GetBand(vfoKhz), "")
            _currentRigBandEntry = If(vfoHz > 0, ClassBandPlan.GetNarrowestEntryForFreq(vfoKhz), Nothing)
            If ChkBandFilter.Checked OrElse ChkModeRangeFilter.Checked Then
                RebuildSpotListView()
            End If
        End If
    End Sub

    Private Sub AgeExpiryTimer_Tick(sender As Object, e As EventArgs) Handles _ageExpiryTimer.Tick
        ' Rebuilding periodically lets spots drop out as they pass the age limit, even when no new
        ' spots or filter edits arrive.
        If ChkMaxAge.Checked Then RebuildSpotListView()
    End Sub

    ''' <summary>
    ''' includeAll returns a copy of every spot. Otherwise the result goes through the same
    ''' PassesFilter as the view, using the current state of the controls.
    ''' </summary>
    Friend Function GetSpotsSnapshot(includeAll As Boolean) As List(Of DXSpot)
        If includeAll Then
            Return New List(Of DXSpot)(_allSpots)
        End If
        Return _allSpots.Where(AddressOf PassesFilter).ToList()
    End Function

    ''' <summary>
    ''' Treats the list as the host's complete current set. Each valid new or moved call becomes a
    ''' HOST spot and is logged to the raw view. Host calls absent from this snapshot are removed
    ''' from both _hostSpots and _allSpots.
    ''' </summary>
    Friend Sub ApplyHostSpotSnapshot(spotter As String, spots As IList(Of (Call_ As String, FreqHz As Long, SNR As Integer, WPM As Integer)))
        ' The snapshot touches controls, so it is ignored before the handle exists or after
        ' disposal.
        If IsDisposed OrElse Not IsHandleCreated Then Exit Sub

        ' Example: " w1aw " becomes "W1AW-#", and a blank spotter becomes "HOST-#". The "-#"
        ' suffix lets the skimmer-only spotter filter pass these spots.
        Dim hostSpotter As String = If(String.IsNullOrWhiteSpace(spotter), "HOST", spotter.Trim().ToUpperInvariant()) & "-#"
        Dim timestamp As DateTime = DateTime.UtcNow
        Dim hostSpots As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim changed As Boolean = False

        If spots IsNot Nothing Then
            For Each spot In spots
                Dim callSign As String = If(spot.Call_, "").Trim().ToUpperInvariant()
                ' hostSpots.Add returns False for a call already seen in this snapshot, so only
                ' the first entry for each call counts. Calls that are blank or have no frequency
                ' are skipped and are not marked as present.
                If callSign.Length = 0 OrElse spot.FreqHz <= 0 OrElse Not hostSpots.Add(callSign) Then Continue For

                Dim frequencyKHz As Double = spot.FreqHz / 1000.0
                Dim existingHostSpot As DXSpot = Nothing
                ' The existing spot is kept when it is within 0.01 kHz (10 Hz) and still in
                ' _allSpots. Example: 14025.000 and then 14025.005 keeps the old spot, while
                ' 14025.020 creates a new one.
                If _hostSpots.TryGetValue(callSign, existingHostSpot) AndAlso
                   Math.Abs(existingHostSpot.FrequencyKHz - frequencyKHz) < 0.01 AndAlso
                   _allSpots.Contains(existingHostSpot) Then Continue For

                ' Example: SNR 12 and WPM 25 give "CW 12 dB 25 WPM CQ".
                Dim comment As String = $"CW {spot.SNR} dB {spot.WPM} WPM CQ"
                Dim hostSpot As New DXSpot With {
                    .Spotter = hostSpotter,
                    .DXCall = callSign,
                    .FrequencyKHz = frequencyKHz,
                    .Mode = "CW",
                    .Source = "HOST",
                    .Comment = comment,
                    .TimeUtc = timestamp.ToString("HHmm"),
                    .ExactTimeUtc = timestamp,
                    .ReceivedAt = timestamp
                }
                _hostSpots(callSign) = hostSpot
                AppendRawLine(ClassArenaClusterServer.FormatSkimmerLine(hostSpotter, spot.FreqHz, callSign, spot.SNR, spot.WPM, "", timestamp))
                IngestSpot(hostSpot, True)
                changed = True
            Next
        End If

        Dim removedAny As Boolean = False
        ' The keys are copied with ToList so entries can be removed from the dictionary inside the
        ' loop.
        For Each staleCall In _hostSpots.Keys.ToList()
            If hostSpots.Contains(staleCall) Then Continue For
            Dim staleSpot As DXSpot = _hostSpots(staleCall)
            _hostSpots.Remove(staleCall)
            If _allSpots.Remove(staleSpot) Then removedAny = True
        Next

        If changed OrElse removedAny Then
            ' A rebuild happens only when something was added or removed. SpotFeedReset is raised
            ' only when spots were removed.
            RebuildSpotListView()
            If removedAny Then RaiseEvent SpotFeedReset()
        End If
    End Sub

    Private Sub TabSettings_Enter(sender As Object, e As EventArgs) Handles TabSettings.Enter
        MergePredefinedServers()
    End Sub

    ''' <summary>
    ''' Adds each predefined server whose name is missing (case-insensitive) at its predefined
    ''' index, clamped to the end of the list. Example: [A] with [P0,P1] becomes [P0,A] and then
    ''' [P0,P1,A]. Entries that already exist are not updated.
    ''' </summary>
    Private Sub MergePredefinedServers()
        Dim addedCount As Integer = 0
        Dim predefinedServers As List(Of DXClusterServer) = ClassDXClusterSettingsStore.GetPredefinedServers()

        For serverIndex As Integer = 0 To predefinedServers.Count - 1
            Dim predef As DXClusterServer = predefinedServers(serverIndex)
            Dim exists As Boolean = _settings.Servers.Any(Function(s) String.Equals(s.Name, predef.Name, StringComparison.OrdinalIgnoreCase))
            If Not exists Then
                _settings.Servers.Insert(Math.Min(serverIndex, _settings.Servers.Count), predef)
                addedCount += 1
            End If
        Next

        If addedCount > 0 Then
            ' SaveSettingsFromUi writes every setting held in the controls, not just the server
            ' list.
            SaveSettingsFromUi()
            RefreshServerListView()
            RefreshServerComboBox()
        End If
    End Sub

    Private Sub ApplySettingsToUi()
        ' The flag keeps the CheckedChanged handlers from saving while the controls are filled.
        ' The Finally block clears it even on failure. The debounced handlers do not check it, so
        ' they still restart the filter timer.
        _suppressFilterUpdate = True
        Try
            TxtCallsign.Text = _settings.Callsign
            ChkAutoReconnect.Checked = _settings.AutoReconnect

            If _settings.SpotMaxAgeMinutes > 0 Then
                ChkMaxAge.Checked = True
                ' Clamped to the range 1 to 60: a saved value of 90 shows as 60. A value of zero
                ' or less means the limit is off, and the control then shows 15.
                NumMaxAge.Value = Math.Max(1, Math.Min(60, _settings.SpotMaxAgeMinutes))
                NumMaxAge.Enabled = True
            Else
                ChkMaxAge.Checked = False
                NumMaxAge.Value = 15
                NumMaxAge.Enabled = False
            End If

            ChkBandFilter.Checked = _settings.BandFilterEnabled
            ChkModeRangeFilter.Checked = _settings.ModeRangeFilterEnabled
            ChkBlockBeacon.Checked = _settings.BlockBeaconSpots
            ' Skimmer is shown as on whenever skimmer-only was saved, which matches the lock that
            ' ChkSkimmerOnly_CheckedChanged enforces.
            ChkSkimmerEnable.Checked = _settings.SkimmerEnabled OrElse _settings.SkimmerOnly
            ChkSkimmerOnly.Checked = _settings.SkimmerOnly
            ChkSkimmerEnable.Enabled = Not _settings.SkimmerOnly
            If _settings.SkimmerOnly Then TxtFilterSpotter.Text = "-#"

            ChkContAF.Checked = _settings.SpotterContinents.Contains("AF", StringComparer.OrdinalIgnoreCase)
            ChkContAS.Checked = _settings.SpotterContinents.Contains("AS", StringComparer.OrdinalIgnoreCase)
            ChkContEU.Checked = _settings.SpotterContinents.Contains("EU", StringComparer.OrdinalIgnoreCase)
            ChkContNA.Checked = _settings.SpotterContinents.Contains("NA", StringComparer.OrdinalIgnoreCase)
            ChkContOC.Checked = _settings.SpotterContinents.Contains("OC", StringComparer.OrdinalIgnoreCase)
            ChkContSA.Checked = _settings.SpotterContinents.Contains("SA", StringComparer.OrdinalIgnoreCase)

            ' A saved sort column is used only if it is in range and is not the tune column.
            ' Otherwise the current sort stays.
            If _settings.SortColumn >= 0 AndAlso _settings.SortColumn <> 5 AndAlso _settings.SortColumn < LvSpots.Columns.Count Then
                _sortColumn = _settings.SortColumn
                _sortAscending = _settings.SortAscending
                LvSpots.ListViewItemSorter = New SpotListViewComparer(_sortColumn, _sortAscending)
            End If

            RefreshServerListView()
        Finally
            _suppressFilterUpdate = False
        End Try
    End Sub

    Private Sub SaveSettingsFromUi()
        ' The callsign is stored trimmed and upper-cased.
        _settings.Callsign = TxtCallsign.Text.Trim().ToUpperInvariant()
        _settings.AutoReconnect = ChkAutoReconnect.Checked
        ' Zero stands for an unlimited age, the same meaning ApplySettingsToUi reads back.
        _settings.SpotMaxAgeMinutes = If(ChkMaxAge.Checked, Convert.ToInt32(NumMaxAge.Value), 0)
        _settings.BandFilterEnabled = ChkBandFilter.Checked
        _settings.ModeRangeFilterEnabled = ChkModeRangeFilter.Checked
        _settings.BlockBeaconSpots = ChkBlockBeacon.Checked
        _settings.SkimmerEnabled = ChkSkimmerEnable.Checked
        _settings.SkimmerOnly = ChkSkimmerOnly.Checked

        ' The continent list is rebuilt from scratch in a fixed order, so unchecked codes cannot
        ' linger.
        _settings.SpotterContinents.Clear()
        If ChkContAF.Checked Then _settings.SpotterContinents.Add("AF")
        If ChkContAS.Checked Then _settings.SpotterContinents.Add("AS")
        If ChkContEU.Checked Then _settings.SpotterContinents.Add("EU")
        If ChkContNA.Checked Then _settings.SpotterContinents.Add("NA")
        If ChkContOC.Checked Then _settings.SpotterContinents.Add("OC")
        If ChkContSA.Checked Then _settings.SpotterContinents.Add("SA")

        ClassDXClusterSettingsStore.SaveSettings(_settings)
    End Sub

    Private Sub RefreshServerListView()
        LvServers.Items.Clear()
        For Each server In _settings.Servers
            Dim item As New ListViewItem(server.Name)
            item.SubItems.Add(server.Host)
            item.SubItems.Add(server.Port.ToString())
            ' The Tag holds the same object that is in _settings.Servers, so editing the selected
            ' row changes the stored entry directly.
            item.Tag = server
            LvServers.Items.Add(item)
        Next
    End Sub

    Private Sub RefreshServerComboBox()
        CmbServer.Items.Clear()
        For Each server In _settings.Servers
            CmbServer.Items.Add(server)
        Next
        ' Restores the last server by name. If none matches, the first item is selected. An empty
        ' list leaves no selection.
        If Not String.IsNullOrWhiteSpace(_settings.LastUsedServer) Then
            For itemIndex As Integer = 0 To CmbServer.Items.Count - 1
                Dim server As DXClusterServer = TryCast(CmbServer.Items(itemIndex), DXClusterServer)
                If server IsNot Nothing AndAlso server.Name = _settings.LastUsedServer Then
                    CmbServer.SelectedIndex = itemIndex
                    Exit For
                End If
            Next
        End If
        If CmbServer.SelectedIndex < 0 AndAlso CmbServer.Items.Count > 0 Then
            CmbServer.SelectedIndex = 0
        End If
    End Sub

    Private Sub LvServers_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LvServers.SelectedIndexChanged
        If LvServers.SelectedItems.Count = 0 Then Exit Sub
        Dim server As DXClusterServer = TryCast(LvServers.SelectedItems(0).Tag, DXClusterServer)
        If server IsNot Nothing Then
            TxtServerName.Text = server.Name
            TxtServerHost.Text = server.Host
            TxtServerPort.Text = server.Port.ToString()
            ' Host and port are locked for the managed OpenShack entry, but its name stays
            ' editable.
            TxtServerHost.ReadOnly = server.IsOpenShackFeed
            TxtServerPort.ReadOnly = server.IsOpenShackFeed
            If server.IsOpenShackFeed Then
                SetStatus("The OpenShack Server entry uses a fixed managed endpoint and cannot be edited.")
            End If
        End If
    End Sub

    Private Sub BtnAdd_Click(sender As Object, e As EventArgs) Handles BtnAdd.Click
        Dim name As String = TxtServerName.Text.Trim()
        Dim host As String = TxtServerHost.Text.Trim()
        Dim portText As String = TxtServerPort.Text.Trim()

        If String.IsNullOrWhiteSpace(name) OrElse String.IsNullOrWhiteSpace(host) Then
            SetStatus("Enter a server name and host.")
            Exit Sub
        End If

        Dim port As Integer = 7300
        ' TryParse sets port to 0 when it fails, replacing 7300. The range check then restores it.
        ' Example: "abc" and "70000" both end up as 7300.
        Integer.TryParse(portText, port)
        If port <= 0 OrElse port > 65535 Then port = 7300

        Dim server As New DXClusterServer With {.Name = name, .Host = host, .Port = port}
        _settings.Servers.Add(server)
        SaveSettingsFromUi()
        RefreshServerListView()
        RefreshServerComboBox()
        ClearServerEditFields()
        SetStatus($"Server '{name}' added.")
    End Sub

    Private Sub BtnUpdate_Click(sender As Object, e As EventArgs) Handles BtnUpdate.Click
        If LvServers.SelectedItems.Count = 0 Then
            SetStatus("Select a server to update.")
            Exit Sub
        End If
        Dim server As DXClusterServer = TryCast(LvServers.SelectedItems(0).Tag, DXClusterServer)
        If server IsNot Nothing Then
            ' The selected object is changed in place, and the list and combo are rebuilt so they
            ' show its new values.
            server.Name = TxtServerName.Text.Trim()
            server.Host = TxtServerHost.Text.Trim()
            Dim port As Integer = 7300
            Integer.TryParse(TxtServerPort.Text.Trim(), port)
            If port <= 0 OrElse port > 65535 Then port = 7300
            server.Port = port
            SaveSettingsFromUi()
            RefreshServerListView()
            RefreshServerComboBox()
            SetStatus($"Server '{server.Name}' updated.")
        End If
    End Sub

    Private Sub BtnDelete_Click(sender As Object, e As EventArgs) Handles BtnDelete.Click
        If LvServers.SelectedItems.Count = 0 Then
            SetStatus("Select a server to delete.")
            Exit Sub
        End If
        Dim server As DXClusterServer = TryCast(LvServers.SelectedItems(0).Tag, DXClusterServer)
        If server IsNot Nothing Then
            ' The server is removed by object reference, the same instance held in the row's Tag.
            _settings.Servers.Remove(server)
            SaveSettingsFromUi()
            RefreshServerListView()
            RefreshServerComboBox()
            ClearServerEditFields()
            SetStatus($"Server '{server.Name}' deleted.")
        End If
    End Sub

    Private Sub ClearServerEditFields()
        TxtServerName.Text = ""
        TxtServerHost.Text = ""
        TxtServerPort.Text = "7300"
        ' The host and port boxes are unlocked again in case an OpenShack selection had locked
        ' them. 7300 matches the fallback port used when parsing.
        TxtServerHost.ReadOnly = False
        TxtServerPort.ReadOnly = False
    End Sub

    Private Sub SetStatus(text As String)
        LblStatus.Text = text
    End Sub

    ''' <summary>
    ''' These attributes keep the property out of the designer's property grid and out of generated
    ''' designer code.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Friend Property HostOnlyMode As Boolean
        Get
            Return _hostOnlyMode
        End Get
        Set(value As Boolean)
            ' Setting the same value does nothing. Before the handle exists the new value is only
            ' stored and not applied.
            If value = _hostOnlyMode Then Exit Property

            _hostOnlyMode = value
            If IsHandleCreated AndAlso Not IsDisposed Then
                ApplyHostOnlyMode()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns False for Nothing. Source is compared case-insensitively with the "HOST" value that
    ''' ApplyHostSpotSnapshot sets.
    ''' </summary>
    Friend Shared Function IsHostSpot(spot As DXSpot) As Boolean
        Return spot IsNot Nothing AndAlso String.Equals(spot.Source, "HOST", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub AppendRawLine(line As String)
        ' The counter counts appended lines. Once it passes MaxRawLines, the first 250 lines are
        ' dropped and the counter is reset to the real line count. Example: 1100 lines become the
        ' last 850.
        _rawLineCount += 1

        If _rawLineCount > MaxRawLines Then
            Dim allLines As String() = TxtRawOutput.Lines
            If allLines.Length > 250 Then
                ' VB array bounds are inclusive, so this array holds Length − 250 elements,
                ' exactly the lines from index 250 onward.
                Dim trimmed(allLines.Length - 250 - 1) As String
                Array.Copy(allLines, 250, trimmed, 0, trimmed.Length)
                TxtRawOutput.Lines = trimmed
            End If
            _rawLineCount = TxtRawOutput.Lines.Length
        End If

        ' A newline goes only between lines, so the text box never ends with a blank line.
        If TxtRawOutput.TextLength > 0 Then TxtRawOutput.AppendText(Environment.NewLine & line) Else TxtRawOutput.AppendText(line)
    End Sub

    Partial Private Class SpotListViewComparer
        Implements IComparer
        ''' <summary>
        ''' Column and direction are fixed at construction. A new comparer is created whenever the
        ''' sort changes.
        ''' </summary>
        Private ReadOnly _column As Integer
        Private ReadOnly _ascending As Boolean

        Public Sub New(column As Integer, ascending As Boolean)
            _column = column
            _ascending = ascending
        End Sub
    End Class

#End Region

End Class
End Namespace
