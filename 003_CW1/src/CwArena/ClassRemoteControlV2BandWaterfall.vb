Imports System.Drawing.Drawing2D

Namespace CW1
''' <summary>
''' Band waterfall: a live spectrum reading on top, a fixed frequency scale
''' below it and a rolling time×frequency history strip underneath.
'''
''' <para>
''' Every spectrum-dump row is pushed into a ring of <see cref="MaxRows"/> rows;
''' the newest row is painted at the top of the strip and older rows scroll
''' downward. A changed segment clears the history.
''' </para>
'''
''' <para>
''' Levels are S-unit values rendered through a dark "cold desk" palette: noise
''' is near-black, rising through navy, blue, cyan and green to yellow-white
''' for strong signals. Cells of this station's own transmission use a
''' separate amber palette.
''' </para>
'''
''' <para>
''' Zoom maps the VFO ±<see cref="ZoomHalfWidthHz"/> onto the control width.
''' Clicking tunes, the mouse wheel is forwarded for tuning, and the boundary
''' between spectrum and strip can be dragged.
''' </para>
''' </summary>
Partial Public Class ClassRemoteControlV2BandWaterfall
    Inherits Control

    ''' <summary>Ring depth: the number of history rows kept.</summary>
    Private Const MaxRows As Integer = 200

    ''' <summary>Height in client pixels of the fixed frequency scale, drawn
    ''' between the spectrum and the strip.</summary>
    Public Const ScaleHeight As Integer = 18

    ''' <summary>Share of the client height given to the spectrum reading by
    ''' default, until the operator drags the boundary.</summary>
    Public Const SpectrumShare As Double = 0.3

    ''' <summary>Smallest spectrum height.</summary>
    Public Const SpectrumMinHeight As Integer = 48

    ''' <summary>Spectrum-reading update rate (Hz): row maxima accumulate between
    ''' updates.</summary>
    Public Const SpectrumUpdatesPerSecond As Integer = 3

    ''' <summary>Peak hold (seconds): a new peak is shown at once and held for
    ''' this time before it drops to the current level.</summary>
    Public Const SpectrumPeakHoldSeconds As Double = 1.0

    ''' <summary>Half width of the zoom window around the VFO.</summary>
    Public Const ZoomHalfWidthHz As Long = 4000

    ''' <summary>Level ramp in S-units.</summary>
    Private Const RampLow As Double = 1.0
    Private Const RampHigh As Double = 28.0

    ''' <summary>Sub-linear gamma on the strip shade so weak signals stay visible.</summary>
    Private Const RampGamma As Double = 0.75

    ''' <summary>Spot markers row: minimum horizontal gap (pixels) between two
    ''' labels in the same label row.</summary>
    Private Const SpotHGap As Integer = 6

    ''' <summary>Spot markers row: height (pixels) of the downward arrowheads.</summary>
    Private Const SpotMarkerHeight As Integer = 5

    ''' <summary>Colour of the receive VFO marker.</summary>
    Public Shared ReadOnly VfoMarkerColor As Color = Color.FromArgb(235, 45, 45)

    ''' <summary>Colour of the spectrum trace.</summary>
    Public Shared ReadOnly SpectrumColor As Color = Color.FromArgb(70, 225, 110)

    ''' <summary>Amber of this station's own transmission.</summary>
    Public Shared ReadOnly OwnTxColor As Color = Color.FromArgb(240, 130, 10)

    ''' <summary>Cold-desk gradient stops, built once into a 256-entry table.</summary>
    Private Shared ReadOnly Palette As Integer() =
        BuildPalette({
            (0.0, Color.Black),
            (0.18, Color.FromArgb(8, 12, 72)),
            (0.4, Color.FromArgb(0, 90, 200)),
            (0.58, Color.FromArgb(0, 200, 220)),
            (0.75, Color.FromArgb(70, 255, 120)),
            (0.9, Color.FromArgb(255, 255, 90)),
            (1.0, Color.White)})

    ''' <summary>Gradient for cells of this station's own keyed signal: the same
    ''' ramp, shaded in <see cref="OwnTxColor"/> amber.</summary>
    Private Shared ReadOnly OwnTxPalette As Integer() =
        BuildPalette({
            (0.0, Color.Black),
            (0.3, Color.FromArgb(95, 40, 0)),
            (0.65, OwnTxColor),
            (0.9, Color.FromArgb(255, 180, 70)),
            (1.0, Color.FromArgb(255, 220, 150))})

    ''' <summary>
    ''' Guards the ring, its counters and the spectrum arrays, which PushRow, Clear, SetSegment and
    ''' painting all touch.
    ''' </summary>
    Private ReadOnly _lock As New Object
    Private ReadOnly _rows(MaxRows - 1)() As Single
    ''' <summary>
    ''' The own-transmission cell of each ring slot, or -1 for none.
    ''' </summary>
    Private ReadOnly _rowTx(MaxRows - 1) As Integer
    ''' <summary>
    ''' -1 together with _rowCount 0 means the ring is empty.
    ''' </summary>
    Private _newest As Integer = -1
    Private _rowCount As Integer
    Private _pendingTopRows As Integer
    Private _needsFullRender As Boolean = True
    Private _stripDirty As Boolean = True
    Private _spectrumAccum() As Single = Array.Empty(Of Single)()
    Private _spectrum() As Single = Array.Empty(Of Single)()
    Private _spectrumHoldUntil() As Double = Array.Empty(Of Double)()
    Private _lastSpectrumUpdate As DateTime = DateTime.MinValue
    Private _spectrumDirty As Boolean = True

    ''' <summary>UTC clock feeding the spectrum update rate and peak hold — a
    ''' field so tests can drive virtual time.</summary>
    Friend Clock As Func(Of DateTime) = Function() DateTime.UtcNow
    Private _spectrumPoints() As PointF = Array.Empty(Of PointF)()
    Private _spectrumLine() As PointF = Array.Empty(Of PointF)()
    Private _bitmap As Bitmap
    Private _pixels() As Integer
    ' -- Zoom state --
    Private _zoomed As Boolean
    Private _rxHz As Long = 14025000
    Private _segmentStartHz As Long = 14000000
    Private _segmentEndHz As Long = 14060000
    ' -- Preferred view window and markers --
    Private _viewFromHz As Long
    Private _viewToHz As Long
    Private _txHz As Long
    Private _showTx As Boolean
    ''' <summary>Spots for the spots row — (frequency, callsign, worked?).</summary>
    Private _spots As IReadOnlyList(Of (Hz As Long, Callsign As String, Worked As Boolean)) = Array.Empty(Of (Hz As Long, Callsign As String, Worked As Boolean))()
    ''' <summary>Clickable spot-marker rectangles from the last paint.</summary>
    Private ReadOnly _spotHits As New List(Of (Rect As RectangleF, Hz As Long, Callsign As String, OnScale As Boolean))
    Private ReadOnly _spotTip As New ToolTip
    Private _spotTipText As String = ""

    ''' <summary>Spot markers row: the label strings the last paint drew, in
    ''' draw order (test introspection).</summary>
    Private ReadOnly _drawnSpotLabels As New List(Of String)

    ''' <summary>Spot markers row: the smallest label size (pt) the layout may
    ''' shrink to when labels do not fit.</summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Friend Property SpotFontMinPt As Single = 6.5F

    ''' <summary>Spot markers row: the effective label size (pt) from the last
    ''' layout pass. 0 = never laid out.</summary>
    Friend ReadOnly Property SpotFontPt As Single
        Get
            Return _spotLayoutFontPt
        End Get
    End Property

    ''' <summary>Memoised <see cref="LayoutSpots"/> key: spots list, visible
    ''' range, dimensions and minimum size — everything the layout depends on.</summary>
    Private _spotLayoutKey As (Spots As Object, FromHz As Long, ToHz As Long, W As Integer, SpecH As Integer, MinPt As Single)
    ''' <summary>Memoised layout: (x, spot index, label row, text size) per
    ''' visible spot (row -1 = icon only).</summary>
    Private _spotLayout As List(Of (ScreenX As Integer, Index As Integer, Row As Integer, TextSize As SizeF))
    ''' <summary>Memoised label row pitch in pixels.</summary>
    Private _spotLayoutTierPx As Integer
    ''' <summary>The effective label size (pt) behind <see cref="_spotLayout"/>.</summary>
    Private _spotLayoutFontPt As Single
    ''' <summary>Memoised spot-label font, rebuilt only when the size changes.</summary>
    Private _spotFont As Font

    ''' <summary>The operator clicked a frequency or a spot: carries the Hz to tune to.</summary>
    Public Event TuneRequested(ByVal sender As Object, ByVal hz As Long)

    ''' <summary>The operator clicked a spot marker: carries its Hz and callsign.
    ''' Fires in addition to <see cref="TuneRequested"/>.</summary>
    Public Event SpotClicked(ByVal sender As Object, ByVal hz As Long, ByVal callsign As String)

    ''' <summary>The operator scrolled the mouse wheel over the control.</summary>
    Public Event WheelTuned(ByVal e As MouseEventArgs)

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or
                 ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        Me.DoubleBuffered = True
        Me.TabStop = False
        Me.Cursor = Cursors.Cross
    End Sub

    ''' <summary>Zooms the view to the VFO ±<see cref="ZoomHalfWidthHz"/>.</summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Zoomed As Boolean
        Get
            Return _zoomed
        End Get
        Set(ByVal value As Boolean)
            ' A change of zoom remaps every strip column and spectrum point, so both are rebuilt.
            If _zoomed <> value Then
                _zoomed = value
                _needsFullRender = True
                _spectrumDirty = True
                Me.Invalidate()
            End If
        End Set
    End Property

    ''' <summary>Tunes to the frequency under a client X.</summary>
    Friend Sub ClickAt(ByVal x As Integer)
        RaiseEvent TuneRequested(Me, XToHz(x))
    End Sub

    ''' <summary>The Hz of the spot marker under the client coordinate, or 0.</summary>
    Friend Function SpotHitAt(ByVal x As Integer, ByVal y As Integer) As Long
        For Each h In _spotHits
            ' The first matching rectangle in draw order wins.
            If h.Rect.Contains(x, y) Then Return h.Hz
        Next
        Return 0
    End Function

    ''' <summary>The tooltip text of the last paint (tests).</summary>
    Friend ReadOnly Property SpotTipText As String
        Get
            Return _spotTipText
        End Get
    End Property

    ''' <summary>The callsign labels the last paint drew, in draw order.</summary>
    Friend ReadOnly Property DrawnSpotLabels As IReadOnlyList(Of String)
        Get
            Return _drawnSpotLabels
        End Get
    End Property

    ''' <summary>The callsign of the spot marker under the client coordinate, or "".</summary>
    Friend Function SpotTextAt(ByVal x As Integer, ByVal y As Integer) As String
        For Each h In _spotHits
            If h.Rect.Contains(x, y) Then Return h.Callsign
        Next
        Return ""
    End Function

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If e.Button = MouseButtons.Left Then
            ' A spot marker outranks the empty chart area underneath.
            Dim spotHz = SpotHitAt(e.X, e.Y)
            ' SpotHitAt returns 0 for a miss, so only spots with a positive Hz can be clicked.
            If spotHz > 0 Then
                RaiseEvent TuneRequested(Me, spotHz)
                RaiseEvent SpotClicked(Me, spotHz, SpotTextAt(e.X, e.Y))
            ElseIf Not OnSeparator(e.Y) Then
                ClickAt(e.X)
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _dragging Then
            ' Dragging the spectrum/strip boundary: live-resize both readings.
            Dim heightSum = Math.Max(1, Me.ClientSize.Height - ScaleHeight)
            ' _dragOffset keeps the divider at the same distance from the pointer as at the grab.
            ' The clamp keeps at least SpectrumMinHeight for the spectrum and MinStripHeight for
            ' the strip.
            Dim h = Math.Max(SpectrumMinHeight,
                             Math.Min(heightSum - MinStripHeight,
                                      e.Y - _dragOffset))
            ' The height is stored as a share of the height below the scale, so a later resize
            ' keeps the proportion. Example: 282 px available and a 90 px spectrum gives a share
            ' of about 0.319.
            _spectrumShareChosen = Math.Min(1.0, Math.Max(0.0, CDbl(h) / CDbl(heightSum)))
            _needsFullRender = True
            _spectrumDirty = True
            Me.Invalidate()
            Return
        End If
        ' Resize cursor on the scale band, hand over a spot marker, cross elsewhere.
        Dim wantCursor As Cursor
        If OnSeparator(e.Y) Then
            wantCursor = Cursors.SizeNS
        ElseIf SpotHitAt(e.X, e.Y) > 0 Then
            wantCursor = Cursors.Hand
        Else
            wantCursor = Cursors.Cross
        End If
        ' The cursor is assigned only when it differs.
        If Me.Cursor IsNot wantCursor Then Me.Cursor = wantCursor
        UpdateSpotTip(MarkerTipAt(e.X, e.Y), e.X, e.Y)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        UpdateSpotTip("", 0, 0)
    End Sub

    ''' <summary>Tooltip for an icon-only spot marker (callsign and frequency);
    ''' labelled markers already show their callsign.</summary>
    Private Function MarkerTipAt(ByVal x As Integer, ByVal y As Integer) As String
        For Each h In _spotHits
            If h.Rect.Contains(x, y) Then
                Return If(h.OnScale, "", String.Format("{0}  {1}", h.Callsign, ClassArenaVfo.Format(h.Hz)))
            End If
        Next
        Return ""
    End Function

    Private Sub UpdateSpotTip(ByVal text As String, ByVal x As Integer, ByVal y As Integer)
        ' The tooltip is shown or hidden only when its text changes, so moving within one marker
        ' leaves it alone.
        If Not String.Equals(text, _spotTipText, StringComparison.Ordinal) Then
            _spotTipText = text
            ' Without a handle, only the text is recorded.
            If Me.IsHandleCreated Then
                If text.Length = 0 Then
                    _spotTip.Hide(Me)
                    Return
                End If
                _spotTip.Show(text, Me, x + 14, y + 20)
            End If
        End If
    End Sub

    ''' <summary>Converts a client X to a frequency in Hz within the visible range.</summary>
    Public Function XToHz(ByVal x As Integer) As Long
        Dim w = Math.Max(1, Me.ClientSize.Width)
        Dim frac = Math.Max(0.0, Math.Min(1.0, CDbl(x) / CDbl(w)))
        ' Example: x 300 of 600 px over 14,000,000 to 14,060,000 Hz gives 14,030,000. X values
        ' outside the control clamp to the edges.
        Return FromHz + CLng(frac * (ToHz - FromHz))
    End Function

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        RaiseEvent WheelTuned(e)
        ' The wheel tunes: it must not fall through and scroll the container.
        Dim handledArgs = TryCast(e, HandledMouseEventArgs)
        ' Marking the wheel event handled keeps it from scrolling a parent container.
        If handledArgs IsNot Nothing Then handledArgs.Handled = True
    End Sub

    ''' <summary>The unzoomed view range: the preferred window clipped to the
    ''' segment, or the whole segment when that leaves less than 8 kHz.</summary>
    Private Function UnzoomedRange() As (Long, Long)
        Dim from = Math.Max(_segmentStartHz, _viewFromHz)
        Dim till = Math.Min(_segmentEndHz, _viewToHz)
        ' An unset window (both zero) or an inverted one falls back to the whole segment.
        If _viewToHz <= _viewFromHz OrElse till - from < 8000 Then
            Return (_segmentStartHz, _segmentEndHz)
        End If
        Return (from, till)
    End Function

    ''' <summary>Left edge of the visible frequency range: the unzoomed range, or
    ''' the VFO zoom window clamped to it.</summary>
    Public ReadOnly Property FromHz() As Long
        Get
            Dim g = UnzoomedRange()
            If Not _zoomed Then Return g.Item1
            Dim f = _rxHz - ZoomHalfWidthHz
            ' The window keeps its 8 kHz width by stopping at either edge of the range. Example:
            ' VFO 14,002,000 gives 13,998,000, which is clamped up to 14,000,000. If the range is
            ' narrower than 8 kHz, the Max wins and the window starts at the range's left edge.
            f = Math.Max(g.Item1, Math.Min(g.Item2 - 8000, f))
            Return f
        End Get
    End Property

    ''' <summary>Right edge of the visible frequency range.</summary>
    Public ReadOnly Property ToHz() As Long
        Get
            Return If(_zoomed, FromHz + ZoomHalfWidthHz * 2, UnzoomedRange().Item2)
        End Get
    End Property

    ''' <summary>Maps a frequency to the client X coordinate. May fall outside
    ''' the visible range.</summary>
    Public Function HzToX(ByVal hz As Long) As Integer
        Dim w = Math.Max(1, Me.ClientSize.Width)
        Return CInt((hz - FromHz) / CDbl(ToHz - FromHz) * w)
    End Function

    ''' <summary>Top of the strip in client pixels.</summary>
    Public ReadOnly Property StripTop() As Integer
        Get
            Return SpectrumHeight + ScaleHeight
        End Get
    End Property

    ''' <summary>Sets the receive and transmit VFO markers; a zoomed view
    ''' follows the receive VFO.</summary>
    Public Sub SetVfo(ByVal rxHz As Long, ByVal txHz As Long, ByVal showTx As Boolean)
        ' A zoomed view follows the receive VFO, so its strip columns map to new cells. Unzoomed,
        ' only the markers move.
        Dim rerender = rxHz <> _rxHz AndAlso _zoomed
        If rxHz <> _rxHz OrElse txHz <> _txHz OrElse showTx <> _showTx Then
            _rxHz = rxHz
            _txHz = txHz
            _showTx = showTx
            If rerender Then
                _needsFullRender = True
                _spectrumDirty = True
            End If
            Me.Invalidate()
        End If
    End Sub

    ''' <summary>Sets the spots shown in the spot markers row.</summary>
    Public Sub SetSpots(ByVal spots As IReadOnlyList(Of (Hz As Long, Callsign As String, Worked As Boolean)))
        Dim list As IReadOnlyList(Of (Hz As Long, Callsign As String, Worked As Boolean)) =
            If(spots, Array.Empty(Of (Hz As Long, Callsign As String, Worked As Boolean))())
        If list IsNot _spots Then
            _spots = list
            Me.Invalidate()
        End If
    End Sub

    ''' <summary>Adds a newest dump row at the top of the strip and scrolls the
    ''' history down one. <paramref name="ownTxCell"/> marks this station's own
    ''' transmission cell (-1 = none).</summary>
    Public Sub PushRow(ByVal row() As Single, Optional ByVal ownTxCell As Integer = -1)
        If row Is Nothing Then Return
        Dim spectrumDirty As Boolean
        SyncLock _lock
            ' _newest starts at -1, so the first row lands in slot 0. After MaxRows rows, the
            ' oldest slot is overwritten.
            _newest = (_newest + 1) Mod MaxRows
            ' The slot's buffer is reused when the length matches. The caller's array is copied,
            ' so the caller may reuse it after the call.
            If _rows(_newest) Is Nothing OrElse _rows(_newest).Length <> row.Length Then
                ReDim _rows(_newest)(row.Length - 1)
            End If
            Array.Copy(row, _rows(_newest), row.Length)
            _rowTx(_newest) = ownTxCell
            ' Capped at MaxRows. Rows past this count paint black in PaintLine.
            _rowCount = Math.Min(MaxRows, _rowCount + 1)
            _pendingTopRows += 1
            _stripDirty = True
            FoldIntoSpectrum(row)
            ' The flag is read under the lock, and the invalidation happens after the lock is
            ' released.
            spectrumDirty = _spectrumDirty
        End SyncLock
        If spectrumDirty Then
            ' The spectrum trace changed: repaint the whole control.
            Me.Invalidate()
        Else
            ' Only the strip moved: invalidate the strip alone so the spectrum
            ' and scale are not repainted on every dump.
            Dim top = StripTop
            ' The strip starts at StripTop. OnPaint tells this case apart by the clip rectangle's
            ' top.
            Me.Invalidate(New Rectangle(0, top, Me.ClientSize.Width, Math.Max(0, Me.ClientSize.Height - top)))
        End If
    End Sub

    ''' <summary>Accumulates the row's maxima and, at most
    ''' <see cref="SpectrumUpdatesPerSecond"/> times per second, folds them into
    ''' the spectrum with a peak hold of <see cref="SpectrumPeakHoldSeconds"/>.
    ''' Called with the lock held.</summary>
    Private Sub FoldIntoSpectrum(ByVal row() As Single)
        ' A change in row length discards the peaks and the accumulated maxima, because the arrays
        ' are reallocated empty.
        If _spectrum.Length <> row.Length Then
            ReDim _spectrum(row.Length - 1)
            ReDim _spectrumAccum(row.Length - 1)
            ReDim _spectrumHoldUntil(row.Length - 1)
        End If
        Dim now As DateTime
        Dim nowT As Double
        For i = 0 To row.Length - 1
            ' One running maximum per cell between spectrum updates.
            If row(i) > _spectrumAccum(i) Then _spectrumAccum(i) = row(i)
        Next
        now = Clock()
        ' Folds happen at most every 1/3 s. After Clear, _lastSpectrumUpdate is MinValue, so the
        ' next row folds at once.
        If (now - _lastSpectrumUpdate).TotalSeconds < 1.0 / SpectrumUpdatesPerSecond Then Return
        _lastSpectrumUpdate = now
        nowT = now.Ticks / TimeSpan.TicksPerSecond
        For i = 0 To row.Length - 1
            Dim level = _spectrumAccum(i)
            ' Each window's maxima start from zero, so a cell that goes quiet reads 0 at the next
            ' fold.
            _spectrumAccum(i) = 0.0F
            ' Equal or higher levels replace the peak at once and restart its hold.
            If level >= _spectrum(i) Then
                _spectrum(i) = level
                _spectrumHoldUntil(i) = nowT + SpectrumPeakHoldSeconds
            ElseIf nowT >= _spectrumHoldUntil(i) Then
                ' Past the hold: the peak drops to the current level.
                _spectrum(i) = level
            End If
        Next
        _spectrumDirty = True
    End Sub

    ''' <summary>Current spectrum level (S-units) of a cell, or 0 outside the data.</summary>
    Friend Function SpectrumLevelAt(ByVal cell As Integer) As Single
        SyncLock _lock
            If cell < 0 OrElse cell >= _spectrum.Length Then Return 0
            Return _spectrum(cell)
        End SyncLock
    End Function

    ''' <summary>Sets the Hz span of the segment the rows cover. A changed
    ''' segment clears the history.</summary>
    Public Sub SetSegment(ByVal startHz As Long, ByVal endHz As Long)
        If startHz = _segmentStartHz AndAlso endHz = _segmentEndHz Then Return
        SyncLock _lock
            _segmentStartHz = startHz
            _segmentEndHz = endHz
            ' Rows from an older, different segment would be painted against the wrong band.
            For i = 0 To _rows.Length - 1
                _rows(i) = Nothing
            Next
            _spectrum = Array.Empty(Of Single)()
            _spectrumAccum = Array.Empty(Of Single)()
            _spectrumHoldUntil = Array.Empty(Of Double)()
        End SyncLock
        ' Clear takes the lock itself, after the segment fields are already updated.
        Me.Clear()
    End Sub

    ''' <summary>The segment's Hz span.</summary>
    Public ReadOnly Property SegmentStartHz() As Long
        Get
            Return _segmentStartHz
        End Get
    End Property

    Public ReadOnly Property SegmentEndHz() As Long
        Get
            Return _segmentEndHz
        End Get
    End Property

    ''' <summary>The 10-Hz cell index of a frequency, clamped to the segment.</summary>
    Private Function CellOfHz(ByVal hz As Long) As Integer
        ' Example: 14,000,000 to 14,060,000 Hz gives 6001 cells, and 14,025,000 Hz is cell 2500.
        ' Frequencies outside the segment clamp to its first or last cell.
        Dim totalCells = CInt((_segmentEndHz - _segmentStartHz) \ 10) + 1
        Return CInt(Math.Max(0L, Math.Min(CLng(totalCells - 1), (hz - _segmentStartHz) \ 10)))
    End Function

    ''' <summary>Drops the whole history and renders the strip black again.</summary>
    Public Sub Clear()
        SyncLock _lock
            _newest = -1
            _rowCount = 0
            _pendingTopRows = 0
            _needsFullRender = True
            Array.Clear(_spectrum, 0, _spectrum.Length)
            Array.Clear(_spectrumAccum, 0, _spectrumAccum.Length)
            Array.Clear(_spectrumHoldUntil, 0, _spectrumHoldUntil.Length)
            ' The next pushed row folds into the spectrum immediately.
            _lastSpectrumUpdate = DateTime.MinValue
            _spectrumDirty = True
        End SyncLock
        Me.Invalidate()
    End Sub

    ''' <summary>Sets the preferred view window and forces a re-render. The
    ''' window is clipped to the segment; see <see cref="UnzoomedRange"/>.</summary>
    Public Sub SetViewWindow(ByVal fromHz As Long, ByVal toHz As Long)
        If fromHz = _viewFromHz AndAlso toHz = _viewToHz Then Return
        _viewFromHz = fromHz
        _viewToHz = toHz
        _needsFullRender = True
        _spectrumDirty = True
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g = e.Graphics
        Dim w = Me.ClientSize.Width
        Dim specH = Me.SpectrumHeight
        Dim top = Me.StripTop
        Dim stripH = Me.ClientSize.Height - top
        ' A strip-only invalidation skips the spectrum area.
        Dim spectrumPaint = e.ClipRectangle.Top < top
        g.Clear(ClassRemoteControlV2Theme.ReadoutWell)
        If w <= 0 OrElse stripH <= 0 Then Return
        RenderStrip(w, stripH)
        g.DrawImageUnscaled(_bitmap, 0, top)
        If spectrumPaint Then
            DrawMarkers(g, w, specH)
            DrawSpectrum(g, w, specH)
            DrawScale(g, w, specH)
            DrawSpots(g, w, specH)
        End If
    End Sub

    ''' <summary>Brings the strip bitmap up to date: a full repaint after a size, view or
    ''' segment change, else the rows pushed since the last paint scroll in at the top.</summary>
    Private Sub RenderStrip(ByVal w As Integer, ByVal h As Integer)
        SyncLock _lock
            If _bitmap Is Nothing OrElse _bitmap.Width <> w OrElse _bitmap.Height <> h Then
                _bitmap?.Dispose()
                _bitmap = New Bitmap(w, h, Imaging.PixelFormat.Format32bppArgb)
                _pixels = New Integer(w * h - 1) {}
                _needsFullRender = True
            End If
            If Not _needsFullRender AndAlso Not _stripDirty Then Return
            Dim fresh As Integer = If(_needsFullRender, h, Math.Min(h, _pendingTopRows))
            If fresh < h Then Array.Copy(_pixels, 0, _pixels, fresh * w, (h - fresh) * w)
            For y As Integer = 0 To fresh - 1
                PaintLine(y, w)
            Next
            Dim data = _bitmap.LockBits(New Rectangle(0, 0, w, h), Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format32bppArgb)
            Runtime.InteropServices.Marshal.Copy(_pixels, 0, data.Scan0, _pixels.Length)
            _bitmap.UnlockBits(data)
            _needsFullRender = False
            _stripDirty = False
            _pendingTopRows = 0
        End SyncLock
    End Sub

    ''' <summary>The range of cells [c0, c1] that pixel column x covers.</summary>
    Private Sub CellsOfColumn(ByVal x As Integer, ByVal firstCell As Integer, ByVal lastCell As Integer,
                              ByVal cellsPerPixel As Double, ByRef c0 As Integer, ByRef c1 As Integer)
        c0 = firstCell + CInt(Math.Floor(x * cellsPerPixel))
        ' The Max keeps at least one cell per column when a cell is wider than a pixel. Example:
        ' zoomed, 801 cells over 1000 px gives 0.801 cells per pixel, and column 0 gets cells 0 to
        ' 0. Unzoomed, 6001 cells over 600 px gives column 0 cells 0 to 9.
        c1 = Math.Max(c0, firstCell + CInt(Math.Floor((x + 1) * cellsPerPixel)) - 1)
        If c0 > lastCell Then c0 = lastCell
        If c1 > lastCell Then c1 = lastCell
    End Sub

    Private Sub PaintLine(ByVal y As Integer, ByVal w As Integer)
        Dim baseIndex = y * w
        ' A row that is not in the ring yet paints black.
        Dim row() As Single = Nothing
        Dim txCell = -1
        If y < _rowCount Then
            ' Row y = 0 is the newest. Adding MaxRows keeps the index non-negative because VB Mod
            ' keeps the sign of the dividend; one addition is enough since y < _rowCount ≤
            ' MaxRows. Example: _newest 3, y 5 gives slot 198.
            Dim slot = (_newest - y + MaxRows) Mod MaxRows
            row = _rows(slot)
            txCell = _rowTx(slot)
        End If
        If row Is Nothing Then
            For x = 0 To w - 1
                _pixels(baseIndex + x) = Palette(0)
            Next
            Return
        End If
        ' Each row must hold at least one cell per 10 Hz of the segment. CellOfHz clamps only to
        ' the segment, not to the row length, so a shorter row makes row(c) go out of range.
        Dim firstCell = CellOfHz(Me.FromHz)
        Dim lastCell = CellOfHz(Me.ToHz)
        Dim cellsPerPixel = (lastCell - firstCell + 1) / CDbl(w)

        Dim ownReach = ClassArenaWaterfallModel.OwnTxReachCells
        ' NaN never compares equal, so the first column always computes its shade.
        Dim prevLevel = Single.NaN, prevShade = 0
        Dim c0 As Integer, c1 As Integer
        For x = 0 To w - 1
            CellsOfColumn(x, firstCell, lastCell, cellsPerPixel, c0, c1)
            ' The column shows the strongest cell it covers, so a signal cannot
            ' vanish inside a squeezed pixel.
            Dim level = row(c0)
            For c = c0 + 1 To c1
                If row(c) > level Then level = row(c)
            Next
            ' Consecutive pixels often repeat the same level: skip the Math.Pow
            ' while the level is unchanged.
            Dim units = (level - 1) / 27.0
            Dim shade As Integer
            ' Levels at or below 1 S-unit are black, and levels at or above 28 take the top entry.
            If units <= 0 Then
                shade = 0
            ElseIf units >= 1 Then
                shade = 255
            ElseIf level = prevLevel Then
                shade = prevShade
            Else
                shade = CInt(Math.Pow(units, RampGamma) * 255)
                prevLevel = level
                prevShade = shade
            End If
            ' Cells near this station's own transmission use the amber palette.
            Dim ownCell = txCell >= 0 AndAlso c1 >= txCell - ownReach AndAlso c0 <= txCell + ownReach
            _pixels(baseIndex + x) = If(ownCell, OwnTxPalette(shade), Palette(shade))
        Next
    End Sub

    ''' <summary>Operator-chosen spectrum share (0 = default ratio).</summary>
    Private _spectrumShareChosen As Double
    Private _dragging As Boolean
    Private _dragOffset As Integer
    Public Event SpectrumHeightChanged(ByVal sender As Object, ByVal share As Double)

    ''' <summary>Smallest strip height kept when the operator drags the boundary.</summary>
    Public Const MinStripHeight As Integer = 40

    ''' <summary>Spectrum height in client pixels: the operator-chosen share,
    ''' or <see cref="SpectrumShare"/> of the client height (at most half),
    ''' floored at <see cref="SpectrumMinHeight"/>.</summary>
    Public ReadOnly Property SpectrumHeight() As Integer
        Get
            Dim clientH = Me.ClientSize.Height
            If _spectrumShareChosen > 0 Then
                ' Operator-chosen divider: clamp so the strip keeps its room.
                Dim heightSum = clientH - ScaleHeight
                ' Example: a client height of 300 with share 0.3 gives 84 px, clamped to 48..242.
                ' SpectrumMinHeight is applied last, so on a short control it wins over the
                ' strip's minimum.
                Return Math.Max(SpectrumMinHeight, Math.Min(heightSum - MinStripHeight, CInt(heightSum * _spectrumShareChosen)))
            End If
            ' Example: 300 px gives min(150, 90) = 90. At 100 px, the 48 px floor wins over both.
            Return Math.Max(SpectrumMinHeight,
                            Math.Min(clientH \ 2, CInt(clientH * SpectrumShare)))
        End Get
    End Property

    ''' <summary>Operator-chosen spectrum share of the height below the scale
    ''' (0 = default ratio). Clamped to 0..1; NaN counts as 0.</summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property SpectrumShareChosen() As Double
        Get
            Return _spectrumShareChosen
        End Get
        Set(ByVal value As Double)
            Dim clamped = If(Double.IsNaN(value), 0.0, Math.Min(1.0, Math.Max(0.0, value)))
            If clamped = _spectrumShareChosen Then Return
            _spectrumShareChosen = clamped
            _needsFullRender = True
            _spectrumDirty = True
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>Share of the spectrum height used by the full level scale.</summary>
    Public Const SpectrumFullScaleShare As Double = 0.5
    ''' <summary>Gap in pixels between the spectrum floor line and the
    ''' spectrum's bottom edge.</summary>
    Public Const SpectrumFloorGapPx As Integer = 1
    ''' <summary>Lowest level (S-units) the spectrum trace is drawn at.</summary>
    Public Const SpectrumBaselineSUnits As Single = 2.5F

    ''' <summary>The Y coordinate of an S-unit level within a spectrum of
    ''' <paramref name="specH"/> px: 0 sits on the floor line, the top of the
    ''' ramp <see cref="SpectrumFullScaleShare"/> of the height above it.</summary>
    Friend Shared Function SpectrumYFor(ByVal sUnits As Double, ByVal specH As Integer) As Integer
        Dim floorY = specH - 1 - SpectrumFloorGapPx
        Dim aboveH = Math.Max(1, CInt((specH - 1) * SpectrumFullScaleShare))
        ' Example: specH 100 gives floorY 98 and aboveH 50, so 14 S-units sits at y 73 and 28 at y
        ' 48. Levels are clamped to 0..RampHigh.
        Return CInt(floorY - Math.Min(RampHigh, Math.Max(0.0, sUnits)) / RampHigh * aboveH)
    End Function

    Private Sub DrawSpectrum(ByVal g As Graphics, ByVal w As Integer, ByVal specH As Integer)
        ' Grid lines at fixed S-unit levels, then the trace as a gradient-filled
        ' area with an outline on top.
        Dim specBot = specH - 1
        Dim trace As Color
        Dim smooth As SmoothingMode
        Using gridPen As New Pen(Color.FromArgb(70, ClassRemoteControlV2Theme.EngravedDim))
            Dim Linien() As Double = {2.0, 5.0, 8.0, 18.0}
            For Each l In Linien
                Dim y = SpectrumYFor(l, specH)
                g.DrawLine(gridPen, 0, y, w, y)
            Next
        End Using
        SyncLock _lock
            ' Leaving the SyncLock block releases the lock. The grid is already drawn, so an empty
            ' spectrum still shows it.
            If _spectrum.Length = 0 Then Return ' No data yet.
            ' The polygon holds the w trace points plus two bottom corners.
            If _spectrumPoints.Length <> w + 2 Then
                ReDim _spectrumPoints(w + 1)
                ReDim _spectrumLine(w - 1)
                ' A new width needs the points rebuilt.
                _spectrumDirty = True
            End If
            If _spectrumDirty Then
                RebuildSpectrumPoints(w, specBot, specH)
            End If
        End SyncLock
        trace = SpectrumColor
        ' The previous smoothing mode is restored after the trace so later drawing is unaffected.
        smooth = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' The fill fades from alpha 120 at the top to 12 at the bottom.
        Using flaeche As New LinearGradientBrush(New Point(0, 0), New Point(0, Math.Max(1, specH)),
                                                 Color.FromArgb(120, trace), Color.FromArgb(12, trace))
            g.FillPolygon(flaeche, _spectrumPoints)
        End Using
        Using linie As New Pen(trace, 1)
            g.DrawLines(linie, _spectrumLine)
        End Using
        g.SmoothingMode = smooth
    End Sub

    ''' <summary>Rebuilds the spectrum area polygon and outline points from the
    ''' per-pixel maxima. Called with the lock held and
    ''' <see cref="_spectrum"/> not empty.</summary>
    Private Sub RebuildSpectrumPoints(ByVal w As Integer, ByVal bottom As Integer, ByVal specH As Integer)
        Dim firstCell = CellOfHz(Me.FromHz)
        Dim lastCell = CellOfHz(Me.ToHz)
        Dim cellsPerPixel = (lastCell - firstCell + 1) / CDbl(w)
        Dim floorY = SpectrumYFor(0.0, specH)
        Dim ceilY = SpectrumYFor(RampHigh, specH)
        Dim c0 As Integer, c1 As Integer
        For x = 0 To w - 1
            CellsOfColumn(x, firstCell, lastCell, cellsPerPixel, c0, c1)
            ' Maximum of the cells under the pixel, clamped to the drawable range.
            Dim v = _spectrum(c0)
            For c = c0 + 1 To c1
                If _spectrum(c) > v Then v = _spectrum(c)
            Next
            If v > RampHigh Then v = CSng(RampHigh)
            If v < SpectrumBaselineSUnits Then v = SpectrumBaselineSUnits
            ' This uses the same mapping as SpectrumYFor, left unrounded. Levels are held at
            ' SpectrumBaselineSUnits or above so the trace stays clear of the floor line.
            _spectrumLine(x) = New PointF(x, CSng(floorY - v / RampHigh * (floorY - ceilY)))
        Next
        ' Close the area along the bottom edge.
        Array.Copy(_spectrumLine, _spectrumPoints, w)
        ' These points close the area along the bottom edge, from the right end back to the left.
        _spectrumPoints(w) = New PointF(w - 1, bottom)
        _spectrumPoints(w + 1) = New PointF(0, bottom)
        _spectrumDirty = False
    End Sub

    ''' <summary>The frequency scale between the spectrum and the strip: 5 kHz
    ''' ticks labelled ".kkk" unzoomed, 1 kHz ticks labelled "kkk" zoomed.</summary>
    Private Sub DrawScale(ByVal g As Graphics, ByVal w As Integer, ByVal specH As Integer)
        Dim stepHz = If(_zoomed, 1000L, 5000L)
        ' Rounds up to the first tick inside the view. Example: 14,001,200 with a 5 kHz step gives
        ' 14,005,000.
        Dim start = (FromHz + stepHz - 1) \ stepHz * stepHz
        Using tickPen As New Pen(ClassRemoteControlV2Theme.EngravedDim)
            Using textBrush As New SolidBrush(ClassRemoteControlV2Theme.ButtonFaceText)
                Using font = ClassRemoteControlV2Theme.MicroFont()
                    g.DrawLine(tickPen, 0, specH, w, specH)
                    Dim hz = start
                    While hz <= ToHz
                        Dim x = HzToX(hz)
                        g.DrawLine(tickPen, x, specH + ScaleHeight - 5, x, specH + ScaleHeight - 1)
                        ' Example: 14,025,000 Hz is labelled ".025" unzoomed and "025" zoomed.
                        Dim label = If(_zoomed, String.Format("{0:000}", (hz Mod 1000000) \ 1000), String.Format(".{0:000}", (hz Mod 1000000) \ 1000))
                        Dim sz = g.MeasureString(label, font)
                        g.DrawString(label, font, textBrush,
                                     Math.Max(0.0F, Math.Min(w - sz.Width, x - sz.Width / 2.0F)), specH + 1)
                        hz += stepHz
                    End While
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>Draws the receive VFO marker and, when shown, the transmit VFO
    ''' marker in a darker red.</summary>
    Private Sub DrawMarkers(ByVal g As Graphics, ByVal w As Integer, ByVal specH As Integer)
        ' Both lines stop at the top of the level ramp.
        Dim markerH = SpectrumYFor(RampHigh, specH)
        Using rxPen As New Pen(VfoMarkerColor, 2)
            Using txPen As New Pen(Color.FromArgb(150, 35, 35), 2)
                Dim rxX = HzToX(_rxHz)
                ' HzToX may fall outside the view, and such markers are skipped.
                If rxX >= 0 AndAlso rxX < w Then g.DrawLine(rxPen, rxX, 0, rxX, markerH)
                If _showTx Then
                    Dim txX = HzToX(_txHz)
                    If txX >= 0 AndAlso txX < w Then g.DrawLine(txPen, txX, 0, txX, markerH)
                End If
            End Using
        End Using
    End Sub

    ''' <summary>Text and marker colour of a spot, by whether it was worked.</summary>
    Friend Shared Function SpotColor(ByVal worked As Boolean) As Color
        If Not worked Then Return ClassRemoteControlV2Theme.StatusAmberText
        Return ClassRemoteControlV2Theme.EngravedLight
    End Function

    Private Sub DrawSpots(ByVal g As Graphics, ByVal w As Integer, ByVal specH As Integer)
        ' Spot markers row: labelled spots get a callsign box with an arrowhead
        ' under it; spots that found no label row get an icon at the bottom of
        ' the spectrum. Both are clickable.
        _spotHits.Clear()
        _drawnSpotLabels.Clear()
        Dim spots = _spots
        If spots Is Nothing OrElse spots.Count = 0 Then Return

        ' The layout is re-run only when something it depends on changed, so
        ' markers do not jump between paints.
        Dim layoutKey = (CObj(spots), FromHz, ToHz, w, specH, SpotFontMinPt)
        If _spotLayout Is Nothing OrElse Not layoutKey.Equals(_spotLayoutKey) Then
            LayoutSpots(g, spots, w, specH)
            _spotLayoutKey = layoutKey
        End If
        If _spotLayout.Count = 0 Then Return

        EnsureSpotFont(_spotLayoutFontPt)
        Dim lineW = _spotLayoutTierPx
        Dim colorEngraved = SpotColor(False)
        Dim colorLit = SpotColor(True)
        Using brushEngraved As New SolidBrush(colorEngraved), brushLit As New SolidBrush(colorLit),
              bgBrush As New SolidBrush(Color.FromArgb(150, ClassRemoteControlV2Theme.ReadoutWell))
            For Each it In _spotLayout
                Dim s = spots(it.Index)
                Dim brush = If(s.Worked, brushLit, brushEngraved)
                If it.Row < 0 Then
                    ' Icon only: a small arrowhead at the bottom of the spectrum;
                    ' the callsign is shown in the tooltip.
                    Dim iconY = specH - SpotMarkerHeight - 1
                    g.FillPolygon(brush, {
                        New Point(it.ScreenX - SpotMarkerHeight + 1, iconY),
                        New Point(it.ScreenX + SpotMarkerHeight - 1, iconY),
                        New Point(it.ScreenX, iconY + SpotMarkerHeight)})
                    ' The hit box is 3 px wider on each side and 4 px taller than the arrowhead
                    ' drawn.
                    _spotHits.Add((New RectangleF(it.ScreenX - SpotMarkerHeight - 3,
                                                  iconY - 4, (SpotMarkerHeight + 3) * 2, SpotMarkerHeight + 5),
                                   s.Hz, s.Callsign, False))
                    Continue For
                End If
                ' Callsign label on a translucent background, kept inside the control.
                Dim w2 = it.TextSize.Width + 2
                ' The label's left edge is clamped so the whole box stays between 0 and w - 1.
                Dim x0 = CSng(Math.Max(0, Math.Min(w - 1 - w2, it.ScreenX - w2 / 2.0)))
                Dim y0 = it.Row * lineW + 1
                Dim rect = New RectangleF(x0, y0, w2, it.TextSize.Height)
                g.FillRectangle(bgBrush, rect)
                g.DrawString(s.Callsign, _spotFont, brush, x0 + 1, y0)
                ' Arrowhead hanging under the label, pointing at the frequency.
                Dim bottomEdge = CInt(Math.Ceiling(rect.Bottom))
                g.FillPolygon(brush, {
                    New Point(it.ScreenX - SpotMarkerHeight + 1, bottomEdge),
                    New Point(it.ScreenX + SpotMarkerHeight - 1, bottomEdge),
                    New Point(it.ScreenX, bottomEdge + SpotMarkerHeight)})
                ' Labelled markers pass True, which makes MarkerTipAt return no tooltip for them.
                _spotHits.Add((rect, s.Hz, s.Callsign, True))
                _drawnSpotLabels.Add(s.Callsign)
            Next
        End Using
    End Sub

    ''' <summary>Lays out the spot markers row: visible spots sorted by X are
    ''' placed greedily into the first label row where they do not overlap a
    ''' neighbour. Spots that fit no row become icons. While labels overflow,
    ''' the label size steps down by 1 pt, no lower than the minimum size.</summary>
    Private Sub LayoutSpots(ByVal g As Graphics,
                            ByVal spots As IReadOnlyList(Of (Hz As Long, Callsign As String, Worked As Boolean)),
                            ByVal w As Integer, ByVal specH As Integer)
        ' Visible spots with their screen position, sorted left to right.
        Dim items As New List(Of (ScreenX As Integer, Index As Integer))
        Dim layoutFont As Single, usableMin As Single
        For i = 0 To spots.Count - 1
            If spots(i).Hz >= FromHz AndAlso spots(i).Hz <= ToHz Then
                items.Add((HzToX(spots(i).Hz), i))
            End If
        Next
        items.Sort(Function(a, b) a.ScreenX.CompareTo(b.ScreenX))
        layoutFont = SpotFontSizeFor(specH)
        ' The floor never exceeds the starting size and is never below 4 pt. Example: at 48 px the
        ' start is 7.5 pt, and with the default 6.5 pt minimum, passes run at 7.5 then 6.5.
        usableMin = Math.Min(layoutFont, Math.Max(4.0F, SpotFontMinPt))
        Do
            EnsureSpotFont(layoutFont)
            ' Row pitch: text height plus arrowhead plus a small gap.
            Dim textExtent As SizeF = g.MeasureString("N0CALL", _spotFont)
            Dim textBand = CInt(Math.Ceiling(textExtent.Height)) + SpotMarkerHeight + 3
            ' At least one label row, even when the spectrum is shorter than one row pitch.
            Dim lineCount = Math.Max(1, (specH - 1) \ textBand)
            Dim preferred = New List(Of (ScreenX As Integer, Index As Integer,
                                         Row As Integer, TextSize As SizeF))(items.Count)
            Dim rows As New List(Of List(Of (X0 As Integer, X1 As Integer)))
            Dim overflowCount = 0
            For Each it In items
                Dim textSize = g.MeasureString(spots(it.Index).Callsign, _spotFont)
                Dim half = (CInt(textSize.Width) + 2) \ 2
                Dim left = it.ScreenX - half
                Dim right = it.ScreenX + half
                Dim placedRow = -1
                For r = 0 To lineCount - 1
                    ' Rows are created lazily, but never more than lineCount.
                    If r = rows.Count Then rows.Add(New List(Of (X0 As Integer, X1 As Integer)))
                    Dim free = True
                    For Each o In rows(r)
                        ' Spans overlap when they come closer than SpotHGap on either side.
                        If left <= o.X1 + SpotHGap AndAlso right >= o.X0 - SpotHGap Then
                            free = False
                            Exit For
                        End If
                    Next
                    If free Then
                        rows(r).Add((left, right))
                        placedRow = r
                        Exit For
                    End If
                Next
                If placedRow < 0 Then overflowCount += 1
                preferred.Add((it.ScreenX, it.Index, placedRow, textSize))
            Next
            _spotLayout = preferred
            _spotLayoutTierPx = textBand
            _spotLayoutFontPt = layoutFont
            ' Each pass stores its layout, so the last pass wins. It stops once every label fits
            ' or the size reaches the floor; labels that still fit no row become icons.
            If overflowCount = 0 OrElse layoutFont <= usableMin + 0.01F Then Exit Do
            layoutFont = Math.Max(usableMin, layoutFont - 1)
        Loop
    End Sub

    ''' <summary>Label size (pt) for a spectrum of <paramref name="spectrumHeight"/>
    ''' px: 7.5 pt at the minimum height, growing 1 pt per 14 px, at most 12 pt.</summary>
    Friend Shared Function SpotFontSizeFor(ByVal spectrumHeight As Integer) As Single
        ' Example: 48 px gives 7.5 pt, and 111 px gives 7.5 + 63/14 = 12 pt, the cap.
        Return CSng(Math.Min(12.0, 7.5 + Math.Max(0, spectrumHeight - SpectrumMinHeight) / 14.0))
    End Function

    ''' <summary>Memoised spot-label font: rebuilt only when the size changes.</summary>
    Private Sub EnsureSpotFont(ByVal size As Single)
        If _spotFont Is Nothing OrElse Math.Abs(_spotFont.Size - size) >= 0.01F Then
            _spotFont?.Dispose()
            _spotFont = New Font("Segoe UI", size, FontStyle.Bold, GraphicsUnit.Point)
        End If
    End Sub

    ''' <summary>Builds a 256-entry ARGB table by linear interpolation between
    ''' gradient stops.</summary>
    Private Shared Function BuildPalette(ByVal stops() As (Pos As Double, Color As Color)) As Integer()
        Dim p(255) As Integer
        For i = 0 To 255
            Dim t = i / 255.0
            Dim s = 0
            ' Stops must be sorted by position, with at least two. s stops at the second-last stop
            ' so s + 1 is always valid.
            While s < stops.Length - 2 AndAlso t > stops(s + 1).Pos
                s += 1
            End While
            ' Example: entry 128 is t ≈ 0.502, between the stops at 0.4 and 0.58, so u ≈ 0.566 and
            ' the colour is (0, 152, 211).
            Dim u = Math.Max(0.0, Math.Min(1.0, (t - stops(s).Pos) / (stops(s + 1).Pos - stops(s).Pos)))
            Dim c1 = stops(s).Color, c2 = stops(s + 1).Color
            ' Opaque ARGB integers can be written straight into the strip's pixel buffer.
            p(i) = Color.FromArgb(255,
                c1.R + CInt((CInt(c2.R) - c1.R) * u),
                c1.G + CInt((CInt(c2.G) - c1.G) * u),
                c1.B + CInt((CInt(c2.B) - c1.B) * u)).ToArgb()
        Next
        Return p
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            _bitmap?.Dispose()
            _bitmap = Nothing
            _spotFont?.Dispose()
            _spotFont = Nothing
            _spotTip.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>True when y lies on the scale band between the spectrum and
    ''' the strip, which serves as the drag handle.</summary>
    Private Function OnSeparator(ByVal y As Integer) As Boolean
        ' The band is ScaleHeight pixels tall: [SpectrumHeight, StripTop).
        Return y >= SpectrumHeight AndAlso y < StripTop
    End Function

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left AndAlso OnSeparator(e.Y) Then
            _dragging = True
            ' Keep the grab point's offset within the scale band while dragging.
            _dragOffset = e.Y - SpectrumHeight
            ' Capture keeps mouse moves coming while the pointer is outside the control during the
            ' drag.
            Me.Capture = True
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If _dragging Then
            _dragging = False
            Me.Capture = False
            ' This fires once per drag, not on every move.
            RaiseEvent SpectrumHeightChanged(Me, _spectrumShareChosen)
        End If
    End Sub

End Class
End Namespace
