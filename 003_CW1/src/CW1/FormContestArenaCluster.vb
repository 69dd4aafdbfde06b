Imports System.ComponentModel

Namespace CW1
''' <summary>
''' The CW DX ARENA cluster (DX-spot) window: a live list of cluster spots
''' with filters, plus the cluster log and the QSY arrows. It is a child of
''' the main arena window, with the same borderless title bar and
''' tap-to-raise. The window itself creates no client and opens no socket;
''' the arena owns the feed and pushes spots and log text in.
''' </summary>
Partial Class FormContestArenaCluster

    ' --- Win32 activation messages ---------------------------------------
    ' A tap both raises and focuses the window.
    Private Const WM_ACTIVATE As Integer = &H6
    Private Const WM_MOUSEACTIVATE As Integer = &H21

    ''' <summary>
    ''' Cap on the Cluster Log length: once exceeded the older lines are
    ''' dropped, so the TextBox can never grow without bound over a long
    ''' contest.
    ''' </summary>
    Private Const MaxLogLines As Integer = 400

    ''' <summary>The column holding the QSY arrows.</summary>
    Private Const QsyColumn As Integer = 5

    ' --- The arena's title-bar chrome ------------------------------------
    Private _chromeBar As ClassRemoteControlV2ChromeBar

    ' --- Single-shot timer used to hand keyboard focus back to the main
    '     Contest Arena once a click has fully ended.
    Private _handBack As Timer

    ' --- Cached feed state ------------------------------------------------
    ' The arena window is the single owner: it pushes the spot list and the
    ' log text in; this window just filters / sorts / renders them.
    Private _logLineCount As Integer
    Private _spots As IReadOnlyList(Of ArenaClusterSpot) = Array.Empty(Of ArenaClusterSpot)()
    Private _nowUtc As Date = Date.UtcNow
    ''' <summary>The metres band the cached VFO dial frequency sits in
    ''' (cached at push time so a "Band filter" tick is instant).</summary>
    Private _vfoBandMeters As Integer

    ' --- Sort state ------------------------------------------------------
    ' -1 = feed order. Clicking a header sets it.
    Private _sortColumn As Integer = -1
    Private _sortAscending As Boolean = True

    ' --- The main arena window (for tap-to-front and the keys)
    ' Set by the arena right after constructing us.
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    <Browsable(False)>
    Friend Property ArenaWindow As FormContestArena

    ''' <summary>
    ''' The operator clicked a cluster row's QSY arrow (or double-clicked a
    ''' row): dial the main arena there.
    ''' </summary>
    Public Event SpotChosen(spot As ArenaClusterSpot)

    ''' <summary>
    ''' The operator closed this window: it is hidden instead of destroyed,
    ''' so the arena can re-sync its toggle button.
    ''' </summary>
    Public Event ClosedByUser()

    ''' <summary>
    ''' A filter setting was changed BY THE OPERATOR (a max-age or
    ''' band-filter change), so the arena can persist it. The property
    ''' setters SUPPRESS it so restoring a saved value never echoes back.
    ''' </summary>
    Public Event FilterSettingsChanged()

    Public Sub New()
        InitializeComponent()
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        Sizable = True
        Maximizable = False
        InitializeV2Shell()
    End Sub

    ''' <summary>
    ''' Build the V2 chrome (bar + restyle).
    ''' </summary>
    Private Sub InitializeV2Shell()
        ' The bar is 40 px high and fits inside the form's 46 px top padding, which keeps the
        ' docked layout below it.
        _chromeBar = New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "DX CLUSTER"
        }
        Controls.Add(_chromeBar)
        ' This keeps the bar above the filled layout in z-order.
        _chromeBar.BringToFront()

        ' --- Recursive style pass: drop the controls flat and on-theme
        '     without touching handlers or wiring. Default colors are
        '     replaced by our palette; other colors survive.
        StyleControlsRecursive(Me)
    End Sub

    ''' <summary>Theme pass over a control subtree (handlers and wiring
    ''' untouched -- only BackColor/ForeColor/BorderStyle change).</summary>
    Private Sub StyleControlsRecursive(parent As Control)
        For Each ctrl As Control In parent.Controls
            Select Case True
                Case TypeOf ctrl Is Label
                    Dim lbl As Label = CType(ctrl, Label)
                    lbl.BackColor = Color.Transparent
                    ' Only default-coloured labels are recoloured. LblVfo and LblLog keep their
                    ' explicit grey.
                    If lbl.ForeColor = SystemColors.ControlText OrElse lbl.ForeColor = Control.DefaultForeColor Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.EngravedLight
                    End If
                Case TypeOf ctrl Is CheckBox
                    ctrl.ForeColor = ClassRemoteControlV2Theme.EngravedLight
                    ctrl.BackColor = Color.Transparent
                Case TypeOf ctrl Is TextBox
                    Dim txt As TextBox = CType(ctrl, TextBox)
                    txt.BorderStyle = BorderStyle.FixedSingle
                    ' Only default-white boxes are recoloured, so the black-and-lime log keeps its
                    ' colours.
                    If txt.BackColor = SystemColors.Window Then
                        txt.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                        txt.ForeColor = ClassRemoteControlV2Theme.DigitActive
                    End If
                Case TypeOf ctrl Is NumericUpDown
                    ctrl.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    ctrl.ForeColor = ClassRemoteControlV2Theme.DigitActive
                Case TypeOf ctrl Is ListView
                    Dim lv As ListView = CType(ctrl, ListView)
                    lv.BackColor = ClassRemoteControlV2Theme.Surface
                    lv.ForeColor = ClassRemoteControlV2Theme.TextPrimary
                    lv.BorderStyle = BorderStyle.FixedSingle
                ' TableLayoutPanel and FlowLayoutPanel derive from Panel, so both layout panels
                ' get PanelBase.
                Case TypeOf ctrl Is Panel
                    ctrl.BackColor = ClassRemoteControlV2Theme.PanelBase
            End Select
            ' Recursion runs whether or not a case matched, so nested controls are styled too.
            If ctrl.HasChildren Then StyleControlsRecursive(ctrl)
        Next
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If ClassDesignerHelper.IsInDesignerHost() Then Return
    End Sub

    ''' <summary>
    ''' Push a fresh snapshot in: the arena's parsed spot list, the current
    ''' UTC time for age display / expiry, and the VFO dial frequency (band
    ''' filter + header readout). Re-filters and re-sorts as needed.
    ''' </summary>
    Public Sub ShowSpots(spots As IReadOnlyList(Of ArenaClusterSpot), nowUtc As Date, vfoHz As Long)
        ' A null list is treated as empty, so the filter loop can always index _spots.
        _spots = If(spots, Array.Empty(Of ArenaClusterSpot)())
        ' Ages are measured against the pushed time. A debounced re-filter between pushes reuses
        ' this stamp rather than the clock.
        _nowUtc = nowUtc

        ' A non-positive frequency means no VFO reading, giving band 0 and the dash readout.
        Dim vfoBand As ClassArenaBandPlan.BandEntry = If(vfoHz > 0, ClassArenaBandPlan.DialBand(vfoHz), Nothing)
        _vfoBandMeters = If(vfoBand Is Nothing, 0, vfoBand.Meters)

        Dim newVfo As String = If(vfoHz > 0,
                                  $"VFO: {ClassArenaVfo.Format(vfoHz)}" & If(vfoBand Is Nothing, "", $" ({vfoBand.Meters} m)"),
                                  "VFO: —")
        ' Skipping an identical text avoids a label repaint on every push.
        If LblVfo.Text <> newVfo Then LblVfo.Text = newVfo

        RebuildSpotList()
    End Sub

    ''' <summary>
    ''' Append log lines to the cluster log, capped in length.
    ''' </summary>
    Public Sub AppendLogLines(lines As IEnumerable(Of String))
        If lines Is Nothing Then Return
        For Each l In lines
            AppendLogLine(l)
        Next
    End Sub

    Private Sub AppendLogLine(line As String)
        If String.IsNullOrEmpty(line) Then Return
        _logLineCount += 1

        ' Once the counter passes the cap, the oldest 200 lines are dropped and the counter is
        ' re-synced from what the box really holds. For example, with 400 lines shown, the 401st
        ' arrival keeps only the newest 200 before it is appended.
        If _logLineCount > MaxLogLines Then
            Dim ls As String() = TxtLog.Lines
            If ls.Length > 200 Then
                ' VB array bounds are upper bounds, so this array holds ls.Length - 200 entries,
                ' exactly the lines after the first 200.
                Dim newLines(ls.Length - 200 - 1) As String
                Array.Copy(ls, 200, newLines, 0, newLines.Length)
                TxtLog.Lines = newLines
            End If
            ' Recounting from the TextBox, not subtracting 200, keeps the counter matched to the
            ' box even when 200 or fewer lines were present and nothing was trimmed.
            _logLineCount = TxtLog.Lines.Length
        End If

        ' The first line goes in without a leading newline, so Lines never starts with an empty
        ' entry.
        If TxtLog.TextLength > 0 Then
            TxtLog.AppendText(Environment.NewLine & line)
        Else
            TxtLog.AppendText(line)
        End If
    End Sub

    ''' <summary>
    ''' The log as a string.
    ''' </summary>
    Friend ReadOnly Property LogText As String
        Get
            Return TxtLog.Text
        End Get
    End Property

    ' ==================================================================
    ' Age and band filters: the arena persists them by handling
    ' FilterSettingsChanged.
    ' ==================================================================

    ''' <summary>The current hide-older-than value in minutes, or 0 when
    ''' the age filter is off.</summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    <Browsable(False)>
    Public Property MaxAgeMinutes As Integer
        Get
            ' Zero means off; the spinner's minimum of 1 keeps an active filter from ever reading
            ' 0.
            If Not ChkMaxAge.Checked Then Return 0
            Return Convert.ToInt32(NumMaxAge.Value)
        End Get
        Set(value As Integer)
            _applyingSettings = True
            Try
                ' Changing Checked raises CheckedChanged, which rebuilds the list. The flag keeps
                ' that rebuild from echoing FilterSettingsChanged.
                ChkMaxAge.Checked = (value > 0)
                If value > 0 Then
                    ' Clamped to the spinner's 1-60 range because an out-of-range Value throws. A
                    ' saved 90, for example, becomes 60.
                    NumMaxAge.Value = Math.Max(NumMaxAge.Minimum, Math.Min(NumMaxAge.Maximum, value))
                End If
                ' Set explicitly because CheckedChanged does not fire when the tick already had
                ' this state.
                NumMaxAge.Enabled = ChkMaxAge.Checked
            Finally
                _applyingSettings = False
            End Try
        End Set
    End Property

    ''' <summary>The "Band filter" tick: only spots of the radio's current
    ''' band stay in the list.</summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    <Browsable(False)>
    Public Property BandFilterOn As Boolean
        Get
            Return ChkBandFilter.Checked
        End Get
        Set(value As Boolean)
            _applyingSettings = True
            Try
                ChkBandFilter.Checked = value
            Finally
                _applyingSettings = False
            End Try
        End Set
    End Property

    ''' <summary>True while a property setter is pushing values in -- the
    ''' filter handlers raise FilterSettingsChanged only for OPERATOR
    ''' interaction, never a restore.</summary>
    Private _applyingSettings As Boolean

    Private Sub ChkMaxAge_CheckedChanged(sender As Object, e As EventArgs) Handles ChkMaxAge.CheckedChanged
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            NumMaxAge.Enabled = ChkMaxAge.Checked
            FilterControlChanged()
        End If
    End Sub

    Private Sub NumMaxAge_ValueChanged(sender As Object, e As EventArgs) Handles NumMaxAge.ValueChanged
        If Not ClassDesignerHelper.IsInDesignerHost() Then FilterControlChanged()
    End Sub

    Private Sub ChkBandFilter_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBandFilter.CheckedChanged
        If Not ClassDesignerHelper.IsInDesignerHost() Then FilterControlChanged()
    End Sub

    ''' <summary>Re-filter NOW (no timer -- these are not keystroke fields)
    ''' and raise the settings-changed event for the operator's own edits.</summary>
    Private Sub FilterControlChanged()
        RebuildSpotList()
        If Not _applyingSettings Then RaiseEvent FilterSettingsChanged()
    End Sub

    ' ==================================================================
    ' Text filters: the four filter boxes, debounced.
    ' ==================================================================

    Private Sub FilterText_Changed(sender As Object, e As EventArgs) Handles TxtFilterFreq.TextChanged, TxtFilterDXCall.TextChanged, TxtFilterSpotter.TextChanged, TxtFilterComment.TextChanged
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            ' Restarting the 300 ms timer on each keystroke means the rebuild runs 300 ms after
            ' the last change.
            FilterTimer.Stop()
            FilterTimer.Start()
        End If
    End Sub

    Private Sub FilterTimer_Tick(sender As Object, e As EventArgs) Handles FilterTimer.Tick
        ' Stopped first, so each burst of typing triggers one rebuild only.
        FilterTimer.Stop()
        RebuildSpotList()
    End Sub

    ''' <summary>Apply a pending debounced re-filter immediately.</summary>
    Friend Sub ApplyFiltersNow()
        ' Stopping cancels a pending tick that would otherwise rebuild a second time.
        FilterTimer.Stop()
        RebuildSpotList()
    End Sub

    ''' <summary>
    ''' The filter as it stands now, in one ClassArenaClusterFeed.Filter
    ''' (the "Band filter" tick -> the VFO's metres band).
    ''' </summary>
    Friend Function CurrentFilter() As ClassArenaClusterFeed.Filter
        Return New ClassArenaClusterFeed.Filter With {
            .Frequency = TxtFilterFreq.Text,
            .DxCall = TxtFilterDXCall.Text,
            .Spotter = TxtFilterSpotter.Text,
            .Comment = TxtFilterComment.Text,
            .MaxAgeMinutes = MaxAgeMinutes,
            .BandMeters = If(ChkBandFilter.Checked, _vfoBandMeters, 0)
        }
    End Function

    ' ==================================================================
    ' List: filter -> sort -> rebuild only when something really changed
    ' ==================================================================

    Private Sub RebuildSpotList()
        Dim f As ClassArenaClusterFeed.Filter = CurrentFilter()

        ' Filter the cache.
        Dim shown As New List(Of ArenaClusterSpot)()
        ' The cache is walked from last to first, so in feed order (sort column -1) rows appear in
        ' the reverse of the pushed list.
        For i = _spots.Count - 1 To 0 Step -1
            If ClassArenaClusterFeed.Passes(_spots(i), f, _nowUtc) Then shown.Add(_spots(i))
        Next
        ' List.Sort is not stable, so spots with equal keys may not keep the reversed feed order.
        If _sortColumn >= 0 Then shown.Sort(AddressOf CompareSpots)

        ' An unchanged snapshot needs no rebuild -- skipping it keeps an
        ' idle list from flickering.
        If shown.Count = _shown.Count Then
            Dim same As Boolean = True
            For i = 0 To shown.Count - 1
                If Not ReferenceEquals(shown(i), _shown(i)) Then
                    same = False
                    Exit For
                End If
            Next
            If same Then Return
        End If

        ' The selection is remembered by band and DX call, not by instance, so it survives a push
        ' that brings fresh objects for the same spot.
        Dim selected As ArenaClusterSpot = If(LvSpots.SelectedItems.Count > 0,
                                              TryCast(LvSpots.SelectedItems(0).Tag, ArenaClusterSpot), Nothing)

        LvSpots.BeginUpdate()
        Try
            LvSpots.Items.Clear()
            For Each s In shown
                Dim item As New ListViewItem(s.FrequencyDisplay)
                item.SubItems.Add(s.DxCall)
                item.SubItems.Add(s.Spotter)
                item.SubItems.Add(s.Comment)
                item.SubItems.Add(s.TimeDisplay)
                ' This cell is sub-item index 5, the index QsyColumn and the click hit-test rely
                ' on.
                item.SubItems.Add("►")          ' QSY tap target
                item.Tag = s
                LvSpots.Items.Add(item)
                If selected IsNot Nothing AndAlso s.BandMeters = selected.BandMeters AndAlso
                   String.Equals(s.DxCall, selected.DxCall, StringComparison.OrdinalIgnoreCase) Then
                    item.Selected = True
                End If
            Next
        Finally
            LvSpots.EndUpdate()
        End Try

        ' Only now admit the new visible state.
        _shown = shown
    End Sub

    ''' <summary>The sort comparison for the active column (Time sorts by
    ''' the spot's UTC stamp).</summary>
    Private Function CompareSpots(x As ArenaClusterSpot, y As ArenaClusterSpot) As Integer
        Dim c As Integer
        Select Case _sortColumn
            Case 0 : c = x.Hz.CompareTo(y.Hz)
            Case 1 : c = String.Compare(x.DxCall, y.DxCall, StringComparison.OrdinalIgnoreCase)
            Case 2 : c = String.Compare(x.Spotter, y.Spotter, StringComparison.OrdinalIgnoreCase)
            Case 3 : c = String.Compare(x.Comment, y.Comment, StringComparison.OrdinalIgnoreCase)
            ' Column 4 (Time) and any column number other than 0-3 sort by the UTC stamp.
            Case Else : c = x.SpottedUtc.CompareTo(y.SpottedUtc)
        End Select
        Return If(_sortAscending, c, -c)
    End Function

    ''' <summary>The last rendered rows, in display order.</summary>
    Private _shown As New List(Of ArenaClusterSpot)()

    Private Sub LvSpots_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles LvSpots.ColumnClick
        ' A QSY click leaves both the sort column and the direction untouched.
        If e.Column = QsyColumn Then Return   ' the QSY arrows aren't sortable
        If e.Column = _sortColumn Then
            _sortAscending = Not _sortAscending
        Else
            _sortColumn = e.Column
            _sortAscending = True
        End If

        ' Clearing the last-rendered rows makes the unchanged-snapshot check fail for any
        ' non-empty list, so a header click always re-renders.
        _shown = New List(Of ArenaClusterSpot)()
        RebuildSpotList()
    End Sub

    ''' <summary>The rows currently displayed, in display order.</summary>
    Friend ReadOnly Property ShownSpots As IReadOnlyList(Of ArenaClusterSpot)
        Get
            Return _shown
        End Get
    End Property

    ''' <summary>Sort exactly as when the operator clicks the header (same
    ''' toggle-direction logic).</summary>
    Friend Sub SortBy(column As Integer)
        ' This goes through the header handler, so SortBy(QsyColumn) does nothing and a repeat
        ' column flips the direction.
        LvSpots_ColumnClick(LvSpots, New ColumnClickEventArgs(column))
    End Sub

    ' ==================================================================
    ' QSY arrows + row interaction
    ' ==================================================================

    Private Sub LvSpots_MouseClick(sender As Object, e As MouseEventArgs) Handles LvSpots.MouseClick
        Dim hit As ListViewHitTestInfo = LvSpots.HitTest(e.Location)
        If hit.Item Is Nothing OrElse hit.SubItem Is Nothing Then Return
        ' Sub-item 0 is the row's own text, so index 5 is the arrow cell.
        If hit.Item.SubItems.IndexOf(hit.SubItem) = QsyColumn Then
            ChooseSpot(TryCast(hit.Item.Tag, ArenaClusterSpot))
        End If
    End Sub

    Private Sub LvSpots_DoubleClick(sender As Object, e As EventArgs) Handles LvSpots.DoubleClick
        If LvSpots.SelectedItems.Count = 0 Then Return
        ChooseSpot(TryCast(LvSpots.SelectedItems(0).Tag, ArenaClusterSpot))
    End Sub

    ''' <summary>QSY on a row: raise the arena's event and hand keyboard
    ''' focus straight back.</summary>
    Friend Sub ChooseSpot(spot As ArenaClusterSpot)
        ' A row without a spot tag is ignored.
        If spot Is Nothing Then Return
        RaiseEvent SpotChosen(spot)
        ' Focus goes back to the arena after every choice, whether it came from the arrow or from
        ' a double-click.
        BeginHandBack()
    End Sub

    ' ==================================================================
    ' Tap-to-front: activating the window tells the arena it was chosen.
    ' ==================================================================

    Private ReadOnly Property Arena As FormContestArena
        Get
            Dim arenaForm As FormContestArena = Me.ArenaWindow
            ' A disposed arena is treated as absent, so callers only need a null check.
            If arenaForm Is Nothing OrElse arenaForm.IsDisposed Then Return Nothing
            Return arenaForm
        End Get
    End Property

    Protected Overrides Sub WndProc(ByRef m As Message)
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            ' The low word of WParam is zero only for deactivation. Any click into the window also
            ' counts as a tap.
            If (m.Msg = WM_ACTIVATE AndAlso (m.WParam.ToInt64() And &HFFFFL) <> 0) OrElse (m.Msg = WM_MOUSEACTIVATE) Then Arena?.WindowChosen(Me)
        End If
        ' The message always reaches the base handler, so normal activation still happens.
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Hands keyboard focus back to the main Contest Arena once the mouse
    ''' buttons are released.
    ''' </summary>
    Private Sub BeginHandBack()
        ' The timer is created once and reused; Dispose stops and frees it.
        If _handBack Is Nothing Then
            _handBack = New Timer() With {.Interval = 50}
            AddHandler _handBack.Tick, AddressOf HandBack_Tick
        End If
        _handBack.Start()
    End Sub

    Private Sub HandBack_Tick(sender As Object, e As EventArgs)
        ' Returning while a button is held leaves the timer running, so it polls every 50 ms until
        ' the click or drag has ended.
        If Control.MouseButtons <> MouseButtons.None Then Return
        _handBack.Stop()

        Dim arenaForm As FormContestArena = Me.Arena
        ' The timer is already stopped, so a missing or hidden arena simply ends the hand-back.
        If arenaForm Is Nothing OrElse Not arenaForm.Visible Then Return
        ' Only hand the keyboard back while this window is still active.
        If Not Object.ReferenceEquals(Form.ActiveForm, Me) Then Return
        arenaForm.TakeKeyboardBack()
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            ' Offer the key to the arena first.
            Dim arenaForm As FormContestArena = Me.Arena
            ' A key the arena claims never reaches any control here, including the filter boxes.
            If arenaForm IsNot Nothing AndAlso arenaForm.HandleKeyFromWaterfall(keyData) Then Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>A user close hides instead of destroying; the arena
    ''' re-syncs its toggle from ClosedByUser. Other close reasons pass
    ''' through.</summary>
    Private Sub FormContestArenaCluster_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only a user close is turned into a hide. Shutdown, owner-close and application-exit
        ' closes go through, so the program can still exit.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
            RaiseEvent ClosedByUser()
        End If
    End Sub
End Class
End Namespace
