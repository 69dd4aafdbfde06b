Imports System.Drawing.Drawing2D

Namespace CW1
''' <summary>
''' Scrollable panel that paints one accuracy row per character, then an optional list of confusion
''' lines.
''' </summary>
Public Class ClassCharacterProgressPanel
    Inherits Panel

    ''' <summary>
    ''' Accuracy is a fraction; the bar and its colour clamp it to 0–1, but the stats text shows it
    ''' unclamped, so 1.2 reads "120%".
    ''' </summary>
    Public Structure ProgressItem
        Public Character As Char
        Public Accuracy As Double
        Public Seen As Integer
        Public IsNew As Boolean
    End Structure

    Private _items As New List(Of ProgressItem)
    Private _confusions As New List(Of String)

    ' Layout constants
    Private Const RowHeight = 22
    Private Const CharColumnWidth = 28
    Private Const StatsColumnWidth = 82
    Private Const BarHeight = 14
    Private Const CornerRadius = 3
    Private Const TopPadding = 4
    Private Const SectionGap = 8

    Public Sub New()
        DoubleBuffered = True
        SetStyle(ControlStyles.UserPaint Or
                 ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.OptimizedDoubleBuffer, True)
        ' ResizeRedraw matters because the bar width follows ClientSize.Width.
        AutoScroll = True
    End Sub

    Public Sub SetData(items As List(Of ProgressItem), confusions As List(Of String))
        ' Null arguments become empty lists, so painting and height sums never meet Nothing.
        _items = If(items, New List(Of ProgressItem)())
        _confusions = If(confusions, New List(Of String)())

        ' E.g. 10 items and 3 confusions: 10*22+8 = 228, plus 8+22+3*22 = 324 pixels.
        Dim totalHeight = _items.Count * RowHeight + SectionGap
        If _confusions.Count > 0 Then
            totalHeight += SectionGap + 22 + _confusions.Count * RowHeight
        End If
        ' Width 0 keeps scrolling vertical only; bars shrink with the panel instead.
        AutoScrollMinSize = New Size(0, totalHeight)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        ' Apply scroll offset
        g.TranslateTransform(0, AutoScrollPosition.Y)

        Dim y = TopPadding
        Dim clientW = ClientSize.Width

        Using charFont = New Font("Consolas", 10, FontStyle.Bold),
              statsFont = New Font("Segoe UI", 8.25F),
              textBrush = New SolidBrush(ForeColor),
              dimBrush = New SolidBrush(Color.FromArgb(160, ForeColor)),
              barBgBrush = New SolidBrush(Color.FromArgb(35, 128, 128, 128))

            ' y is passed by reference, so the confusions section starts below the last bar.
            PaintProgressBars(g, charFont, statsFont, textBrush, dimBrush, barBgBrush, clientW, y)
            PaintConfusions(g, statsFont, textBrush, dimBrush, clientW, y)
        End Using
    End Sub

    ''' <summary>Renders one labelled accuracy bar per character, alternating a subtle
    ''' background tint to aid scanning. Newly introduced characters receive a green fill
    ''' that signals the user's first exposure to them. Bar segments are filled with a
    ''' two-stop gradient driven by <c>GetAccuracyColor</c> to give an immediate visual
    ''' sense of health (red → amber → green). The right-aligned stats label shows both
    ''' accuracy percentage and exposure count, helping the user gauge statistical reliability.
    ''' The vertical cursor <paramref name="y"/> is passed by reference and advanced by
    ''' <c>RowHeight</c> after each character so the calling method can continue layout.</summary>
    Private Sub PaintProgressBars(g As Graphics, charFont As Font, statsFont As Font, textBrush As Brush, dimBrush As Brush, barBgBrush As Brush, clientW As Integer, ByRef y As Integer)
        For i = 0 To _items.Count - 1
            Dim item = _items(i)

            ' Draw alternating row background for readability
            If i Mod 2 = 1 Then
                Using bgBrush = New SolidBrush(Color.FromArgb(12, 128, 128, 128))
                    g.FillRectangle(bgBrush, 0, y, clientW, RowHeight)
                End Using
            End If

            ' Highlight newly introduced characters
            If item.IsNew Then
                ' Same RGB as the green end of GetAccuracyColor, at low alpha.
                Using newBg = New SolidBrush(Color.FromArgb(20, 76, 175, 80))
                    g.FillRectangle(newBg, 0, y, clientW, RowHeight)
                End Using
            End If

            ' Character label (bold monospace)
            g.DrawString(item.Character.ToString(), charFont, textBrush, 4, y + 2)

            ' Progress bar with rounded corners and gradient fill
            Dim barX = CharColumnWidth
            ' E.g. a 300-pixel-wide client gives 300-28-82-8 = 182 pixels of bar.
            Dim barW = clientW - CharColumnWidth - StatsColumnWidth - 8
            ' Integer division centres the bar: (22-14)\2 = 4 pixels from the row top.
            Dim barY = y + (RowHeight - BarHeight) \ 2

            ' At 122 pixels wide or less the bar is skipped and only the label and stats remain.
            If barW > 4 Then
                ' Background track
                Using trackPath = CreateRoundedRect(barX, barY, barW, BarHeight, CornerRadius)
                    g.FillPath(barBgBrush, trackPath)
                End Using

                ' Filled portion with gradient
                Dim fillW = CInt(barW * Math.Max(0, Math.Min(1, item.Accuracy)))
                ' Fills of 2 pixels or less are not drawn, so very low accuracy shows only the
                ' track.
                If fillW > 2 Then
                    Dim barColor = GetAccuracyColor(item.Accuracy)
                    Dim lightColor = ControlPaint.Light(barColor, 0.3F)
                    Using fillPath = CreateRoundedRect(barX, barY, fillW, BarHeight, CornerRadius)
                        Using gradBrush = New LinearGradientBrush(
                            New Rectangle(barX, barY, Math.Max(1, fillW), BarHeight),
                            lightColor, barColor, LinearGradientMode.Vertical)
                            g.FillPath(gradBrush, fillPath)
                        End Using
                    End Using
                End If
            End If

            ' Stats label (dimmed, right column)
            Dim statsText = $"{item.Accuracy:P0} ({item.Seen})"
            g.DrawString(statsText, statsFont, dimBrush, clientW - StatsColumnWidth, y + 3)

            y += RowHeight
        Next
    End Sub

    Private Sub PaintConfusions(g As Graphics, statsFont As Font, textBrush As Brush, dimBrush As Brush, clientW As Integer, ByRef y As Integer)
        If _confusions.Count = 0 Then Return

        ' Section separator
        y += SectionGap
        Using sepPen = New Pen(Color.FromArgb(40, 128, 128, 128))
            g.DrawLine(sepPen, 4, y, clientW - 4, y)
        End Using
        y += 4

        ' Header
        g.DrawString("Common confusions:", statsFont, textBrush, 4, y + 2)
        y += RowHeight

        For Each line In _confusions
            g.DrawString("  " + line, statsFont, dimBrush, 4, y + 2)
            y += RowHeight
        Next
    End Sub

    ''' <summary>Maps an accuracy value (0–1) to a colour on a three-stop scale:
    ''' red at 0, amber at 0.5 and green at 1.</summary>
    Private Shared Function GetAccuracyColor(accuracy As Double) As Color
        Dim t = Math.Max(0, Math.Min(1, accuracy))
        If t < 0.5 Then
            Dim s = t / 0.5
            ' E.g. t = 0.25 gives s = 0.5 and colour (238, 123, 38); t = 0.5 yields (255, 193, 7),
            ' matching the upper branch's start.
            Return Color.FromArgb(CInt(220 + 35 * s), CInt(53 + 140 * s), CInt(69 + (-62) * s))
        Else
            Dim s = (t - 0.5) / 0.5
            Return Color.FromArgb(CInt(255 + (-179) * s), CInt(193 + (-18) * s), CInt(7 + 73 * s))
        End If
    End Function

    ''' <summary>Builds a closed GraphicsPath for a rounded rectangle. The corner radius is
    ''' clamped to half the shorter dimension so that short bars still form a valid path.
    ''' The caller is responsible for disposing the path.</summary>
    Private Shared Function CreateRoundedRect(x As Integer, y As Integer, w As Integer, h As Integer, r As Integer) As GraphicsPath
        Dim path = New GraphicsPath()
        ' d is the corner diameter, clamped to the shorter side, so a 3-pixel fill uses 3 instead
        ' of 6.
        Dim d = Math.Min(r * 2, Math.Min(w, h))
        path.AddArc(x, y, d, d, 180, 90)
        path.AddArc(x + w - d, y, d, d, 270, 90)
        path.AddArc(x + w - d, y + h - d, d, d, 0, 90)
        path.AddArc(x, y + h - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

End Class
End Namespace
