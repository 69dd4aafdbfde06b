' A WinForms control that paints callsign candidate panes side by side and turns clicks on them
' into picked callsigns. ShowPanes stores a new pane list only when its content differs from the
' current one, then invalidates. OnPaint splits the width between the panes, lays each pane's
' matches out in a grid, and records every drawn cell with its callsign in a hit list. Mouse move
' and click consult that list through CallAt, so hit testing always reflects the last paint. Fonts
' are created on first use and disposed with the control.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Namespace CW1
    ''' <summary>
    ''' Draws partial-callsign candidate lists (<see cref="ClassArenaCheckPartial"/>): one pane per
    ''' list, with the calls laid out in as many columns as the pane width allows. Exact matches are
    ''' bold, "one offs" subdued, and worked calls in their own colour. The control only paints what
    ''' <see cref="ShowPanes"/> hands it and reports clicks on a callsign through
    ''' <see cref="CallPicked"/>; an empty pane shows its placeholder text instead of hiding the pane.
    ''' </summary>
    Public Class ClassArenaCheckPartialView
        Inherits Control

        ''' <summary>
        ''' A plain holder whose defaults are an empty caption, empty placeholder text and an empty
        ''' match array, so a freshly built pane can be compared and painted without null checks.
        ''' </summary>
        Public NotInheritable Class Pane
            Public Property Caption As String = ""
            Public Property EmptyText As String = ""
            Public Property Matches As IReadOnlyList(Of ArenaPartialMatch) =
                Array.Empty(Of ArenaPartialMatch)()
        End Class

        Public Event CallPicked(callsign As String)

        Private _panes As IReadOnlyList(Of Pane) = Array.Empty(Of Pane)()
        ''' <summary>
        ''' Cell rectangles from the last paint, each paired with its callsign. OnPaint clears the
        ''' list on every pass, so with no panes or a tiny control it stays empty and clicks pick
        ''' nothing.
        ''' </summary>
        Private ReadOnly _hits As New List(Of (Bounds As Rectangle, Callsign As String))
        Private _callFont As Font
        Private _callFontBold As Font
        Private _captionFont As Font

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint _
                   Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            ' Not selectable and not a tab stop, so a click on the control does not move keyboard
            ' focus onto it.
            SetStyle(ControlStyles.Selectable, False)
            TabStop = False
        End Sub

        Public Sub ShowPanes(panes As IReadOnlyList(Of Pane))
            Dim newPanes = If(panes, Array.Empty(Of Pane)())
            ' A null argument counts as an empty list. A different list with equal content is
            ' ignored and causes no repaint.
            If SameContent(newPanes, _panes) Then Return
            _panes = newPanes
            Invalidate()
        End Sub

        Friend ReadOnly Property Panes As IReadOnlyList(Of Pane)
            Get
                Return _panes
            End Get
        End Property

        ''' <summary>True when the two pane lists would paint identically.</summary>
        Private Shared Function SameContent(a As IReadOnlyList(Of Pane),
                                            b As IReadOnlyList(Of Pane)) As Boolean
            ' The comparison is by value: captions, placeholder texts, match counts, and each
            ' match's callsign and three flags in order.
            If a.Count <> b.Count Then Return False
            For i = 0 To a.Count - 1
                If a(i).Caption <> b(i).Caption OrElse a(i).EmptyText <> b(i).EmptyText _
                    OrElse a(i).Matches.Count <> b(i).Matches.Count Then Return False
                For j = 0 To a(i).Matches.Count - 1
                    Dim ma = a(i).Matches(j), mb = b(i).Matches(j)
                    If ma.Callsign <> mb.Callsign OrElse ma.Exact <> mb.Exact _
                        OrElse ma.OneOff <> mb.OneOff OrElse ma.Worked <> mb.Worked Then Return False
                Next
            Next
            Return True
        End Function

        Private Sub EnsureFonts()
            ' The three fonts are made together on the first paint that gets past the size check.
            ' Checking only the first font is enough because they are never created separately.
            If _callFont IsNot Nothing Then Return
            _callFont = ClassTrainerConsoleTheme.MonoFont(10)
            _callFontBold = ClassTrainerConsoleTheme.MonoFontBold(10)
            _captionFont = ClassTrainerConsoleTheme.CaptionFont()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            g.Clear(ClassRemoteControlV2Theme.ReadoutWell)
            _hits.Clear()
            ' With no panes, or a control smaller than 40 by 20 pixels, only the background is
            ' drawn.
            If _panes.Count = 0 OrElse Width < 40 OrElse Height < 20 Then Return
            EnsureFonts()
            Dim paneWidth = Width \ _panes.Count
            Dim captionHeight = _captionFont.Height + 6
            Dim lineHeight = _callFont.Height + 2
            ' The column pitch comes from a fixed sample string in the bold font plus 10 pixels.
            ' Every column therefore has the same width, however long the actual calls are.
            Dim cellWidth = TextRenderer.MeasureText(g, "WW9WWW/9", _callFontBold, Size.Empty,
                                                     TextFormatFlags.NoPadding).Width + 10
            Using divider As New Pen(ClassRemoteControlV2Theme.EngravedDim)
                For p = 0 To _panes.Count - 1
                    Dim currentPane = _panes(p)
                    Dim paneLeft = p * paneWidth
                    ' Integer division leaves a remainder, and the last pane absorbs it. For
                    ' example, Width 301 with 3 panes gives 100-pixel panes, and the last one
                    ' spans 200 to 301.
                    Dim paneRight = If(p = _panes.Count - 1, Width, paneLeft + paneWidth)
                    If p > 0 Then g.DrawLine(divider, paneLeft, 4, paneLeft, Height - 5)
                    TextRenderer.DrawText(g,
                        $"{currentPane.Caption}{If(currentPane.Matches.Count > 0, $"  {currentPane.Matches.Count}", "")}",
                        _captionFont, New Rectangle(paneLeft + 8, 3, paneRight - paneLeft - 12, captionHeight),
                        ClassRemoteControlV2Theme.EngravedLight,
                        TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter Or
                        TextFormatFlags.EndEllipsis)
                    If currentPane.Matches.Count = 0 Then
                        If currentPane.EmptyText.Length > 0 Then
                            TextRenderer.DrawText(g, currentPane.EmptyText, _captionFont,
                                New Rectangle(paneLeft + 8, captionHeight + 4,
                                              paneRight - paneLeft - 12, lineHeight),
                                ClassRemoteControlV2Theme.EngravedDim,
                                TextFormatFlags.NoPrefix Or TextFormatFlags.Top Or
                                TextFormatFlags.EndEllipsis)
                        End If
                        Continue For
                    End If
                    Dim usable = paneRight - paneLeft - 12
                    ' There is always at least one column. For example, a usable width of 288 with
                    ' a cell width of 90 gives 3 columns, so match 4 lands in column 1 of row 1.
                    Dim columns = Math.Max(1, usable \ cellWidth)
                    For i = 0 To currentPane.Matches.Count - 1
                        Dim match = currentPane.Matches(i)
                        Dim x = paneLeft + 8 + (i Mod columns) * cellWidth
                        Dim y = captionHeight + 4 + (i \ columns) * lineHeight
                        ' Matches that would overflow the bottom edge are not drawn and get no hit
                        ' cell, although the caption count still includes them.
                        If y + lineHeight > Height Then Exit For
                        ' Colour precedence is worked, then exact, then one-off, then plain. A
                        ' worked exact call is still drawn bold but takes the worked colour.
                        Dim foreColour As Color =
                            If(match.Worked, ClassRemoteControlV2Theme.EngravedLight,
                            If(match.Exact, ClassRemoteControlV2Theme.StatusAmberText,
                            If(match.OneOff, ClassRemoteControlV2Theme.EngravedDim,
                                ClassRemoteControlV2Theme.ButtonFaceText)))
                        ' The cell is 4 pixels narrower than the column pitch, so adjacent hit
                        ' rectangles leave a gap between them.
                        Dim cell = New Rectangle(x, y, cellWidth - 4, lineHeight)
                        TextRenderer.DrawText(g, match.Callsign,
                            If(match.Exact, _callFontBold, _callFont),
                            cell, foreColour,
                            TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix Or
                            TextFormatFlags.VerticalCenter)
                        _hits.Add((cell, match.Callsign))
                    Next
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Returns the callsign of the first recorded cell containing the point, or Nothing when
        ''' the point is outside every cell.
        ''' </summary>
        Friend Function CallAt(location As Point) As String
            For Each hit In _hits
                If hit.Bounds.Contains(location) Then Return hit.Callsign
            Next
            Return Nothing
        End Function

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Cursor = If(CallAt(e.Location) IsNot Nothing, Cursors.Hand, Cursors.Default)
        End Sub

        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            ' Only the left button picks a call.
            If e.Button <> MouseButtons.Left Then Return
            Dim call1 = CallAt(e.Location)
            If call1 IsNot Nothing Then RaiseEvent CallPicked(call1)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                ' The fonts are still Nothing if the control never painted any content.
                _callFont?.Dispose()
                _callFontBold?.Dispose()
                _captionFont?.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
