' Draws a live header for a transmit session: a status strip with a coloured phase lamp, the phase
' name, a progress channel, elapsed-over-budget seconds and WPM, and below it either a row of
' result tiles or one message line. Callers push state through Phase, SetClock, Tiles, Message and
' ContentRightInset, and each setter invalidates so the next paint picks the change up.
' PreferredContentHeight measures the same three fonts and spacings OnPaint uses, so a host can
' size the control to fit. The right-hand readouts are laid out right to left, and the progress
' channel takes whatever width is left between them and the phase name. A shared palette class
' maps theme colours onto display roles and supplies the rounded-well and text-run helpers the
' header draws with.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Namespace CW1
''' <summary>Tx-live-results header. One control draws two stacked strips: a
''' status band (phase lamp and phase name, WPM, elapsed / budget with a
''' progress channel) and, below it, a row of result tiles or one centered
''' message line. It is DPI-aware and themed through ClassRemoteControlV2Theme.</summary>
Public Class ClassTxLiveResultsHeader
    Inherits Control

    ''' <summary>
    ''' Shown as the band's first text run and also picks the lamp colour in OnPaint.
    ''' </summary>
    Private _phase As String = "Training"
    Private _elapsedSeconds As Double
    ''' <summary>
    ''' Starts at 60 and SetClock keeps it at least 1, so the elapsed/total ratio in OnPaint never
    ''' divides by zero.
    ''' </summary>
    Private _totalSeconds As Integer = 60
    Private _wpm As Integer
    ''' <summary>
    ''' The getter hands out this same list, so items added or removed through it appear only after
    ''' something else triggers a repaint.
    ''' </summary>
    Private _tiles As List(Of TxLiveTile) = New List(Of TxLiveTile)
    Private _message As String = ""
    Private _contentRightInset As Integer

    Public Sub New()
        ' Double-buffered user painting keeps the redraws from flickering, and ResizeRedraw is
        ' needed because the whole layout is derived from Width and Height.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Phase As String
        Get
            Return _phase
        End Get
        Set(value As String)
            ' Null becomes an empty string, so the lamp comparisons and DrawRun never see null; an
            ' empty phase draws the lamp with no name.
            _phase = If(value Is Nothing, "", value)
            Invalidate()
        End Set
    End Property

    ''' <summary>Sets the status band's three scalars in one call. Pass 0 for the
    ''' WPM when it has not been measured yet; it then reads &quot;-- WPM&quot;.</summary>
    Public Sub SetClock(elapsedSeconds As Double, totalSeconds As Integer,
                        wpm As Integer)
        ' Negative inputs are clamped: elapsed and WPM to 0, total to 1; e.g. SetClock(-3, 0, -1)
        ' shows "0.0 s / 1 s" and "-- WPM".
        _elapsedSeconds = Math.Max(0, elapsedSeconds)
        _totalSeconds = Math.Max(1, totalSeconds)
        _wpm = Math.Max(0, wpm)
        Invalidate()
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Tiles As List(Of TxLiveTile)
        Get
            Return _tiles
        End Get
        Set(value As List(Of TxLiveTile))
            ' Nothing resets to an empty list, which OnPaint treats as zero tiles.
            _tiles = If(value, New List(Of TxLiveTile))
            Invalidate()
        End Set
    End Property

    ' Non-empty: the tiles are replaced by one centered message line. The header
    ' keeps its full height while this shows.
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Message As String
        Get
            Return _message
        End Get
        Set(value As String)
            ' Any non-empty string switches the lower strip from tiles to this message on the next
            ' paint.
            _message = If(value Is Nothing, "", value)
            Invalidate()
        End Set
    End Property

    ''' <summary>Width kept free on the right, so the status band and tiles are
    ''' laid out over the content area rather than the full control width.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ContentRightInset As Integer
        Get
            Return _contentRightInset
        End Get
        Set(value As Integer)
            value = Math.Max(0, value)
            ' Invalidates only on a real change, so a host setting the same inset on every layout
            ' pass causes no extra repaints.
            If value <> _contentRightInset Then
                _contentRightInset = value
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Converts a 96-DPI design size to device pixels and rounds; at 144 DPI, Scale1(12) gives 18
    ''' and Scale1(6) gives 9.
    ''' </summary>
    Private Function Scale1(value As Single) As Integer
        Return CInt(Math.Round(value * DeviceDpiOf(Me) / 96.0F))
    End Function

    Public Function PreferredContentHeight() As Integer
        Using status = New Font("Segoe UI", 9.75F),
              tag = New Font("Segoe UI", 8.25F),
              value = New Font("Segoe UI", 15, FontStyle.Bold)
            ' "Ag" is measured to get a line height that covers both ascenders and descenders.
            Dim statusH As Integer = TextRenderer.MeasureText("Ag", status).Height + Scale1(12)
            Dim cellsH As Integer = TextRenderer.MeasureText("Ag", tag).Height * 2 +
                TextRenderer.MeasureText("Ag", value).Height + Scale1(14)
            ' The spacing mirrors OnPaint: top 8, band padding 12, gap 10, tile padding 14 and
            ' bottom 8, which at 96 DPI adds 52 px on top of four text-line heights.
            Return Scale1(8) + statusH + Scale1(10) + cellsH + Scale1(8)
        End Using
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        Using status = New Font("Segoe UI", 9.75F),
              tag = New Font("Segoe UI", 8.25F),
              value = New Font("Segoe UI", 15, FontStyle.Bold)

            Dim pad = Scale1(12)
            ' The same fonts as PreferredContentHeight; if either side's sizes change, the header
            ' stops fitting its content.
            Dim statusH As Integer = TextRenderer.MeasureText(g, "Ag", status).Height
            ' Inset on the right keeps the band clear of the host's overlay
            ' and centers the text over the panel's content.
            Dim contentRight As Integer = Width - _contentRightInset

            ' one status band across the content width, text centered vertically
            Dim statusBand = New Rectangle(pad, Scale1(8), contentRight - 2 * pad, statusH + Scale1(12))
            ClassTxLiveResultsPalette.DrawWell(g, statusBand, Scale1(6))
            ' Vertical offset that centers one status-font line in the band; every run in the band
            ' uses it.
            Dim ty As Integer = statusBand.Y + (statusBand.Height - statusH) \ 2

            ' phase readout / running lamp at the head
            Dim lampD As Integer = Scale1(10)
            ' "Competition" is matched ignoring case, while "Ready" and "Warm Up" must match
            ' exactly; any other phase gets the muted lamp.
            Dim lampColor As Color = If(String.Equals(_phase, "Competition", StringComparison.OrdinalIgnoreCase), ClassTxLiveResultsPalette.Running,
                If(_phase = "Ready" OrElse _phase = "Warm Up", ClassTxLiveResultsPalette.Amber, ClassTxLiveResultsPalette.Muted))
            Using lampBrush = New SolidBrush(lampColor)
                g.FillEllipse(lampBrush, statusBand.X + Scale1(10), statusBand.Y + (statusBand.Height - lampD) \ 2, lampD, lampD)
            End Using
            ' Text starts after a 10-px left margin, the lamp and an 8-px gap; the next line
            ' advances x past the phase name, so x marks where the name ends.
            Dim x As Integer = statusBand.X + Scale1(10) + lampD + Scale1(8)
            x += ClassTxLiveResultsPalette.DrawRun(g, _phase, status, ClassTxLiveResultsPalette.Text, x, ty)

            ' WPM at the right end
            Dim wpmText As String = If(_wpm > 0, $"{_wpm} WPM", "-- WPM")
            ' rx is a cursor that walks leftward from the band's right edge as each readout is
            ' placed.
            Dim rx As Integer = statusBand.Right - Scale1(12)
            Dim wpmW As Integer = ClassTxLiveResultsPalette.Measure(g, wpmText, status)
            ClassTxLiveResultsPalette.DrawRun(g, wpmText, status, ClassTxLiveResultsPalette.Amber, rx - wpmW, ty)
            Dim unitW As Integer = ClassTxLiveResultsPalette.Measure(g, "Speed ", status)
            ClassTxLiveResultsPalette.DrawRun(g, "Speed ", status, ClassTxLiveResultsPalette.Muted, rx - wpmW - unitW, ty)
            ' After the "Speed" label and value, a 22-px gap separates the speed readout from the
            ' elapsed readout.
            rx -= wpmW + unitW + Scale1(22)

            ' elapsed-of-budget readout to the left of the speed
            Dim elapsedText As String = $" / {_totalSeconds} s"
            ' Invariant culture keeps the decimal point a dot whatever the locale; 12.345 seconds
            ' reads "12.3 s".
            Dim valueText As String = _elapsedSeconds.ToString("0.0", System.Globalization.CultureInfo.InvariantCulture) & " s"
            Dim secW As Integer = ClassTxLiveResultsPalette.Measure(g, elapsedText, status)
            ClassTxLiveResultsPalette.DrawRun(g, elapsedText, status, ClassTxLiveResultsPalette.Muted, rx - secW, ty)
            Dim valW As Integer = ClassTxLiveResultsPalette.Measure(g, valueText, status)
            ClassTxLiveResultsPalette.DrawRun(g, valueText, status, ClassTxLiveResultsPalette.Amber, rx - secW - valW, ty)

            ' progress channel fills left-to-right against the budget
            Dim chanX As Integer = x + Scale1(20)
            ' The channel runs from 20 px past the phase name to 14 px before the elapsed value.
            Dim chanR As Integer = rx - secW - valW - Scale1(14)
            ' When the readouts leave no room, for example in a narrow control, the channel is
            ' skipped entirely.
            If chanR > chanX Then
                Dim chanH As Integer = Scale1(6)
                Dim chanY As Integer = statusBand.Y + (statusBand.Height - chanH) \ 2
                Using chBrush = New SolidBrush(ClassRemoteControlV2Theme.PanelBase), fillBrush = New SolidBrush(ClassTxLiveResultsPalette.Amber)
                    g.FillRectangle(chBrush, chanX, chanY, chanR - chanX, chanH)
                    ' Fill is the elapsed/budget ratio capped at 1; 30 s of 60 s on a 200-px
                    ' channel fills 100 px, and overtime stays full.
                    Dim fillW As Integer = CInt((chanR - chanX) * Math.Min(1.0, _elapsedSeconds / _totalSeconds))
                    If fillW > 0 Then g.FillRectangle(fillBrush, chanX, chanY, fillW, chanH)
                End Using
            End If

            ' row of tiles below the status band -- or one centered message
            Dim y As Integer = statusBand.Bottom + Scale1(10)
            ' Height left for the lower strip after the band and an 8-px bottom margin; a control
            ' only tall enough for the band stops drawing here.
            Dim availH As Integer = Height - y - Scale1(8)
            If availH <= 0 Then Exit Sub
            ' The message takes the whole strip, and tiles are not drawn at all while it is set.
            If _message.Length > 0 Then
                Dim mb = New Rectangle(pad, y, contentRight - 2 * pad, availH)
                ClassTxLiveResultsPalette.DrawWell(g, mb, Scale1(6))
                TextRenderer.DrawText(g, _message, status, mb, ClassTxLiveResultsPalette.Muted,
                    TextFormatFlags.VerticalCenter Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix)
                Exit Sub
            End If

            ' Clamping the count to 1 keeps the width division below from dividing by zero when
            ' the list is empty; the loop then draws nothing.
            Dim n As Integer = Math.Max(1, _tiles.Count)
            Dim gap As Integer = Scale1(9)
            ' Equal tile widths after the gaps; with a 600-px content width, 12-px pad, 9-px gap
            ' and 3 tiles: (600 − 24 − 18) \ 3 = 186 px.
            Dim tw As Integer = (contentRight - 2 * pad - gap * (n - 1)) \ n
            Dim tagH As Integer = TextRenderer.MeasureText(g, "Ag", tag).Height
            Dim valueH As Integer = TextRenderer.MeasureText(g, "Ag", value).Height

            For t = 0 To _tiles.Count - 1
                Dim tile = _tiles(t)
                ' Tiles run left to right at a stride of one tile width plus one gap, each taking
                ' the full available height.
                Dim r = New Rectangle(pad + t * (tw + gap), y, tw, availH)
                ClassTxLiveResultsPalette.DrawWell(g, r, Scale1(6))
                Dim inset As Integer = r.X + Scale1(10)
                Dim valueColor As Color = If(tile.Alert, ClassTxLiveResultsPalette.ErrorRed, ClassTxLiveResultsPalette.Amber)
                ' Clipping to the tile keeps long captions or values from spilling into
                ' neighbours; ResetClip below restores full drawing before the next tile.
                g.SetClip(r)
                ClassTxLiveResultsPalette.DrawRun(g, tile.Caption, tag, ClassTxLiveResultsPalette.Muted, inset, r.Y + Scale1(5))
                ClassTxLiveResultsPalette.DrawRun(g, tile.Value, value, valueColor, inset, r.Y + Scale1(5) + tagH)
                ' The detail line turns red along with the value when the tile is in alert, and
                ' stays muted otherwise.
                ClassTxLiveResultsPalette.DrawRun(g, tile.Detail, tag, If(tile.Alert, valueColor, ClassTxLiveResultsPalette.Muted),
                    inset, r.Y + Scale1(5) + tagH + valueH)
                g.ResetClip()
            Next
        End Using
    End Sub
End Class

''' <summary>Instrument-panel palette for the tx live-results strips. The colours
''' are taken from <see cref="ClassRemoteControlV2Theme"/> and aliased onto
''' instrument roles here rather than duplicated, so they follow the theme.
''' State / sent-kind / tone colour mapping and the shared drawing helpers live
''' here too.</summary>
Friend NotInheritable Class ClassTxLiveResultsPalette
    Private Sub New()
    End Sub

    ' ===== identity roles ----------------------------------------------------
    Friend Shared ReadOnly Property Well As Color
        Get
            Return ClassRemoteControlV2Theme.ReadoutWell
        End Get
    End Property

    Friend Shared ReadOnly Property WellBorder As Color
        Get
            Return ClassRemoteControlV2Theme.CardBorder
        End Get
    End Property

    Friend Shared ReadOnly Property Correct As Color
        Get
            Return ClassRemoteControlV2Theme.EngravedDim
        End Get
    End Property

    Friend Shared ReadOnly Property Pending As Color
        Get
            Return ClassRemoteControlV2Theme.ButtonText
        End Get
    End Property

    Friend Shared ReadOnly Property ErrorRed As Color
        Get
            Return ClassRemoteControlV2Theme.LedRedOn
        End Get
    End Property

    Friend Shared ReadOnly Property Uncredited As Color
        Get
            ' The only role here given as a fixed colour instead of being read from the theme.
            Return Color.FromArgb(255, 170, 160)
        End Get
    End Property

    Friend Shared ReadOnly Property Amber As Color
        Get
            Return ClassRemoteControlV2Theme.DigitActive
        End Get
    End Property

    Friend Shared ReadOnly Property Muted As Color
        Get
            Return ClassRemoteControlV2Theme.WellMutedText
        End Get
    End Property

    Friend Shared ReadOnly Property Text As Color
        Get
            Return ClassRemoteControlV2Theme.ButtonText
        End Get
    End Property

    Friend Shared ReadOnly Property Running As Color
        Get
            Return ClassRemoteControlV2Theme.LedGreenOn
        End Get
    End Property

    ' ===== state / sent-kind / tone -> colour ---------------------------------
    Friend Shared Function ForState(state As TxLiveCharState) As Color
        ' Wrong and Skipped share the error colour, and any state not listed falls back to
        ' Pending.
        Select Case state
            Case TxLiveCharState.Correct : Return Correct
            Case TxLiveCharState.Wrong, TxLiveCharState.Skipped : Return ErrorRed
            Case TxLiveCharState.Uncredited : Return Uncredited
            Case Else : Return Pending
        End Select
    End Function

    Friend Shared Function ForSent(kind As TxLiveSentKind) As Color
        Select Case kind
            ' Withdrawn sends are drawn like correct ones, and Missing like wrong ones.
            Case TxLiveSentKind.Correct, TxLiveSentKind.Withdrawn : Return Correct
            Case TxLiveSentKind.Wrong, TxLiveSentKind.Missing : Return ErrorRed
            Case TxLiveSentKind.Uncredited : Return Uncredited
            Case TxLiveSentKind.Replay : Return Amber
            Case Else : Return [Text]
        End Select
    End Function

    Friend Shared Function ForTone(tone As TxLiveTone) As Color
        Select Case tone
            Case TxLiveTone.Error : Return ErrorRed
            Case TxLiveTone.Warning : Return Amber
            Case TxLiveTone.Uncredited : Return Uncredited
            ' Muted and Withdrawn tones reuse the Correct colour, which comes from the theme's dim
            ' engraved text.
            Case TxLiveTone.Muted, TxLiveTone.Withdrawn : Return Correct
            Case Else : Return [Text]
        End Select
    End Function

    ' ===== shared drawing helpers --------------------------------------------
    Friend Shared Function RoundRect(bounds As Rectangle, radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath
        ' The corner arc diameter is twice the radius, but never less than 2, so a radius of 0
        ' still yields a valid path; radius 6 gives 12-px arcs.
        Dim d As Integer = Math.Max(2, radius * 2)
        path.AddArc(bounds.X, bounds.Y, d, d, 180, 90)
        path.AddArc(bounds.Right - d, bounds.Y, d, d, 270, 90)
        path.AddArc(bounds.Right - d, bounds.Bottom - d, d, d, 0, 90)
        path.AddArc(bounds.X, bounds.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    Friend Shared Sub DrawWell(g As Graphics, bounds As Rectangle, radius As Integer,
                               Optional border As Color? = Nothing)
        ' When no border colour is passed, the theme's card border is used.
        Using path = RoundRect(bounds, radius),
              fill = New SolidBrush(Well),
              edge = New Pen(If(border, WellBorder), 1)
            g.FillPath(fill, path)
            g.DrawPath(edge, path)
        End Using
    End Sub

    ''' <summary>Draws one string run and returns its rendered width so callers
    ''' can lay text in different fonts side by side in a row.</summary>
    Friend Shared Function DrawRun(g As Graphics, value As String, font As Font,
                                   color As Color, x As Integer, y As Integer) As Integer
        ' Null or empty text draws nothing and returns 0, so a caller adding the result to x does
        ' not move the cursor.
        If String.IsNullOrEmpty(value) Then Return 0
        TextRenderer.DrawText(g, value, font, New Point(x, y), color,
            TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix)
        ' Measured with the same flags used for drawing, so the returned width matches what was
        ' painted and the next run can start right after it.
        Return TextRenderer.MeasureText(g, value, font, Size.Empty,
            TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix).Width
    End Function

    Friend Shared Function Measure(g As Graphics, value As String, font As Font) As Integer
        ' Uses the same flags as DrawRun, so right-aligned runs placed at rx − width end exactly
        ' at rx.
        If String.IsNullOrEmpty(value) Then Return 0
        Return TextRenderer.MeasureText(g, value, font, Size.Empty,
            TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix).Width
    End Function
End Class
End Namespace
