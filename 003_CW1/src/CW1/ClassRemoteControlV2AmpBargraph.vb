Imports System.ComponentModel
Imports System.Globalization

Namespace CW1
''' <summary>
''' Horizontal segmented bar-graph used for the amplifier power/SWR indicators.
''' All rendering and meter logic lives here; the host only pushes readings
''' through <see cref="SetPower"/> or <see cref="SetSwr"/> and the control
''' repaints itself.
''' </summary>
''' <remarks>
''' The bar is drawn entirely in GDI+. The meter state machine (attack, peak hold
''' and decay) is provided by <see cref="ClassAmpPeakHold"/>, so this class only
''' owns geometry and palette.
''' </remarks>
Public Class ClassRemoteControlV2AmpBargraph
    Inherits Control

    ''' <summary>Number of metering segments across the bar.</summary>
    Private Const SegmentCount As Integer = 30

    ''' <summary>Gap in pixels between adjacent segments.</summary>
    Private Const SegmentGap As Integer = 2

    ''' <summary>Width reserved on the left for the "PWR"/"SWR" caption.</summary>
    Private Const CaptionWidth As Integer = 36

    ''' <summary>Width of the instantaneous-value readout (right of the bar).</summary>
    Private Const ValueWidth As Integer = 62

    ''' <summary>Width of the "PEAK" caption plus its readout on the far right.</summary>
    Private Const PeakWidth As Integer = 96

    ''' <summary>Gap in pixels between the bar and each numeric readout.</summary>
    Private Const ReadoutGap As Integer = 8

    ''' <summary>Top of the LED bar in client coordinates.</summary>
    Private Const BarTop As Integer = 3

    ''' <summary>Height in pixels of the LED bar.</summary>
    Private Const BarHeight As Integer = 12

    ''' <summary>Height of the caption/readout text row.</summary>
    Private Const TextRowHeight As Integer = 18

    ''' <summary>Top of the scale-number row below the bar.</summary>
    Private Const ScaleTop As Integer = 17

    ''' <summary>SWR scale bounds (unity is the left edge).</summary>
    Private Const SwrMin As Double = 1.0
    Private Const SwrMax As Double = 3.0

    ''' <summary>SWR value at which the amber band starts.</summary>
    Private Const SwrAmberFrom As Double = 1.5

    ''' <summary>SWR value at which the red band starts.</summary>
    Private Const SwrRedFrom As Double = 2.0

    ''' <summary>Minimum full-scale for power so the scale never collapses at idle.</summary>
    Private Const MinPowerScale As Integer = 100

    ''' <summary>
    ''' Head-room factor applied to the rated power (or to the largest reading
    ''' seen) when choosing the power full scale.
    ''' </summary>
    Private Const RatedHeadroom As Double = 1.25

    ''' <summary>"Nice" scale steps applied above the minimum full-scale (watts).</summary>
    Private Shared ReadOnly NiceMantissas As Double() =
        {1.0, 1.5, 2.0, 2.5, 3.0, 4.0, 5.0, 6.0, 7.5}

    ''' <summary>Meter profile (power or SWR).</summary>
    Private _kind As AmpBargraphKind = AmpBargraphKind.Power

    ''' <summary>Attack/peak-hold/decay state machine.</summary>
    Private ReadOnly _hold As New ClassAmpPeakHold()

    ''' <summary>True once the host has supplied at least one reading.</summary>
    Private _hasReading As Boolean

    ''' <summary>Last rated power supplied via <see cref="SetPower"/> (watts; 0 = no rating).</summary>
    Private _ratedPower As Integer

    ''' <summary>Largest power the host has ever supplied (the no-rating full-scale basis).</summary>
    Private _maxSeen As Double

    ''' <summary>
    ''' Current power full-scale (a "nice" number) with head-room over the rated
    ''' power or the largest reading seen. Only ever rescales up.
    ''' </summary>
    Private _fullScale As Integer = MinPowerScale

    ''' <summary>Power above which segments render red (0 = no red band). Ignored in SWR mode.</summary>
    Private _redFromWatts As Integer

    ''' <summary>Single one-shot timer that re-renders when the next peak-hold / decay milestone is due.</summary>
    Private ReadOnly _expiryTimer As Timer

    Private ReadOnly _valueFont As Font
    Private ReadOnly _captionFont As Font
    Private ReadOnly _scaleFont As Font

    ''' <summary>
    ''' The clock driving peak-hold and decay. Defaults to <see cref="DateTime.UtcNow"/>;
    ''' tests can replace it to step through the hold and decay without sleeping.
    ''' </summary>
    Friend Property Clock As Func(Of Date) = Function() Date.UtcNow

    Public Sub New()
        ' Double buffering avoids flicker, and ResizeRedraw repaints after every resize.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor, True)
        ' A transparent back colour is accepted only because SupportsTransparentBackColor is set
        ' above.
        BackColor = Color.Transparent
        Size = New Size(428, 31)
        TabStop = False

        _valueFont = New Font("Segoe UI", 14.0F, FontStyle.Regular, GraphicsUnit.Pixel)
        _captionFont = New Font("Segoe UI", 11.0F, FontStyle.Bold, GraphicsUnit.Pixel)
        _scaleFont = New Font("Segoe UI", 10.0F, FontStyle.Regular, GraphicsUnit.Pixel)

        _expiryTimer = New Timer()
        AddHandler _expiryTimer.Tick, AddressOf OnExpiryTimerTick

        ' The designer surface is not subscribed to the shared theme event.
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            AddHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
        End If
    End Sub

#Region "Public properties / inputs"

    ''' <summary>
    ''' Power (watts) or SWR meter profile.
    ''' </summary>
    <Category("Behavior")>
    <DefaultValue(GetType(AmpBargraphKind), "Power")>
    Public Property Kind() As AmpBargraphKind
        Get
            Return _kind
        End Get
        Set(ByVal Value As AmpBargraphKind)
            If _kind <> Value Then
                _kind = Value
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Power above which the segments render red. Non-negative; 0 (the default)
    ''' shows no red band. Ignored in SWR mode. Runtime-only, so it stays off the
    ''' designer surface.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property RedFromWatts() As Integer
        Get
            Return _redFromWatts
        End Get
        Set(ByVal Value As Integer)
            Value = Math.Max(0, Value)
            If _redFromWatts <> Value Then
                _redFromWatts = Value
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Supplies a power reading in watts together with the rated power. The full
    ''' scale grows to leave head-room over the rated power (or over the largest
    ''' reading seen when no rating is known) and the control repaints only when
    ''' the picture changes. Only meaningful in <see cref="AmpBargraphKind.Power"/>
    ''' mode. Also re-arms the internal one-shot peak-hold / decay timer so a static
    ''' host needs no further calls.
    ''' </summary>
    Public Sub SetPower(ByVal watts As Integer, ByVal ratedWatts As Integer)
        ' Readings for the other mode are ignored silently.
        If _kind <> AmpBargraphKind.Power Then Return

        ' The key is taken before any state changes, so the control repaints only if the picture
        ' differs afterwards.
        Dim beforeKey As String = VisualKey()
        Dim now As Date = Clock.Invoke()
        Dim sampled As Double = Math.Max(0, watts)
        ' The rating is replaced on every call, and a 0 rating switches the basis to the largest
        ' reading seen.
        _ratedPower = Math.Max(0, ratedWatts)
        ' _maxSeen only ever grows.
        If sampled > _maxSeen Then _maxSeen = sampled
        _hasReading = True
        _hold.Update(sampled, now)

        ' This never returns less than _fullScale, so the scale only grows and stays put even if
        ' the rating later drops to 0.
        _fullScale = PowerFullScale(_ratedPower, _maxSeen, _fullScale)
        ArmExpiryTimer(now)

        If VisualKey() <> beforeKey Then Invalidate()
    End Sub

    ''' <summary>
    ''' Supplies the current SWR reading. Values below 1 are treated as no reading.
    ''' The fixed 1:1-3:1 scale shows amber from 1.5:1 and red from 2:1. The control
    ''' repaints only when the picture changes. Only meaningful in
    ''' <see cref="AmpBargraphKind.Swr"/> mode. Also re-arms the internal one-shot timer.
    ''' </summary>
    Public Sub SetSwr(ByVal swr As Single)
        If _kind <> AmpBargraphKind.Swr Then Return

        Dim beforeKey As String = VisualKey()
        Dim now As Date = Clock.Invoke()
        ' Mapping sub-unity SWR to 0 means it lights no segments and reads as a dash, but it still
        ' counts as a reading.
        Dim sampled As Double = If(swr >= 1.0F, swr, 0.0)
        _hasReading = True
        _hold.Update(sampled, now)
        ArmExpiryTimer(now)

        If VisualKey() <> beforeKey Then Invalidate()
    End Sub

#End Region

#Region "Visual state (internal)"

    ''' <summary>Text shown in the instantaneous-value readout.</summary>
    Friend ReadOnly Property ValueText() As String
        Get
            If Not _hasReading Then Return "---"
            Return FormatReading(_hold.Current, False)
        End Get
    End Property

    ''' <summary>Text shown in the held-peak readout (dash until anything registers).</summary>
    Friend ReadOnly Property PeakText() As String
        Get
            If Not _hasReading Then Return "---"
            Return FormatReading(_hold.Peak, True)
        End Get
    End Property

    ''' <summary>Current power full-scale value (watts) - used by tests.</summary>
    Friend ReadOnly Property FullScale() As Integer
        Get
            Return _fullScale
        End Get
    End Property

    ''' <summary>Number of lit segments - used by tests.</summary>
    Friend ReadOnly Property LitSegmentCount() As Integer
        Get
            Return SegmentsFor(_hold.Current)
        End Get
    End Property

    ''' <summary>Index of the held-peak marker segment, or -1 when it lies within the lit bar.</summary>
    Friend ReadOnly Property PeakSegmentIndex() As Integer
        Get
            Dim idx As Integer = SegmentsFor(_hold.Peak) - 1
            ' A peak inside the lit block needs no separate marker, so -1 means none is drawn.
            If idx < LitSegmentCount Then Return -1
            Return idx
        End Get
    End Property

    ''' <summary>True while the held peak differs from the instantaneous value.</summary>
    Friend ReadOnly Property IsHolding() As Boolean
        Get
            Return _hold.IsHolding
        End Get
    End Property

    ''' <summary>Scale number labels for the current mode - used by tests.</summary>
    Friend Function ScaleLabels() As String()
        If _kind = AmpBargraphKind.Swr Then Return {"1", "1.5", "2", "2.5", "3"}

        Dim labels(5) As String
        For i As Integer = 0 To 5
            ' Every nice scale of 100 or more is divisible by 5, so these labels are exact.
            labels(i) = CInt(_fullScale * i / 5).ToString(CultureInfo.InvariantCulture)
        Next
        Return labels
    End Function

    ''' <summary>Applies a clock tick (test seam) and repaints if visuals changed.</summary>
    Friend Sub ApplyClockTick()
        ' Stopping first keeps a pending tick from running the update a second time.
        _expiryTimer.Stop()
        Dim beforeKey As String = VisualKey()
        Dim now As Date = Clock.Invoke()
        _hold.Tick(now)
        ArmExpiryTimer(now)
        If VisualKey() <> beforeKey Then Invalidate()
    End Sub

#End Region

#Region "Pure helpers (no instance state - used by tests)"

    ''' <summary>
    ''' Power full-scale that leaves head-room over the rated power.
    ''' <paramref name="ratedWatts"/> lifts the top of the scale 25 % above rated,
    ''' but never below the largest power seen; without a rating the largest power
    ''' seen so far is the basis, lifted 25 %. Never collapses below
    ''' <c>MinPowerScale</c> watts and never drops below <paramref name="currentScale"/>.
    ''' </summary>
    Friend Shared Function PowerFullScale(ByVal ratedWatts As Integer,
                                          ByVal maxSeenWatts As Double,
                                          ByVal currentScale As Integer) As Integer
        Dim basis As Double
        If ratedWatts > 0 Then
            ' With a rating, the largest reading is not lifted by the head-room. Rated 600 gives
            ' 750, which stays 750. A reading of 800 gives 800, which becomes 1000.
            basis = Math.Max(ratedWatts * RatedHeadroom, maxSeenWatts)
        Else
            ' Without a rating, 130 W seen gives 162.5, which becomes 200.
            basis = maxSeenWatts * RatedHeadroom
        End If
        ' Flooring at MinPowerScale before rounding keeps idle or tiny readings on a 100 W scale.
        Return Math.Max(currentScale, NiceCeiling(Math.Max(basis, MinPowerScale)))
    End Function

    ''' <summary>
    ''' Smallest "nice" value (1 / 1.5 / 2 / 2.5 / 3 / 4 / 5 / 6 / 7.5 / 10 x 10^n)
    ''' that is >= <paramref name="value"/>, so the power scale always shows a
    ''' round number of watts.
    ''' </summary>
    Friend Shared Function NiceCeiling(ByVal value As Double) As Integer
        ' Returning early also keeps zero and negative input away from Log10.
        If value <= 1.0 Then Return 1

        ' For 162.5, Log10 is about 2.21, so the magnitude is 100 and the mantissas are tried as
        ' 100, 150, 200, and so on.
        Dim magnitude As Double = Math.Pow(10.0, Math.Floor(Math.Log10(value)))
        For Each mantissa As Double In NiceMantissas
            Dim candidate As Double = mantissa * magnitude
            ' The tolerance lets an exact nice value still match despite floating-point error in
            ' magnitude.
            If candidate >= value - 0.000001 Then Return CInt(candidate)
        Next
        ' Values above 7.5 x magnitude roll into the next decade, so 800 becomes 1000.
        Return CInt(10.0 * magnitude)
    End Function

    ''' <summary>Text for one numeric readout (SWR s.s or power "nnn W").</summary>
    Private Function FormatReading(ByVal value As Double, ByVal zeroAsDash As Boolean) As String
        If _kind = AmpBargraphKind.Swr Then
            ' In SWR mode, zeroAsDash is ignored and anything under 1.0, including the 0 used for
            ' "no reading", shows a dash.
            Return If(value >= 1.0, value.ToString("F1", CultureInfo.InvariantCulture), "---")
        End If
        ' zeroAsDash is true only for the peak readout, so the live readout shows "0 W" while the
        ' peak shows a dash. CInt rounds half to even.
        Return If(value <= 0.0 AndAlso zeroAsDash, "---", $"{CInt(value)} W")
    End Function

    ''' <summary>Linear 0-1 position of <paramref name="value"/> on the current meter.</summary>
    Private Function Fraction(ByVal value As Double) As Double
        ' Power starts at 0 W on the left; SWR spans 1:1 at 0 % to 3:1 at 100 %.
        Dim f As Double
        If _kind = AmpBargraphKind.Swr Then
            ' 2.0 is the SwrMax - SwrMin span, so 2:1 maps to 0.5.
            f = (value - SwrMin) / 2.0
        Else
            ' Math.Max(1, ...) guards against division by zero.
            f = value / Math.Max(1, _fullScale)
        End If
        ' Readings past full scale fill the bar, and SWR below 1:1 lights nothing.
        Return Math.Max(0.0, Math.Min(1.0, f))
    End Function

    ''' <summary>
    ''' Number of lit segments for a bar filled up to the value - the block from the
    ''' left end up through the segment containing the value. A zero value lights
    ''' nothing.
    ''' </summary>
    Private Function SegmentsFor(ByVal value As Double) As Integer
        If value <= 0.0 Then Return 0
        ' The small epsilon keeps a value exactly on a segment boundary from lighting the next
        ' segment. On a 300 W scale, 100 W gives 10 segments, 101 W gives 11, and 1 W still lights
        ' one.
        Return Math.Max(0, Math.Min(SegmentCount,
                            CInt(Math.Ceiling(Fraction(value) * SegmentCount - 0.000001))))
    End Function

    ''' <summary>Lit/unlit colour pair for segment <paramref name="i"/> (see remarks).</summary>
    ''' <remarks>
    ''' Power mode: red for segments whose top lies above <see cref="RedFromWatts"/>
    ''' (when set), green otherwise. SWR mode: green below 1.5, amber to just under 2,
    ''' red from 2 up. Unlit always uses the off colour of the same band.
    ''' </remarks>
    Friend Function SegmentColors(ByVal i As Integer) As (Lit As Color, Unlit As Color)
        If _kind = AmpBargraphKind.Swr Then
            ' SWR segments are judged by their left edge. Segment 7 starts at 1.467 (green),
            ' segment 8 at 1.533 (amber) and segment 15 at exactly 2.0 (red).
            Dim value As Double = SwrMin + (SwrMax - SwrMin) * i / SegmentCount
            If value >= SwrRedFrom - 0.000001 Then Return (ClassRemoteControlV2Theme.LedRedOn, ClassRemoteControlV2Theme.LedRedOff)
            If value >= SwrAmberFrom - 0.000001 Then Return (ClassRemoteControlV2Theme.LedAmberOn, ClassRemoteControlV2Theme.LedAmberOff)
        Else
            ' Power segments are judged by their top edge. With a 500 W scale and RedFromWatts
            ' 400, segment 23 tops out at exactly 400 and stays green, while segment 24 (416.7 W)
            ' and everything above it are red.
            If _redFromWatts > 0 AndAlso CDbl(_fullScale) * (i + 1) / SegmentCount > _redFromWatts + 0.000001 Then
                Return (ClassRemoteControlV2Theme.LedRedOn, ClassRemoteControlV2Theme.LedRedOff)
            End If
        End If
        Return (ClassRemoteControlV2Theme.LedGreenOn, ClassRemoteControlV2Theme.LedGreenOff)
    End Function

    ''' <summary>Composite key of everything that can change the painted picture.</summary>
    Private Function VisualKey() As String
        ' _fullScale is part of the key because a rescale changes the scale labels and segment
        ' colours even when the texts and counts look unchanged. Kind and RedFromWatts are left
        ' out because their setters invalidate directly.
        Return $"{ValueText}|{PeakText}|{LitSegmentCount}|{PeakSegmentIndex}|{_fullScale}"
    End Function

    ''' <summary>
    ''' Re-arms the one-shot timer for the next peak-hold expiry / decay milestone,
    ''' floored at 50 ms (not started in the designer host).
    ''' </summary>
    Private Sub ArmExpiryTimer(ByVal now As Date)
        _expiryTimer.Stop()
        ' With nothing held, no milestone is pending and the timer stays stopped.
        If Not _hold.IsHolding Then Return

        Dim wait As Double = (_hold.HoldUntil - now).TotalMilliseconds
        ' The 20 ms lands the tick just after HoldUntil. The 50 ms floor also covers a HoldUntil
        ' already in the past. The cap is 60 s. Each tick re-arms the timer, so decay advances in
        ' steps.
        _expiryTimer.Interval = CInt(Math.Max(50.0, Math.Min(wait + 20.0, 60000.0)))
        If Not ClassDesignerHelper.IsInDesignerHost() Then _expiryTimer.Start()
    End Sub

    Private Sub OnExpiryTimerTick(ByVal sender As Object, ByVal e As EventArgs)
        ' A tick already queued can arrive after disposal.
        If Not IsDisposed Then ApplyClockTick()
    End Sub

#End Region

#Region "Paint"

    ''' <summary>Bounds of the lit/unlit LED bar.</summary>
    Private Function BarRectangle() As Rectangle
        ' At the default width of 428, the bar gets 218 px. The 60 px floor can push the readouts
        ' past the right edge on narrow controls.
        Dim barWidth As Integer = ClientSize.Width - CaptionWidth - ReadoutGap - ValueWidth - ReadoutGap - PeakWidth
        Return New Rectangle(CaptionWidth, BarTop, Math.Max(60, barWidth), BarHeight)
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim g As Graphics = e.Graphics
        Dim barArea As Rectangle = BarRectangle()
        Dim textFlags As TextFormatFlags = TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter

        ' Caption (left) and the two numeric readouts (right) are text, so they
        ' draw through TextRenderer.
        TextRenderer.DrawText(g, If(_kind = AmpBargraphKind.Swr, "SWR", "PWR"), _captionFont,
                              New Rectangle(0, 0, 32, TextRowHeight),
                              ClassRemoteControlV2Theme.EngravedDim, textFlags Or TextFormatFlags.Left)

        ' Black well behind the segments; the gaps between segments show it.
        g.FillRectangle(Brushes.Black, barArea)

        ' Each segment shows its lit colour when it is lit or holds the peak
        ' marker, otherwise its unlit colour.
        Dim r As Rectangle = New Rectangle(barArea.X + 1, barArea.Y + 1,
                                           barArea.Width - 2, barArea.Height - 2)
        ' This is the segment pitch including its gap. Adding one gap to the width makes the last
        ' segment end exactly at r.Right. A width of 216 gives about 7.27 px per segment.
        Dim lens As Double = (r.Width + SegmentGap) / SegmentCount
        Dim lit As Integer = LitSegmentCount
        Dim peak As Integer = PeakSegmentIndex
        For idx As Integer = 0 To SegmentCount - 1
            ' Each edge is computed from the index, so rounding error never accumulates across the
            ' bar.
            Dim segLeft As Integer = r.X + CInt(idx * lens)
            Dim segRight As Integer = r.X + CInt((idx + 1) * lens) - SegmentGap
            Dim colors As (Lit As Color, Unlit As Color) = SegmentColors(idx)
            Dim segColor As Color = If(idx < lit OrElse idx = peak, colors.Lit, colors.Unlit)
            Using brush As New SolidBrush(segColor)
                ' Every segment is at least 1 px wide, even on a very narrow bar.
                g.FillRectangle(brush, segLeft, r.Y, Math.Max(1, segRight - segLeft), r.Height)
            End Using
        Next
        ' A fine frame around the whole bar.
        Using outline As New Pen(ClassRemoteControlV2Theme.WellMutedText)
            ' DrawRectangle covers width + 1 pixels, so subtracting 1 keeps the frame inside
            ' barArea.
            g.DrawRectangle(outline, barArea.X, barArea.Y, barArea.Width - 1, barArea.Height - 1)
        End Using

        ' Scale numbers beneath the bar (evenly spaced; ends clamped).
        Dim labels As String() = ScaleLabels()
        For i As Integer = 0 To labels.Length - 1
            ' Six power labels give five intervals, and five SWR labels give four.
            Dim tickX As Integer = r.X + CInt(r.Width * i / (labels.Length - 1))
            Dim labelSize As Size = TextRenderer.MeasureText(g, labels(i), _scaleFont, Size.Empty,
                                                             TextFormatFlags.NoPadding)
            Dim x As Integer = tickX - labelSize.Width \ 2
            ' The end labels are clamped inside the bar instead of being centred on their ticks,
            ' so they are not cut off.
            If i = 0 Then x = barArea.X
            If i = labels.Length - 1 Then x = barArea.Right - labelSize.Width
            TextRenderer.DrawText(g, labels(i), _scaleFont, New Point(x, ScaleTop),
                                  ClassRemoteControlV2Theme.EngravedDim, TextFormatFlags.NoPadding)
        Next

        ' Instantaneous value (right) and the held PEAK readout (far right).
        Dim valueRect As New Rectangle(barArea.Right + ReadoutGap, 0, ValueWidth, TextRowHeight)
        TextRenderer.DrawText(g, ValueText, _valueFont, valueRect,
                              ClassRemoteControlV2Theme.EngravedLight,
                              textFlags Or TextFormatFlags.Right)
        Dim peakCaptionLeft As Integer = valueRect.Right + ReadoutGap
        Dim captionSize As Size = TextRenderer.MeasureText(g, "PEAK", _captionFont,
                                                           Size.Empty, TextFormatFlags.NoPadding)
        TextRenderer.DrawText(g, "PEAK", _captionFont,
                              New Rectangle(peakCaptionLeft, 0, captionSize.Width, TextRowHeight),
                              ClassRemoteControlV2Theme.EngravedDim, textFlags Or TextFormatFlags.Left)
        ' This leaves a 5 px gap between the PEAK caption and its value.
        Dim peakValueLeft As Integer = peakCaptionLeft + captionSize.Width + 5
        TextRenderer.DrawText(g, PeakText, _valueFont,
                              New Rectangle(peakValueLeft, 0, Math.Max(0, ClientSize.Width - peakValueLeft),
                                            TextRowHeight),
                              ClassRemoteControlV2Theme.EngravedLight,
                              textFlags Or TextFormatFlags.Left)
    End Sub

#End Region

#Region "Cleanup"

    Private Sub OnThemeChanged()
        If IsDisposed Then Return
        ' ThemeChanged may be raised on another thread, so the repaint is marshalled to the UI
        ' thread.
        If InvokeRequired Then
            ' Without a handle, BeginInvoke cannot be used, so the call is dropped. The next paint
            ' reads the theme colours afresh.
            If IsHandleCreated Then
                BeginInvoke(New Action(Sub() Invalidate()))
                Return
            End If
        Else
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' The theme event is shared, so without this it would keep the disposed control
            ' reachable.
            RemoveHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
            _expiryTimer.Stop()
            RemoveHandler _expiryTimer.Tick, AddressOf OnExpiryTimerTick
            _expiryTimer.Dispose()
            _valueFont.Dispose()
            _captionFont.Dispose()
            _scaleFont.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
End Namespace
