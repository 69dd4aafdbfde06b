Imports CW1

Namespace CW1
''' <summary>The live-results window: a coaching header, the group-by-group live grid, an events
''' log and a legend, under the shared v2 title chrome. After a final result, groups of the
''' attempt can be replayed from the grid.</summary>
Partial Public Class FormTxLiveResults
    'Group rows the grid shows before it scrolls.
    Private Const VisibleGroupRows As Integer = 4

    Private _chromeBar As ClassRemoteControlV2ChromeBar
    Private _results As TxLiveResults
    'The events last listed, so the list is refilled only when the events change.
    Private _shownEventKeys As New List(Of String)
    'The attempt that the replay plays, and the text decoded from it.
    Private _replayTimings As List(Of ClassTiming)
    Private _replayDecoded As String
    'The mark each source entry (0-based) matches, and the text of each mark.
    Private _entryMarks() As Integer
    Private _markTexts As List(Of String)
    'The replay player: created once and reused on later replays.
    Private _player As FormTxReplayPlayer
    'The right-click menu of a grid group, replaced on each right-click.
    Private _groupMenu As ContextMenuStrip

    Public Sub New()
        InitializeComponent()
        ' In the designer the chrome bar is not built, and _chromeBar stays Nothing; hence the
        ' null-conditional calls.
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        InitializeV2Shell()
    End Sub

    ''' <summary>Installs the v2 chrome bar with its keep-on-top button, themes the events list
    ''' and fits the sizes to the fonts.</summary>
    Private Sub InitializeV2Shell()
        Me.Sizable = True
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(Me.ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "LIVE RESULTS",
            .ShowActionButton = True
        }
        Me.Controls.Add(_chromeBar)
        ' The bar sits in the 46 px top padding over the docked controls and must be on top of the
        ' z-order to show.
        _chromeBar.BringToFront()
        _chromeBar.StatusText = ""
        AddHandler _chromeBar.ActionButtonClicked, AddressOf ToggleKeepOnTop
        _chromeBar?.ShowKeepOnTopState(Me.TopMost)
        LblEvents.ForeColor = ClassRemoteControlV2Theme.TextSection
        LblEvents.BackColor = Color.Transparent
        LstEvents.BackColor = ClassRemoteControlV2Theme.ReadoutWell
        LstEvents.ForeColor = ClassTxLiveResultsPalette.Text
        FitToFonts()
    End Sub

    ''' <summary>Sizes the header to its content, the grid to a fixed number of rows and the
    ''' list's row height to its font.</summary>
    Private Sub FitToFonts()
        LiveHeader.Height = LiveHeader.PreferredContentHeight()
        LiveGrid.Height = LiveGrid.HeightForRows(VisibleGroupRows)
        ' Rows are the font's text height plus 6, but never less than 16. Example: text 17 px high
        ' gives 23 px rows.
        LstEvents.ItemHeight = Math.Max(16, TextRenderer.MeasureText("Ag", LstEvents.Font).Height + 6)
        AlignHeaderWithGrid()
    End Sub

    'The header's right inset follows the width of the grid's non-client area (its scrollbar),
    'so header and grid stay aligned.
    Private Sub AlignHeaderWithGrid()
        ' The difference is the grid's border plus any vertical scrollbar. It changes when the
        ' scrollbar appears, hence the ClientSize handler.
        LiveHeader.ContentRightInset = LiveGrid.Width - LiveGrid.ClientSize.Width
    End Sub

    Private Sub LiveGrid_ClientSizeChanged(sender As Object, e As EventArgs) Handles LiveGrid.ClientSizeChanged
        AlignHeaderWithGrid()
    End Sub

    ''' <summary>The height the window needs for the header, the grid, the legend and three
    ''' event rows.</summary>
    Private Function MinimumContentHeight() As Integer
        ' The window frame (Height minus ClientSize.Height) is added because MinimumSize counts
        ' outer pixels.
        Return Me.Padding.Vertical + LiveHeader.Height + LiveGrid.Height + LblEvents.Height +
               PnlLegend.Height + 3 * LstEvents.ItemHeight + PnlEvents.Padding.Vertical +
               (Me.Height - Me.ClientSize.Height)
    End Function

    ''' <summary>Sets the minimum size (the current width, and a height of at most the screen's
    ''' working area), restores the saved window state and the remembered keep-on-top setting.</summary>
    Private Sub FormTxLiveResults_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        Dim workingArea As Rectangle = Screen.FromControl(Me).WorkingArea
        ' The width is fixed at the window's current outer width. The height is capped at the
        ' screen's working area so the window can always fit.
        MinimumSize = New Size(CInt(Me.Width), Math.Min(workingArea.Height, MinimumContentHeight()))
        ' The saved state is restored first; the stored keep-on-top setting then overrides
        ' whatever TopMost it left.
        CW1.ClassWindowStateManager.RestoreWindowState(Me, Nothing, True)
        TopMost = ClassGeneralSettingsStore.TxLiveResultsOnTop
        _chromeBar?.ShowKeepOnTopState(TopMost)
    End Sub

    ''' <summary>Toggles keep-on-top, shows the state on the title bar and remembers it for the
    ''' next Live Results window.</summary>
    Friend Sub ToggleKeepOnTop()
        TopMost = Not TopMost
        _chromeBar?.ShowKeepOnTopState(TopMost)
        ClassGeneralSettingsStore.TxLiveResultsOnTop = TopMost
    End Sub

    Private Sub FormTxLiveResults_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        CW1.ClassWindowStateManager.SaveWindowState(Me, Nothing)
    End Sub

#Region "DPI awareness"

    ''' <summary>Re-fits the sizes to the fonts after a DPI change (WM_DPICHANGED; Mono's forms
    ''' have no OnDpiChanged).</summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The base runs first so the fonts are already rescaled when sizes are fitted to them.
        MyBase.WndProc(m)
        If m.Msg = &H2E0 Then FitToFonts()
    End Sub

#End Region


#Region "Results"

    ''' <summary>The results last shown, or Nothing while the window waits.</summary>
    Friend ReadOnly Property CurrentResults As TxLiveResults
        Get
            Return _results
        End Get
    End Property

    ''' <summary>The message the header shows while there are no results.</summary>
    Friend ReadOnly Property WaitingMessage As String
        Get
            Return LiveHeader.Message
        End Get
    End Property

    ''' <summary>Shows a transmission's results: the header's tiles, the grid and the events.
    ''' Results that are not final clear the replay source.</summary>
    Public Sub ShowResults(results As TxLiveResults)
        If results Is Nothing Then Return
        ' Only results that are not final drop the replay source. Final results keep a source set
        ' for the attempt. This runs before _results changes.
        If Not results.IsFinal Then ClearReplaySource()
        _results = results
        LiveHeader.Message = ""
        LiveHeader.Tiles = results.Tiles
        LiveGrid.Results = results
        FillEvents(results.Events)
    End Sub

    ''' <summary>Shows a waiting message instead of results and clears the replay source.</summary>
    Public Sub ShowWaiting(message As String)
        ClearReplaySource()
        _results = Nothing
        LiveHeader.Tiles = Nothing
        LiveHeader.Message = message
        LiveGrid.Results = Nothing
        LstEvents.Items.Clear()
        _shownEventKeys.Clear()
    End Sub

    ''' <summary>Shows the exchange's phase in the header.</summary>
    Public Sub SetPhase(phase As String)
        LiveHeader.Phase = phase
    End Sub

    ''' <summary>Shows the clock: the elapsed seconds against the total, with the speed.</summary>
    Public Sub SetClock(elapsedSeconds As Double, totalSeconds As Integer, wpm As Integer)
        LiveHeader.SetClock(elapsedSeconds, totalSeconds, wpm)
    End Sub

    ''' <summary>Sets the title bar's status text.</summary>
    Public Sub SetContext(context As String)
        If _chromeBar IsNot Nothing Then _chromeBar.StatusText = If(context, "")
    End Sub

    ''' <summary>An event's identity for the log: its time and its pieces.</summary>
    Private Shared Function EventKey(line As TxLiveEvent) As String
        ' Times use invariant ticks and "-" when absent. Tones are keyed by their integer value,
        ' so two events match only if time, tones and texts all agree.
        Return $"{If(line.Time.HasValue, line.Time.Value.Ticks.ToString(Globalization.CultureInfo.InvariantCulture), "-")}|" &
            String.Join("|", line.Pieces.Select(Function(piece) $"{CInt(piece.Tone)}:{piece.Text}"))
    End Function

    ''' <summary>Fills the log with the events. When the new events only extend the listed ones,
    ''' just the new ones are added; otherwise the list is refilled. The list scrolls to the last.</summary>
    Private Sub FillEvents(events As List(Of TxLiveEvent))
        Dim keys As List(Of String) = events.Select(AddressOf EventKey).ToList()
        ' Unchanged events leave the list alone, so it neither flickers nor jumps back to the end.
        If keys.SequenceEqual(_shownEventKeys) Then Return
        ' Appending needs strictly more keys with the old ones as a prefix. Example: 3 shown and 5
        ' new with the same first 3 adds only events 3 and 4.
        Dim appended As Boolean = keys.Count > _shownEventKeys.Count AndAlso
            keys.Take(_shownEventKeys.Count).SequenceEqual(_shownEventKeys)
        LstEvents.BeginUpdate()
        Try
            If Not appended Then LstEvents.Items.Clear()
            ' When refilling, this starts at 0 and adds every event.
            For i As Integer = If(appended, _shownEventKeys.Count, 0) To events.Count - 1
                LstEvents.Items.Add(events(i))
            Next
        Finally
            LstEvents.EndUpdate()
        End Try
        _shownEventKeys = keys
        If LstEvents.Items.Count > 0 Then LstEvents.TopIndex = LstEvents.Items.Count - 1
    End Sub

#End Region


#Region "The events list"

    ''' <summary>Draws an event: its time in a muted mono font, then each piece in its tone's
    ''' color, on the themed well.</summary>
    Private Sub LstEvents_DrawItem(sender As Object, e As DrawItemEventArgs) Handles LstEvents.DrawItem
        Using fill As New SolidBrush(ClassRemoteControlV2Theme.ReadoutWell)
            e.Graphics.FillRectangle(fill, e.Bounds)
        End Using
        ' The background is filled first, so even an invalid index (such as -1 on an empty list)
        ' paints the well.
        If e.Index < 0 OrElse e.Index >= LstEvents.Items.Count Then Return
        Dim line As TxLiveEvent = TryCast(LstEvents.Items(e.Index), TxLiveEvent)
        If line Is Nothing Then Return
        ' Fixed offsets are in 96-DPI pixels. Example: the 76 px text column becomes 114 px at 144
        ' DPI.
        Dim dpiFactor As Single = DeviceDpiOf(Me) / 96.0F
        Using monoFont As New Font("Consolas", 9.0F),
              sourceFont As New Font(LstEvents.Font, FontStyle.Strikeout)
            Dim textHeight As Integer = TextRenderer.MeasureText(e.Graphics, "Ag", LstEvents.Font).Height
            Dim top As Integer = e.Bounds.Y + (e.Bounds.Height - textHeight) \ 2
            Dim timeText As String = If(line.Time.HasValue,
                line.Time.Value.ToString("mm\:ss\.f", Globalization.CultureInfo.InvariantCulture), "--:--.-")
            ClassTxLiveResultsPalette.DrawRun(e.Graphics, timeText, monoFont, ClassTxLiveResultsPalette.Muted,
                e.Bounds.X + CInt(8 * dpiFactor), top + CInt(1 * dpiFactor))
            ' Pieces start at a fixed column after the time, whatever the time text's width.
            Dim x As Integer = e.Bounds.X + CInt(76 * dpiFactor)
            For Each piece As TxLiveText In line.Pieces
                'A withdrawn piece is struck through.
                Dim pieceFont As Font = If(piece.Tone = TxLiveTone.Withdrawn, sourceFont, LstEvents.Font)
                ' DrawRun's result advances x so the pieces run on from each other.
                x += ClassTxLiveResultsPalette.DrawRun(e.Graphics, piece.Text, pieceFont,
                    ClassTxLiveResultsPalette.ForTone(piece.Tone), x, top)
            Next
        End Using
    End Sub

    ''' <summary>Draws the legend: a sample of each tint or mark with what it means.</summary>
    Private Sub PnlLegend_Paint(sender As Object, e As PaintEventArgs) Handles PnlLegend.Paint
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim dpiFactor As Single = DeviceDpiOf(Me) / 96.0F
        Dim well As Rectangle = New Rectangle(CInt(12 * dpiFactor), CInt(4 * dpiFactor),
            PnlLegend.Width - CInt(24 * dpiFactor), PnlLegend.Height - CInt(10 * dpiFactor))
        ClassTxLiveResultsPalette.DrawWell(g, well, CInt(6 * dpiFactor), Nothing)

        Using messageFont As New Font("Segoe UI", 8.25F),
              monoFont As New Font("Consolas", 9.0F),
              sourceFont As New Font("Consolas", 9.0F, FontStyle.Strikeout)
            Dim y As Integer = well.Y + (well.Height - TextRenderer.MeasureText(g, "Ag", messageFont).Height) \ 2
            Dim x As Integer = well.X + CInt(10 * dpiFactor)

            For Each entry As (Sample As String, Font As Font, Color As Color, Meaning As String) In {
                ("ABC", monoFont, ClassTxLiveResultsPalette.Correct, "sent correctly"),
                ("ABC", monoFont, ClassTxLiveResultsPalette.Pending, "not yet sent"),
                ("X _", monoFont, ClassTxLiveResultsPalette.ErrorRed, "wrong, skipped, extra"),
                ("ABC", monoFont, ClassTxLiveResultsPalette.Uncredited, "after the 4th error (HST)"),
                ("KLX", sourceFont, ClassTxLiveResultsPalette.Correct, "withdrawn"),
                ("ABC", monoFont, ClassTxLiveResultsPalette.Amber, "replay in progress"),
                ("|", monoFont, ClassTxLiveResultsPalette.Amber, "cursor")}
                ' Each sample and meaning is drawn after the previous one. Items past the right
                ' edge are clipped, not wrapped.
                x += ClassTxLiveResultsPalette.DrawRun(g, entry.Sample, entry.Font, entry.Color, x, y) + CInt(5 * dpiFactor)
                x += ClassTxLiveResultsPalette.DrawRun(g, entry.Meaning, messageFont,
                    ClassTxLiveResultsPalette.Muted, x, y) + CInt(16 * dpiFactor)
            Next
        End Using
    End Sub

    Private Sub PnlLegend_Resize(sender As Object, e As EventArgs) Handles PnlLegend.Resize
        ' The well depends on the panel size, so the panel must be repainted in full on every
        ' resize.
        PnlLegend.Invalidate()
    End Sub

#End Region


#Region "Replaying a post-session attempt"

    ''' <summary>Sets the attempt to replay and its decoded text. The player stops; with no
    ''' timings it closes. Otherwise the decoded text's marks are found (groomed for HST when the
    ''' results use that ruleset) and matched to the timings' entries.</summary>
    Public Sub SetReplaySource(timings As List(Of ClassTiming), decoded As String)
        ' The same list instance with the same text is a no-op, so a running replay is not
        ' stopped. A list changed in place under the same reference is not matched again.
        If ReferenceEquals(timings, _replayTimings) AndAlso String.Equals(decoded, _replayDecoded, StringComparison.Ordinal) Then Return
        _player?.StopReplay()
        ' An empty list counts as no source, so later code can rely on _replayTimings having at
        ' least one entry.
        _replayTimings = If(timings IsNot Nothing AndAlso timings.Count > 0, timings, Nothing)
        _replayDecoded = If(decoded, "")
        _entryMarks = Nothing
        _markTexts = Nothing
        If _replayTimings Is Nothing Then
            _player?.Close()
            Return
        End If

        ' The ruleset is read from the results shown at the time of this call. Show the final
        ' results first, or HST grooming is not applied; a later ShowResults does not redo the
        ' matching.
        Dim hst As Boolean = _results IsNot Nothing AndAlso _results.Ruleset = TxRuleset.IaruHst
        Dim sourceSpans As List(Of (Begin As Integer, Length As Integer)) = TextComparer.SourceMarkSpans(_replayDecoded, hst)
        ' Marks are uppercased here, but EntryMarks compares ignoring case anyway.
        _markTexts = sourceSpans.Select(Function(span) _replayDecoded.Substring(span.Begin, span.Length).ToUpperInvariant()).ToList()
        _entryMarks = EntryMarks(_replayTimings, _markTexts)
    End Sub

    Private Sub ClearReplaySource()
        SetReplaySource(Nothing, Nothing)
    End Sub

    ''' <summary>The mark each source entry (0-based) belongs to: entries up to and including a
    ''' decoded sign get that sign's mark, matched in turn against the mark texts; trailing
    ''' entries get -1. Nothing once a sign fails to match.</summary>
    Friend Shared Function EntryMarks(timings As List(Of ClassTiming), markTexts As List(Of String)) As Integer()
        Dim entryMark(timings.Count - 1) As Integer
        Dim markIndex As Integer = 0
        Dim groupIndices As New List(Of Integer)()
        For entry As Integer = 0 To timings.Count - 1
            groupIndices.Add(entry)
            ' Only entries whose TimingType is 1 carry a token; all others act as blanks.
            Dim token As String = If(timings(entry).TimingType = 1, If(timings(entry).DecodedSign, "").Trim(), "")
            ' Blank and "#" tokens use up no mark. Such entries stay pending and join the next
            ' sign's mark.
            If token.Length = 0 OrElse token = "#" Then Continue For
            ' A sign beyond the last mark, or one that differs from the next mark, gives up on the
            ' whole mapping. Replay menus then have no group ranges.
            If markIndex >= markTexts.Count OrElse
               Not String.Equals(token, markTexts(markIndex), StringComparison.OrdinalIgnoreCase) Then Return Nothing
            ' Every pending entry takes this mark. Example: signs at entries 1 ("A") and 4 ("B")
            ' with marks {"A","B"} give 0,0,1,1,1. A sixth entry with no sign would get -1.
            For Each groupIndex As Integer In groupIndices
                entryMark(groupIndex) = markIndex
            Next
            groupIndices.Clear()
            markIndex += 1
        Next
        ' Entries after the last sign belong to no mark.
        For Each groupIndex As Integer In groupIndices
            entryMark(groupIndex) = -1
        Next
        Return entryMark
    End Function

    ''' <summary>The first and last source entry of a grid group; Nothing when there is no
    ''' replay source or no entry falls in the group.</summary>
    Private Function GroupEntryRange(groupIndex As Integer) As (First As Integer, Last As Integer)?
        If _entryMarks Is Nothing OrElse _results Is Nothing Then Return Nothing
        Dim firstEntry As Integer = -1
        Dim lastEntry As Integer = -1
        For entry As Integer = 0 To _entryMarks.Length - 1
            Dim mark As Integer = _entryMarks(entry)
            ' Marks outside MarkPlaces are ignored. Item1 of a place is its group index.
            If mark >= 0 AndAlso mark < _results.MarkPlaces.Count AndAlso
               _results.MarkPlaces(mark).Item1 = groupIndex Then
                If firstEntry < 0 Then firstEntry = entry
                lastEntry = entry
            End If
        Next
        If firstEntry < 0 Then Return Nothing
        Return (firstEntry, lastEntry)
    End Function

    ''' <summary>On final results, a right-click on a group shows the group's replay menu; a
    ''' left-click during a replay jumps the replay to the group.</summary>
    Private Sub LiveGrid_MouseUp(sender As Object, e As MouseEventArgs) Handles LiveGrid.MouseUp
        If _results Is Nothing OrElse Not _results.IsFinal Then
            Return
        End If
        Dim groupIndex As Integer = LiveGrid.GroupIndexAt(e.Location)
        If groupIndex < 0 Then Return
        If e.Button = MouseButtons.Right Then
            ShowGroupMenu(groupIndex, e.Location)
        ElseIf e.Button = MouseButtons.Left AndAlso _player IsNot Nothing AndAlso Not _player.IsDisposed AndAlso _player.IsPlaying Then
            JumpReplayTo(groupIndex)
        End If
    End Sub

    ''' <summary>Continues the replay from a group's start: within the player's range it seeks,
    ''' otherwise it plays from the group to the end.</summary>
    Friend Sub JumpReplayTo(groupIndex As Integer)
        Dim range As (First As Integer, Last As Integer)? = GroupEntryRange(groupIndex)
        If Not range.HasValue OrElse _player Is Nothing OrElse _player.IsDisposed Then Return
        ' A group inside the player's current range is seeked to. Otherwise the range is replaced
        ' with the group through the last entry.
        If _player.Covers(range.Value.First) Then
            _player.StartReplay(range.Value.First)
        Else
            PlayRange(range.Value.First, _replayTimings.Count - 1, $"Group {groupIndex + 1} to the end")
        End If
    End Sub

    Private Sub ShowGroupMenu(groupIndex As Integer, location As Point)
        ' Only one group menu exists at a time; the previous one is released before a new one is
        ' built.
        _groupMenu?.Dispose()
        _groupMenu = New ContextMenuStrip()
        Dim groupNumber As Integer = groupIndex + 1
        Dim groupRange As (First As Integer, Last As Integer)? = GroupEntryRange(groupIndex)
        Dim toEndItem As ToolStripItem = _groupMenu.Items.Add($"Play from group {groupNumber} to the end")
        Dim onlyItem As ToolStripItem = _groupMenu.Items.Add($"Play group {groupNumber} only")
        _groupMenu.Items.Add(New ToolStripSeparator())
        Dim wholeItem As ToolStripItem = _groupMenu.Items.Add("Play the whole attempt")
        toEndItem.Enabled = groupRange.HasValue
        onlyItem.Enabled = groupRange.HasValue
        ' "Whole attempt" needs only a source. The group items also need the group to have matched
        ' entries.
        wholeItem.Enabled = _replayTimings IsNot Nothing
        If groupRange.HasValue Then
            AddHandler toEndItem.Click, Sub() PlayRange(groupRange.Value.First, If(_replayTimings?.Count, 0) - 1, $"Group {groupNumber} to the end")
            AddHandler onlyItem.Click, Sub() PlayRange(groupRange.Value.First, groupRange.Value.Last, $"Group {groupNumber}")
        End If
        AddHandler wholeItem.Click, Sub() PlayRange(0, If(_replayTimings?.Count, 0) - 1, "Whole attempt")
        ClassRemoteControlV2MenuRenderer.Apply(_groupMenu)
        _groupMenu.Show(LiveGrid, location)
    End Sub

    ''' <summary>Plays a range of source entries in the player, from its first entry.</summary>
    Friend Sub PlayRange(first As Integer, last As Integer, rangeText As String)
        If _replayTimings Is Nothing Then Return
        Dim player As FormTxReplayPlayer = EnsurePlayer()
        player.SetRange(_replayTimings, first, last, rangeText)
        player.StartReplay(first)
    End Sub

    ''' <summary>The open player, shown again if hidden; otherwise a new one, placed near this
    ''' window's bottom-right corner.</summary>
    Private Function EnsurePlayer() As FormTxReplayPlayer
        If _player IsNot Nothing AndAlso Not _player.IsDisposed Then
            If Not _player.Visible Then _player.Show(Me)
            Return _player
        End If
        _player = New FormTxReplayPlayer()
        ' The player is placed 24 px and 80 px in from the bottom-right, but never left of or
        ' above this window.
        _player.Location = New Point(Math.Max(Me.Left, Me.Right - _player.Width - 24),
                                     Math.Max(Me.Top, Me.Bottom - _player.Height - 80))
        _player.DescribePosition = AddressOf DescribeEntry
        AddHandler _player.PlaybackPositionChanged, AddressOf Player_PlaybackPositionChanged
        ' Closing the player removes the cursor from the grid.
        AddHandler _player.FormClosed, Sub() LiveGrid.PlaybackCursor = (-1, -1)
        _player.Show(Me)
        Return _player
    End Function

    ''' <summary>Moves the grid's playback cursor to the entry being played.</summary>
    Private Sub Player_PlaybackPositionChanged(sourceIndex As Integer)
        ' Position events can still arrive after this window has been disposed.
        If IsDisposed Then Return
        LiveGrid.PlaybackCursor = PlaceOfEntry(sourceIndex)
    End Sub

    ''' <summary>The grid place (group and mark) of a source entry; (-1, -1) when the entry has
    ''' no matched mark.</summary>
    Friend Function PlaceOfEntry(sourceIndex As Integer) As (Group As Integer, Mark As Integer)
        If _entryMarks Is Nothing OrElse _results Is Nothing OrElse
           sourceIndex < 0 OrElse sourceIndex >= _entryMarks.Length Then Return (-1, -1)
        Dim placeIndex As Integer = _entryMarks(sourceIndex)
        If placeIndex < 0 OrElse placeIndex >= _results.MarkPlaces.Count Then Return (-1, -1)
        Return _results.MarkPlaces(placeIndex)
    End Function

    ''' <summary>The player's description of an entry: its group number (1-based) and its mark's
    ''' text; empty when the entry has no matched mark.</summary>
    Private Function DescribeEntry(sourceIndex As Integer) As String
        Dim place As (Group As Integer, Mark As Integer) = PlaceOfEntry(sourceIndex)
        ' Any place with a group of 0 or more implies a valid index into _markTexts.
        If place.Group < 0 OrElse _entryMarks Is Nothing Then Return ""
        Return $"Group {place.Group + 1}  {_markTexts(_entryMarks(sourceIndex))}"
    End Function

    ''' <summary>The replay player, or Nothing before any replay.</summary>
    Friend ReadOnly Property ReplayPlayer As FormTxReplayPlayer
        Get
            Return _player
        End Get
    End Property

    Private Sub FormTxLiveResults_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Closing this window closes its player, since the player was shown with this window as
        ' owner.
        _player?.Close()
        _groupMenu?.Dispose()
    End Sub

#End Region

End Class
End Namespace
