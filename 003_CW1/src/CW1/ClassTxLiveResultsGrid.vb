Imports System.Drawing.Drawing2D
Imports System.Globalization

Namespace CW1
''' <summary>Read-only grid of Tx result groups for the Tx Live window. It shows five groups per
''' row, and rows grow to their tallest card. A vertical scrollbar appears when the rows overflow.</summary>
Public Class ClassTxLiveResultsGrid
    Inherits ScrollableControl

    ''' <summary>Groups per row.</summary>
    Public Const GroupsPerRow As Integer = 5

    Private _results As TxLiveResults
    Private _layouts As List(Of SentLayout)  ' per-group sent layout; rebuilt when width or DPI changes
    Private ReadOnly _groupEnds As New List(Of Integer)  ' cumulative chars at the end of each group
    Private ReadOnly _rowTops As New List(Of Integer)
    Private ReadOnly _rowHeights As New List(Of Integer)
    Private _layoutWidth As Integer
    Private _layoutDpi As Integer
    ''' <summary>
    ''' A group of -1 means no playback ring is drawn.
    ''' </summary>
    Private _playback As (Group As Integer, [Char] As Integer) = (-1, -1)  ' playback cursor ring

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.Selectable Or
                 ControlStyles.UserPaint, True)
        AutoScroll = True
        TabStop = False
    End Sub

    ''' <summary>The results shown in the grid.</summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Results As TxLiveResults
        Get
            Return _results
        End Get
        Set(value As TxLiveResults)
            _results = value
            _layouts = Nothing
            UpdateScrollSize()
            ' This runs after UpdateScrollSize so the scroll range already covers the focus row.
            If _results IsNot Nothing AndAlso _results.FocusGroup >= 0 Then EnsureGroupVisible(_results.FocusGroup)
            Invalidate()
        End Set
    End Property

    ''' <summary>Playback cursor ring position: the group index and the reference-character index.
    ''' The grid scrolls the group into view when the group changes.</summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property PlaybackCursor As (Group As Integer, [Char] As Integer)
        Get
            Return _playback
        End Get
        Set(value As (Group As Integer, [Char] As Integer))
            ' An unchanged position causes no repaint. Scrolling happens only when the group
            ' changes, so stepping through characters does not pull the view back after the user
            ' scrolls.
            If value.Equals(_playback) Then Return
            Dim groupChanged = value.Group <> _playback.Group
            _playback = value
            If groupChanged AndAlso value.Group >= 0 Then EnsureGroupVisible(value.Group)
            Invalidate()
        End Set
    End Property

    ''' <summary>The group index under <paramref name="point"/> (grid coordinates), or -1.</summary>
    Public Function GroupIndexAt(point As Point) As Integer
        If _results Is Nothing Then Return -1
        EnsureLayout()
        ' This scans only groups that have a layout, so _layouts, _groupEnds and the row lists
        ' stay in range if Groups has grown since the last rebuild.
        For i = 0 To Math.Min(_results.Groups.Count, _layouts.Count) - 1
            If CellBounds(i).Contains(point) Then Return i
        Next
        Return -1
    End Function

    ' Cell rectangle at the current scroll position.
    Private Function CellBounds(index As Integer) As Rectangle
        Dim row = index \ GroupsPerRow
        Dim width = CellWidth()
        Return New Rectangle(Scale1(12) + (index Mod GroupsPerRow) * (width + Scale1(9)),
                             _rowTops(row) + AutoScrollPosition.Y, width, _rowHeights(row))
    End Function

    ''' <summary>Line count that each row occupies, taken from the tallest group in the row.</summary>
    Friend Function RowLineCounts() As List(Of Integer)
        EnsureLayout()
        Dim rows As New List(Of Integer)
        If _layouts Is Nothing Then Return rows
        For r = 0 To _layouts.Count - 1 Step GroupsPerRow
            rows.Add(_layouts.Skip(r).Take(GroupsPerRow).Max(Function(layout) layout.Lines))
        Next
        Return rows
    End Function

    Private Function Scale1(value As Single) As Integer
        ' CInt rounds to nearest with ties to even. At 144 DPI, Scale1(12) = 18; at 120 DPI,
        ' Scale1(5) = 6.
        Return CInt(value * DeviceDpiOf(Me) / 96.0F)
    End Function

    Private Function ReferenceFont() As Font
        Return New Font("Consolas", 13)
    End Function

    Private Function CreateSentFont(Optional strike As Boolean = False) As Font
        Return New Font("Consolas", 10,
                        If(strike, FontStyle.Strikeout, FontStyle.Regular))
    End Function

    Private Function CreateBadgeFont() As Font
        Return New Font("Segoe UI", 7)
    End Function

    ' (reference line height, sent line height, cell top inset, gap between rows)
    Private Function Metrics() As (RefHeight As Integer, SentHeight As Integer, Inset As Integer, RowGap As Integer)
        Using refFont = ReferenceFont(), sentFont = CreateSentFont()
            ' "Ag" covers ascender and descender height. The sent line height adds 2 pixels of
            ' leading.
            Return (TextRenderer.MeasureText("Ag", refFont).Height,
                    TextRenderer.MeasureText("Ag", sentFont).Height + Scale1(2),
                    Scale1(10), Scale1(11))
        End Using
    End Function

    Private Function CellHeight(m As (RefHeight As Integer, SentHeight As Integer, Inset As Integer, RowGap As Integer),
                                lines As Integer) As Integer
        ' 10 top, reference line, 6 gap, sent lines, minus the 2-pixel leading of the last sent
        ' line, then 15 for the footer. At 96 DPI, with RefHeight 20 and SentHeight 17, one line
        ' gives 10+20+6+17-2+15 = 66.
        Return Scale1(10) + m.RefHeight + Scale1(6) + lines * m.SentHeight - Scale1(2) + Scale1(15)
    End Function

    ''' <summary>Pixel height that shows <paramref name="rows"/> single-line card rows in full.</summary>
    Public Function HeightForRows(rows As Integer) As Integer
        Dim m = Metrics()
        ' This mirrors how EnsureLayout stacks rows: Inset, then each row followed by RowGap.
        Return m.Inset + rows * (CellHeight(m, 1) + m.RowGap)
    End Function

    Private Function CellWidth() As Integer
        ' The grid has five columns, four gaps and padding on both sides. At 96 DPI, 800 pixels
        ' gives (800-24-36)\5 = 148. A narrow control can make this negative, so callers clamp.
        Return (ClientSize.Width - 2 * Scale1(12) - Scale1(9) * 4) \ GroupsPerRow
    End Function

    ' Groups five per row; each row is as tall as its tallest cell, and cells share the grid's width.
    Private Sub EnsureLayout()
        ' Layouts are cached per client width and DPI. Setting _layouts to Nothing is the only
        ' other way to force a rebuild, so Results and DPI changes clear it.
        If _layouts IsNot Nothing AndAlso _layoutWidth = ClientSize.Width AndAlso _layoutDpi = DeviceDpiOf(Me) Then Return
        _layouts = New List(Of SentLayout)
        _groupEnds.Clear()
        _rowTops.Clear()
        _rowHeights.Clear()
        _layoutWidth = ClientSize.Width
        _layoutDpi = DeviceDpiOf(Me)
        If _results Is Nothing Then Return

        Dim m = Metrics()
        Dim innerWidth = Math.Max(Scale1(20), CellWidth() - 2 * Scale1(12))
        Using sentFont = CreateSentFont(), strikeFont = CreateSentFont(strike:=True)
            Dim cumulative As Integer = 0
            For Each group In _results.Groups
                _layouts.Add(LayoutSent(group, innerWidth, sentFont, strikeFont))
                cumulative += group.Reference.Length
                _groupEnds.Add(cumulative)  ' the running character total, shown on the group's footer
            Next
        End Using
        Dim y = m.Inset
        For r = 0 To _layouts.Count - 1 Step GroupsPerRow
            ' The last row may hold fewer than five groups. Max always has at least one item,
            ' because r is less than Count.
            Dim rowHeight = CellHeight(m, _layouts.Skip(r).Take(GroupsPerRow).Max(Function(layout) layout.Lines))
            _rowTops.Add(y)
            _rowHeights.Add(rowHeight)
            y += rowHeight + m.RowGap
        Next
    End Sub

    ' Sent text laid out to innerWidth: pieces in order, wrapped at a space where possible. A run
    ' of pieces that follows a withdrawn piece starts a fresh line when it would not fit beside
    ' what came before but fits on a line of its own. A withdrawn piece adds only a small gap
    ' ahead of whatever follows it. The cursor takes no width.
    Private Function LayoutSent(group As TxLiveGroup, innerWidth As Integer,
                                sentFont As Font, strikeFont As Font) As SentLayout
        Dim layout As New SentLayout
        Dim line = 0, x = 0
        For i = 0 To group.Sent.Count - 1
            Dim piece = group.Sent(i)
            Dim font = If(piece.Kind = TxLiveSentKind.Withdrawn, strikeFont, sentFont)
            Dim text = If(piece.Text, "")
            ' The run check applies only at the start of a run (the first piece, or one after a
            ' withdrawn piece) and only when the line already has text. The run is every
            ' non-withdrawn piece up to the next withdrawn one.
            If x > 0 AndAlso piece.Kind <> TxLiveSentKind.Withdrawn AndAlso
               (i = 0 OrElse group.Sent(i - 1).Kind = TxLiveSentKind.Withdrawn) Then
                Dim runWidth = group.Sent.Skip(i).TakeWhile(Function(p) p.Kind <> TxLiveSentKind.Withdrawn).Sum(Function(p) MeasureRun(If(p.Text, ""), sentFont))
                ' A run wider than a whole line is left to the wrapping below, because a fresh
                ' line would not help it.
                If x + runWidth > innerWidth AndAlso runWidth <= innerWidth Then
                    ' the run drops to a fresh line whole when it no longer fits beside the text before it
                    line += 1 : x = 0
                End If
            End If
            Do While text.Length > 0
                Dim width = MeasureRun(text, font)
                If x + width <= innerWidth Then
                    layout.Runs.Add((text, piece.Kind, line, x))
                    x += width
                    Exit Do
                End If
                ' A piece that fits on an empty line moves down whole instead of being split.
                If x > 0 AndAlso width <= innerWidth Then
                    ' word starts a fresh line
                    line += 1 : x = 0
                    Continue Do
                End If
                ' too wide for a line: break at the last space that fits, or mid-word if there is none
                Dim take = 0
                Do While take < text.Length AndAlso x + MeasureRun(text.Substring(0, take + 1), font) <= innerWidth
                    take += 1
                Loop
                ' When nothing fits after earlier text, the piece moves to a fresh line. At x = 0
                ' one character is forced onto the line, so the loop always shortens the text and
                ' ends.
                If take = 0 Then
                    If x > 0 Then
                        line += 1 : x = 0
                        Continue Do
                    End If
                    take = 1
                End If
                ' LastIndexOf searches back from the last character that fits, so the break keeps
                ' the space on this line. "ABC DEF" with five characters fitting gives space 3,
                ' take 4: "ABC " stays here and "DEF" starts the next line. A space at index 0 is
                ' not used as a break.
                Dim space = text.LastIndexOf(" "c, take - 1)
                If space > 0 Then take = space + 1
                layout.Runs.Add((text.Substring(0, take), piece.Kind, line, x))
                text = text.Substring(take)
                line += 1 : x = 0
            Loop
            If piece.Kind = TxLiveSentKind.Withdrawn Then x += Scale1(5)
        Next
        ' a cursor with no room left at the end of its line moves to the start of the next line
        If group.HasCursor AndAlso x > 0 AndAlso x + Scale1(3) > innerWidth Then
            line += 1 : x = 0
        End If
        layout.CursorLine = line
        layout.CursorX = x
        ' An empty Sent list still gives one line, so every cell keeps room for a sent line.
        layout.Lines = line + 1
        Return layout
    End Function

    Private Shared Function MeasureRun(text As String, font As Font) As Integer
        ' NoPadding lets piece widths add up without TextRenderer's side padding; NoPrefix draws
        ' "&" literally.
        Return TextRenderer.MeasureText(text, font, Drawing.Size.Empty,
                                        TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding).Width
    End Function

    Private Sub UpdateScrollSize()
        EnsureLayout()
        Dim m = Metrics()
        ' The height is the bottom of the last row plus RowGap, or 0 with no rows; width 0 keeps
        ' horizontal scrolling off.
        Dim height = If(_rowTops.Count = 0, 0,
                        _rowTops(_rowTops.Count - 1) + _rowHeights(_rowHeights.Count - 1) + m.RowGap)
        AutoScrollMinSize = New Size(0, height)
    End Sub

    ' Scrolls just enough to bring the group's row fully into view.
    Public Sub EnsureGroupVisible(groupIndex As Integer)
        If groupIndex < 0 Then Return
        EnsureLayout()
        Dim row = groupIndex \ GroupsPerRow
        If row >= _rowTops.Count Then Return
        Dim m = Metrics()
        ' Inset is subtracted so the margin above the first row scrolls into view too.
        ' AutoScrollPosition is read as a negative offset but set with a positive one.
        Dim top = _rowTops(row) - m.Inset
        Dim bottom = _rowTops(row) + _rowHeights(row) + m.RowGap
        Dim offset = -AutoScrollPosition.Y
        If top < offset Then
            AutoScrollPosition = New Point(0, top)
        ElseIf bottom > offset + ClientSize.Height Then
            AutoScrollPosition = New Point(0, Math.Max(0, bottom - ClientSize.Height))
        End If
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Only width affects the layout; ResizeRedraw already repaints on a height change.
        If _layouts IsNot Nothing AndAlso _layoutWidth <> ClientSize.Width Then UpdateScrollSize()
    End Sub

    Protected Overrides Sub OnDpiChangedAfterParent(e As EventArgs)
        MyBase.OnDpiChangedAfterParent(e)
        _layouts = Nothing
        UpdateScrollSize()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If _results Is Nothing Then Return
        EnsureLayout()
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        Dim m = Metrics()
        Dim padding = Scale1(12)
        Dim colGap = Scale1(9)
        Dim width = CellWidth()
        Dim scrollY = AutoScrollPosition.Y
        Using refFont = ReferenceFont(), sentFont = CreateSentFont(), strikeFont = CreateSentFont(strike:=True), badgeFont = CreateBadgeFont()
            ' This uses the same bound as GroupIndexAt, so indexing the layout lists cannot run
            ' past the groups that were laid out.
            For i = 0 To Math.Min(_results.Groups.Count, _layouts.Count) - 1
                Dim row = i \ GroupsPerRow
                Dim cell As New Rectangle(padding + (i Mod GroupsPerRow) * (width + colGap),
                                          _rowTops(row) + scrollY, width, _rowHeights(row))
                ' Cells entirely above the view are skipped. A cell is still drawn while its top
                ' lies within Inset below the bottom edge, because its badges straddle the top
                ' edge.
                If cell.Bottom < 0 OrElse cell.Top - m.Inset > ClientSize.Height Then Continue For
                DrawCell(g, _results.Groups(i), _layouts(i), _groupEnds(i), cell, refFont, sentFont, strikeFont, badgeFont, m)
                If i = _playback.Group Then DrawPlayback(g, _results.Groups(i), cell, refFont, m)
            Next
        End Using
    End Sub

    Private Sub DrawCell(g As Graphics, group As TxLiveGroup, layout As SentLayout, groupEnd As Integer,
                         cell As Rectangle, refFont As Font, sentFont As Font, strikeFont As Font, badgeFont As Font,
                         m As (RefHeight As Integer, SentHeight As Integer, Inset As Integer, RowGap As Integer))
        ClassTxLiveResultsPalette.DrawWell(g, cell, Scale1(6), If(group.CutBefore >= 0, ClassTxLiveResultsPalette.ErrorRed, New Color?))
        Dim x0 = cell.X + Scale1(12)
        Dim refY = cell.Y + Scale1(10)
        Dim sentY = refY + m.RefHeight + Scale1(6)

        ' The clip keeps long reference or sent text inside the cell. It is reset before the
        ' footer and badges, because badges sit across the cell's top edge outside the clip.
        g.SetClip(Rectangle.Inflate(cell, -2, -2))
        ' reference line — coloured per state; a cut-before error draws its red mark ahead
        ' of the character it precedes
        Dim rx = x0
        For ci = 0 To group.Reference.Length - 1
            If ci = group.CutBefore Then DrawCutLine(g, rx, refY, m.RefHeight)
            rx += ClassTxLiveResultsPalette.DrawRun(g, group.Reference(ci).ToString(), refFont,
                                                    ClassTxLiveResultsPalette.ForState(group.States(ci)), rx, refY)
        Next
        ' CutBefore equal to the reference length puts the mark after the last character; -1 draws
        ' none.
        If group.CutBefore >= group.Reference.Length Then DrawCutLine(g, rx, refY, m.RefHeight)

        ' sent line(s) — coloured per kind, strikethrough for withdrawn pieces;
        ' the cursor is a thin bar at its layout position
        For Each run In layout.Runs
            Dim font = If(run.Kind = TxLiveSentKind.Withdrawn, strikeFont, sentFont)
            ClassTxLiveResultsPalette.DrawRun(g, run.Text, font, ClassTxLiveResultsPalette.ForSent(run.Kind),
                                              x0 + run.X, sentY + run.Line * m.SentHeight)
        Next
        If group.HasCursor Then
            Using cursorBrush As New SolidBrush(ClassTxLiveResultsPalette.Amber)
                g.FillRectangle(cursorBrush, x0 + layout.CursorX + Scale1(1),
                                sentY + layout.CursorLine * m.SentHeight, Scale1(2), m.SentHeight - Scale1(2))
            End Using
        End If

        g.ResetClip()
        ' The invariant culture keeps the total free of locale digit grouping.
        Dim totalText = groupEnd.ToString(CultureInfo.InvariantCulture)
        Dim totalWidth = ClassTxLiveResultsPalette.Measure(g, totalText, badgeFont)
        Dim badgeHeight = TextRenderer.MeasureText(g, "0", badgeFont, Drawing.Size.Empty,
                                                   TextFormatFlags.NoPadding).Height
        Dim badgeY = cell.Bottom - Scale1(4) - badgeHeight
        ClassTxLiveResultsPalette.DrawRun(g, group.Number.ToString(CultureInfo.InvariantCulture), badgeFont,
                                          ClassTxLiveResultsPalette.Muted, cell.X + Scale1(8), badgeY)
        ClassTxLiveResultsPalette.DrawRun(g, totalText, badgeFont, ClassTxLiveResultsPalette.Muted,
                                          cell.Right - Scale1(8) - totalWidth, badgeY)
        Dim labelRight = cell.Right - Scale1(6)
        If group.CutBefore >= 0 Then
            ' Badges stack leftward from the right edge: the cut badge first, then error labels,
            ' then repeats, each placed at the left edge returned by the one before.
            labelRight = DrawBadge(g, "4th error - credit ends", badgeFont, labelRight, cell.Y,
                                   ClassTxLiveResultsPalette.Well, ClassTxLiveResultsPalette.ErrorRed, True)
        End If
        If group.ErrorLabels.Count > 0 Then
            labelRight = DrawBadge(g, String.Join(" ", group.ErrorLabels), badgeFont, labelRight, cell.Y,
                                   ClassTxLiveResultsPalette.ErrorRed, ClassTxLiveResultsPalette.ErrorRed, False)
        End If
        If group.Corrections > 0 Then
            DrawBadge(g, $"repeat {group.Corrections}", badgeFont, labelRight, cell.Y,
                      ClassTxLiveResultsPalette.Amber, ClassTxLiveResultsPalette.Amber, False)
        End If
    End Sub

    ' The playback cursor ring and the pip under the current playback character.
    Private Sub DrawPlayback(g As Graphics, group As TxLiveGroup, cell As Rectangle, refFont As Font,
                             m As (RefHeight As Integer, SentHeight As Integer, Inset As Integer, RowGap As Integer))
        Using ring As New Pen(ClassTxLiveResultsPalette.Amber, Scale1(2))
            Using path = RoundedRectangle(Rectangle.Inflate(cell, -1, -1), Scale1(6))
                g.DrawPath(ring, path)
            End Using
        End Using
        ' an amber pip under the reference character at the playback position
        Dim index = _playback.Char
        If index >= 0 AndAlso index < group.Reference.Length Then
            Dim pipX = cell.X + Scale1(12)
            ' The widths of the earlier characters are summed one by one, because the reference
            ' line is drawn per character.
            For ci = 0 To index - 1
                pipX += ClassTxLiveResultsPalette.Measure(g, group.Reference(ci).ToString(), refFont)
            Next
            Dim pipWidth = ClassTxLiveResultsPalette.Measure(g, group.Reference(index).ToString(), refFont)
            Using pipBrush As New SolidBrush(ClassTxLiveResultsPalette.Amber)
                g.FillRectangle(pipBrush, pipX, cell.Y + Scale1(10) + m.RefHeight + Scale1(1), pipWidth, Scale1(3))
            End Using
        End If
    End Sub

    Private Shared Function RoundedRectangle(box As Rectangle, radius As Integer) As GraphicsPath
        ' d is at least 2 so the arcs keep a size when radius is 0.
        Dim d = Math.Max(2, radius * 2)
        Dim path As New GraphicsPath()
        path.AddArc(box.X, box.Y, d, d, 180, 90)
        path.AddArc(box.Right - d, box.Y, d, d, 270, 90)
        path.AddArc(box.Right - d, box.Bottom - d, d, d, 0, 90)
        path.AddArc(box.X, box.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    ' The cut mark: a short red bar ahead of the character the cut falls before.
    Private Sub DrawCutLine(g As Graphics, x As Integer, y As Integer, height As Integer)
        Using brush As New SolidBrush(ClassTxLiveResultsPalette.ErrorRed)
            g.FillRectangle(brush, x - Scale1(1), y - Scale1(2), Scale1(2), height + Scale1(4))
        End Using
    End Sub

    ' Draws a rounded badge ending at the given right edge on the cell's top edge, returns its left edge.
    Private Function DrawBadge(g As Graphics, text As String, font As Font, right As Integer, cellTop As Integer,
                               foreground As Color, outline As Color, filled As Boolean) As Integer
        Dim textWidth = ClassTxLiveResultsPalette.Measure(g, text, font)
        Dim badgeHeight = TextRenderer.MeasureText(g, "Ag", font).Height
        ' The badge is centred on the cell's top edge.
        Dim badge As New Rectangle(right - textWidth - Scale1(12), cellTop - badgeHeight \ 2 - Scale1(2),
                                   textWidth + Scale1(12), badgeHeight + Scale1(4))
        Using path = ClassTxLiveResultsPalette.RoundRect(badge, badge.Height \ 2)
            Using fill As New SolidBrush(If(filled, outline, ClassTxLiveResultsPalette.Well)),
                  pen As New Pen(outline, 1)
                g.FillPath(fill, path)
                g.DrawPath(pen, path)
            End Using
        End Using
        ClassTxLiveResultsPalette.DrawRun(g, text, font, foreground, badge.X + Scale1(6), badge.Y + Scale1(2))
        Return badge.X - Scale1(6)
    End Function

    ''' <summary>Sent pieces split into runs, wrapped and placed on lines.</summary>
    Private NotInheritable Class SentLayout
        Public ReadOnly Runs As New List(Of (Text As String, Kind As TxLiveSentKind, Line As Integer, X As Integer))
        Public Lines As Integer = 1
        Public CursorLine, CursorX As Integer  ' where the thin cursor bar sits (layout coordinates)
    End Class

End Class
End Namespace
