' Shows DX cluster spots from one of two services, a cluster service or a receive-only spot feed
' service, and the active server decides which one counts. Both services raise the same events
' into shared handlers. Each handler moves to the UI thread and drops events from whichever
' service is not active. Accepted spots go through IngestSpot into the master list and the list
' view, and are re-raised as the form's spot events. Link-state changes set the connect button,
' the status text and a backoff reconnect timer. When the list is sorted by frequency, the scroll
' position is kept by frequency.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Text.Json
Imports System.Windows.Forms
Imports Newtonsoft.Json

Namespace CW1
Partial Public Class FormDXCluster
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents ChkBandFilter As ClassRemoteControlV2CheckBox
    Friend WithEvents ChkModeRangeFilter As ClassRemoteControlV2CheckBox
    ''' <summary>
    ''' Both services are wired to the same handlers, so every handler must check the sender against
    ''' ActiveSpotSource before acting.
    ''' </summary>
    Private WithEvents _clusterService As New ClassDXClusterService()
    Private WithEvents _spotFeedService As New ClassOpenShackSpotFeedService()
    ''' <summary>
    ''' An open-shack feed server here selects _spotFeedService; anything else, including Nothing,
    ''' selects _clusterService.
    ''' </summary>
    Private _activeServer As DXClusterServer = Nothing
    ''' <summary>
    ''' Updated only from the active source's link events; UpdateTransportUi reads it to choose
    ''' between the active server and the combo selection.
    ''' </summary>
    Private _linkState As DXClusterLinkState = DXClusterLinkState.Disconnected
    Private _settings As DXClusterSettings
    ''' <summary>
    ''' Spots are appended at the end and pruned from the front, so index 0 is the oldest kept spot.
    ''' </summary>
    Private ReadOnly _allSpots As New List(Of DXSpot)()
    Private WithEvents _filterTimer As New System.Windows.Forms.Timer() With {.Interval = 300}
    Private WithEvents _rigFreqTimer As New System.Windows.Forms.Timer() With {.Interval = 1000}
    Private _currentRigVfoHz As Long = 0L
    Private _currentRigBand As String = ""
    Private _currentRigBandEntry As BandPlanEntry = Nothing
    ''' <summary>
    ''' Reconnect delay starts at ReconnectBaseMs, doubles per attempt and is capped at
    ''' ReconnectMaxMs.
    ''' </summary>
    Private WithEvents _reconnectTimer As New System.Windows.Forms.Timer() With {.Interval = ReconnectBaseMs}
    Private Const ReconnectBaseMs As Integer = 10000
    Private Const ReconnectMaxMs As Integer = 60000
    ''' <summary>
    ''' Counts retries since the last Ready state, where it is reset to zero.
    ''' </summary>
    Private _reconnectAttempts As Integer = 0
    ''' <summary>
    ''' Checked before scheduling a reconnect, so a drop with this flag set does not retry
    ''' automatically.
    ''' </summary>
    Private _userDisconnected As Boolean = False
    Private _rawLineCount As Integer = 0
    ''' <summary>
    ''' -1 means no sort column; only column 0 turns on frequency anchoring of the scroll position.
    ''' </summary>
    Private _sortColumn As Integer = -1
    Private _sortAscending As Boolean = True
    Private _suppressFilterUpdate As Boolean = False
    Private WithEvents _ageExpiryTimer As New System.Windows.Forms.Timer() With {.Interval = 15000}
    Friend Event SpotFeedUpdated As SpotFeedUpdatedEventHandler
    Friend Event SpotFeedRawUpdated As SpotFeedRawUpdatedEventHandler
    Friend Event SpotFiltersChanged As SpotFiltersChangedEventHandler
    Friend Event SpotFeedReset As SpotFeedResetEventHandler
    Private ReadOnly _hostSpots As New Dictionary(Of String, DXSpot)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' While set, single and batch spots from either service are ignored before ingestion.
    ''' </summary>
    Private _hostOnlyMode As Boolean = False
    Private _chromeBar As ClassRemoteControlV2ChromeBar
    Public Sub New()
        InitializeComponent()
        ' The shell is skipped inside the designer so the designer only builds the
        ' InitializeComponent layout.
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            InitializeV2Shell()
            Me.Sizable = True
        End If
    End Sub
    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(Me.ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "DX  CLUSTER"
        }
        Me.Controls.Add(_chromeBar)
        ' Brought to the front so the 40-pixel bar draws over any designer controls along the top
        ' edge.
        _chromeBar.BringToFront()
        _chromeBar.StatusText = Me.Text
        TabMain.Appearance = TabAppearance.FlatButtons
        ' A one-pixel fixed item size with flat buttons shrinks the tab headers to almost nothing,
        ' so only the page contents show.
        TabMain.ItemSize = New Size(0, 1)
        TabMain.SizeMode = TabSizeMode.Fixed
        For Each tp In New TabPage() {TabSpots, TabSettings}
            tp.BackColor = ClassRemoteControlV2Theme.PanelBase
        Next
        StyleControlsRecursive(Me)
    End Sub

    ''' <summary>
    ''' Select Case True takes the first matching type test, so each control gets at most one style
    ''' branch.
    ''' </summary>
    Private Sub StyleControlsRecursive(parent As Control)
        For Each ctrl As Control In parent.Controls
            Select Case True
                Case TypeOf ctrl Is Label
                    Dim lbl = DirectCast(ctrl, Label)
                    lbl.BackColor = Color.Transparent
                    ' Only labels still on a default text color are recolored, so labels given
                    ' their own color keep it.
                    If lbl.ForeColor = SystemColors.ControlText OrElse lbl.ForeColor = Control.DefaultForeColor Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.EngravedLight
                    End If
                Case TypeOf ctrl Is CheckBox
                    ctrl.ForeColor = ClassRemoteControlV2Theme.EngravedLight
                    ctrl.BackColor = Color.Transparent
                Case TypeOf ctrl Is ComboBox
                    Dim cmb = DirectCast(ctrl, ComboBox)
                    cmb.FlatStyle = FlatStyle.Flat
                    cmb.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    cmb.ForeColor = ClassRemoteControlV2Theme.ButtonText
                Case TypeOf ctrl Is TextBox
                    Dim txt = DirectCast(ctrl, TextBox)
                    txt.BorderStyle = BorderStyle.FixedSingle
                    ' Text boxes with a custom background are left alone; only those on the
                    ' default window color get the readout colors.
                    If txt.BackColor = SystemColors.Window Then
                        txt.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                        txt.ForeColor = ClassRemoteControlV2Theme.DigitActive
                    End If
                Case TypeOf ctrl Is NumericUpDown
                    ctrl.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    ctrl.ForeColor = ClassRemoteControlV2Theme.DigitActive
                Case TypeOf ctrl Is ListView
                    StyleListViewDark(DirectCast(ctrl, ListView))
                Case TypeOf ctrl Is FlowLayoutPanel, TypeOf ctrl Is Panel
                    ' FlowLayoutPanel also matches the Panel test, but card panels are excluded so
                    ' they keep their own background.
                    If Not TypeOf ctrl Is ClassRemoteControlV2CardPanel Then
                        ctrl.BackColor = ClassRemoteControlV2Theme.PanelBase
                    End If
            End Select
            ' Recursion runs whether or not a branch matched, so children of unmatched containers
            ' such as tab pages are still styled.
            If ctrl.HasChildren Then StyleControlsRecursive(ctrl)
        Next
    End Sub

    Private Shared Sub StyleListViewDark(lv As ListView)
        lv.BackColor = ClassRemoteControlV2Theme.Surface
        lv.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        lv.BorderStyle = BorderStyle.FixedSingle
    End Sub
    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' The null check covers text changes raised before InitializeV2Shell has created the bar.
        If _chromeBar IsNot Nothing Then _chromeBar.StatusText = Me.Text
    End Sub
    Private ReadOnly Property ActiveSpotSource As Object
        Get
            If _activeServer IsNot Nothing AndAlso _activeServer.IsOpenShackFeed Then
                Return _spotFeedService
            Else
                Return _clusterService
            End If
        End Get
    End Property
    ''' <summary>
    ''' Follows the same server test as ActiveSpotSource, so it reports on the service that
    ''' ActiveSpotSource returns.
    ''' </summary>
    Private ReadOnly Property IsSourceConnected As Boolean
        Get
            If _activeServer IsNot Nothing AndAlso _activeServer.IsOpenShackFeed Then
                Return _spotFeedService.IsConnected
            Else
                Return _clusterService.IsConnected
            End If
        End Get
    End Property
    Private Sub SpotSource_LinkStateChanged(source As Object, state As DXClusterLinkState, detail As String) Handles _clusterService.LinkStateChanged, _spotFeedService.LinkStateChanged
        ' BeginInvoke needs a live handle, so the check comes before marshalling. The
        ' ObjectDisposedException catch covers the form closing between the check and the invoke.
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(Sub() SpotSource_LinkStateChanged(source, state, detail))
            Catch ex As ObjectDisposedException
            End Try
            Return
        End If
        ' Late events from the inactive service, for example after the user switches servers, are
        ' dropped here.
        If Not Object.ReferenceEquals(source, ActiveSpotSource) Then Return
        _linkState = state
        Select Case state
            Case DXClusterLinkState.Connecting, DXClusterLinkState.Authenticating
                SetStatus(detail)
                BtnConnect.Text = "Cancel"
            Case DXClusterLinkState.Ready
                Dim serverName = If(_activeServer IsNot Nothing, _activeServer.Name, detail)
                SetStatus(If(_activeServer IsNot Nothing AndAlso _activeServer.IsOpenShackFeed, $"Connected to {serverName} (receive-only)", $"Connected to {serverName} ({detail})"))
                BtnConnect.Text = "Disconnect"
                _reconnectTimer.Stop()
                _reconnectAttempts = 0
                _reconnectTimer.Interval = ReconnectBaseMs
                ' The continent and skimmer filter command is sent only to cluster servers, never
                ' to the receive-only feed.
                If _activeServer IsNot Nothing AndAlso Not _activeServer.IsOpenShackFeed AndAlso _settings IsNot Nothing Then
                    If _settings.SpotterContinents.Count > 0 OrElse _settings.SkimmerEnabled OrElse _settings.SkimmerOnly Then
                        SendSpotterContinentFilterAsync()
                    End If
                End If
            Case Else
                BtnConnect.Text = "Connect"
                Dim msg = If(String.IsNullOrWhiteSpace(detail), "Disconnected", detail)
                AppendRawLine($"*** {msg}")
                If _settings IsNot Nothing AndAlso _settings.AutoReconnect AndAlso Not _userDisconnected Then
                    ' Worked delays: attempts 0, 1 and 2 give 10000, 20000 and 40000 ms. At
                    ' attempt 3, 10000<<3 = 80000 is capped to 60000, and the shift is capped at
                    ' 3, so later attempts stay at 60000.
                    Dim delay = Math.Min(ReconnectBaseMs << Math.Min(_reconnectAttempts, 3), ReconnectMaxMs)
                    _reconnectAttempts += 1
                    _reconnectTimer.Interval = delay
                    _reconnectTimer.Start()
                    ' Integer division turns the millisecond delay into whole seconds, so 20000
                    ' shows as "Retrying in 20 s".
                    SetStatus($"{msg} Retrying in {delay \ 1000} s...")
                Else
                    SetStatus(msg)
                End If
        End Select
        ' Re-enabled in every state, including after "Cancel" during connecting.
        BtnConnect.Enabled = True
        UpdateTransportUi()
    End Sub
    Private Sub SpotSource_ErrorOccurred(source As Object, message As String) Handles _clusterService.ErrorOccurred, _spotFeedService.ErrorOccurred
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(Sub() SpotSource_ErrorOccurred(source, message))
            Catch ex As ObjectDisposedException
            End Try
            Return
        End If
        If Not Object.ReferenceEquals(source, ActiveSpotSource) Then Return
        SetStatus(message)
    End Sub
    Private Sub UpdateTransportUi()
        ' While a link exists the controls follow the connected server; when disconnected they
        ' follow the combo selection, so they match the server the user is about to connect to.
        Dim activeSrv = If(_linkState <> DXClusterLinkState.Disconnected, _activeServer, TryCast(CmbServer.SelectedItem, DXClusterServer))
        Dim isSpotFeed = activeSrv IsNot Nothing AndAlso activeSrv.IsOpenShackFeed
        TxtCommand.Enabled = Not isSpotFeed
        BtnSend.Enabled = Not isSpotFeed
        ' The feed is receive-only, so any typed command is cleared along with disabling the
        ' command box and send button.
        If isSpotFeed AndAlso TxtCommand.TextLength > 0 Then TxtCommand.Text = ""
        ChkSkimmerEnable.Enabled = Not isSpotFeed AndAlso Not ChkSkimmerOnly.Checked
    End Sub
    Private Sub CmbServer_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbServer.SelectedIndexChanged
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        UpdateTransportUi()
    End Sub
    Private Sub SpotSource_SpotReceived(source As Object, spot As DXSpot) Handles _clusterService.SpotReceived, _spotFeedService.SpotReceived
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(Sub() SpotSource_SpotReceived(source, spot))
            Catch ex As ObjectDisposedException
            End Try
            Return
        End If
        If Not Object.ReferenceEquals(source, ActiveSpotSource) Then Return
        If _hostOnlyMode Then Return
        ' The anchor is captured before the insert and restored after it, so the top visible row
        ' stays near the same frequency as the new row shifts the list.
        Dim anchorKHz As Double = CaptureTopAnchorFrequency()
        IngestSpot(spot)
        RestoreTopAnchorFrequency(anchorKHz)
    End Sub
    Private Sub SpotFeed_SpotBatchReceived(source As Object, spots As List(Of DXSpot)) Handles _spotFeedService.SpotBatchReceived
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(Sub() SpotFeed_SpotBatchReceived(source, spots))
            Catch ex As ObjectDisposedException
            End Try
            Return
        End If
        If Not Object.ReferenceEquals(source, ActiveSpotSource) Then Return
        ' Null or empty batches are ignored, so the list view is not rebuilt and the status is not
        ' overwritten.
        If _hostOnlyMode OrElse spots Is Nothing OrElse spots.Count = 0 Then Return
        For Each spot As DXSpot In spots
            ' List view updates are deferred per spot, and one rebuild afterwards shows the whole
            ' batch.
            IngestSpot(spot, deferListView:=True)
        Next
        RebuildSpotListView()
        Dim srvName = If(_activeServer IsNot Nothing, _activeServer.Name, "spot feed")
        SetStatus($"Connected to {srvName} (receive-only) — {spots.Count} spots loaded.")
    End Sub

    ''' <summary>
    ''' Needs _settings to be set, since MaxSpots and PruneCount are read on every call.
    ''' </summary>
    Private Sub IngestSpot(spot As DXSpot, Optional deferListView As Boolean = False)
        RemoveDuplicateSpots(spot, deferListView)
        _allSpots.Add(spot)
        ' Pruning happens once the count passes MaxSpots, removing the oldest PruneCount entries.
        ' For example, with MaxSpots 500 and PruneCount 100, the 501st spot leaves 401.
        If _allSpots.Count > _settings.MaxSpots Then
            _allSpots.RemoveRange(0, _settings.PruneCount)
        End If
        ' Raised for every ingested spot, whether or not it passes the filter.
        RaiseEvent SpotFeedRawUpdated(spot)
        If PassesFilter(spot) Then
            If Not deferListView Then
                AddSpotToListView(spot)
                PruneListView()
            End If
            ' Raised for filtered spots even when the list view insert is deferred, so listeners
            ' see batch spots one by one.
            RaiseEvent SpotFeedUpdated(spot)
        End If
    End Sub
    Private Sub SpotSource_RawLineReceived(source As Object, line As String) Handles _clusterService.RawLineReceived, _spotFeedService.RawLineReceived
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(Sub() SpotSource_RawLineReceived(source, line))
            Catch ex As ObjectDisposedException
            End Try
            Return
        End If
        If Not Object.ReferenceEquals(source, ActiveSpotSource) Then Return
        AppendRawLine(line)
    End Sub
    Private Sub AddSpotToListView(spot As DXSpot)
        ' Subitem order must match the LvSpots column order. Tag keeps the spot so the anchor
        ' methods can read its frequency.
        Dim item As New ListViewItem(spot.FrequencyDisplay)
        item.SubItems.Add(spot.DXCall)
        item.SubItems.Add(spot.Spotter)
        item.SubItems.Add(spot.Comment)
        item.SubItems.Add(spot.TimeUtc)
        item.SubItems.Add("►")
        item.Tag = spot
        ' Inserting at index 0 puts the newest spot at the top.
        LvSpots.Items.Insert(0, item)
    End Sub

    Private Sub PruneListView()
        ' Rows are removed from the bottom until the count is at most MaxSpots.
        While LvSpots.Items.Count > _settings.MaxSpots
            LvSpots.Items.RemoveAt(LvSpots.Items.Count - 1)
        End While
    End Sub
    Private Function CaptureTopAnchorFrequency() As Double
        ' NaN means "no anchor" and makes RestoreTopAnchorFrequency do nothing. It is returned
        ' unless the list is sorted by frequency, has a handle, has items and has a top item.
        If _sortColumn <> 0 Then Return Double.NaN
        If Not Me.IsHandleCreated OrElse LvSpots.Items.Count = 0 Then Return Double.NaN
        Dim topListItem As ListViewItem = LvSpots.TopItem
        If topListItem Is Nothing Then Return Double.NaN
        Dim s = TryCast(topListItem.Tag, DXSpot)
        Return If(s IsNot Nothing, s.FrequencyKHz, Double.NaN)
    End Function
    Private Sub RestoreTopAnchorFrequency(anchorKHz As Double)
        If Double.IsNaN(anchorKHz) OrElse Not Me.IsHandleCreated OrElse LvSpots.Items.Count = 0 Then Return
        Dim bestItem As ListViewItem = Nothing
        Dim bestDist As Double = Double.MaxValue
        ' A linear scan finds the item nearest in frequency, and a tie keeps the earlier item.
        ' With an anchor of 14025.0 and rows at 14020, 14026 and 14030, it picks 14026 (distance
        ' 1).
        For Each item As ListViewItem In LvSpots.Items
            Dim s = TryCast(item.Tag, DXSpot)
            If s IsNot Nothing Then
                Dim d = Math.Abs(s.FrequencyKHz - anchorKHz)
                If d < bestDist Then
                    bestDist = d
                    bestItem = item
                End If
            End If
        Next
        If bestItem IsNot Nothing Then
            ' Errors while scrolling are swallowed, so restoring the view never interrupts spot
            ' ingestion.
            Try
                LvSpots.TopItem = bestItem
                LvSpots.TopItem = bestItem
            Catch
            End Try
        End If
    End Sub

End Class
End Namespace
