' An owner-drawn, scrollable grid for typing received characters into numbered five-cell groups,
' which then shows a per-character comparison against what was sent. In entry mode, keystrokes and
' clicks go to the ClassRxGroupsCopy model, and its Changed event drives scroll sizing, caret
' scrolling, repainting and the CopyChanged event. ShowResult switches to result mode by storing
' diff columns and splitting them into word groups; ShowEntry and Clear switch back, and Clear
' also empties the model. The geometry helpers compute every cell rectangle in logical pixels
' scaled by DPI, and painting and hit testing both reuse them. Ctrl+Enter raises CheckRequested in
' either mode.
Imports System.ComponentModel

Namespace CW1
Public Class ClassRxGroupsSheet
    Inherits ScrollableControl

    'Layout in logical pixels (scaled by the window DPI at paint time):
    Private Const CellWidth As Integer = 26
    Private Const EntryCellHeight As Integer = 34
    ''' <summary>
    ''' Result cells are taller than entry cells because they stack the sent symbol above the answer
    ''' symbol.
    ''' </summary>
    Private Const ResultCellHeight As Integer = 46
    ''' <summary>
    ''' Besides spacing entry groups, result painting uses this as the height of the sent-symbol
    ''' band, and the tooltip uses it as its horizontal offset.
    ''' </summary>
    Private Const GroupGap As Integer = 14
    Private Const ResultCellWidth As Integer = 24
    Private Const ResultGroupGap As Integer = 12
    Private Const RowGap As Integer = 10
    ''' <summary>
    ''' Height of the band above each row where group numbers are drawn.
    ''' </summary>
    Private Const NumberHeight As Integer = 13
    Private Const EdgeMargin As Integer = 12

    ''' <summary>
    ''' The model is created once and never replaced, so the Changed handler attached in the
    ''' constructor stays valid.
    ''' </summary>
    Private ReadOnly _copy As New ClassRxGroupsCopy
    ''' <summary>
    ''' Nothing means entry mode; any list, including an empty one, means result mode, which is how
    ''' IsResultMode is derived.
    ''' </summary>
    Private _result As List(Of ClassTrainerCopyDiff.CopyDiffColumn)
    ''' <summary>
    ''' Always assigned together with _result; holds the same columns split into word groups.
    ''' </summary>
    Private _resultGroups As List(Of List(Of ClassTrainerCopyDiff.CopyDiffColumn))
    ''' <summary>
    ''' Caret blink phase; set back to True on edits and focus changes so the caret shows at once
    ''' instead of mid-blink.
    ''' </summary>
    Private _caretOn As Boolean = True
    Private ReadOnly _caretTimer As New Timer With {.Interval = 530}
    Private _cellFont As Font
    Private _smallFont As Font
    ''' <summary>
    ''' DPI the current fonts were built for; EnsureFonts rebuilds both fonts when it no longer
    ''' matches.
    ''' </summary>
    Private _fontDpi As Integer

    ''' <summary>
    ''' Zero delays because the tip is shown and hidden by hand from OnMouseMove, not by hovering.
    ''' </summary>
    Private ReadOnly _tip As New ToolTip With {
        .InitialDelay = 0, .ReshowDelay = 0, .UseAnimation = False, .UseFading = False}
    ''' <summary>
    ''' Index into the list returned by ResultCells for the hovered cell, or -1 for none.
    ''' </summary>
    Private _hoverCell As Integer = -1

    Friend Shared ReadOnly CorrectTint As Color = Color.FromArgb(46, 60, 190, 100)
    'Tints: answer wrong / answer omitted / extra in the answer.
    Friend Shared ReadOnly WrongTint As Color = Color.FromArgb(120, 220, 70, 70)
    Friend Shared ReadOnly MissedTint As Color = Color.FromArgb(120, 230, 170, 40)
    Friend Shared ReadOnly ExtraTint As Color = Color.FromArgb(120, 90, 150, 240)

    ''' <summary>
    ''' Any state other than the three named cases, Extra included, maps to ExtraTint.
    ''' </summary>
    Friend Shared Function TintFor(state As ClassTrainerCopyDiff.CopyDiffState) As Color
        Select Case state
            Case ClassTrainerCopyDiff.CopyDiffState.Correct : Return CorrectTint
            Case ClassTrainerCopyDiff.CopyDiffState.Substituted : Return WrongTint
            Case ClassTrainerCopyDiff.CopyDiffState.Missed : Return MissedTint
            Case Else : Return ExtraTint
        End Select
    End Function

    Public Event CopyChanged()
    Public Event CheckRequested()

    ''' <summary>
    ''' Selectable together with TabStop lets the control take keyboard focus, and double buffering
    ''' with AllPaintingInWmPaint avoids flicker during caret blinks.
    ''' </summary>
    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.Selectable, True)
        ' A quick second click is not interpreted as a double click.
        SetStyle(ControlStyles.StandardDoubleClick, False)
        [TabStop] = True
        AutoScroll = True

        AddHandler _copy.Changed, AddressOf OnCopyChanged
        AddHandler _caretTimer.Tick, AddressOf CaretTimer_Tick
        ' ThemeChanged is a shared event, so it holds a reference to this control until Dispose
        ' removes the handler.
        AddHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
    End Sub

    ''' <summary>
    ''' Releases the timer, tooltip and fonts this control creates, and detaches from the shared
    ''' theme event.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            RemoveHandler ClassRemoteControlV2Theme.ThemeChanged, AddressOf OnThemeChanged
            _caretTimer.Stop()
            _caretTimer.Dispose()
            _tip.Dispose()
            _cellFont?.Dispose()
            _smallFont?.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Model As ClassRxGroupsCopy
        Get
            Return _copy
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property IsResultMode As Boolean
        Get
            Return _result IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' When False, keys and clicks leave the model untouched and no caret is drawn, but Ctrl+Enter
    ''' still raises CheckRequested.
    ''' </summary>
    <DefaultValue(True)> _
    Public Property Editable() As Boolean = True

    ''' <summary>
    ''' Drawn under the first cell only while the model is empty and the control is not focused for
    ''' editing.
    ''' </summary>
    <DefaultValue("")> _
    Public Property Placeholder() As String = ""

    'Map the trainer's category to the copy character set.
    Public Sub SetCategory(category As String)
        _copy.CharacterSet = ClassRxGroupsText.CharacterSet(category)
    End Sub

    ''' <summary>
    ''' The hint is hidden before the result is dropped, because _hoverCell indexes result cells
    ''' that will no longer exist.
    ''' </summary>
    Public Sub Clear()
        HideHint()
        _result = Nothing
        _resultGroups = Nothing
        _copy.Clear()
        ' The scroll size is recomputed after leaving result mode so that it reflects entry rows.
        UpdateScrollSize()
        Invalidate()
    End Sub

    'Switch into comparison mode, showing the diff columns in word groups.
    Public Sub ShowResult(columns As List(Of ClassTrainerCopyDiff.CopyDiffColumn))
        HideHint()
        ' A Nothing argument still enters result mode, with an empty list that lays out as one
        ' empty row.
        _result = If(columns, New List(Of ClassTrainerCopyDiff.CopyDiffColumn))
        _resultGroups = SplitIntoGroups(_result)
        ' A new result always starts scrolled to the top.
        AutoScrollPosition = New Point(0, 0)
        UpdateScrollSize()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Unlike Clear, this returns to entry mode and keeps the typed copy.
    ''' </summary>
    Public Sub ShowEntry()
        HideHint()
        _result = Nothing
        _resultGroups = Nothing
        UpdateScrollSize()
        Invalidate()
    End Sub

    Private Sub OnCopyChanged()
        _caretOn = True
        ' The scroll size must grow before EnsureCaretVisible runs, because WinForms clamps
        ' AutoScrollPosition to the scrollable area; otherwise a caret in a newly added row could
        ' not be scrolled into view.
        UpdateScrollSize()
        EnsureCaretVisible()
        Invalidate()
        RaiseEvent CopyChanged()
    End Sub

    Private Sub OnThemeChanged()
        If IsDisposed Then Return

        ' The theme event may be raised on another thread, so the repaint is marshalled to the UI
        ' thread; the empty Catch ignores failures such as a missing or destroyed window handle.
        If InvokeRequired Then
            Try : BeginInvoke(Sub() Invalidate()) : Catch : End Try
        Else
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Each 530 ms tick flips the caret phase and repaints; the caret is drawn only when focused,
    ''' editable and in entry mode.
    ''' </summary>
    Private Sub CaretTimer_Tick(sender As Object, e As EventArgs)
        _caretOn = Not _caretOn
        Invalidate()
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        _caretOn = True
        _caretTimer.Start()
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e)
        _caretTimer.Stop()
        ' Leaves the phase on so the caret is visible right away on the next focus.
        _caretOn = True
        Invalidate()
    End Sub

#Region "Geometry"

    Private ReadOnly Property DpiScale As Single
        Get
            ' Never below 1, so screens under 96 DPI do not shrink the layout; for example 144 DPI
            ' gives 1.5.
            Return Math.Max(1.0F, DeviceDpiOf(Me) / 96.0F)
        End Get
    End Property

    Private Function Px(value As Integer) As Integer
        ' CInt rounds to the nearest integer, with halves going to the even value: at 1.25 scale,
        ' 26 becomes 32.5 and then 32, while 14 becomes 17.5 and then 18.
        Return CInt(value * DpiScale)
    End Function

    Private Sub EnsureFonts()
        If _cellFont Is Nothing OrElse _fontDpi <> DeviceDpiOf(Me) Then
            _cellFont?.Dispose()
            _smallFont?.Dispose()
            ' Pixel units make the font size follow DpiScale directly, independent of the Graphics
            ' DPI.
            _cellFont = New Font("Consolas", 19 * DpiScale, FontStyle.Regular, GraphicsUnit.Pixel)
            _smallFont = New Font("Consolas", 11 * DpiScale, FontStyle.Regular, GraphicsUnit.Pixel)
            _fontDpi = DeviceDpiOf(Me)
        End If
    End Sub

    Private ReadOnly Property CellHeight As Integer
        Get
            Return Px(If(IsResultMode, ResultCellHeight, EntryCellHeight))
        End Get
    End Property

    Private ReadOnly Property RowPitch As Integer
        Get
            ' Vertical distance between rows: number band, cell and gap. At 96 DPI that is
            ' 13+34+10=57 in entry mode and 13+46+10=69 in result mode.
            Return Px(NumberHeight) + CellHeight + Px(RowGap)
        End Get
    End Property

    Private ReadOnly Property EntryRowCount As Integer
        Get
            Const pitch As Integer = 25
            ' There are 25 cells per row. Taking the larger of Count and Caret keeps the caret's
            ' row present, and the +1 opens a fresh row as soon as one fills: Count 24 gives 1
            ' row, and Count 25 gives 2.
            Return Math.Max(1, Math.Max(_copy.Count, _copy.Caret) \ pitch + 1)
        End Get
    End Property

    Private ReadOnly Property RowContentWidth As Integer
        Get
            ' At 96 DPI this is 25*26+4*14=706 pixels.
            Return 25 * Px(CellWidth) + 4 * Px(GroupGap)
        End Get
    End Property

    ''' <summary>
    ''' Starts from the width of 25 standard result cells, so the view is never narrower than that.
    ''' For example, groups of 6,5,5,5,5 at 96 DPI give 26*24+4*12=672, which is more than the base
    ''' of 648.
    ''' </summary>
    Private Function ResultRowWidth() As Integer
        'Each row of five groups has its own width,
        'so size the view to the widest row.
        Dim width = 25 * Px(ResultCellWidth) + 4 * Px(ResultGroupGap)
        If _resultGroups Is Nothing Then Return width
        For offset = 0 To _resultGroups.Count - 1 Step 5
            Dim rowWidth = 0
            For group = offset To Math.Min(_resultGroups.Count, offset + 5) - 1
                rowWidth += _resultGroups(group).Count * Px(ResultCellWidth) +
                            If(group > offset, Px(ResultGroupGap), 0)
            Next
            width = Math.Max(width, rowWidth)
        Next
        Return width
    End Function

    Private ReadOnly Property ViewContentWidth As Integer
        Get
            Return If(IsResultMode, ResultRowWidth(), RowContentWidth)
        End Get
    End Property

    Private ReadOnly Property ContentLeft As Integer
        Get
            ' Centres the content in the client area, with at least the edge margin on the left
            ' once the content is wider than the view.
            Return Math.Max(Px(EdgeMargin), (ClientSize.Width - ViewContentWidth) \ 2)
        End Get
    End Property

    ''' <summary>
    ''' Maps a cell index to its rectangle in content coordinates. This also works for the caret one
    ''' past the last cell. Example at 96 DPI: index 37 gives group 7, row 1, column 2, position 2,
    ''' so x=left+2*(130+14)+2*26=left+340 and y=12+13+57=82.
    ''' </summary>
    Private Function EntryCellRect(index As Integer) As Rectangle
        Const pitch As Integer = 5
        Const groupWidth As Integer = 5
        Dim sheet = index \ pitch
        Dim sheetRow = sheet \ groupWidth
        Dim column = sheet Mod groupWidth
        Dim inSheet = index Mod pitch
        Dim x = ContentLeft + column * (pitch * Px(CellWidth) + Px(GroupGap)) + inSheet * Px(CellWidth)
        Dim y = Px(EdgeMargin) + Px(NumberHeight) + sheetRow * RowPitch
        Return New Rectangle(x, y, Px(CellWidth), CellHeight)
    End Function

    'Result mode starts a new group at each word start of a sent column.
    Private Shared Function SplitIntoGroups(
            columns As List(Of ClassTrainerCopyDiff.CopyDiffColumn)) _
        As List(Of List(Of ClassTrainerCopyDiff.CopyDiffColumn))

        ' The first column always opens a group, even when it is Extra. After that, Extra columns
        ' never open a group; they stay with the current group. For example, A(word
        ' start),B,X(extra),C(word start) becomes [A,B,X] and [C].
        Dim groups = New List(Of List(Of ClassTrainerCopyDiff.CopyDiffColumn))
        For Each column In columns
            If groups.Count = 0 OrElse
               (column.State <> ClassTrainerCopyDiff.CopyDiffState.Extra AndAlso column.WordStart) Then
                groups.Add(New List(Of ClassTrainerCopyDiff.CopyDiffColumn))
            End If
            groups(groups.Count - 1).Add(column)
        Next
        Return groups
    End Function

    Private Sub UpdateScrollSize()
        ' In result mode, five groups make a row, rounded up with at least one: 11 groups give 3
        ' rows.
        Dim rowCount As Integer = If(IsResultMode,
                                     Math.Max(1, CInt(Math.Ceiling(
                                       If(_resultGroups, New List(Of List(Of ClassTrainerCopyDiff.CopyDiffColumn))).Count / 5))),
                                     EntryRowCount)
        ' Margins top and bottom plus the rows, minus the gap after the last row. For two entry
        ' rows at 96 DPI: 24+2*57-10=128.
        Dim height = Px(EdgeMargin) * 2 + rowCount * RowPitch - Px(RowGap)
        AutoScrollMinSize = New Size(Px(EdgeMargin) * 2 + ViewContentWidth, height)
    End Sub

    ''' <summary>
    ''' Scrolls vertically only; the horizontal position is always reset to 0. The caret's span
    ''' includes the number band above it and the gap below it. AutoScrollPosition reads back
    ''' negative when scrolled, so it is negated to get the top of the view, while assignments take
    ''' positive offsets.
    ''' </summary>
    Private Sub EnsureCaretVisible()
        If IsResultMode Then Return

        Dim rect = EntryCellRect(_copy.Caret)
        Dim top = rect.Top - Px(NumberHeight)
        Dim bottom = rect.Bottom + Px(RowGap)
        Dim viewTop = -AutoScrollPosition.Y
        Dim viewBottom = viewTop + ClientSize.Height

        If top < viewTop Then
            AutoScrollPosition = New Point(0, Math.Max(0, top))
        ElseIf bottom > viewBottom Then
            AutoScrollPosition = New Point(0, Math.Max(0, bottom - ClientSize.Height))
        End If
    End Sub

    Protected Overrides Sub OnDpiChangedAfterParent(e As EventArgs)
        MyBase.OnDpiChangedAfterParent(e)
        ' Px values change with the DPI, so the scroll size is recomputed; fonts are rebuilt
        ' lazily by EnsureFonts on the next paint.
        UpdateScrollSize()
        Invalidate()
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' The repaint itself comes from the ResizeRedraw style set in the constructor.
        UpdateScrollSize()
    End Sub

#End Region

    ''' <summary>
    ''' The empty override stops the base class erasing the background; OnPaint clears the whole
    ''' surface itself.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        'All drawing happens in OnPaint; no control art behind the cells.
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        EnsureFonts()
        Dim g = e.Graphics
        g.Clear(ClassRemoteControlV2Theme.ReadoutWell)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        ' The border is drawn before the scroll translation so it stays fixed to the control edges
        ' while the content scrolls.
        Using border = New Pen(ClassRemoteControlV2Theme.CardBorder)
            g.DrawRectangle(border, 0, 0, Width - 1, Height - 1)
        End Using

        ' AutoScrollPosition is negative when scrolled, so after this all geometry helpers can
        ' draw in content coordinates.
        g.TranslateTransform(AutoScrollPosition.X, AutoScrollPosition.Y)

        If IsResultMode Then
            PaintResult(g)
        Else
            PaintEntry(g)
        End If
    End Sub

    Private Sub PaintEntry(g As Graphics)
        'Entry grid: rows of five numbered groups of five cells each.
        Const pitch = 5
        Const groupWidth = 5
        ' Every row is drawn, including rows scrolled out of view.
        Dim rowCount = EntryRowCount
        Dim charColor = ClassRemoteControlV2Theme.TextStrong
        Dim placeholderColor = ClassRemoteControlV2Theme.EngravedDim

        Using gridPen = New Pen(ClassRemoteControlV2Theme.SurfaceDivider)
            Using doublePen = New Pen(ClassRemoteControlV2Theme.SurfaceControlBorder)
                Using fill = New SolidBrush(ClassRemoteControlV2Theme.Surface)
                    Using charBrush = New SolidBrush(charColor)
                        Using placeholderBrush = New SolidBrush(placeholderColor)
                            Using format = New StringFormat(StringFormat.GenericTypographic) With _
                                {.Alignment = StringAlignment.Center,
                                 .LineAlignment = StringAlignment.Center}
                            For row = 0 To rowCount - 1
                                For groupIndex = 0 To groupWidth - 1
                                    ' Group numbers run left to right across rows, and the label
                                    ' shown is 1-based.
                                    Dim sheetNumber = row * groupWidth + groupIndex
                                    Dim first = EntryCellRect(sheetNumber * pitch)
                                    g.DrawString((sheetNumber + 1).ToString(), _smallFont,
                                                 placeholderBrush, first.Left + 1, first.Top - Px(NumberHeight))
                                    For i = 0 To pitch - 1
                                        Dim index = sheetNumber * pitch + i
                                        Dim rect = EntryCellRect(index)
                                        ' Cells below Count are filled and outlined with the
                                        ' stronger border; cells past the end show only a faint
                                        ' outline.
                                        If index < _copy.Count Then
                                            g.FillRectangle(fill, rect)
                                            g.DrawRectangle(doublePen, rect.X, rect.Y, rect.Width - 1, rect.Height - 1)
                                            Dim symbol = _copy.CellAt(index)
                                            ' An underscore in the model is drawn as a horizontal
                                            ' line across the middle half of the cell, not as a
                                            ' glyph.
                                            If symbol = "_"c Then
                                                Dim y = rect.Top + rect.Height \ 2
                                                Using linePen = New Pen(placeholderColor, Math.Max(1.0F, DpiScale))
                                                    g.DrawLine(linePen, rect.Left + rect.Width \ 4, y,
                                                                       rect.Right - rect.Width \ 4, y)
                                                End Using
                                            Else
                                                g.DrawString(symbol.ToString(), _cellFont, charBrush, rect, format)
                                            End If
                                        Else
                                            g.DrawRectangle(gridPen, rect.X, rect.Y, rect.Width - 1, rect.Height - 1)
                                        End If
                                    Next
                                Next
                            Next
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        End Using

        If _copy.Count = 0 AndAlso Not String.IsNullOrEmpty(Placeholder) Then
            ' While the model is empty, the placeholder shows whenever the caret would not be
            ' drawn.
            If Not Editable OrElse Not Focused Then
                Using hintBrush = New SolidBrush(ClassRemoteControlV2Theme.EngravedDim)
                    Dim rect = EntryCellRect(0)
                    g.DrawString(Placeholder, _smallFont, hintBrush,
                                 rect.Left, rect.Bottom + Px(RowGap))
                End Using
            End If
        End If

        If Editable AndAlso Focused AndAlso _caretOn Then
            ' The caret is a thin bar at the left edge of the cell at the caret index; with the
            ' caret equal to Count, it marks the first empty cell. It is at least 2 pixels wide.
            Dim rect = EntryCellRect(_copy.Caret)
            Using caretBrush = New SolidBrush(ClassRemoteControlV2Theme.AccentColor)
                g.FillRectangle(caretBrush, rect.Left - 1, rect.Top - 2,
                                Math.Max(2, Px(2)), rect.Height + 4)
            End Using
        End If
    End Sub

    'One cell: where it sits, which group it belongs to, the column,
    'and whether it opens its group.
    Friend Structure ResultCell
        Public Rect As Rectangle
        ''' <summary>
        ''' A 1-based group number that keeps counting across rows, used both for the number label
        ''' and for the hint.
        ''' </summary>
        Public GroupNumber As Integer
        Public Column As ClassTrainerCopyDiff.CopyDiffColumn
        Public StartsGroup As Boolean
    End Structure

    'Five groups per row, each group followed by a gap.
    Friend Function ResultCells() As List(Of ResultCell)
        ' The layout is recomputed on each call, and the list order defines the indices used by
        ' _hoverCell and ResultCellIndexAt. The cell height uses the result height directly, not
        ' CellHeight.
        Dim cells = New List(Of ResultCell)
        If _resultGroups Is Nothing Then Return cells
        Const pitch = 5
        Dim cellWidth = Px(ResultCellWidth)
        Dim cellHeight = Px(ResultCellHeight)
        Dim rowStride = Px(NumberHeight) + cellHeight + Px(RowGap)
        For offset = 0 To _resultGroups.Count - 1 Step pitch
            Dim x = ContentLeft
            ' For example, at 96 DPI the second row (offset 5) starts at y=12+13+69=94.
            Dim y = Px(EdgeMargin) + Px(NumberHeight) + (offset \ pitch) * rowStride
            For group = offset To Math.Min(_resultGroups.Count, offset + pitch) - 1
                Dim first = True
                For Each column In _resultGroups(group)
                    cells.Add(New ResultCell With
                        {.Rect = New Rectangle(x, y, cellWidth, cellHeight),
                         .GroupNumber = group + 1,
                         .Column = column,
                         .StartsGroup = first})
                    first = False
                    x += cellWidth
                Next
                ' A gap follows every group, including the last in a row; x restarts at
                ' ContentLeft for the next row.
                x += Px(ResultGroupGap)
            Next
        Next
        Return cells
    End Function

    Private Sub PaintResult(g As Graphics)
        If _resultGroups Is Nothing Then Return
        Using resultSymbolFormat = New StringFormat(StringFormat.GenericTypographic) With _
            {.Alignment = StringAlignment.Center,
             .LineAlignment = StringAlignment.Center}
        Using symbolFormat = New StringFormat(StringFormat.GenericTypographic) With _
            {.Alignment = StringAlignment.Center,
             .LineAlignment = StringAlignment.Near}
        Dim charColor = ClassRemoteControlV2Theme.TextStrong
        Dim cellBorder = ClassRemoteControlV2Theme.SurfaceControlBorder

        Using symbolBrush = New SolidBrush(charColor)
            Using mutedBrush = New SolidBrush(ClassRemoteControlV2Theme.EngravedLight)
                Using dimBrush = New SolidBrush(ClassRemoteControlV2Theme.EngravedDim)
                    Using cellPen = New Pen(cellBorder)
                        Using hoverPen = New Pen(ClassRemoteControlV2Theme.AccentColor,
                                                 Math.Max(1.0F, DpiScale))
                            ' Iterates in ResultCells order, so index can be compared directly
                            ' with _hoverCell to pick the highlight pen.
                            For index = 0 To ResultCells().Count - 1
                                Dim cell = ResultCells()(index)
                                Dim rect = cell.Rect
                                Dim column = cell.Column
                                If cell.StartsGroup Then
                                    g.DrawString(cell.GroupNumber.ToString(), _smallFont,
                                                 dimBrush, rect.X + 1, rect.Y - Px(NumberHeight))
                                End If

                                'The verdict tints the whole cell (sent symbol
                                'above, answer below).
                                Using fillBrush = New SolidBrush(TintFor(column.State))
                                    g.FillRectangle(fillBrush, rect)
                                End Using
                                g.DrawRectangle(If(index = _hoverCell, hoverPen, cellPen), rect.X, rect.Y, rect.Width - 1, rect.Height - 1)

                                Dim sentRect As RectangleF
                                ' Extra columns have no sent symbol, so their upper band stays
                                ' empty.
                                If column.State <> ClassTrainerCopyDiff.CopyDiffState.Extra Then
                                    ' The sent band starts 2 pixels below the top and is GroupGap
                                    ' high (14 logical pixels).
                                    sentRect = New RectangleF(rect.X, rect.Y + Px(2),
                                                              rect.Width, Px(GroupGap))
                                    g.DrawString(column.SentChar.ToString(), _smallFont,
                                                 mutedBrush, sentRect, symbolFormat)
                                End If

                                ' The answer fills the rest of the cell below the sent band: at 96
                                ' DPI, 46-14=32 pixels.
                                Dim answerRect = New RectangleF(rect.X, rect.Y + Px(GroupGap),
                                                                rect.Width, rect.Height - Px(GroupGap))
                                ' An omitted answer is drawn as a dash across the answer area
                                ' instead of a character.
                                If column.State = ClassTrainerCopyDiff.CopyDiffState.Missed Then
                                    Dim y = CInt(answerRect.Top + answerRect.Height / 2.0F)
                                    Using missedPen = New Pen(ClassRemoteControlV2Theme.EngravedDim,
                                                              Math.Max(1.0F, DpiScale))
                                        g.DrawLine(missedPen, rect.Left + rect.Width \ 4, y,
                                                           rect.Right - rect.Width \ 4, y)
                                    End Using
                                Else
                                    g.DrawString(column.AnswerChar.ToString(), _cellFont,
                                                 symbolBrush, answerRect, resultSymbolFormat)
                                End If
                            Next
                        End Using
                    End Using
                End Using
            End Using
        End Using
        End Using
        End Using
    End Sub

#Region "Hints"

    ''' <summary>
    ''' Converts the client point to content coordinates by subtracting the negative scroll offset,
    ''' then scans the cells in order and returns the first hit, or -1 outside result mode or
    ''' between cells.
    ''' </summary>
    Private Function ResultCellIndexAt(clientPoint As Point) As Integer
        If Not IsResultMode Then Return -1
        Dim point = New Point(clientPoint.X - AutoScrollPosition.X,
                              clientPoint.Y - AutoScrollPosition.Y)
        Dim cells = ResultCells()
        For index = 0 To cells.Count - 1
            If cells(index).Rect.Contains(point) Then Return index
        Next
        Return -1
    End Function

    'Hint text for the result cell under a client point, or Nothing.
    Friend Function HintAt(clientPoint As Point) As String
        ' Returns Nothing when the point is not on a result cell.
        Dim index = ResultCellIndexAt(clientPoint)
        If index < 0 Then Return Nothing
        Dim cell = ResultCells()(index)
        Return ClassRxGroupsScoring.ColumnHint(cell.Column, cell.GroupNumber)
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Not IsResultMode Then Return
        Dim index = ResultCellIndexAt(e.Location)
        ' Acts only when the hovered cell changes, so the tooltip is not shown again on every
        ' mouse move inside one cell.
        If index = _hoverCell Then Return

        _hoverCell = index
        If index < 0 Then
            _tip.Hide(Me)
        Else
            ' Shown offset below and to the right of the pointer, for up to 8000 ms.
            _tip.Show(HintAt(e.Location), Me, e.X + Px(GroupGap), e.Y + Px(18), 8000)
        End If
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        HideHint()
    End Sub

    Protected Overrides Sub OnScroll(se As ScrollEventArgs)
        MyBase.OnScroll(se)
        ' Scrolling moves the cells under the pointer, so the old hover is no longer valid.
        HideHint()
    End Sub

    Private Sub HideHint()
        ' Does nothing when no cell is hovered, which avoids needless repaints from Clear,
        ' scrolling and mouse leave.
        If _hoverCell >= 0 Then
            _hoverCell = -1
            _tip.Hide(Me)
            Invalidate()
        End If
    End Sub

#End Region

#Region "Keyboard and mouse"

    ''' <summary>
    ''' Without this, arrows, Enter and similar keys could be taken for dialog navigation and never
    ''' reach OnKeyDown.
    ''' </summary>
    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Select Case keyData And Keys.KeyCode
            Case Keys.Back, Keys.Enter, Keys.Left, Keys.Right, Keys.Up, Keys.Down,
                 Keys.Home, Keys.End, Keys.Delete
                Return True
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' Checked before the mode and Editable guard so that Ctrl+Enter works in result mode and
        ' when read-only.
        If e.Control AndAlso e.KeyCode = Keys.Enter Then
            e.Handled = True
            e.SuppressKeyPress = True
            RaiseEvent CheckRequested()
            Return
        End If

        If IsResultMode OrElse Not Editable Then Return
        Dim consumed = True
        Select Case e.KeyCode
            Case Keys.Left : _copy.MoveLeft()
            Case Keys.Right : _copy.MoveRight()
            Case Keys.Up : _copy.MoveUp()
            Case Keys.Down : _copy.MoveDown()
            Case Keys.Home
                If e.Control Then _copy.MoveSheetStart() Else _copy.MoveRowStart()
            Case Keys.End
                If e.Control Then _copy.MoveSheetEnd() Else _copy.MoveRowEnd()
            Case Keys.Back : _copy.Backspace()
            Case Keys.Delete : _copy.Delete()
            Case Keys.Z
                If e.Control Then
                    _copy.Undo()
                Else
                    consumed = False
                End If
            ' Plain Enter is swallowed so it does nothing inside the grid.
            Case Keys.Enter : consumed = True
            Case Else : consumed = False
        End Select

        If consumed Then
            ' SuppressKeyPress stops the matching KeyPress, so a handled key such as Backspace
            ' does not also arrive as a character.
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        If IsResultMode OrElse Not Editable Then Return
        ' Space has its own model call; other control characters are ignored here because
        ' OnKeyDown handles their keys.
        If e.KeyChar = " "c Then
            _copy.TypeSpace()
            e.Handled = True
        ElseIf Not Char.IsControl(e.KeyChar) Then
            _copy.TypeCharacter(e.KeyChar)
            e.Handled = True
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Takes focus on any click and in any mode, so keyboard shortcuts work after clicking.
        Focus()
        If IsResultMode OrElse Not Editable OrElse e.Button <> MouseButtons.Left Then Return

        'Click to place the caret: at the nearest cell boundary of the
        'group under the click, in the row under the click.
        Dim point = New Point(e.X - AutoScrollPosition.X, e.Y - AutoScrollPosition.Y)
        Const pitch = 5
        Const groupWidth = 5
        Const groupSize = pitch * groupWidth
        ' Clicks above the first row clamp to row 0; there is no upper clamp because the final
        ' index is limited by Count.
        Dim sheetRow = Math.Max(0, (point.Y - Px(EdgeMargin)) \ RowPitch)
        Dim sheetPitch = pitch * Px(CellWidth) + Px(GroupGap)
        Dim column = Math.Max(0, Math.Min(groupWidth - 1, (point.X - ContentLeft) \ sheetPitch))
        Dim xInSheet = point.X - ContentLeft - column * sheetPitch
        ' Rounding to the nearest boundary gives a value from 0 to 5, where 5 means the end of the
        ' group. At 96 DPI, xInSheet 40 gives 40/26=1.54, which rounds to 2, so the caret goes
        ' before the third cell; a click in the gap clamps to 5.
        Dim inSheet = Math.Max(0, Math.Min(pitch, CInt(xInSheet / Px(CellWidth))))
        Dim index = sheetRow * groupSize + column * pitch + inSheet
        ' The caret never goes past Count, so clicking empty cells puts it at the end of the typed
        ' text.
        _copy.Caret = Math.Min(_copy.Count, index)
    End Sub

#End Region

End Class
End Namespace
