Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Namespace CW1
''' <summary>One keyed character drawn as two timed ranks — the ideal first,
''' the student's own second — on the <em>same dot grid</em>, so
''' real pauses between elements appear as real gaps. Drawn straight from the
''' model (no bitmaps); the only ownership is the hover tooltip, Disposed like
''' the other controls.</summary>
Public Class ClassTrainerKeyingStrip
    Inherits Panel

    ' Full layout height of the current character — the host sizes itself to
    ' this so nothing scrolls off.
    Private _contentHeight As Integer = 170
    Public Event ContentHeightChanged()
    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property ContentHeight As Integer
        Get
            Return _contentHeight
        End Get
    End Property

    Public Sub New()
        DoubleBuffered = True
        SetStyle(ControlStyles.Selectable, True)
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or
                 ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        ' A transparent BackColor is accepted only because SupportsTransparentBackColor is set
        ' above.
        BackColor = Color.Transparent
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _tip.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private _character As ClassTrainerKeyingAnalysis.KeyedCharacter
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Character() As ClassTrainerKeyingAnalysis.KeyedCharacter
        Get
            Return _character
        End Get
        Set(ByVal value As ClassTrainerKeyingAnalysis.KeyedCharacter)
            _character = value
            ' Forget the old hover so the tooltip is not re-fired from a
            ' stale region before the next mouse move rebuilds them.
            _tipText = ""
            ' Clearing the tooltip text stops the old character's text from showing before the
            ' next paint.
            _tip.SetToolTip(Me, "")
            Invalidate()
        End Set
    End Property

#Region "Layout constants"

    Private Const HeadingFontPx As Single = 28.0F
    Private Const LabelColumn As Integer = 48  ' left gutter for the Ideal/Yours labels
    Private Const BarHeight As Integer = 10
    Private Const RowPitch As Integer = 28     ' the two ranks share the dot grid, offset by a row
    Private Const MaxDotPx As Single = 14.0F
    Private Const MaxDrawnPauseDots As Double = 4.0
    Private Const BadgeText As String = "uneven"

#End Region

#Region "Regions and tooltips"

    Private ReadOnly _tip As New ToolTip() With {
        .InitialDelay = 400, .ReshowDelay = 200, .AutoPopDelay = 12000}
    Private _tipText As String = ""
    ''' <summary>Hit regions in client coordinates with their hover text,
    ''' rebuilt on every paint. The timing hint lives on the element that
    ''' fired it and the reading's note on the reading itself.</summary>
    Private ReadOnly _regions As New List(Of (rect As Rectangle, tip As String))()

#End Region

#Region "Layout"

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The regions are rebuilt on every paint so they always match what was drawn.
        _regions.Clear()

        Dim c = ClassTrainerKeyingReviewModel.Review(_character)
        ' With nothing to show, the reported height and accessible description keep their last
        ' values, while the cleared regions stop stale tooltips.
        If c Is Nothing OrElse c.Yours.Count = 0 Then Return

        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        ' Heading: the expected character(s) in big, then the reading at this
        ' character's speed.
        Dim y = PaintHeading(g, c)

        y += BarHeight  ' room to hover the top (ideal) bars above the rank
        Dim x0 = LabelColumn
        ' The span never drops below 40 px, even if that makes the rows overflow a narrow strip.
        Dim span = Math.Max(40, ClientSize.Width - x0 - 4)

        ' The two ranks share a dot scale; a pause counts at most
        ' MaxDrawnPauseDots so a long tail does not squeeze the real marks.
        Dim r = ReviewRows(c)
        Dim ideal = r.ideal, yours = r.yours
        Dim goodTiming = HasIdealCharacterTiming(c, yours)
        ' Both ranks share one scale taken from the longer row, so the same dot count gets the
        ' same width in each.
        Dim units = Math.Max(RowUnits(ideal), RowUnits(yours))
        ' The dot width fills the span but is capped at MaxDotPx. The Max guards against an empty
        ' row. Example: a 400 px span over 20 units gives 20 px, capped to 14.
        Dim unit = CSng(Math.Min(MaxDotPx, span / Math.Max(1.0, units)))

        Using labelFont As New Font("Segoe UI", 12.0F, FontStyle.Regular, GraphicsUnit.Pixel)

            Using labelBrush As New SolidBrush(ClassRemoteControlV2Theme.EngravedDim)
                Using sf As New StringFormat() With {
                    .Alignment = StringAlignment.Far,
                    .LineAlignment = StringAlignment.Center}
                    ' A rectangle starting at y - 4 with a height of 18 centres the label on y +
                    ' 5, the hairline and the bar's middle.
                    Dim idealLabel = New Rectangle(0, y - 4, x0 - 6, 18)
                    Dim yoursLabel = New Rectangle(0, y + RowPitch - 4, x0 - 6, 18)
                    If c.Ideal.Count > 0 Then
                        g.DrawString("Ideal", labelFont, labelBrush, idealLabel, sf)
                        _regions.Add((idealLabel, ClassTrainerKeyingAnalysis.IdealToolTip(c.Expected)))
                    End If
                    g.DrawString("Yours", labelFont, labelBrush, yoursLabel, sf)
                    _regions.Add((yoursLabel, "Your keying."))
                End Using
            End Using

            ' A hairline under each rank anchors it.
            Using stave As New Pen(ClassRemoteControlV2Theme.Hairline, 1.0F)
                If c.Ideal.Count > 0 Then g.DrawLine(stave, x0, y + 5, x0 + span, y + 5)
                g.DrawLine(stave, x0, y + RowPitch + 5, x0 + span, y + RowPitch + 5)
            End Using

            If c.Ideal.Count > 0 Then PaintRow(g, ideal, x0, y, unit, True, Nothing)

            ' Every element of the student's rank gets its dot count as a
            ' label on a line under the row.
            Dim labels As New List(Of (x As Single, text As String, fault As Boolean, tip As String))()
            ' Only the student's rank produces dot-count labels.
            PaintRow(g, yours, x0, y + RowPitch, unit, False, labels, goodTiming)

            ' Labels centre on their element, clamped to the strip; each takes
            ' the first line where it clears the label before it, so adjacent
            ' labels never collide. The tip rides on the label so hovering it
            ' shows the measurement.
            Dim labelY = y + RowPitch + BarHeight + 8
            Dim rowRights As New List(Of Single)()
            For Each lbl In labels
                Dim sz = g.MeasureString(lbl.text, labelFont)
                ' Centre on the element, then clamp so the label stays inside the strip. A label
                ' wider than the strip ends up at 0.
                Dim x = Math.Max(0.0F, Math.Min(lbl.x - sz.Width / 2, ClientSize.Width - sz.Width))
                Dim lineNo = rowRights.FindIndex(Function(right) x >= right + 6.0F)
                If lineNo < 0 Then
                    lineNo = rowRights.Count
                    rowRights.Add(x + sz.Width)
                Else
                    rowRights(lineNo) = x + sz.Width
                End If
                Using b As New SolidBrush(If(lbl.fault, ClassRemoteControlV2Theme.LedAmberOn, ClassRemoteControlV2Theme.EngravedDim))
                    ' Each label line is 16 px below the previous one, matching the height of its
                    ' hit box.
                    g.DrawString(lbl.text, labelFont, b, x, labelY + lineNo * 16)
                End Using
                _regions.Add((New Rectangle(CInt(x), labelY + lineNo * 16, CInt(Math.Ceiling(sz.Width)), 16), lbl.tip))
            Next
            ' There is always at least one label line, because the student's rank is non-empty
            ' here.
            Dim contentBottom = labelY + rowRights.Count * 16 + 4

            ' Screen-readers have no tooltip, and neither does a tablet —
            ' mirror the verdict and every label's tip in the MSAA captions.
            AccessibleDescription =
                String.Concat(If(goodTiming, "Timing matches within 10%. ", ""),
                    String.Join(" ", labels.Select(Function(l) l.tip)))

            ' Report the real height of the content to the host once per
            ' distinct value; never feed an estimate back into the layout.
            Dim newHeight = Math.Max(170, contentBottom)
            ' The event is raised only on a change, so a host that resizes and repaints does not
            ' loop.
            If _contentHeight <> newHeight Then
                _contentHeight = newHeight
                RaiseEvent ContentHeightChanged()
            End If
        End Using
    End Sub

    ''' <summary>Big expected character(s), the reading at this character's
    ''' speed, and either an "uneven" badge or an optional tutor line.
    ''' Returns the y below the headings.</summary>
    Private Function PaintHeading(g As Graphics, c As ClassTrainerKeyingAnalysis.KeyedCharacter) As Integer
        Dim y = 2
        Dim x = 2.0F
        Using font As New Font("Consolas", HeadingFontPx, FontStyle.Bold, GraphicsUnit.Pixel)
            ' Fall back to the decoded text when there is no expected character, or when it is a
            ' space.
            Dim expected = If(c.Expected = Nothing OrElse c.Expected = " "c, c.Decoded, c.Expected.ToString())
            Dim expectedColor = If(c.IsCorrect, ClassRemoteControlV2Theme.LedGreenOn, ClassRemoteControlV2Theme.LedRedOn)
            Using b As New SolidBrush(expectedColor)
                g.DrawString(expected, font, b, x, y)
            End Using
            x += g.MeasureString(expected, font).Width + 12

            Dim glyphHeight = CInt(Math.Ceiling(font.GetHeight(g)))
            ' The reading is shown only when it is non-empty, is not "*", and differs from the
            ' expected text once spaces are ignored.
            If c.Reading.Length > 0 AndAlso c.Reading <> "*" AndAlso c.Reading.Replace(" ", "") <> expected Then
                Using b As New SolidBrush(ClassRemoteControlV2Theme.EngravedDim)
                    g.DrawString("→", font, b, x, y)
                    x += g.MeasureString("→", font).Width + 12
                    g.DrawString(c.Reading, font, b, x, y)
                End Using
                Dim readingWidth = g.MeasureString(c.Reading, font).Width
                _regions.Add((New Rectangle(CInt(x), y, CInt(readingWidth), glyphHeight),
                              "Reading at this character's speed."))
                x += readingWidth + 18
            End If
            y += glyphHeight

            Using tutorFont As New Font("Segoe UI", 13.0F, FontStyle.Regular, GraphicsUnit.Pixel)
                If c.IsUneven Then
                    Dim size = g.MeasureString(BadgeText, tutorFont)
                    Dim padH = CInt(size.Width) + 18
                    Dim padV = CInt(size.Height) + 6
                    Dim bx, by As Integer
                    If x + padH <= ClientSize.Width Then
                        ' Headline room exists: sit the badge level with the
                        ' reading it explains.
                        bx = CInt(x)
                        ' Centre the badge on the headline. Example: with a glyph height of 33 and
                        ' a badge height of 23, by is 2 + 5 = 7.
                        by = 2 + (glyphHeight - padV) \ 2
                    Else
                        bx = 2
                        by = y + 4
                        ' A badge that wraps below the headline pushes the content beneath it
                        ' down.
                        y = by + padV
                    End If
                    Dim badge = New Rectangle(bx, by, padH, padV)
                    Using path = RoundedRect(badge, 6)
                        Using fill As New SolidBrush(Color.FromArgb(70, ClassRemoteControlV2Theme.LedAmberOn))
                            g.FillPath(fill, path)
                        End Using
                    End Using
                    Using text As New SolidBrush(ClassRemoteControlV2Theme.LedAmberOn)
                        g.DrawString(BadgeText, tutorFont, text, bx + 9, by + 3)
                    End Using
                    _regions.Add((badge, "Accepted, but the timing suggests a different reading."))
                ElseIf c.Explanation.Length > 0 Then
                    Dim sliceHeight = g.MeasureString(c.Explanation, tutorFont, ClientSize.Width - 4).Height
                    Dim sliceBox As New RectangleF(2, y + 2, ClientSize.Width - 4, sliceHeight)
                    Using b As New SolidBrush(ClassRemoteControlV2Theme.LedAmberOn)
                        g.DrawString(c.Explanation, tutorFont, b, sliceBox)
                    End Using
                    ' The height is measured wrapped to the box width, so the content below moves
                    ' down by the text's real height.
                    y += CInt(g.MeasureString(c.Explanation, tutorFont, CInt(sliceBox.Width)).Height) + 2
                End If
            End Using
        End Using

        Return y
    End Function

#End Region

#Region "Timing rows"

    Private Shared Function ReviewRows(c As ClassTrainerKeyingAnalysis.KeyedCharacter) As (ideal As List(Of ClassTrainerKeyingAnalysis.TimedElement), yours As List(Of ClassTrainerKeyingAnalysis.TimedElement))
        Dim ideal = c.Ideal.ToList()
        Dim yours = c.Yours.ToList()

        ' The pause after the character is appended to both ranks (to the
        ' student's only when it does not already end in a pause), with its
        ' dot value and the gap it should have been, so it is reviewed
        ' alongside the marks.
        If c.PauseAfterDots > 0 Then
            ' The gap should be 7 dots between words and 3 between characters.
            Dim ideals = If(c.PauseAfterIsWord, 7, 3)
            ' The pause is added only when the student's rank does not already end in one, so it
            ' is never counted twice.
            If yours.Count > 0 AndAlso yours.Last().Kind <> ClassTrainerKeyingAnalysis.ElementKind.Pause Then
                ' The first element with both dots and duration fixes microseconds per dot, which
                ' converts the pause's dots to a duration. Example: 3 dots in 180000 µs gives
                ' 60000 µs per dot, so 3.5 pause dots become 210000 µs. With no such element the
                ' duration stays 0 and the tip falls back to the text below.
                Dim reference = yours.FirstOrDefault(Function(el) el.Dots > 0.0 AndAlso el.DurationUs > 0.0)
                yours.Add(New ClassTrainerKeyingAnalysis.TimedElement() With {
                    .Kind = ClassTrainerKeyingAnalysis.ElementKind.Pause,
                    .Dots = c.PauseAfterDots,
                    .IdealDots = ideals,
                    .DurationUs = If(reference Is Nothing, 0.0, c.PauseAfterDots * reference.DurationUs / reference.Dots),
                    .ToolTip = $"Pause {ClassTrainerKeyingAnalysis.FormatDots(c.PauseAfterDots)} dots (should be {ideals})."
                })
            End If
            If ideal.Count > 0 Then
                ideal.Add(New ClassTrainerKeyingAnalysis.TimedElement() With {
                    .Kind = ClassTrainerKeyingAnalysis.ElementKind.Pause,
                    .Dots = ideals,
                    .IdealDots = ideals
                })
            End If
        End If

        Dim review = yours.Select(Function(el) New ClassTrainerKeyingAnalysis.TimedElement() With {
            .Kind = el.Kind, .Dots = el.Dots, .IdealDots = el.IdealDots, .DurationUs = el.DurationUs, .Fault = el.Fault, .ToolTip = el.ToolTip}).ToList()
        Return (ideal, review)
    End Function

    Private Shared Function HasIdealCharacterTiming(c As ClassTrainerKeyingAnalysis.KeyedCharacter, yours As List(Of ClassTrainerKeyingAnalysis.TimedElement)) As Boolean
        ' A match needs a correct, even, fault-free character with at least two marks, and the
        ' student needs at least as many elements as the ideal.
        If Not c.IsCorrect OrElse c.IsUneven OrElse c.HasFaults OrElse c.Ideal.Where(Function(el) el.Kind <> ClassTrainerKeyingAnalysis.ElementKind.Pause).Count() < 2 OrElse yours.Count < c.Ideal.Count Then Return False
        ' Leave out a trailing pause, such as the one ReviewRows appends, so only the character's
        ' own elements are compared. Last() cannot fail here, because the check above already
        ' requires at least two elements.
        Dim yoursReadingCount = yours.Count - If(yours.Last().Kind = ClassTrainerKeyingAnalysis.ElementKind.Pause, 1, 0)
        If yoursReadingCount <> c.Ideal.Count Then Return False

        For i = 0 To c.Ideal.Count - 1
            Dim el = yours(i), expected = c.Ideal(i)
            ' Each mark must be within 10% of its ideal dot count. The extra digit lets an exact
            ' 10% pass despite rounding, so 3.3 against 3 is accepted and 3.31 is not.
            If el.Kind <> expected.Kind OrElse el.DurationUs <= 0.0 OrElse Not IsFinite(el.Dots) OrElse Math.Abs(el.Dots / expected.Dots - 1.0) > 0.100000001 Then Return False
        Next
        Return True
    End Function

    ''' <summary>Every element's own reading: duration in dots against the
    ''' dots it should have taken, in milliseconds, and the length of one dot
    ''' at that pace, followed by the fault when there is one.</summary>
    Private Shared Function MeasurementTip(el As ClassTrainerKeyingAnalysis.TimedElement) As String
        ' Without a measured duration and dot count there is nothing to compute, so the element's
        ' own tip is returned.
        If el.Dots <= 0 OrElse el.DurationUs <= 0 Then Return el.ToolTip
        ' Durations are in microseconds. Example: 180000 µs over 3 dots reads 180 ms, and 1 dot =
        ' 60 ms.
        Dim measured = $"{el.Kind} {ClassTrainerKeyingAnalysis.FormatDots(el.Dots)} dots (should be {el.IdealDots}). {ClassTrainerKeyingAnalysis.FormatDots(el.DurationUs / 1000.0)} ms; 1 dot = {ClassTrainerKeyingAnalysis.FormatDots(el.DurationUs / el.Dots / 1000.0)} ms."
        Return If(el.Fault <> ClassTrainerKeyingAnalysis.KeyingFault.None, $"{measured} {el.ToolTip}", measured)
    End Function

    Private Sub PaintRow(g As Graphics, elements As List(Of ClassTrainerKeyingAnalysis.TimedElement), x0 As Integer, y As Integer, unit As Single, isIdeal As Boolean, labels As List(Of (x As Single, text As String, fault As Boolean, tip As String)), Optional goodTiming As Boolean = False)
        Dim x = CSng(x0)
        For Each el In elements
            ' The pause cap must stay the same as in RowUnits, or the row outruns the span the
            ' scale was computed for.
            Dim w = CSng(If(el.Kind = ClassTrainerKeyingAnalysis.ElementKind.Pause,
                Math.Min(el.Dots, MaxDrawnPauseDots), el.Dots)) * unit
            Dim faulty = el.Fault <> ClassTrainerKeyingAnalysis.KeyingFault.None

            If el.Kind = ClassTrainerKeyingAnalysis.ElementKind.Pause Then
                ' A pause draws as the gap it is, never ink: the student's
                ' rank outlines its width dashed (green for a one-dot gap in a
                ' character whose timing matches), and a pause longer than
                ' MaxDrawnPauseDots is capped with a break mark through it.
                If Not isIdeal Then
                    ' A one-dot gap inside a character with matching timing is drawn green.
                    Dim takesNoSpace = goodTiming AndAlso el.IdealDots = 1
                    Dim outlineColor = If(faulty, ClassRemoteControlV2Theme.LedAmberOn,
                        If(takesNoSpace, ClassRemoteControlV2Theme.LedGreenOn, ClassRemoteControlV2Theme.EngravedDim))
                    Using pen As New Pen(outlineColor, If(faulty, 1.5F, 1.0F)) With {.DashStyle = Drawing2D.DashStyle.Dash}
                        ' The 2 px minimum keeps a near-zero pause visible and hoverable.
                        g.DrawRectangle(pen, x, y - 4, Math.Max(2.0F, w), 18.0F)
                    End Using
                End If
                If el.Dots > MaxDrawnPauseDots Then
                    Using pen As New Pen(ClassRemoteControlV2Theme.EngravedDim, 1.5F)
                        Dim cx = x + w / 2
                        g.DrawLine(pen, cx - 4, y + BarHeight + 2, cx, y - 2)
                        g.DrawLine(pen, cx, y + BarHeight + 2, cx + 4, y - 2)
                    End Using
                End If
            Else
                ' The ideal rank always reads green; the student's marks read
                ' amber when faulted, green when the whole character's timing
                ' matches, and dim otherwise.
                Dim color = If(isIdeal, ClassRemoteControlV2Theme.LedGreenOn,
                    If(faulty, ClassRemoteControlV2Theme.LedAmberOn,
                        If(goodTiming, ClassRemoteControlV2Theme.LedGreenOn, ClassRemoteControlV2Theme.EngravedDim)))
                Using b As New SolidBrush(color), path = RoundedRect(New Rectangle(CInt(x), y, Math.Max(3, CInt(w)), BarHeight), 3)
                    g.FillPath(b, path)
                End Using
            End If

            ' Hovering any drawn element of the student's rank shows the
            ' measurement that decided it and, when it faulted, why.
            If Not isIdeal Then
                Dim tip = MeasurementTip(el)
                ' The hit box is taller than the bar and at least 4 px wide, so thin marks can
                ' still be hovered.
                _regions.Add((New Rectangle(CInt(x), y - 6, Math.Max(4, CInt(w)), 22), tip))
                If labels IsNot Nothing Then
                    labels.Add((x + w / 2, ClassTrainerKeyingAnalysis.FormatDots(el.Dots), faulty, tip))
                End If
            End If

            ' Advance by the scaled width, not the minimum drawn width, so the spacing stays true
            ' to the dot scale.
            x += w
        Next
    End Sub

    Private Shared Function RowUnits(elements As List(Of ClassTrainerKeyingAnalysis.TimedElement)) As Double
        Dim u = 0.0
        For Each el In elements
            u += If(el.Kind = ClassTrainerKeyingAnalysis.ElementKind.Pause,
                Math.Min(el.Dots, MaxDrawnPauseDots), el.Dots)
        Next
        Return u
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim text = ""
        For Each r In _regions
            ' When regions overlap, the last one added wins, so labels and elements override the
            ' earlier headings.
            If r.rect.Contains(e.Location) Then text = r.tip
        Next
        ' SetToolTip is called only when the text changes, not on every mouse move.
        If text <> _tipText Then
            _tipText = text
            _tip.SetToolTip(Me, text)
        End If
    End Sub

#End Region

    Private Shared Function RoundedRect(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        ' The arc size is held between 1 and the shorter side, so the corners fit even in a bar
        ' only a few pixels wide.
        Dim d = Math.Max(1, Math.Min(radius * 2, Math.Min(rect.Width, rect.Height)))
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

End Class
End Namespace
