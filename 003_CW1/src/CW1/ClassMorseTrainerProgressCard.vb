Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Globalization
Imports System.Windows.Forms

Namespace CW1

    ''' <summary>
    ''' Drawn "Your progress" card for the Morse Trainer: a lesson progress ring with
    ''' a small stat list, plus a compact grid of every character learned so far as a
    ''' dashboard tile. Each tile shows its character and an accuracy stripe along the
    ''' bottom edge whose colour bands the character's Koch accuracy. The card is a pure
    ''' view over a <see cref="ClassMorseTrainerProgressSummary"/> the page builds from
    ''' the trainer profile, painted by hand so it sits naturally in the trainer's drawn
    ''' layout rather than as a composed native control.
    ''' </summary>
    Public Class ClassMorseTrainerProgressCard
        Inherits Control

        ' ---- Geometry ----------------------------------------------------------
        Private Const Pad As Integer = 14
        Private Const RingSize As Integer = 76
        Private Const RingStroke As Single = 7.0F
        Private Const RingGap As Integer = 16
        Private Const StatsGap As Integer = 26
        Private Const StatRowHeight As Integer = 24
        Private Const TileWidth As Integer = 24
        Private Const TileHeight As Integer = 26
        Private Const TileGap As Integer = 4
        Private Const HeadHeight As Integer = 16
        Private Const HeadGap As Integer = 6
        Private Const LegendSwatch As Integer = 7

        ' ---- Fonts (one constant set for both themes) ---------------------------
        Private ReadOnly _ringFont As Font = New Font("Segoe UI", 22.0F, FontStyle.Bold, GraphicsUnit.Pixel)
        Private ReadOnly _ringSmallFont As Font = New Font("Segoe UI", 11.0F, FontStyle.Regular, GraphicsUnit.Pixel)
        Private ReadOnly _valueFont As Font = New Font("Segoe UI Semibold", 15.0F, FontStyle.Regular, GraphicsUnit.Pixel)
        Private ReadOnly _labelFont As Font = New Font("Segoe UI", 12.0F, FontStyle.Regular, GraphicsUnit.Pixel)
        Private ReadOnly _tileFont As Font = New Font("Consolas", 13.0F, FontStyle.Bold, GraphicsUnit.Pixel)

        Private _summary As ClassMorseTrainerProgressSummary

        ' Legend entries (severity keys); the label is the band's easily spotted floor.
        Private Shared ReadOnly LegendItems As (ClassMorseTrainerProgressSummary.AccuracyBand, String)() = {
            (ClassMorseTrainerProgressSummary.AccuracyBand.Good, "≥ 90 %"),
            (ClassMorseTrainerProgressSummary.AccuracyBand.Fair, "≥ 70 %"),
            (ClassMorseTrainerProgressSummary.AccuracyBand.Weak, "< 70 %")}

        ''' <summary>Creates a progress card with no summary -- it paints nothing until one is set.</summary>
        Public Sub New()
            ' OptimizedDoubleBuffer with AllPaintingInWmPaint stops the hand-painted card
            ' flickering. ResizeRedraw is needed because tile wrapping depends on the width.
            ' SupportsTransparentBackColor must be set before the transparent BackColor below, or
            ' WinForms rejects that colour.
            Me.SetStyle((ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                         ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor), True)
            Me.TabStop = False
            Me.BackColor = Color.Transparent
            Me.AccessibleName = "Your progress"
            Me.AccessibleRole = AccessibleRole.Grouping
            ' The theme event is shared, so it holds a reference to this control until Dispose
            ' removes the handler.
            AddHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                RemoveHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
                ' The control owns these fonts and is their only disposer.
                _ringFont.Dispose()
                _ringSmallFont.Dispose()
                _valueFont.Dispose()
                _labelFont.Dispose()
                _tileFont.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        Private Sub OnThemeChanged()
            If Me.IsDisposed Then Exit Sub
            ' ThemeChanged may be raised off the UI thread, so Invalidate is marshalled onto the
            ' control's own thread.
            If Me.InvokeRequired Then
                Try
                    Me.BeginInvoke(DirectCast(Sub() Me.Invalidate(), Action))
                Catch ex As Exception
                    ' Ignore -- control is being disposed.
                End Try
            Else
                Me.Invalidate()
            End If
        End Sub

        ''' <summary>The progress snapshot to draw, or nothing when there is no history to preview.</summary>
        Public Property Summary As ClassMorseTrainerProgressSummary
            Get
                Return _summary
            End Get
            Set(value As ClassMorseTrainerProgressSummary)
                ' The card never resizes itself; after a new summary the host must read
                ' PreferredCardHeight again.
                _summary = value
                ' Expose the card's meaning to accessibility clients.
                Me.AccessibleDescription = If(value Is Nothing, "",
                    $"Lesson {value.Lesson} of {value.LessonCount}, {value.PracticeTime} practiced, " &
                    $"{value.DaysValue} {value.DaysLabel}, {value.LastAccuracy} last session, " &
                    $"{value.Characters.Count} characters learned")
                Me.Invalidate()
            End Set
        End Property

        ' ---- Layout helpers ------------------------------------------------------
        Private Function StatsWidth() As Integer
            ' StatRows dereferences the summary, so the no-summary case must return before it.
            If _summary Is Nothing Then Return 0
            Dim rows()() As String = StatRows()
            Dim w As Integer = 0
            For Each r In rows
                w = Math.Max(w, MeasureRow(r(0), r(1)))
            Next
            Return w
        End Function

        ''' <summary>
        ''' The paint code lays out exactly three rows (3 * StatRowHeight), so adding a row means
        ''' changing the centring there too.
        ''' </summary>
        Private Function StatRows() As String()()
            Return New String()() {
                New String() {_summary.PracticeTime, "practiced"},
                New String() {_summary.DaysValue, _summary.DaysLabel},
                New String() {_summary.LastAccuracy, "last session"}}
        End Function

        Private Function MeasureRow(value As String, label As String) As Integer
            Dim flags As TextFormatFlags = TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine
            ' The 6 px value-to-label gap must match the +6 used when the label is drawn in
            ' OnPaint.
            Return TextRenderer.MeasureText(value, _valueFont, Size.Empty, flags).Width + 6 +
                   TextRenderer.MeasureText(label, _labelFont, Size.Empty, flags).Width
        End Function

        ' The (x, width) span the letter tiles may occupy, right of the fixed stats.
        Private Function TileArea() As (X As Integer, Width As Integer)
            ' Tiles start after the ring and the widest stat row. Example: stats 100 px gives
            ' tileX = 14+76+16+100+26 = 232, and a 400 px card leaves 400-14-232 = 154 px. The
            ' width never drops below one tile.
            Dim tileX As Integer = Pad + RingSize + RingGap + StatsWidth() + StatsGap
            Return (tileX, Math.Max(TileWidth, Me.Width - Pad - tileX))
        End Function

        Private Function TilesPerRow() As Integer
            ' The extra TileGap allows for no gap after the last tile: (154+4) \ (24+4) = 5 tiles.
            ' There is always at least one tile per row.
            Return Math.Max(1, (TileArea().Width + TileGap) \ (TileWidth + TileGap))
        End Function

        ''' <summary>The height the card wants at the current width -- tall enough for a wrapped tile grid.</summary>
        Public Function PreferredCardHeight() As Integer
            ' 104 = 2 * Pad + RingSize, the height of the ring alone.
            If _summary Is Nothing Then Return 104
            ' Example: 12 characters at 5 per row gives Ceiling(2.4) = 3 rows, so 16+6+3*26+2*4 =
            ' 108 px of tiles and a card height of 136. Zero characters still counts as one row.
            Dim rows As Integer = Math.Max(1, CInt(Math.Ceiling(_summary.Characters.Count / CDbl(TilesPerRow()))))
            Dim tilesHeight As Integer = HeadHeight + HeadGap + rows * TileHeight + (rows - 1) * TileGap
            Return 2 * Pad + Math.Max(RingSize, tilesHeight)
        End Function

        ''' <summary>The width the card needs so its fixed ring and stats fit without the tile grid squeezing.</summary>
        Friend Function MinimumContentWidth() As Integer
            ' The tile area must fit the header label and the legend with 12 px between them. Only
            ' this reserves that room; narrower, the legend can overlap the label.
            Return Pad + RingSize + RingGap + StatsWidth() + StatsGap +
                   Math.Max(LegendWidth() + HeadLabelWidth() + 12, TileWidth) + Pad
        End Function

        Private Function HeadLabel() As String
            Return If(_summary IsNot Nothing, $"{_summary.Characters.Count} characters learned", "")
        End Function

        Private Function HeadLabelWidth() As Integer
            Return TextRenderer.MeasureText(HeadLabel(), _labelFont, Size.Empty, TextFormatFlags.NoPadding).Width
        End Function

        Private Function LegendWidth() As Integer
            Dim w As Integer = 0
            For Each item In LegendItems
                ' The 20 px per item is the 10 px before and 10 px after each swatch in OnPaint;
                ' both must change together.
                w += 20 + TextRenderer.MeasureText(item.Item2, _labelFont, Size.Empty, TextFormatFlags.NoPadding).Width
            Next
            Return w
        End Function

        ' The semantic severity colour for a band -- green / amber / red.
        Private Shared Function BandColor(band As ClassMorseTrainerProgressSummary.AccuracyBand) As Color
            Select Case band
                Case ClassMorseTrainerProgressSummary.AccuracyBand.Good
                    Return ClassRemoteControlV2Theme.StatusGreenText
                Case ClassMorseTrainerProgressSummary.AccuracyBand.Fair
                    Return ClassRemoteControlV2Theme.StatusAmberText
                Case ClassMorseTrainerProgressSummary.AccuracyBand.Weak
                    Return ClassRemoteControlV2Theme.StatusRedText
                Case Else ' Unseen: an empty divider-strong.
                    Return ClassRemoteControlV2Theme.SurfaceDividerStrong
            End Select
        End Function

        ''' <summary>
        ''' The radius must be no more than half of either side, or the arcs overlap. Corners run
        ''' clockwise from top-left.
        ''' </summary>
        Private Shared Function RoundedRect(r As Rectangle, radius As Integer) As GraphicsPath
            Dim gp As New GraphicsPath()
            Dim d As Integer = radius * 2
            gp.AddArc(r.X, r.Y, d, d, 180, 90)
            gp.AddArc(r.Right - d, r.Y, d, d, 270, 90)
            gp.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
            gp.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
            gp.CloseFigure()
            Return gp
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' Without a summary the card stays blank. Below 2 px the Width-1 and Height-1 outline
            ' would be degenerate.
            If _summary Is Nothing OrElse Me.Width < 2 OrElse Me.Height < 2 Then Exit Sub

            Dim g As Graphics = e.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
            Dim flags As TextFormatFlags = TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine

            ' Card fill + 1px border.
            Using face As New SolidBrush(ClassRemoteControlV2Theme.CardFace),
                  line As New Pen(ClassRemoteControlV2Theme.CardBorder)
                ' Width-1 and Height-1 keep the 1 px border's right and bottom edges inside the
                ' client area.
                Using card As GraphicsPath = RoundedRect(New Rectangle(0, 0, Me.Width - 1, Me.Height - 1), 10)
                    g.FillPath(face, card)
                    g.DrawPath(line, card)
                End Using
            End Using

            Dim contentTop As Integer = (Me.Height - RingSize) \ 2 ' vertical band shared by ring and stats

            ' The lesson ring: a dim track + an accent arc sweeping the completed fraction.
            Dim ringBox As New RectangleF(Pad + 3.5F, contentTop + 3.5F, RingSize - RingStroke, RingSize - RingStroke)
            ' The ring box is inset by half the stroke (7 / 2 = 3.5) on each side. The pen is
            ' centred on the path, so this keeps the 7 px ring inside the 76 px square.
            Using track As New Pen(ClassRemoteControlV2Theme.SurfaceDividerStrong, RingStroke),
                  arc As New Pen(ClassRemoteControlV2Theme.AccentColor, RingStroke) With {
                      .StartCap = LineCap.Round, .EndCap = LineCap.Round}
                g.DrawEllipse(track, ringBox)
                ' The sweep starts at 12 o'clock (-90°) and runs clockwise. Lesson 11 of 41 gives
                ' 10/41 * 360 ≈ 87.8°.
                Dim sweep As Single = CSng(360.0 * _summary.PassedFraction)
                ' Lesson 1 has fraction 0. Skipping tiny sweeps stops the round caps drawing a
                ' stray dot.
                If sweep > 0.5F Then g.DrawArc(arc, ringBox, -90.0F, sweep)
            End Using

            ' Ring text block -- the lesson number with a small "of N" beneath it -- centred in the ring as one stacked block.
            Dim ringRect As New Rectangle(Pad, contentTop, RingSize, RingSize)
            Dim numText As String = _summary.Lesson.ToString(CultureInfo.InvariantCulture)
            Dim numSize As Size = TextRenderer.MeasureText(numText, _ringFont, Size.Empty, flags)
            Dim ofText As String = $"of {_summary.LessonCount}"
            Dim ofSize As Size = TextRenderer.MeasureText(ofText, _ringSmallFont, Size.Empty, flags)
            ' This centres the number and the "of N" line together as one block inside the 76 px
            ' ring.
            Dim blockTop As Integer = ringRect.Top + (RingSize - numSize.Height - ofSize.Height) \ 2
            TextRenderer.DrawText(g, _summary.Lesson.ToString(CultureInfo.InvariantCulture), _ringFont,
                New Rectangle(ringRect.Left, blockTop, RingSize, numSize.Height),
                ClassRemoteControlV2Theme.TextStrong, flags Or TextFormatFlags.HorizontalCenter)
            TextRenderer.DrawText(g, ofText, _ringSmallFont,
                New Rectangle(ringRect.Left, blockTop + numSize.Height, RingSize, ofSize.Height),
                ClassRemoteControlV2Theme.EngravedLight, flags Or TextFormatFlags.HorizontalCenter)

            ' Stats: small value over small-engraved label rows.
            Dim statsX As Integer = Pad + RingSize + RingGap
            ' The three stat rows are centred vertically on the card.
            Dim statsY As Integer = (Me.Height - 3 * StatRowHeight) \ 2
            For Each r In StatRows()
                Dim vSize As Size = TextRenderer.MeasureText(r(0), _valueFont, Size.Empty, flags)
                Dim lSize As Size = TextRenderer.MeasureText(r(1), _labelFont, Size.Empty, flags)
                Dim vy As Integer = statsY + (StatRowHeight - vSize.Height) \ 2
                TextRenderer.DrawText(g, r(0), _valueFont, New Point(statsX, vy), ClassRemoteControlV2Theme.TextStrong, flags)
                ' The smaller label's bottom is aligned 1 px above the value's bottom, so both
                ' read on one line.
                TextRenderer.DrawText(g, r(1), _labelFont,
                    New Point(statsX + vSize.Width + 6, vy + vSize.Height - lSize.Height - 1),
                    ClassRemoteControlV2Theme.EngravedLight, flags)
                statsY += StatRowHeight
            Next

            ' The learned-characters grid: a small summary header above a wrapped row of dashboard tiles.
            Dim area = TileArea()
            Dim perRow As Integer = TilesPerRow()
            ' This must stay the same formula as PreferredCardHeight, or the grid outgrows the
            ' height the card asked for.
            Dim rowCount As Integer = Math.Max(1, CInt(Math.Ceiling(_summary.Characters.Count / CDbl(perRow))))
            Dim blockHeight As Integer = HeadHeight + HeadGap + rowCount * TileHeight + (rowCount - 1) * TileGap
            ' At the preferred height, when the tiles are taller than the ring this puts the
            ' header at exactly Pad.
            Dim headTop As Integer = (Me.Height - blockHeight) \ 2
            TextRenderer.DrawText(g, HeadLabel(), _labelFont,
                New Rectangle(area.X, headTop, area.Width, HeadHeight),
                ClassRemoteControlV2Theme.EngravedLight, flags Or TextFormatFlags.VerticalCenter)

            ' Legend: a swatch + floor label per band, right-aligned at the area's top-right.
            Dim lx As Integer = area.X + area.Width - LegendWidth()
            For Each item In LegendItems
                lx += 10
                Using swatch As New SolidBrush(BandColor(item.Item1))
                    g.FillRectangle(swatch, lx, headTop + 4, LegendSwatch, LegendSwatch)
                End Using
                lx += 10
                Dim textWidth As Integer = TextRenderer.MeasureText(item.Item2, _labelFont, Size.Empty, TextFormatFlags.NoPadding).Width
                TextRenderer.DrawText(g, item.Item2, _labelFont, New Rectangle(lx, headTop, textWidth + 2, HeadHeight),
                    ClassRemoteControlV2Theme.EngravedLight, flags Or TextFormatFlags.VerticalCenter)
                lx += textWidth
            Next

            ' Tiles, in learning order. Each carries its character as the caption and an
            ' accuracy stripe along the bottom edge in its accuracy's severity colour.
            ' The most recently learned character is outlined in accent as a "current" cue.
            Dim tileTop As Integer = headTop + HeadHeight + HeadGap
            Using face As New SolidBrush(ClassRemoteControlV2Theme.SurfaceControl),
                  newest As New Pen(ClassRemoteControlV2Theme.AccentColor)
                For i As Integer = 0 To _summary.Characters.Count - 1
                    Dim tile = _summary.Characters(i)
                    ' Column is i Mod perRow and row is i \ perRow. Example: i = 7 with 5 per row
                    ' gives column 2, row 1, at x+56, y+30.
                    Dim tr As New Rectangle(area.X + (i Mod perRow) * (TileWidth + TileGap), tileTop + (i \ perRow) * (TileHeight + TileGap), TileWidth, TileHeight)
                    Using tilePath As GraphicsPath = RoundedRect(tr, 5)
                        g.FillPath(face, tilePath)
                        ' Inset the accuracy stripe to the tile's rounded outline.
                        Dim savedClip As Region = g.Clip
                        g.SetClip(tilePath, CombineMode.Intersect)
                        Using fillBrush As New SolidBrush(BandColor(tile.Band))
                            ' The stripe is drawn a pixel wider and lower than the tile. The
                            ' rounded clip trims it, so the stripe's corners follow the tile
                            ' outline.
                            g.FillRectangle(fillBrush, tr.X, tr.Bottom - 3, tr.Width + 1, 4)
                        End Using
                        g.Clip = savedClip
                        savedClip.Dispose()
                        If _summary.NewestCharacter.HasValue AndAlso tile.Character = _summary.NewestCharacter.Value Then
                            ' Width-1 and Height-1 keep the 1 px outline inside the tile's filled
                            ' area.
                            Using outline As GraphicsPath = RoundedRect(New Rectangle(tr.X, tr.Y, tr.Width - 1, tr.Height - 1), 5)
                                g.DrawPath(newest, outline)
                            End Using
                        End If
                    End Using
                    ' The caption box stops 3 px short of the bottom, so the character centres
                    ' above the stripe.
                    TextRenderer.DrawText(g, tile.Character.ToString(CultureInfo.InvariantCulture), _tileFont,
                        New Rectangle(tr.X, tr.Y, tr.Width, tr.Height - 3),
                        ClassRemoteControlV2Theme.TextStrong, flags Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                Next
            End Using
        End Sub

    End Class

End Namespace
